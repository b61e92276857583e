Imports System.Data.SqlClient
Imports Core.Libraries
''' <summary>
''' Reads and writes task rows for one connection string and acting user. Listing and single-row
''' lookups go through Objects.GetObjectRecords, while the GUID, duplicate and parent-and-type
''' queries run parameterised SQL against vwTask on the instance's shared connection. InsertTask and
''' UpdateTask follow one shape: start a transaction process in Objects, build the parameters, run
''' ValidateTask and execute only when it returned no messages, then evaluate the transaction and
''' write field history and record access. Each database method opens and closes the single
''' _connection itself, so calls on one instance must not overlap, and DeleteTask funnels into
''' DeleteTasks.
''' </summary>
Public Class Tasks
    Inherits BaseBal

#Region " Constructors "
    ''' <summary>
    ''' Single connection shared by every method of this instance; opening it while it is already
    ''' open throws InvalidOperationException, so methods must not run concurrently or nest on one
    ''' instance.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Int32 = 0

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region " Properties "
    ''' <summary>
    ''' In seconds; methods read it through the auto-property's backing field _sqlCommandTimeout (VB
    ''' names ignore case), and it applies to every command built here.
    ''' </summary>
    Public Property SQLCommandTimeout As Int32 = 1200
    Public Property AdministratorID As Int32 = 1
    ''' <summary>
    ''' Read as _guestuserID; it is written as owner, creator and last modifier whenever the acting
    ''' user ID is 0 or less.
    ''' </summary>
    Public Property GuestuserID As Int32 = 1
#End Region

