Imports Core.Libraries
Imports System.Data.SqlClient

Public Class CriteriaFilterAssignments : Inherits BaseBal
#Region "Properties"
    ''' <summary>
    ''' Used only by GetIdByGuID, which opens and closes it per call. A second overlapping call
    ''' on the same instance would throw on Open.
    ''' </summary>
    Private _connection As New SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Seconds. It is applied to the lookup command built here, not to list queries passed to
    ''' Objects.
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
    ''' Stores the settings without opening the connection.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region "Queries"
    'Een collectie van CriteriaFilterAssignments ophalen
    Public Function GetCriteriaFilterAssignments(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        ' Passes the record type "CriteriaFilterAssignment" and all of the caller's filters,
        ' sorting and row range to the shared reader.
        Dim _objectsBal As New Bals.Objects(Me._connectionString, Me._currentuserID)
        Return _objectsBal.GetObjectRecords("CriteriaFilterAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    'Een enkele CriteriaFilterAssignment ophalen
    Public Function GetCriteriaFilterAssignment(ByVal ID As Integer) As DataRow
        ' A single condition joined with " And " stays "ID=@ID". The value is bound through
        ' the @ID parameter.
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim CriteriaFilterAssignments As DataTable = Me.GetCriteriaFilterAssignments("*", String.Join(" And ", whereString.ToArray()), whereParams)
        ' Gives Nothing when the ID has no row. Callers must test for Nothing before reading
        ' columns.
        If CriteriaFilterAssignments.Rows.Count > 0 Then
            Return CriteriaFilterAssignments.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    'ID ophalen op basis van guID
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Blank or whitespace-only input returns 0 without querying the database.
        If Len(Trim(guID)) > 0 Then
            ' The id is aliased to myid so it can be read by that name after Fill.
            Dim strSql As String = "Select id as myid From vwCriteriaFilterAssignment Where guID=@guID;"
            Me._connection.Open()
            Try
            Dim command As New SqlCommand(strSql, Me._connection)
            command.CommandTimeout = Me._sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim datatable As New DataTable
            Dim sqlDataAdapter As New SqlDataAdapter()
            sqlDataAdapter.SelectCommand = command
            sqlDataAdapter.Fill(datatable)
            ' The rows are already copied into the DataTable, so closing here does not affect
            ' reading them.
            Me._connection.Close()
            If datatable.Rows.Count > 0 Then
                Return datatable.Rows(0)("myid")
            End If
            Finally
                Me._connection.Close()
            End Try
        End If
        ' Reached for blank input or an unmatched guID. Either way, 0 signals that no record
        ' was found.
        Return 0
    End Function
#End Region

End Class
