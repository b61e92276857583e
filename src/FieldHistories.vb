Imports System.Data
Imports System.Data.SqlClient
Imports System.Collections.Generic


''' <summary>
''' Reads FieldHistory records: the list and single-row reads go through Objects.GetObjectRecords,
''' while the GUID lookup queries vwFieldHistory directly on this instance's own connection.
''' </summary>
Public Class FieldHistories
    Inherits Libraries.BaseBal

#Region "Properties"

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Timeout in seconds for the command built in GetIdByGuID; the other methods do not pass it
    ''' on.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property


#End Region


#Region "Methods"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Passes every argument unchanged to GetObjectRecords under the name "FieldHistory"; with the
    ''' defaults it asks for all columns with no filter and no ordering.
    ''' </summary>
    Public Function GetFieldHistories(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As Bals.Objects = New Bals.Objects(Me._connectionString, Me._currentuserID)
        Return objectsBal.GetObjectRecords("FieldHistory", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    Public Function GetFieldHistory(ByVal ID As Integer) As DataRow
        ' With a single condition the join yields just "ID=@ID", and the ID is sent as a parameter
        ' rather than placed in the text.
        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim dt As DataTable = Me.GetFieldHistories("*", String.Join(" And ", wheres.ToArray), whereParams)
        ' Returns the first matching row, or Nothing when none matches.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' A null, empty or blank GUID returns 0 without opening the connection.
        If Len(Trim(guID)) > 0 Then
            Dim sqlQuery As String = "Select id as myid From vwFieldHistory Where guID=@guID;"
            ' Opens the instance's connection for this query and closes it again once Fill has
            ' finished.
            Me._connection.Open()
            Dim sqlComm As New SqlCommand(sqlQuery, Me._connection)
            sqlComm.CommandTimeout = Me._sqlCommandTimeout
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.AddWithValue("@guID", guID)

            Dim tbl As New DataTable()
            Dim da As New SqlDataAdapter()
            da.SelectCommand = sqlComm
            Try
                da.Fill(tbl)
            Finally
                Me._connection.Close()
            End Try

            If tbl.Rows.Count > 0 Then
                ' Returns the ID of the first matching row; 0 is returned when no row matches.
                Return tbl.Rows(0)("myid")
            End If
        End If

        Return 0
    End Function

#End Region

End Class
