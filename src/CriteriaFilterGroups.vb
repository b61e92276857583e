Imports Core.Libraries
Imports System.Data.SqlClient

Public Class CriteriaFilterGroups : Inherits BaseBal
#Region "Properties"
    ''' <summary>
    ''' GetIdByGuID opens and closes this connection for each lookup. Concurrent lookups on one
    ''' instance would find it already open and fail.
    ''' </summary>
    Private _connection As New SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Seconds. It is used only by the command this class creates, not by the list queries
    ''' passed to Objects.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    '20 minuten / 1200 seconden
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Private _administratorID As Integer = 1
    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only keeps the connection string and user ID. No query is run here.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region "Queries"
    'Een collectie van CriteriaFilterGroups ophalen
    Public Function GetCriteriaFilterGroups(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        ' Forwards to the shared reader with the record type "CriteriaFilterGroup". Empty
        ' where and order strings are passed through as given.
        Dim _objectsBal As New Bals.Objects(Me._connectionString, Me._currentuserID)
        Return _objectsBal.GetObjectRecords("CriteriaFilterGroup", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    'Een enkele CriteriaFilterGroup ophalen
    Public Function GetCriteriaFilterGroup(ByVal ID As Integer) As DataRow
        ' Builds the single condition "ID=@ID" and binds the ID as a parameter instead of
        ' placing it in the text.
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim CriteriaFilterGroups As DataTable = Me.GetCriteriaFilterGroups("*", String.Join(" And ", whereString.ToArray()), whereParams)
        ' An unknown ID gives Nothing. When more than one row matches, only the first is
        ' returned.
        If CriteriaFilterGroups.Rows.Count > 0 Then
            Return CriteriaFilterGroups.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    'ID ophalen op basis van guID
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Skips the query for empty or whitespace-only guIDs and returns 0.
        If Len(Trim(guID)) > 0 Then
            ' Aliasing id as myid gives a fixed column name to read from the result.
            Dim strSql As String = "Select id as myid From vwCriteriaFilterGroup Where guID=@guID;"
            Dim datatable As New DataTable
            Me._connection.Open()
            Try
                Dim command As New SqlCommand(strSql, Me._connection)
                command.CommandTimeout = Me._sqlCommandTimeout
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@guID", guID)
                Dim sqlDataAdapter As New SqlDataAdapter()
                sqlDataAdapter.SelectCommand = command
                sqlDataAdapter.Fill(datatable)
            Finally
                ' The connection can be closed before the check because Fill has buffered the
                ' rows.
                Me._connection.Close()
            End Try
            If datatable.Rows.Count > 0 Then
                ' Converts the first row's id implicitly to Integer. Any further matching rows
                ' are ignored.
                Return datatable.Rows(0)("myid")
            End If
        End If
        ' Returned both for blank input and for no match.
        Return 0
    End Function
#End Region

End Class
