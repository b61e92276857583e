''' <summary>
''' Bal for DetailViewButtonAssignment
''' </summary>
Public Class DetailViewButtonAssignments
    Inherits Libraries.BaseBal
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied only by GetIdByGuID. SqlCommand.CommandTimeout counts in seconds, so the default is
    ''' 20 minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property
    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property
#Region "Methods"
    ''' <summary>
    ''' Only stores the connection details. No connection is opened until GetIdByGuID runs.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Delegates to the generic Objects manager under the object name "DetailViewButtonAssignment"
    ''' and passes every filter, sort and row-range argument through unchanged. The defaults select
    ''' all columns with no filter, order or row range.
    ''' </summary>
    Public Function GetDetailViewButtonAssignments( _
                    Optional ByVal selectString As String = "*", _
                    Optional ByVal whereString As String = "", _
                    Optional ByVal whereParams As Hashtable = Nothing, _
                    Optional ByVal orderbystring As String = "", _
                    Optional ByVal startRowNumber As Integer = 0, _
                    Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' Rechte werden berücksichtigt
        Dim tmpMgr As New Objects(_connectionString, _currentuserID)
        Return tmpMgr.GetObjectRecords("DetailViewButtonAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    Public Function GetDetailViewButtonAssignment( _
                    ByVal ID As Integer) As DataRow
        Dim whereParamStrings As New List(Of String)

        whereParamStrings.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim tmpDataTable As DataTable = GetDetailViewButtonAssignments("*", String.Join(" And ", whereParamStrings.ToArray()), whereParams)
        If tmpDataTable.Rows.Count > 0 Then
            Return tmpDataTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns 0 for an empty or whitespace-only GUID without querying, and also when no row
    ''' matches. Otherwise it returns the id of the first matching row in
    ''' vwDetailViewButtonAssignment.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim statement As String = "Select id as myid From vwDetailViewButtonAssignment Where guID=@guID;"
            ' Uses the connection field shared by the whole instance and closes it after the fill,
            ' so each call opens it again.
            _connection.Open()
            Try
            Dim command As New SqlClient.SqlCommand(statement, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim table As New DataTable
            Dim adapter As New SqlClient.SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(table)
            If table.Rows.Count > 0 Then
                ' The column is read under its alias myid and converted implicitly from Object to
                ' Integer.
                Return table.Rows(0).Item("myid")
            End If
            Finally
                _connection.Close()
            End Try
        End If
        Return 0
    End Function
#End Region
End Class
