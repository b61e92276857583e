Imports System.Data.SqlClient
Imports Core.Libraries
''' <summary>
''' Reads for ListViewFieldAssignment go through Objects.GetObjectRecords. The guID lookup, insert,
''' update and delete run their own SQL through the one connection in _connection, and each of those
''' methods opens that connection itself.
''' </summary>
Public Class ListViewFieldAssignments
    Inherits BaseBal

#Region "classvariables"
    ''' <summary>
    ''' One connection per instance, shared by every method that writes SQL here. Each method opens
    ''' it and closes it again, so calls on the same instance must not overlap, because opening a
    ''' connection that is already open throws.
    ''' </summary>
    Dim _connection As New SqlConnection
    ''' <summary>
    ''' Kept so every read can build a new Objects instance with the same connection string.
    ''' </summary>
    Dim _connectionString As String = ""
    ''' <summary>
    ''' Written into createdByID and lastModifiedByID on every insert and update, and handed to
    ''' Objects on reads.
    ''' </summary>
    Dim _currentuserID As Integer = 0
    ''' <summary>SQL command Timeout</summary>
    ''' <value>integer value</value>
    ''' <returns>integer value</returns>
    Public Property SQLCommandTimeout As Integer = 1200
    Public Property AdministratorID As Integer = 1
    Public Property GuestuserID As Integer = 1