#Region " Methods "
    ''' <summary>
    ''' Delegates to Objects.GetObjectRecords for the "Task" object; whereString names parameters
    ''' whose values come from whereParams, and the defaults select every column with no filter or
    ''' ordering.
    ''' </summary>
    Public Function GetTasks(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Int32 = 0, Optional ByVal endRowNumber As Int32 = 0) As DataTable
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Return _objects.GetObjectRecords("Task", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when none does; Task.OnLoad relies on
    ''' Nothing to flag a missing task.
    ''' </summary>
    Public Function GetTask(ByVal ID As Int32) As DataRow
        Dim _where As New List(Of String)
        ' Clauses are joined with " And ", so more conditions can be appended; with one entry the
        ' filter is just ID=@ID.
        _where.Add("ID=@ID")
        Dim _whereParams As New Hashtable
        _whereParams.Add("@ID", ID)
        Dim dt As DataTable = GetTasks("*", String.Join(" And ", _where.ToArray), _whereParams)
        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only rows with isActive equal to 1, ordered by name.
    ''' </summary>
    Public Function GetSelectorTasks() As DataTable
        Dim _where As New List(Of String)
        _where.Add("isActive=@isActive")
        Dim _whereParams As New Hashtable
        _whereParams.Add("@isActive", 1)
        Return GetTasks("*", String.Join(" And ", _where.ToArray), _whereParams, "name")
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Int32
        ' A Nothing, empty or whitespace-only guID skips the query and returns 0.
        If Len(Trim(guID)) > 0 Then
            Dim _sql As String = "Select id as myid From vwTask Where guID=@guID;"

            _connection.Open()
            Dim _cmd As New SqlCommand(_sql, _connection)
            _cmd.CommandTimeout = _sqlCommandTimeout
            _cmd.Parameters.Clear()
            _cmd.Parameters.AddWithValue("@guID", guID)
            Dim _dt As New DataTable
            Try
                Dim _da As New SqlDataAdapter
                _da.SelectCommand = _cmd
                _da.Fill(_dt)
            Finally
                _connection.Close()
            End Try

            ' Only the first match is used; with no match control falls through to return 0, so 0
            ' means not found.
            If (_dt.Rows.Count > 0) Then Return _dt.Rows(0).Item("myid")
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Lists other tasks with exactly the given name, leaving out the row whose id is passed; with
    ''' id 0 every row with a nonzero id is compared, which fits a task not yet inserted.
    ''' </summary>
    Public Function GetDuplicateTasks(ByVal id As Int32, ByVal name As String) As DataTable
        Dim _sql As String = "Select * From vwTask Where id<>@id And name=@name;"

        _connection.Open()
        Dim _cmd As New SqlCommand(_sql, _connection)
        _cmd.CommandTimeout = _sqlCommandTimeout
        _cmd.Parameters.Clear()
        _cmd.Parameters.AddWithValue("@id", id)
        _cmd.Parameters.AddWithValue("@name", name)
        Dim _dt As New DataTable
        Try
            Dim _da As New SqlDataAdapter
            _da.SelectCommand = _cmd
            _da.Fill(_dt)
        Finally
            _connection.Close()
        End Try

        Return _dt
    End Function

    ''' <summary>
    ''' All three conditions must match; a NULL parentObjectID or parentID never equals a parameter
    ''' in SQL, so rows without a parent are never returned.
    ''' </summary>
    Public Function GetTasksByParentAndType(ByVal parentObjectID As Int32, ByVal parentID As Int32, ByVal type As String) As DataTable
        Dim _sql As String = "Select * From vwTask Where parentObjectID=@parentObjectID And parentID=@parentID And [type]=@type;"

        _connection.Open()
        Dim _cmd As New SqlCommand(_sql, _connection)
        _cmd.CommandTimeout = _sqlCommandTimeout
        _cmd.Parameters.Clear()
        _cmd.Parameters.AddWithValue("@parentObjectID", parentObjectID)
        _cmd.Parameters.AddWithValue("@parentID", parentID)
        _cmd.Parameters.AddWithValue("@type", type)
        Dim _dt As New DataTable
        Try
            Dim _da As New SqlDataAdapter
            _da.SelectCommand = _cmd
            _da.Fill(_dt)
        Finally
            _connection.Close()
        End Try

        Return _dt
    End Function

    ''' <summary>
    ''' Builds the same parameter set the update uses, on a command that is never executed, and
    ''' hands it to Objects, which turns the parameters into field values for the "Task" object and
    ''' checks them for the given action; an empty message list means the task may be written.
    ''' </summary>
    Public Function ValidateTask(ByVal task As Task, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        Dim _cmd As New SqlCommand
        _cmd.Parameters.AddWithValue("@ID", task.ID)
        _cmd.Parameters.AddWithValue("@name", task.Name)
        _cmd.Parameters.AddWithValue("@description", task.Description)
        ' With no acting user (ID 0 or less) the guest ID replaces both the owner and the last
        ' modifier.
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@ownerID", task.OwnerID)
        Else
            _cmd.Parameters.AddWithValue("@ownerID", _guestuserID)
        End If
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
        End If
        _cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        ' IDs of 0 or less become NULL, so a task with ParentID 0 is validated and stored with no
        ' parent.
        If (task.UserID > 0) Then
            _cmd.Parameters.AddWithValue("@userID", task.UserID)
        Else
            _cmd.Parameters.AddWithValue("@userID", DBNull.Value)
        End If
        If (task.ParentObjectID > 0) Then
            _cmd.Parameters.AddWithValue("@parentObjectID", task.ParentObjectID)
        Else
            _cmd.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
        End If
        If (task.ParentID > 0) Then
            _cmd.Parameters.AddWithValue("@parentID", task.ParentID)
        Else
            _cmd.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@isClosed", IIf(task.IsClosed = True, 1, 0))
        _cmd.Parameters.AddWithValue("@isReminderSet", IIf(task.IsReminderSet = True, 1, 0))
        _cmd.Parameters.AddWithValue("@subject", task.Subject)
        _cmd.Parameters.AddWithValue("@body", task.Body)
        ' 1 January 1900 at midnight is the only date read as empty: StartTime 1900-01-01 00:00:00
        ' is sent as NULL, while 1900-01-01 00:00:01 is sent unchanged.
        If (Not task.StartTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@starttime", task.StartTime)
        Else
            _cmd.Parameters.AddWithValue("@starttime", DBNull.Value)
        End If
        If (Not task.EndTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@endtime", task.EndTime)
        Else
            _cmd.Parameters.AddWithValue("@endtime", DBNull.Value)
        End If
        If (Not task.ReminderDateTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@reminderdatetime", task.ReminderDateTime)
        Else
            _cmd.Parameters.AddWithValue("@reminderdatetime", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@status", task.Status)
        _cmd.Parameters.AddWithValue("@type", task.Type)
        _cmd.Parameters.AddWithValue("@priority", task.Priority)
        _cmd.Parameters.AddWithValue("@isActive", IIf(task.IsActive = True, 1, 0))
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Return _objects.ValidateRecordFieldValues(_objects.GetRecordFieldValuesBySQLParameters("Task", task.ID, _cmd.Parameters), actionevent)
    End Function

    ''' <summary>
    ''' Starts a transaction process for the "Task" object with record ID 0, validates, inserts only
    ''' when validation returned no messages, then evaluates the transaction and records field
    ''' history and record access for the new ID.
    ''' </summary>
    Public Function InsertTask(ByVal transactionID As Int32, ByVal task As Task) As ReturnItem
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Dim _objectID As Int32 = _objects.GetIdByName("Task")
        Dim ds As DataSet = _objects.InitiateTransactionProcess(transactionID, _objectID, 0, Objects.ActionEvents.Insert)

        Dim _sql As String = "Insert Into [Task] (name,[description],ownerID,createdByID,lastModifiedByID,userID,parentObjectID,parentID,isClosed,isReminderSet,subject,body,starttime,endtime,reminderdatetime,[status],[type],[priority]) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@userID,@parentObjectID,@parentID,@isClosed,@isReminderSet,@subject,@body,@starttime,@endtime,@reminderdatetime,@status,@type,@priority);"

        _connection.Open()
        Dim _cmd As New SqlCommand(_sql, _connection)
        _cmd.CommandTimeout = _sqlCommandTimeout
        _cmd.Parameters.Clear()
        _cmd.Parameters.AddWithValue("@name", task.Name)
        _cmd.Parameters.AddWithValue("@description", task.Description)
        ' Unlike UpdateTask, the owner is always the acting user, or the guest when there is none,
        ' never task.OwnerID.
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        Else
            _cmd.Parameters.AddWithValue("@ownerID", _guestuserID)
        End If
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        Else
            _cmd.Parameters.AddWithValue("@createdByID", _guestuserID)
        End If
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
        End If
        If (task.UserID > 0) Then
            _cmd.Parameters.AddWithValue("@userID", task.UserID)
        Else
            _cmd.Parameters.AddWithValue("@userID", DBNull.Value)
        End If
        If (task.ParentObjectID > 0) Then
            _cmd.Parameters.AddWithValue("@parentObjectID", task.ParentObjectID)
        Else
            _cmd.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
        End If
        If (task.ParentID > 0) Then
            _cmd.Parameters.AddWithValue("@parentID", task.ParentID)
        Else
            _cmd.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@isClosed", IIf(task.IsClosed = True, 1, 0))
        _cmd.Parameters.AddWithValue("@isReminderSet", IIf(task.IsReminderSet = True, 1, 0))
        _cmd.Parameters.AddWithValue("@subject", task.Subject)
        _cmd.Parameters.AddWithValue("@body", task.Body)
        If (Not task.StartTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@starttime", task.StartTime)
        Else
            _cmd.Parameters.AddWithValue("@starttime", DBNull.Value)
        End If
        If (Not task.EndTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@endtime", task.EndTime)
        Else
            _cmd.Parameters.AddWithValue("@endtime", DBNull.Value)
        End If
        If (Not task.ReminderDateTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@reminderdatetime", task.ReminderDateTime)
        Else
            _cmd.Parameters.AddWithValue("@reminderdatetime", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@status", task.Status)
        _cmd.Parameters.AddWithValue("@type", task.Type)
        _cmd.Parameters.AddWithValue("@priority", task.Priority)
        ' Appending SCOPE_IDENTITY makes ExecuteScalar return the identity generated by this
        ' insert in the same scope, which becomes the new task's ID.
        _cmd.CommandText &= "Select SCOPE_IDENTITY();"
        Dim _id As Int32 = 0
        ' Validation runs while the connection is open, but ValidateTask works through its own
        ' Objects instance and does not touch this connection.
        Dim _validate As ReturnItem = Nothing
        Try
            _validate = ValidateTask(task, Objects.ActionEvents.Insert)
            If _validate.GetMessages.Count = 0 Then
                ' SCOPE_IDENTITY yields a decimal value, so storing it in an Int32 relies on VB's
                ' implicit numeric conversion.
                _id = _cmd.ExecuteScalar()
            End If
        Finally
            _connection.Close()
        End Try

        ' The evaluation, history and access calls run whether or not the insert happened and
        ' receive ID 0 when it did not; only the evaluation's messages are merged into the result.
        Dim _rtn As ReturnItem = _objects.EvaluateTransactionProcess(transactionID, _objectID, _id, ds)
        _validate.AddMessages(_rtn.GetMessages)

        Dim _recordFieldValues As List(Of Objects.RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, _id)
        ' Passes Nothing as the prior record data, where UpdateTask passes the data read before
        ' its change.
        Dim _rtn3 As ReturnItem = _objects.InsertObjectRecordFieldHistories(_recordFieldValues, Nothing)
        _objects.InsertSystemJobRecordAccess(_objectID, _id, True)

        ' Success is judged by a positive ID alone, while the messages carry both validation and
        ' transaction output.
        Return New ReturnItem((_id > 0), _validate.GetMessages, _id)
    End Function

    ''' <summary>
    ''' Follows the same flow as InsertTask, but first captures the record's existing data so field
    ''' history can compare it with the values after the update.
    ''' </summary>
    Public Function UpdateTask(ByVal transactionID As Int32, ByVal task As Task) As ReturnItem
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Dim _objectID As Int32 = _objects.GetIdByName("Task")
        ' Read before the Update executes, then passed to InsertObjectRecordFieldHistories
        ' together with the values read after it.
        Dim _recordObjectData As List(Of Objects.RecordObjectData) = _objects.GetRecordObjectData(_objectID, task.ID)
        Dim ds As DataSet = _objects.InitiateTransactionProcess(transactionID, _objectID, task.ID, Objects.ActionEvents.Update)

        Dim _sql As String = "Update [Task] Set name=@name,[description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,userID=@userID,parentObjectID=@parentObjectID,parentID=@parentID,isClosed=@isClosed,isReminderSet=@isReminderSet,subject=@subject,body=@body,starttime=@starttime,endtime=@endtime,reminderdatetime=@reminderdatetime,[status]=@status,[type]=@type,[priority]=@priority,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim _cmd As New SqlCommand(_sql, _connection)
        _cmd.CommandTimeout = _sqlCommandTimeout
        _cmd.Parameters.Clear()
        _cmd.Parameters.AddWithValue("@ID", task.ID)
        _cmd.Parameters.AddWithValue("@name", task.Name)
        _cmd.Parameters.AddWithValue("@description", task.Description)
        ' The requested owner is written only when an acting user exists; otherwise the guest ID
        ' is written.
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@ownerID", task.OwnerID)
        Else
            _cmd.Parameters.AddWithValue("@ownerID", _guestuserID)
        End If
        If (_currentuserID > 0) Then
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            _cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
        End If
        ' lastModifiedDate comes from DateTime.UtcNow, so stored modification times are UTC.
        _cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        If (task.UserID > 0) Then
            _cmd.Parameters.AddWithValue("@userID", task.UserID)
        Else
            _cmd.Parameters.AddWithValue("@userID", DBNull.Value)
        End If
        If (task.ParentObjectID > 0) Then
            _cmd.Parameters.AddWithValue("@parentObjectID", task.ParentObjectID)
        Else
            _cmd.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
        End If
        If (task.ParentID > 0) Then
            _cmd.Parameters.AddWithValue("@parentID", task.ParentID)
        Else
            _cmd.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@isClosed", IIf(task.IsClosed = True, 1, 0))
        _cmd.Parameters.AddWithValue("@isReminderSet", IIf(task.IsReminderSet = True, 1, 0))
        _cmd.Parameters.AddWithValue("@subject", task.Subject)
        _cmd.Parameters.AddWithValue("@body", task.Body)
        If (Not task.StartTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@starttime", task.StartTime)
        Else
            _cmd.Parameters.AddWithValue("@starttime", DBNull.Value)
        End If
        If (Not task.EndTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@endtime", task.EndTime)
        Else
            _cmd.Parameters.AddWithValue("@endtime", DBNull.Value)
        End If
        If (Not task.ReminderDateTime.Equals(New DateTime(1900, 1, 1))) Then
            _cmd.Parameters.AddWithValue("@reminderdatetime", task.ReminderDateTime)
        Else
            _cmd.Parameters.AddWithValue("@reminderdatetime", DBNull.Value)
        End If
        _cmd.Parameters.AddWithValue("@status", task.Status)
        _cmd.Parameters.AddWithValue("@type", task.Type)
        _cmd.Parameters.AddWithValue("@priority", task.Priority)
        _cmd.Parameters.AddWithValue("@isActive", IIf(task.IsActive = True, 1, 0))
        Dim _id As Int32 = 0
        Dim _validate As ReturnItem = Nothing
        Try
            _validate = ValidateTask(task, Objects.ActionEvents.Update)
            ' _id becomes task.ID only when validation passes; it drives the success flag and the
            ' history and access calls below.
            If _validate.GetMessages.Count = 0 Then
                _id = task.ID
                _cmd.ExecuteNonQuery()
            End If
        Finally
            _connection.Close()
        End Try

        ' Uses task.ID even when validation blocked the update, while the history and access calls
        ' below use _id, which is then 0.
        Dim _rtn As ReturnItem = _objects.EvaluateTransactionProcess(transactionID, _objectID, task.ID, ds)

        Dim _recordFieldValues As List(Of Objects.RecordFieldValue) = _objects.GetRecordFieldValue(_objectID, _id)
        Dim _rtn3 As ReturnItem = _objects.InsertObjectRecordFieldHistories(_recordFieldValues, _recordObjectData)
        _objects.InsertSystemJobRecordAccess(_objectID, _id, False)

        Return New ReturnItem((_id > 0), _validate.GetMessages, _id)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so both paths share DeleteTasks; deletion starts no
    ''' transaction process and writes no field history.
    ''' </summary>
    Public Function DeleteTask(ByVal transactionID As Int32, ByVal ID As Int32) As ReturnItem
        Dim ids As New List(Of Int32)
        ids.Add(ID)
        Return DeleteTasks(transactionID, ids)
    End Function

    ''' <summary>
    ''' Deletes every listed ID in one statement: IDs 3 and 7 give "Delete From [Task] Where ID In
    ''' (3,7);". An empty list runs no SQL and reports success with an empty message.
    ''' </summary>
    Public Function DeleteTasks(ByVal transactionID As Int32, ByVal IDs As List(Of Int32)) As ReturnItem
        Dim _success As Boolean = True
        Dim _message As String = ""

        If (IDs.Count > 0) Then
            Dim _idList As New List(Of String)
            For Each _id As Int32 In IDs
                ' Adding an Int32 to a List(Of String) converts it to its decimal text implicitly.
                _idList.Add(_id)
            Next
            Dim _sql As String = "Delete From [Task] Where ID In (" & String.Join(",", _idList.ToArray) & ");"
            Try
                _connection.Open()
                Dim _cmd As New SqlCommand(_sql, _connection)
                _cmd.CommandTimeout = _sqlCommandTimeout
                _cmd.ExecuteNonQuery()
                _connection.Close()
                _success = True
            Catch ex As Exception
                ' Any failure returns False with the full exception text as the message, and the
                ' connection is closed if still open so later calls can open it again.
                _message = ex.ToString
                If (_connection.State = ConnectionState.Open) Then _connection.Close()
                _success = False
            End Try
        End If

        Return New ReturnItem(_success, _message)
    End Function

#End Region

End Class
