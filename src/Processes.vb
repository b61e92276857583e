Imports System.Data.SqlClient
Imports Core.Enums

''' <summary>
''' Data-access class for process records and their assignment tables. Each instance holds one
''' SqlConnection and the calling user's ID, which is stamped into the owner, creator and
''' modifier columns. Each method opens the connection, runs one command or batch, and closes it
''' again, so calls on one instance must not overlap. An Open on a connection that is already
''' open raises an error.
''' </summary>
Public Class Processes
    Inherits Libraries.BaseBal

#Region "Properties"

    ''' <summary>
    ''' Replaced by the constructor with a connection built from the supplied string. Every
    ''' query method shares this single connection object.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so that each call can build a fresh Objects helper on the same database as this
    ''' instance.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Int32 = 0
    ''' <summary>
    ''' Applied as CommandTimeout, which ADO.NET measures in seconds, so the default 1200 allows
    ''' twenty minutes per command.
    ''' </summary>
    Private _sqlCommandTimeout As Int32 = 1200

    Private _administratorID As Integer = 1
    Public Property SQLCommandTimeout() As Int32
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Int32)
            _sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get

        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property
    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Constructor"

    ''' <summary>
    ''' The connection is only constructed here. Each method opens and closes it on demand.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Classes"

    ''' <summary>
    ''' One ordered link between a process and an e-mail notification. InsertEmailNotifications
    ''' reads only EmailNotificationID and Order and does not write ID.
    ''' </summary>
    Public Class EmailNotificationAssignment
        Public Property ID As Int32 = 0
        Public Property EmailNotificationID As Int32 = 0
        Public Property [Order] As Int32 = 0

        Public Sub New()

        End Sub
        Public Sub New(ID As Int32, emailNotificationID As Int32, [order] As Int32)
            Me.ID = ID
            Me.EmailNotificationID = emailNotificationID
            Me.Order = [order]
        End Sub

    End Class

    ''' <summary>
    ''' One ordered link between a process and a field update. InsertFieldUpdates reads only
    ''' FieldUpdateID and Order.
    ''' </summary>
    Public Class FieldUpdateAssignment
        Public Property ID As Int32 = 0
        Public Property FieldUpdateID As Int32 = 0
        Public Property [Order] As Int32 = 0

        Public Sub New()

        End Sub
        Public Sub New(ID As Int32, fieldUpdateID As Int32, [order] As Int32)
            Me.ID = ID
            Me.FieldUpdateID = fieldUpdateID
            Me.Order = [order]
        End Sub

    End Class

    ''' <summary>
    ''' One ordered link between a process and an API job setup. InsertAPIJobSetups reads only
    ''' APIJobSetupID and Order.
    ''' </summary>
    Public Class APIJobSetupAssignment
        Public Property ID As Int32 = 0
        Public Property APIJobSetupID As Int32 = 0
        Public Property [Order] As Int32 = 0

        Public Sub New()

        End Sub
        Public Sub New(ID As Int32, apijobsetupID As Int32, [order] As Int32)
            Me.ID = ID
            Me.APIJobSetupID = apijobsetupID
            Me.Order = [order]
        End Sub

    End Class

#End Region

#Region "Methods"

    ''' <summary>
    ''' Every Process query goes through Objects.GetObjectRecords with the table name "Process".
    ''' The selection, filter, parameters, ordering and row bounds are passed through unchanged,
    ''' so whereString must use the names that are keys in whereParams.
    ''' </summary>
    Public Function GetProcesses(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Int32 = 0, Optional endRowNumber As Int32 = 0) As DataTable
        Dim boObjects As New Bals.Objects(_connectionString, _currentuserID)
        Return boObjects.GetObjectRecords("Process", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when no process has this ID. Callers must
    ''' check for Nothing before reading columns.
    ''' </summary>
    Public Function GetProcess(ID As Int32) As DataRow
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        ' With the single condition the joined filter is just "ID=@ID". The list form lets
        ' more conditions be added, and they are joined with And.
        Dim dt = GetProcesses("*", String.Join(" And ", whereString.ToArray), whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a selector list of active processes only, sorted by name. The flag is compared
    ''' with the integer 1, the same value the insert and update methods store for an active
    ''' process.
    ''' </summary>
    Public Function GetSelectorProcesses() As DataTable
        Dim whereString As New List(Of String)
        whereString.Add("isActive=@isActive")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)

        Dim dt = GetProcesses("*", String.Join(" And ", whereString.ToArray), whereParams, "name")
        Return dt
    End Function

    ''' <summary>
    ''' Resolves a process's numeric ID from its guID through vwProcess. Returns 0 both when
    ''' nothing matches and when the argument is blank.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer
        ' Trim turns Nothing into an empty string, so a Nothing argument also skips the query
        ' and falls through to the 0 result.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String
            sql = "Select id as myid From vwProcess Where guID=@guID;"

            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)

            Dim dt As New DataTable
            Dim dad As New Data.SqlClient.SqlDataAdapter
            dad.SelectCommand = cmd
            dad.Fill(dt)

            If dt.Rows.Count > 0 Then
                ' Only the first row is read. If several rows share the guID, the one the view
                ' returns first wins.
                Return CInt(dt.Rows(0)("myid"))
            End If
            Finally
                _connection.Close()
            End Try
        End If

        ' Nothing converted to the Integer return type is 0, which callers see as "not found".
        Return Nothing
    End Function

    Public Function GetDuplicateProcesses(id As Int32, objectID As String, name As String) As DataTable
        Dim sql As String
        sql = "Select * From vwProcess Where id<>@id And objectID=@objectID And name=@name;"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@objectID", objectID)
        cmd.Parameters.AddWithValue("@name", name)

        Dim dt As New DataTable
        Dim dad As New Data.SqlClient.SqlDataAdapter
        dad.SelectCommand = cmd
        dad.Fill(dt)

        Return dt
        Finally
            _connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns the full active e-mail notification rows assigned to a process. The assignment's
    ''' order is not selected and no sort is applied, so the row order is not the assigned
    ''' order.
    ''' </summary>
    Public Function GetEmailNotifications(processID As Int32) As DataTable
        ' The single parameter inside In (...) makes this an equality test against the Active
        ' status. Inactive notifications are dropped even if they are still assigned.
        Dim sql = "Select xyz.* From vwEmailNotification xyz Where xyz.ID In (Select emailNotificationID From vwProcessEmailNotificationAssignment Where processID=@processID) And xyz.isActive In (@isActive);"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@processID", processID)
        cmd.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)

        Dim dt As New DataTable
        Dim dad As New Data.SqlClient.SqlDataAdapter
        dad.SelectCommand = cmd
        dad.Fill(dt)

        Return dt
        Finally
            _connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as GetEmailNotifications, applied to field updates through
    ''' vwProcessFieldUpdateAssignment. Only active field updates are returned, and they are not
    ''' sorted by the assignment order.
    ''' </summary>
    Public Function GetFieldUpdates(processID As Int32) As DataTable
        Dim sql = "Select xyz.* From vwFieldUpdate xyz Where xyz.ID In (Select fieldUpdateID From vwProcessFieldUpdateAssignment Where processID=@processID) And xyz.isActive In (@isActive);"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@processID", processID)
        cmd.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)

        Dim dt As New DataTable
        Dim dad As New Data.SqlClient.SqlDataAdapter
        dad.SelectCommand = cmd
        dad.Fill(dt)

        Return dt
        Finally
            _connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern applied to API job setups through vwProcessAPIJobSetupAssignment. Only
    ''' active setups are returned, without ordering.
    ''' </summary>
    Public Function GetAPIJobSetups(processID As Int32) As DataTable
        Dim sql = "Select xyz.* From vwAPIJobSetup xyz Where xyz.ID In (Select apijobsetupID From vwProcessAPIJobSetupAssignment Where processID=@processID) And xyz.isActive In (@isActive);"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@processID", processID)
        cmd.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)

        Dim dt As New DataTable
        Dim dad As New Data.SqlClient.SqlDataAdapter
        dad.SelectCommand = cmd
        dad.Fill(dt)

        Return dt
        Finally
            _connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts a process, reads the new identity, then writes the field history of the new
    ''' record through the Objects helper. Returns success only when a positive ID came back.
    ''' </summary>
    Public Function InsertProcess(ByVal process As Bals.Process) As Libraries.ReturnItem
        Dim boObjects As New Bals.Objects(_connectionString, _currentuserID)
        ' The table ID is looked up before the insert because the history calls after the
        ' insert need it to read the record's field values.
        Dim tableID = boObjects.GetIdByName("Process")

        Dim sql As String
        sql = "Insert Into [Process] " & _
              "(name,[description],ownerID,createdByID,lastModifiedByID,objectID,criteriaID,label,[create],[update],[updateConditional],isSystem,isActive) " & _
              "Values " & _
              "(@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@criteriaID,@label,@create,@update,@updateConditional,@isSystem,@isActive);"

        Dim id As Int32 = 0
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@name", process.Name)
        cmd.Parameters.AddWithValue("@description", process.Description)
        ' A new process is always owned by, created by and last modified by the current user.
        ' Any OwnerID on the argument is ignored here.
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' A zero or negative ObjectID or CriteriaID is stored as NULL, so 0 means "not set"
        ' rather than a real reference.
        If process.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", process.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If process.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", process.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@label", process.Label)
        ' Each Boolean flag is written as 1 or 0. For example, Create=True and IsSystem=False
        ' store [create]=1 and isSystem=0.
        cmd.Parameters.AddWithValue("@create", IIf(process.Create = True, 1, 0))
        cmd.Parameters.AddWithValue("@update", IIf(process.Update = True, 1, 0))
        cmd.Parameters.AddWithValue("@updateConditional", IIf(process.UpdateConditional = True, 1, 0))
        cmd.Parameters.AddWithValue("@isSystem", IIf(process.IsSystem = True, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(process.IsActive = True, 1, 0))

        ' SCOPE_IDENTITY is appended to the same batch, so it returns the identity created by
        ' this insert in this scope rather than one from another session.
        cmd.CommandText += "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY comes back as a decimal, and CInt converts it to the new ID.
        id = CInt(cmd.ExecuteScalar())

        Finally
            _connection.Close()
        End Try

        ' The field values are read only after the connection is closed and the insert has
        ' completed, so the history reflects the stored row.
        Dim rfvs = boObjects.GetRecordFieldValue(tableID, id)
        ' Passing Nothing as the earlier snapshot records the field values of a brand-new
        ' record with no prior state.
        Dim rith = boObjects.InsertObjectRecordFieldHistories(rfvs, Nothing)

        ' The message is always empty. Success is derived only from the new ID being positive.
        Return New Libraries.ReturnItem(id > 0, "", id)
    End Function

    ''' <summary>
    ''' Captures the record's data before the change, updates the row, then writes field history
    ''' comparing the new values against that snapshot. Returns the process's own ID as the
    ''' result.
    ''' </summary>
    Public Function UpdateProcess(ByVal process As Bals.Process) As Libraries.ReturnItem
        Dim boObjects As New Bals.Objects(_connectionString, _currentuserID)
        Dim tableID = boObjects.GetIdByName("Process")
        ' This snapshot must be taken before the Update runs. Taken afterwards, the history
        ' would compare the new values with themselves.
        Dim pastrods = boObjects.GetRecordObjectData(tableID, process.ID)

        Dim sql As String
        sql = "Update [Process] Set " & _
              "name=@name," & _
              "[description]=@description," & _
              "ownerID=COALESCE(@ownerID,ownerID)," & _
              "lastModifiedByID=@lastModifiedByID," & _
              "lastModifiedDate=@lastModifiedDate," & _
              "objectID=@objectID," & _
              "criteriaID=@criteriaID," & _
              "label=@label," & _
              "[create]=@create," & _
              "[update]=@update," & _
              "[updateConditional]=@updateConditional," & _
              "isSystem=@isSystem," & _
              "isActive=@isActive " & _
              "Where ID=@ID;"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()

        ' The Where clause targets process.ID, so the argument must carry the ID of an
        ' existing row. Nothing checks that a row was actually changed.
        cmd.Parameters.AddWithValue("@ID", process.ID)
        cmd.Parameters.AddWithValue("@name", process.Name)
        cmd.Parameters.AddWithValue("@description", process.Description)
        If process.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", process.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modified date is set from the application clock in UTC, not by the database.
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        ' As in InsertProcess, a non-positive ObjectID or CriteriaID clears the column to
        ' NULL, so an update that leaves these at 0 removes an existing reference.
        If process.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", process.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If process.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", process.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@label", process.Label)
        cmd.Parameters.AddWithValue("@create", IIf(process.Create = True, 1, 0))
        cmd.Parameters.AddWithValue("@update", IIf(process.Update = True, 1, 0))
        cmd.Parameters.AddWithValue("@updateConditional", IIf(process.UpdateConditional = True, 1, 0))
        cmd.Parameters.AddWithValue("@isSystem", IIf(process.IsSystem = True, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(process.IsActive = True, 1, 0))

        ' The number of affected rows is not read, so success below rests only on process.ID
        ' being positive.
        cmd.ExecuteNonQuery()

        Finally
            _connection.Close()
        End Try

        ' The values read after the update are paired with pastrods so that only the
        ' difference between the two states is recorded.
        Dim rfvs = boObjects.GetRecordFieldValue(tableID, process.ID)
        Dim rith = boObjects.InsertObjectRecordFieldHistories(rfvs, pastrods)

        Return New Libraries.ReturnItem(process.ID > 0, "", process.ID)
    End Function

    ''' <summary>
    ''' Deletion is done entirely by the stored procedure spDeleteProcess, which receives the
    ''' process ID and the current user.
    ''' </summary>
    Public Function DeleteProcess(processID As Int32) As Libraries.ReturnItem
        Dim sql As String
        sql = "spDeleteProcess"

        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@processID", processID)
        cmd.Parameters.AddWithValue("@userID", _currentuserID)

        ' Success is decided by the procedure's first returned value being positive. An empty
        ' or NULL result makes CInt return 0 or throw, and neither counts as success.
        Dim id As Int32 = CInt(cmd.ExecuteScalar())
        Return New Libraries.ReturnItem(id > 0, "", id)
        Finally
            _connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Appends one assignment row per list item in a single batched command. Existing
    ''' assignments are not removed, so replacing a process's list means calling
    ''' DeleteAllEmailNotifications first.
    ''' </summary>
    Public Function InsertEmailNotifications(processID As Int32, emailNotifications As List(Of EmailNotificationAssignment)) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""
        Dim prms As New Hashtable
        ' A Nothing or empty list skips the database entirely and returns success with an empty
        ' message.
        If Not emailNotifications Is Nothing AndAlso emailNotifications.Count > 0 Then
            Dim cnt As Int32 = 0
            Dim sql = ""
            ' The counter gives every item its own parameter names. Two items produce
            ' @emailnotificationID1, @order1, @emailnotificationID2 and @order2, plus the
            ' three shared parameters, for seven in all.
            For Each item In emailNotifications
                cnt += 1
                ' All statements share @createdByID, @lastModifiedByID and @processID. Only
                ' the target ID and the order are numbered per item.
                sql &= "Insert Into [ProcessEmailNotificationAssignment] " & _
                        "(createdByID,lastModifiedByID,processID,emailnotificationID,[order]) " & _
                        "Select @createdByID,@lastModifiedByID,@processID,@emailnotificationID" & cnt & _
                        ",@order" & cnt & ";"

                ' A non-positive target ID is written as NULL rather than as 0.
                If item.EmailNotificationID > 0 Then
                    prms.Add("@emailnotificationID" & cnt, item.EmailNotificationID)
                Else
                    prms.Add("@emailnotificationID" & cnt, DBNull.Value)
                End If
                ' Order is stored exactly as given. Duplicates and gaps are not checked here.
                prms.Add("@order" & cnt, item.Order)
            Next
            ' All inserts run as one command, and any exception is turned into a failed result
            ' carrying the exception text. Statements that ran before the failing one are not
            ' rolled back here.
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not prms Is Nothing Then
                    ' The Hashtable's enumeration order is irrelevant because SQL Server binds
                    ' parameters by name.
                    For Each key As String In prms.Keys
                        cmd.Parameters.AddWithValue(key, prms(key))
                    Next
                End If

                ' The shared parameters are added after the numbered ones. Their names cannot
                ' collide with the numbered keys, so no parameter is added twice.
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@processID", processID)

                cmd.ExecuteNonQuery()
                _connection.Close()
                sucess = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                sucess = False
            End Try
        End If

        ' The result carries no ID, only the success flag and, on failure, the full exception
        ' text.
        Return New Libraries.ReturnItem(sucess, msg)
    End Function

    ''' <summary>
    ''' Removes every e-mail notification assignment of the process. The notifications
    ''' themselves stay in place. Failures come back as a false result with the exception text
    ''' instead of being thrown.
    ''' </summary>
    Public Function DeleteAllEmailNotifications(processID As Int32) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""

        Dim sql = "Delete From [ProcessEmailNotificationAssignment] Where processID=@processID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@processID", processID)

            cmd.ExecuteNonQuery()
            _connection.Close()
            sucess = True
        Catch ex As Exception
            msg = ex.ToString
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            sucess = False
        End Try

        Return New Libraries.ReturnItem(sucess, msg)
    End Function

    Public Function InsertFieldUpdates(processID As Int32, fieldUpdates As List(Of FieldUpdateAssignment)) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""
        Dim prms As New Hashtable
        If Not fieldUpdates Is Nothing AndAlso fieldUpdates.Count > 0 Then
            Dim cnt As Int32 = 0
            Dim sql = ""
            For Each item In fieldUpdates
                cnt += 1
                sql &= "Insert Into [ProcessFieldUpdateAssignment] " & _
                        "(createdByID,lastModifiedByID,processID,fieldUpdateID,[order]) " & _
                        "Select @createdByID,@lastModifiedByID,@processID,@fieldUpdateID" & cnt & _
                        ",@order" & cnt & ";"

                If item.FieldUpdateID > 0 Then
                    prms.Add("@fieldUpdateID" & cnt, item.FieldUpdateID)
                Else
                    prms.Add("@fieldUpdateID" & cnt, DBNull.Value)
                End If
                prms.Add("@order" & cnt, item.Order)
            Next
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not prms Is Nothing Then
                    For Each key As String In prms.Keys
                        cmd.Parameters.AddWithValue(key, prms(key))
                    Next
                End If

                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@processID", processID)

                cmd.ExecuteNonQuery()
                _connection.Close()
                sucess = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                sucess = False
            End Try
        End If

        Return New Libraries.ReturnItem(sucess, msg)
    End Function

    ''' <summary>
    ''' Clears all field-update assignments of the process in one statement. Errors are reported
    ''' in the result, not thrown.
    ''' </summary>
    Public Function DeleteAllFieldUpdates(processID As Int32) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""

        Dim sql = "Delete From [ProcessFieldUpdateAssignment] Where processID=@processID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@processID", processID)

            cmd.ExecuteNonQuery()
            _connection.Close()
            sucess = True
        Catch ex As Exception
            msg = ex.ToString
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            sucess = False
        End Try

        Return New Libraries.ReturnItem(sucess, msg)
    End Function

    Public Function InsertAPIJobSetups(processID As Int32, recordInserts As List(Of APIJobSetupAssignment)) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""
        Dim prms As New Hashtable
        If Not recordInserts Is Nothing AndAlso recordInserts.Count > 0 Then
            Dim cnt As Int32 = 0
            Dim sql = ""
            For Each item In recordInserts
                cnt += 1
                sql &= "Insert Into [ProcessAPIJobSetupAssignment] " & _
                        "(createdByID,lastModifiedByID,processID,apijobsetupID,[order]) " & _
                        "Select @createdByID,@lastModifiedByID,@processID,@apijobsetupID" & cnt & _
                        ",@order" & cnt & ";"

                If item.APIJobSetupID > 0 Then
                    prms.Add("@apijobsetupID" & cnt, item.APIJobSetupID)
                Else
                    prms.Add("@apijobsetupID" & cnt, DBNull.Value)
                End If
                prms.Add("@order" & cnt, item.Order)
            Next
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                If Not prms Is Nothing Then
                    For Each key As String In prms.Keys
                        cmd.Parameters.AddWithValue(key, prms(key))
                    Next
                End If

                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@processID", processID)

                cmd.ExecuteNonQuery()
                _connection.Close()
                sucess = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                sucess = False
            End Try
        End If

        Return New Libraries.ReturnItem(sucess, msg)
    End Function

    ''' <summary>
    ''' Clears all API job setup assignments of the process. Call it before InsertAPIJobSetups
    ''' when the whole list is being replaced.
    ''' </summary>
    Public Function DeleteAllAPIJobSetups(processID As Int32) As Libraries.ReturnItem

        Dim sucess As Boolean = True
        Dim msg As String = ""

        Dim sql = "Delete From [ProcessAPIJobSetupAssignment] Where processID=@processID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@processID", processID)

            cmd.ExecuteNonQuery()
            _connection.Close()
            sucess = True
        Catch ex As Exception
            msg = ex.ToString
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            sucess = False
        End Try

        Return New Libraries.ReturnItem(sucess, msg)
    End Function

#End Region

End Class