#End Region

    ''' <summary>
    ''' The connection is only created here, not opened. Each method opens it when it needs it.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#Region "get functions"
    ''' <summary>Select listviewFieldAssignments</summary>
    Public Function GetListViewFieldAssignments(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' A new Objects instance is built per call, so reads never use _connection and do not
        ' depend on its state.
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Return _objects.GetObjectRecords("ListViewFieldAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>Select specific listviewFieldAssignment</summary>
    Public Function GetListViewFieldAssignment(ByVal ID As Integer) As DataRow
        ' Conditions are collected in a list and joined with " And ". For ID 42 the where text is
        ' "ID=@ID" and the Hashtable holds @ID=42.
        Dim _wherestring As New List(Of String)
        _wherestring.Add("ID=@ID")
        Dim _params As New Hashtable
        _params.Add("@ID", ID)
        Dim _dt As DataTable = Me.GetListViewFieldAssignments("*", String.Join(" And ", _wherestring.ToArray), _params)
        ' Returns the first matching row, or Nothing when the ID does not exist, so callers must
        ' test for Nothing.
        If _dt.Rows.Count > 0 Then
            Return _dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>Select specific listviewFieldAssignment by guID</summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' A blank or whitespace-only guID returns 0 without touching the database. 0 is also
        ' returned when no row matches, so 0 means not found.
        If Len(Trim(guID)) > 0 Then
            ' Queries the view vwListViewFieldAssignment rather than the table. id is aliased as
            ' myid, which is the column read back below.
            Dim _q As String = "Select id as myid From vwListViewFieldAssignment Where guID=@guID;"
            _connection.Open()
            Dim _command As New SqlCommand(_q, _connection)
            ' _sqlCommandTimeout is the backing field that Visual Basic creates for the
            ' auto-property SQLCommandTimeout, so setting that property changes this timeout. The
            ' default is 1200 seconds.
            _command.CommandTimeout = _sqlCommandTimeout
            _command.Parameters.Clear()
            _command.Parameters.AddWithValue("@guID", guID)
            Dim _dt As New DataTable
            Dim _da As New SqlDataAdapter
            _da.SelectCommand = _command
            Try
                _da.Fill(_dt)
            Finally
                _connection.Close()
            End Try
            If _dt.Rows.Count > 0 Then
                Return CInt(_dt.Rows(0).Item("myid"))
            End If
        End If
        Return 0
    End Function

#End Region

#Region "insert functions"
    ''' <summary>Insert listviewFieldAssignment</summary>
    Public Function InsertListViewFieldAssignment(ByVal listviewID As Integer, ByVal fieldID As Integer, ByVal order As Integer) As ReturnItem
        ' [order] is bracketed because ORDER is a reserved word in T-SQL.
        Dim _q As String = "Insert Into [ListViewFieldAssignment] (createdByID,lastModifiedByID,listviewID,fieldID,[order]) Values (@createdByID,@lastModifiedByID,@listviewID,@fieldID,@order);"
        _connection.Open()
        Dim newID As Integer
        Dim command As New SqlCommand(_q, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' Zero or negative values are stored as NULL. For example, order 0 is saved as NULL, not
        ' 0. The same rule applies to fieldID and order below.
        If listviewID > 0 Then
            command.Parameters.AddWithValue("@listviewID", listviewID)
        Else
            command.Parameters.AddWithValue("@listviewID", DBNull.Value)
        End If
        If fieldID > 0 Then
            command.Parameters.AddWithValue("@fieldID", fieldID)
        Else
            command.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If
        If order > 0 Then
            command.Parameters.AddWithValue("@order", order)
        Else
            command.Parameters.AddWithValue("@order", DBNull.Value)
        End If
        ' SCOPE_IDENTITY() is appended to the same batch, so the identity created by this insert
        ' comes back in one round trip. ExecuteScalar reads that single value.
        command.CommandText &= "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY returns a numeric value, so CInt converts it to the new row's Integer ID.
        Try
            newID = CInt(command.ExecuteScalar)
        Finally
            _connection.Close()
        End Try
        ' Success means a positive new ID was returned. That ID is also handed back in the
        ' ReturnItem.
        Return New ReturnItem(newID > 0, "", newID)
    End Function
#End Region

#Region "update functions"
    ''' <summary>Update listviewFieldAssignment</summary>
    Public Function UpdateListViewFieldAssignment(ByVal ID As Integer, ByVal listviewID As Integer, ByVal fieldID As Integer, ByVal order As Integer) As ReturnItem
        ' Only the lastModified columns and the three data columns change. createdByID stays as it
        ' was, and the date comes from the application's UTC clock.
        Dim _q As String = "Update [ListViewFieldAssignment] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,listviewID=@listviewID,fieldID=@fieldID,[order]=@order Where ID=@ID;"
        _connection.Open()
        Dim command As New SqlCommand(_q, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", ID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        If listviewID > 0 Then
            command.Parameters.AddWithValue("@listviewID", listviewID)
        Else
            command.Parameters.AddWithValue("@listviewID", DBNull.Value)
        End If
        If fieldID > 0 Then
            command.Parameters.AddWithValue("@fieldID", fieldID)
        Else
            command.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If
        If order > 0 Then
            command.Parameters.AddWithValue("@order", order)
        Else
            command.Parameters.AddWithValue("@order", DBNull.Value)
        End If
        Try
            command.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        ' The result depends on ID alone. A positive ID reports success and echoes the ID,
        ' whatever number of rows the update touched.
        Return New ReturnItem(ID > 0, "", ID)
    End Function

    ''' <summary>Update listviewFieldAssignments</summary>
    Public Function UpdateListViewFieldAssignments(ByVal listviewfieldassignments As List(Of ListViewFieldAssignment)) As ReturnItem
        ' Every item's UPDATE is added to one text and run as a single batch in one round trip.
        Dim _q As String = ""
        Dim _success As Boolean = True
        Dim _message As String = ""
        Dim _command As New SqlCommand()
        _command.Connection = _connection
        _command.CommandTimeout = _sqlCommandTimeout
        _command.Parameters.Clear()
        Dim _counter As Integer = 0
        For Each _listviewfieldassignment As ListViewFieldAssignment In listviewfieldassignments
            ' The counter makes parameter names unique per item. The first item uses @ID1 and
            ' @order1, the second @ID2 and @order2. Without the suffix, the repeated names would
            ' make the batch fail.
            _counter = _counter + 1
            _q &= "Update [ListViewFieldAssignment] Set name=@name" & _counter & ",[description]=@description" & _counter & ",lastModifiedByID=@lastModifiedByID" & _counter & ",lastModifiedDate=@lastModifiedDate" & _counter & ",listviewID=@listviewID" & _counter & ",fieldID=@fieldID" & _counter & ",[order]=@order" & _counter & " Where ID=@ID" & _counter & ";"
            _command.Parameters.AddWithValue("@ID" & _counter, _listviewfieldassignment.ID)
            _command.Parameters.AddWithValue("@name" & _counter, _listviewfieldassignment.Name)
            _command.Parameters.AddWithValue("@description" & _counter, _listviewfieldassignment.Description)
            _command.Parameters.AddWithValue("@lastModifiedByID" & _counter, _currentuserID)
            ' Each item gets its own UtcNow value taken while the loop runs, so timestamps in one
            ' batch can differ slightly.
            _command.Parameters.AddWithValue("@lastModifiedDate" & _counter, DateTime.UtcNow)
            If _listviewfieldassignment.ListViewID > 0 Then
                _command.Parameters.AddWithValue("@listviewID" & _counter, _listviewfieldassignment.ListViewID)
            Else
                _command.Parameters.AddWithValue("@listviewID" & _counter, DBNull.Value)
            End If
            If _listviewfieldassignment.FieldID > 0 Then
                _command.Parameters.AddWithValue("@fieldID" & _counter, _listviewfieldassignment.FieldID)
            Else
                _command.Parameters.AddWithValue("@fieldID" & _counter, DBNull.Value)
            End If
            If _listviewfieldassignment.Order > 0 Then
                _command.Parameters.AddWithValue("@order" & _counter, _listviewfieldassignment.Order)
            Else
                _command.Parameters.AddWithValue("@order" & _counter, DBNull.Value)
            End If
        Next
        ' An empty list leaves _q empty. The database is then skipped and the method reports
        ' success with an empty message.
        If Len(Trim(_q)) > 0 Then
            Try
                _connection.Open()
                _command.CommandText = _q
                _command.ExecuteNonQuery()
                _connection.Close()
                _success = True
            Catch ex As Exception
                _message = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                _success = False
            End Try
        End If
        Return New ReturnItem(_success, _message)
    End Function
#End Region

#Region "delete functions"
    ''' <summary>
    ''' delete an existing listviewFieldAssignment
    ''' </summary>
    ''' <param name="ID">the listviewFieldAssignment ID</param>
    ''' <returns>success/failure</returns>
    Public Function DeleteListViewFieldAssignment(ByVal ID As Integer) As ReturnItem
        ' The single ID is wrapped in a list so single and multiple deletes share one path.
        Dim _ids As New List(Of Integer)
        _ids.Add(ID)
        Return Me.DeleteListViewFieldAssignments(_ids)
    End Function

    ''' <summary>
    ''' delete multiple listviewFieldAssignments
    ''' </summary>
    ''' <param name="IDs">The listviewFieldAssignment IDs</param>
    Public Function DeleteListViewFieldAssignments(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim _success As Boolean = True
        Dim _message As String = ""
        ' An empty list skips the database and reports success.
        If IDs.Count > 0 Then
            Dim _ids As New List(Of String)
            For Each _id As Integer In IDs
                ' The IDs are Integers, so each string holds only digits and an optional minus
                ' sign. For example, {3,7,9} produces "ID In (3,7,9)".
                _ids.Add(CStr(_id))
            Next
            Dim _q As String = "Delete From [ListViewFieldAssignment] Where ID In (" & String.Join(",", _ids.ToArray) & ");"
            Try
                _connection.Open()
                Dim _command As New SqlCommand(_q, _connection)
                _command.CommandTimeout = _sqlCommandTimeout
                _command.ExecuteNonQuery()
                _connection.Close()
                _success = True
            Catch ex As Exception
                _message = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                _success = False
            End Try
        End If
        Return New ReturnItem(_success, _message)
    End Function
#End Region

End Class
