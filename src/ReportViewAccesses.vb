Public Class ReportViewAccesses
    Inherits Libraries.BaseBal

    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Command timeout in seconds for GetIdByGuID; the default of 1200 is twenty minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1

    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Reads ReportViewAccess rows through Objects.GetObjectRecords, passing the select list,
    ''' filter text, parameter table, ordering and row range unchanged; the two trailing empty
    ''' strings are fixed here.
    ''' </summary>
    Public Function GetReportViewAccesses(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim records As New Objects(_connectionString, _currentuserID)
        Return records.GetObjectRecords("ReportViewAccess", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetReportViewAccess(ByVal ID As Integer) As DataRow
        Dim mywhereString As New List(Of String)
        ' Filters are gathered as clauses joined with ' And '. With this single clause the filter
        ' is just ID=@ID, and the value goes in as a parameter.
        mywhereString.Add("ID=@ID")

        Dim mywhereParams As New Hashtable
        mywhereParams.Add("@ID", ID)

        Dim myTable As DataTable = GetReportViewAccesses("*", String.Join(" And ", mywhereString.ToArray), mywhereParams)
        ' Returns the first row, or Nothing when no record has this ID, so callers must check for
        ' Nothing.
        If myTable.Rows.Count > 0 Then
            Return myTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Looks up the numeric ID in vwReportViewAccess by guID. Blank or whitespace input returns 0
    ''' without touching the database, and so does a guID with no match, so 0 means not found.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim SQL As String
            SQL = "Select id as myid From vwReportViewAccess Where guID=@guID;"

            ' Uses the connection built in the constructor; it is closed again once the table is
            ' filled.
            _connection.Open()
            Dim myCommand As New SqlClient.SqlCommand(SQL, _connection)
            myCommand.CommandTimeout = _sqlCommandTimeout
            myCommand.Parameters.Clear()

            myCommand.Parameters.AddWithValue("@guID", guID)

            Dim myTable As New DataTable
            Dim myAdapter As New SqlClient.SqlDataAdapter
            myAdapter.SelectCommand = myCommand
            Try
                myAdapter.Fill(myTable)
            Finally
                _connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then
                ' Only the first matching row is read.
                Return CInt(myTable.Rows(0).Item("myid"))
            End If
        End If

        Return 0

    End Function

End Class
