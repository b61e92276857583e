Imports Core.Generals

''' <summary>
''' Reads list-view access records through the generic Objects record query. It also resolves a guID
''' to its numeric ID with a direct parameterized query on vwListViewAccess.
''' </summary>
Public Class ListViewAccesses
    Inherits Libraries.BaseBal

    Dim _connection As New SqlClient.SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Measured in seconds, as SqlCommand.CommandTimeout takes it. Here it is applied only to the
    ''' guID lookup.
    ''' </summary>
    Dim _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Dim _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property
    Dim _guestuserID As Integer = 1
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
    ''' Passes every filter, ordering and row-range argument unchanged to Objects.GetObjectRecords
    ''' under the object name "ListViewAccess". Values referenced by @-names in whereString must be
    ''' supplied in whereParams.
    ''' </summary>
    Public Function GetListViewAccesses(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objObjects As New Objects(_connectionString, _currentuserID)
        Return objObjects.GetObjectRecords("ListViewAccess", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    Public Function GetListViewAccess(ByVal ID As Integer) As DataRow
        Dim wherestrings As New List(Of String)
        ' With a single condition, String.Join yields just "ID=@ID". Any further conditions added
        ' to the list would be combined with " And ".
        wherestrings.Add("ID=@ID")
        Dim whereparams As New Hashtable
        whereparams.Add("@ID", ID)
        Dim dt As DataTable = GetListViewAccesses("*", String.Join(" And ", wherestrings.ToArray), whereparams, "", 0, 0)
        ' Returns the first matching row, or Nothing when no record has that ID.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' 由guID取得ID
    ''' </summary>
    ''' <param name="guID"></param>
    ''' <returns></returns>
    Public Function GetIdByGuID(guID As String) As Integer
        ' Blank or whitespace-only input returns 0 without touching the database.
        If Len(Trim(guID)) > 0 Then
            Dim strSql As String = "Select id as myid " &
                "From vwListViewAccess " &
                "Where guID=@guID;"
            ' Each instance has one shared connection, opened here and closed after the fill, so
            ' calls on the same instance must not overlap.
            _connection.Open()
            Dim cmd As New SqlClient.SqlCommand(strSql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cmd
            ' Because the connection is already open, SqlDataAdapter.Fill leaves it open, which is
            ' why it is closed explicitly in the Finally block below.
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            ' Only the first row's myid is used. When there is no match, control falls through to
            ' return 0, the same result as blank input.
            If dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0).Item("myid"))
            End If
        End If
        Return 0
    End Function

End Class
