Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports Core.Enums
Imports System.Web.HttpServerUtility

Partial Public Class Objects
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' Runs the automation pipeline for one record change as three calls that must run in
    ''' order, tied together by the transaction ID. BeginTransaction inserts a Transaction row
    ''' and returns its new ID. InitiateTransactionProcess picks the active processes of the
    ''' object that should fire for this insert or update. EvaluateTransactionProcess takes that
    ''' method's DataSet, re-checks each process's criteria against the record, and queues
    ''' e-mail recipients, field updates and API jobs under the transaction. Both later methods
    ''' build one multi-statement SQL batch from text fragments and parameters produced by
    ''' Criterias.EvaluateCriteria. Both do no database work when the transaction ID is 0.
    ''' </summary>
    Public Function BeginTransaction(ByVal description As String) As Integer
        Dim newtransaction As Bals.Transaction = New Bals.Transaction(_connectionString, _currentuserID)
        newtransaction.Description = description
        Dim dbtransaction As Bals.Transactions = New Bals.Transactions(_connectionString, _currentuserID)
        Dim insertresult As Libraries.ReturnItem = dbtransaction.InsertTransaction(newtransaction)
        Return insertresult.RecordID
    End Function
    ''' <summary>
    ''' For transaction 0 this returns Nothing. Otherwise it returns a DataSet with a PROCESS
    ''' table of the processes to run and a CURRENTRECORD table holding the record's row. If the
    ''' object ID resolves to no object, both tables come back empty.
    ''' </summary>
    Public Function InitiateTransactionProcess(ByVal transactionID As Integer, ByVal objectID As Integer, ByVal recordID As Integer, ByVal actionevent As ActionEvents) As DataSet
        If transactionID = 0 Then Return Nothing
        Dim processtable As New DataTable
        Dim currentrecordtable As New DataTable
        Dim objectvar = New Bals.Object(objectID, _connectionString, _currentuserID)
        If objectvar.ID > 0 Then
            Dim objectsbal0 As New Objects(_connectionString, _currentuserID)
            ' Reads every column of the single record with this ID. The criteria below are
            ' evaluated against this snapshot, which is also handed on to
            ' EvaluateTransactionProcess.
            currentrecordtable = objectsbal0.GetObjectRecords(objectvar.Name, "*", "[ID]=" & recordID, Nothing, "", 0, 0, "", "")
            Dim processids As List(Of String) = New List(Of String)
            Dim filters As New List(Of String)
            Dim parameters As New Hashtable
            filters.Add("isActive=@isActive")
            filters.Add("objectID=@objectID")
            parameters.Add("@isActive", 1)
            parameters.Add("@objectID", objectID)
            Dim processbal As New Bals.Processes(_connectionString, _currentuserID)
            ' The two filters join into "isActive=@isActive And objectID=@objectID", so only
            ' active processes of this object are loaded.
            Dim dtprocess As DataTable = processbal.GetProcesses("*", String.Join(" And ", filters.ToArray), parameters, "", 0, 0)
            Dim htprocesscriteria As New Hashtable
            For Each processrow As DataRow In dtprocess.Rows
                ' Maps the process ID text to its criteria ID. Hashtable.Add throws on a
                ' repeated key, so each process ID must appear only once in the result.
                htprocesscriteria.Add(processrow("ID").ToString, processrow("criteriaID").ToString)
                processids.Add(processrow("ID").ToString)
            Next
            ' With no processes, the IN list below reads "In (-1)" instead of "In ()", which
            ' SQL Server rejects.
            If processids.Count = 0 Then processids.Add("-1")
            Dim criteriafilterassignmentbal As New Bals.CriteriaFilterAssignments(_connectionString, _currentuserID)
            ' Loads the filter assignments of every loaded process's criteria in one query.
            ' The loop below then picks each criteria's rows in memory.
            Dim dtcriteriafilterassignment As DataTable = criteriafilterassignmentbal.GetCriteriaFilterAssignments("*", "criteriaID In (Select Distinct criteriaID From vwProcess Where ID In (" & String.Join(",", processids.ToArray) & "))", Nothing, "", 0, 0)
            Dim criteriabal As New Bals.Criterias(_connectionString, _currentuserID)
            Dim parameterhashtable As New Hashtable

            ' The batch declares a table variable first. Each update-conditional process whose
            ' criteria the stored record already meets gets its ID inserted into it, and the
            ' final SELECT leaves those processes out.
            Dim sql As String = "Declare @ExcludedProcessTable Table (ProcessID int);"
            For Each processrow As DataRow In dtprocess.Rows
                Dim excludedprocessreasons As New List(Of String)
                Dim criteriapropertyhashtable As New Hashtable
                Dim criteriaID As Integer = Val(htprocesscriteria(processrow("ID").ToString))
                Dim criteriafilterassignments As New List(Of Bals.Criterias.FilterAssignment)
                For Each filterrow As DataRow In dtcriteriafilterassignment.Rows
                    If filterrow("CriteriaID").ToString = criteriaID Then
                        Dim criteriafilterassignment As New Bals.Criterias.FilterAssignment
                        ' The IsNumeric guards leave a property at its default when the column
                        ' is DBNull or not a number.
                        If IsNumeric(filterrow("FieldID")) Then criteriafilterassignment.FieldID = filterrow("FieldID")
                        criteriafilterassignment.Field__Name = filterrow("Field__Name").ToString
                        If IsNumeric(filterrow("Field__FieldTypeID")) Then criteriafilterassignment.Field__FieldTypeID = filterrow("Field__FieldTypeID")
                        If IsNumeric(filterrow("CriteriaOperatorID")) Then criteriafilterassignment.CriteriaOperatorID = filterrow("CriteriaOperatorID")
                        criteriafilterassignment.CriteriaOperator__Name = filterrow("CriteriaOperator__Name").ToString
                        criteriafilterassignment.CriteriaOperator__Logic = filterrow("CriteriaOperator__Logic").ToString
                        criteriafilterassignment.Value = filterrow("Value").ToString
                        If IsNumeric(filterrow("CriteriaFilterGroupID")) Then criteriafilterassignment.CriteriaFilterGroupID = filterrow("CriteriaFilterGroupID")
                        criteriafilterassignment.CriteriaFilterGroup__Name = filterrow("CriteriaFilterGroup__Name").ToString
                        criteriafilterassignment.CriteriaFilterGroup__Condition = filterrow("CriteriaFilterGroup__Condition").ToString
                        criteriafilterassignments.Add(criteriafilterassignment)
                    End If
                Next
                ' Fills the reason list with SQL condition fragments and the property table
                ' with the parameter names and values those fragments reference.
                criteriabal.EvaluateCriteria(criteriaID, criteriafilterassignments, excludedprocessreasons, criteriapropertyhashtable, currentrecordtable)
                For Each key As String In criteriapropertyhashtable.Keys
                    ' Every process's parameters go into one table for the single command.
                    ' Processes sharing a criteria produce the same names and values, added once.
                    If Not parameterhashtable.ContainsKey(key) Then parameterhashtable.Add(key, criteriapropertyhashtable(key))
                Next
                ' Any Criteria__Condition other than "and" or "or" (ignoring case and spaces)
                ' falls back to AND. For example, "or" is kept as written, while an empty
                ' value becomes "AND".
                Dim condition As String = IIf(LCase(Trim(processrow("Criteria__Condition").ToString)) <> "and" And LCase(Trim(processrow("Criteria__Condition").ToString)) <> "or", "AND", processrow("Criteria__Condition").ToString)
                If actionevent = ActionEvents.Update And CBool(processrow("UpdateConditional")) Then
                    ' For process 7 on object Invoice with fragments A and B under OR, this
                    ' appends "Insert Into @ExcludedProcessTable (ProcessID) Select 7 From
                    ' vwInvoice Where [ID]=@recordID And (A OR B) ;". With no fragments only
                    ' the ID test remains, so the process is excluded whenever the record
                    ' exists.
                    sql &= "Insert Into @ExcludedProcessTable (ProcessID) Select " & processrow("ID").ToString & " From vw" & processrow("Object__Name").ToString & " Where [ID]=@recordID" & IIf(excludedprocessreasons.Count > 0, " And (", "") & String.Join(" " & condition & " ", excludedprocessreasons.ToArray) & IIf(excludedprocessreasons.Count > 0, ")", "") & " ;"
                End If

            Next
            ' Insert events keep only processes flagged Create, and update events keep only
            ' those flagged Update. Any other event adds neither filter.
            sql &= "Select *" & _
            " From vwProcess" & _
            " Where [IsActive]=@isActive" & _
            " And [ObjectID]=@objectID" & _
            " And [ID] Not In (Select Distinct ProcessID From @ExcludedProcessTable)" & _
            IIf(actionevent = ActionEvents.Insert, " And [Create]=1", "") & _
            IIf(actionevent = ActionEvents.Update, " And [Update]=1", "") & ";"
            _connection.Open()
            Try
            Dim command As SqlCommand = New SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            If Not parameterhashtable Is Nothing Then
                For Each k As String In parameterhashtable.Keys
                    command.Parameters.AddWithValue(k, parameterhashtable(k))
                Next
            End If
            command.Parameters.AddWithValue("@isActive", 1)
            command.Parameters.AddWithValue("@transactionID", transactionID)
            command.Parameters.AddWithValue("@recordID", recordID)
            command.Parameters.AddWithValue("@objectID", objectID)
            Dim dataadapter As New SqlDataAdapter
            dataadapter.SelectCommand = command
            ' The table-variable inserts return no result set, so Fill loads the rows of the
            ' final SELECT.
            dataadapter.Fill(processtable)
            Finally
            _connection.Close()
            End Try
        End If
        Dim ds As New DataSet
        ' These table names are the keys EvaluateTransactionProcess uses to read the DataSet
        ' back.
        processtable.TableName = "PROCESS"
        currentrecordtable.TableName = "CURRENTRECORD"
        ds.Tables.Add(processtable)
        ds.Tables.Add(currentrecordtable)
        Return ds
    End Function

    ''' <summary>
    ''' Returns success without any work for transaction 0, and failure when no DataSet is
    ''' given. Value is set to True only after the queueing batch has been executed.
    ''' </summary>
    Public Function EvaluateTransactionProcess(ByVal transactionID As Integer, ByVal objectID As Integer, ByVal recordID As Integer, ByVal dstransactionprocessresult As DataSet) As Libraries.ReturnItem
        If transactionID = 0 Then Return New Libraries.ReturnItem(True)
        Dim evaluationresult As New Libraries.ReturnItem
        If dstransactionprocessresult Is Nothing Then Return New Libraries.ReturnItem(False)
        Dim dtprocess = dstransactionprocessresult.Tables("PROCESS")
        Dim dtcurrentrecord = dstransactionprocessresult.Tables("CURRENTRECORD")
        Dim objectvar = New Bals.Object(objectID, _connectionString, _currentuserID)
        ' Needs both a resolvable object and a positive record ID. Otherwise the returned item
        ' is left as created.
        If objectvar.ID > 0 And recordID > 0 Then
            Dim processids As List(Of String) = New List(Of String)
            Dim htprocesscriteria As New Hashtable
            For Each processrow As DataRow In dtprocess.Rows
                htprocesscriteria.Add(processrow("ID").ToString, processrow("criteriaID").ToString)
                processids.Add(processrow("ID").ToString)
            Next
            ' Same placeholder as in InitiateTransactionProcess, keeping the IN list valid
            ' when PROCESS has no rows.
            If processids.Count = 0 Then processids.Add("-1")
            Dim criteriafilterassignmentbal As New Bals.CriteriaFilterAssignments(_connectionString, _currentuserID)
            Dim dtcriteriafilterassignment As DataTable = criteriafilterassignmentbal.GetCriteriaFilterAssignments("*", "criteriaID In (Select Distinct criteriaID From vwProcess Where ID In (" & String.Join(",", processids.ToArray) & "))", Nothing, "", 0, 0)
            Dim criteriabal As New Bals.Criterias(_connectionString, _currentuserID)
            Dim parameterhashtable As New Hashtable
            ' @ProcessTable holds at most the one process under evaluation. Each pass inserts
            ' that process's ID only if the record meets its criteria, queues jobs filtered by
            ' the table, and then empties it.
            Dim sql As String = "Declare @ProcessTable Table (ProcessID int);"
            For Each processrow As DataRow In dtprocess.Rows
                Dim criteriadescriptions As New List(Of String)
                Dim criteriapropertyhashtable As New Hashtable
                Dim criteriaID As Integer = Val(htprocesscriteria(processrow("ID").ToString))
                Dim criteriafilterassignments As New List(Of Bals.Criterias.FilterAssignment)
                For Each filterrow As DataRow In dtcriteriafilterassignment.Rows
                    If filterrow("CriteriaID").ToString = criteriaID Then
                        Dim criteriafilterassignment As New Bals.Criterias.FilterAssignment
                        If IsNumeric(filterrow("FieldID")) Then criteriafilterassignment.FieldID = filterrow("FieldID")
                        criteriafilterassignment.Field__Name = filterrow("Field__Name").ToString
                        If IsNumeric(filterrow("Field__FieldTypeID")) Then criteriafilterassignment.Field__FieldTypeID = filterrow("Field__FieldTypeID")
                        If IsNumeric(filterrow("CriteriaOperatorID")) Then criteriafilterassignment.CriteriaOperatorID = filterrow("CriteriaOperatorID")
                        criteriafilterassignment.CriteriaOperator__Name = filterrow("CriteriaOperator__Name").ToString
                        criteriafilterassignment.CriteriaOperator__Logic = filterrow("CriteriaOperator__Logic").ToString
                        criteriafilterassignment.Value = filterrow("Value").ToString
                        If IsNumeric(filterrow("CriteriaFilterGroupID")) Then criteriafilterassignment.CriteriaFilterGroupID = filterrow("CriteriaFilterGroupID")
                        criteriafilterassignment.CriteriaFilterGroup__Name = filterrow("CriteriaFilterGroup__Name").ToString
                        criteriafilterassignment.CriteriaFilterGroup__Condition = filterrow("CriteriaFilterGroup__Condition").ToString
                        criteriafilterassignments.Add(criteriafilterassignment)
                    End If
                Next
                ' Here the fragments are conditions the record must meet. They are built from
                ' the CURRENTRECORD snapshot taken by InitiateTransactionProcess.
                criteriabal.EvaluateCriteria(criteriaID, criteriafilterassignments, criteriadescriptions, criteriapropertyhashtable, dtcurrentrecord)
                For Each key As String In criteriapropertyhashtable.Keys
                    If Not parameterhashtable.ContainsKey(key) Then parameterhashtable.Add(key, criteriapropertyhashtable(key))
                Next
                Dim condition As String = IIf(LCase(Trim(processrow("Criteria__Condition").ToString)) <> "and" And LCase(Trim(processrow("Criteria__Condition").ToString)) <> "or", "AND", processrow("Criteria__Condition").ToString)

                ' Same statement shape as the exclusion insert in InitiateTransactionProcess,
                ' but built for every process. A process with no fragments passes whenever the
                ' record exists.
                sql &= "Insert Into @ProcessTable (ProcessID) Select " & processrow("ID").ToString & " From vw" & processrow("Object__Name").ToString & " Where [ID]=@recordID" & IIf(criteriadescriptions.Count > 0, " And (", "") & String.Join(" " & condition & " ", criteriadescriptions.ToArray) & IIf(criteriadescriptions.Count > 0, ")", "") & " ;"

                'Settings\EmailNotificationRecipient
                sql &= GetSetupEmailNotificationJobSQL( _
                    " Select t1.EmailNotificationID, t2.Email as Email" & _
                    " From vwEmailNotificationRecipientAssignment t1" & _
                    " Inner Join vwUser t2 On (t2.AssociatedGroupID=t1.GroupID)" & _
                    " Where t1.Group__Type='User' And t1.GroupID Is Not Null And t2.Email Is Not Null")
                ' Recipient sources are appended in this order: users in an assigned user
                ' group, users holding an assigned role, recipients from the object's own
                ' fields, then routing addresses. Each source is a SELECT of
                ' EmailNotificationID and Email, passed to GetSetupEmailNotificationJobSQL,
                ' and the returned text is appended to the batch.
                sql &= GetSetupEmailNotificationJobSQL( _
                    " Select t1.EmailNotificationID, t3.Email as Email" & _
                    " From vwEmailNotificationRecipientAssignment t1" & _
                    " Inner Join vwUserRole t2 On (t2.AssociatedGroupID=t1.GroupID)" & _
                    " Inner Join vwUser t3 On (t3.UserRoleID=t2.ID)" & _
                    " Where t1.Group__Type='Role' And t1.GroupID Is Not Null And t3.Email Is Not Null")
                ' Field recipients depend on the record's values. Only assignments whose
                ' FieldID equals the field being looped are matched.
                For Each objectfield As Field In objectvar.Fields
                    ' For a lookup field, the user ID column is found by replacing "__Name"
                    ' with "ID" in the field name, so "Owner__Name" joins on t2.OwnerID. The
                    ' parent test keeps only fields whose parent is the User object's ID
                    ' field.
                    If objectfield.FieldTypeID = FieldTypes.LookupName Then
                        sql &= GetSetupEmailNotificationJobSQL( _
                            "Select t1.EmailNotificationID, t3.Email as Email" & _
                            " From vwEmailNotificationRecipientAssignment t1" & _
                            " Inner Join vw" & objectvar.Name & " t2 On (t2.ID=@RecordID)" & _
                            " Inner Join vwUser t3 On (t3.ID=t2." & Replace(objectfield.Name, "__Name", "ID") & ")" & _
                            " Where IsNull(t1.FieldID,0)=" & objectfield.ID & _
                            " And (t1.Field__FieldTypeID=" & 12 & _
                            " And Field__ParentID In (Select ID From vwField Where Name='ID' And Object__Name='User'))" & _
                            " And t2.ID=@RecordID And t3.Email Is Not Null")
                    ElseIf objectfield.FieldTypeID = FieldTypes.Email Then
                        ' For an e-mail field, the column value itself is the address, and
                        ' records where it is null add no recipient.
                        sql &= GetSetupEmailNotificationJobSQL( _
                            "Select t1.EmailNotificationID, t2." & objectfield.Name & " as Email" & _
                            " From vwEmailNotificationRecipientAssignment t1" & _
                            " Inner Join vw" & objectvar.Name & " t2 On (t2.ID=@RecordID)" & _
                            " Where IsNull(t1.FieldID,0)=" & objectfield.ID & _
                            " And t1.Field__FieldTypeID=" & 11 & _
                            " And t2.ID=@RecordID And t2." & objectfield.Name & " Is Not Null")
                    End If
                Next
                ' Addresses come from the routing e-mail of an e-mail service address linked
                ' to the assignment, without regard to the record.
                sql &= GetSetupEmailNotificationJobSQL( _
                    " Select t1.EmailNotificationID, t1.EmailServiceAddress__RoutingEmail__Name as Email" & _
                    " From vwEmailNotificationRecipientAssignment t1" & _
                    " Where t1.EmailServiceAddressID Is Not Null")

                ' Copies the process's field updates into the transaction queue with Order 0,
                ' the record as parent and the object as parent object. Rows are inserted in
                ' the order of ProcessID and then the process's own Order. If the criteria
                ' failed, @ProcessTable is empty and nothing is queued.
                sql &= "Insert Into [TransactionFieldUpdateJobAssignment]" & _
                " (CreatedByID,LastModifiedByID,TransactionID,[Order],ProcessID,ParentID,ParentObjectID,FieldID,Value)" & _
                " Select @createdByID,@lastModifiedByID,@transactionID,0,pfu.ProcessID,@recordID,@objectID,pfu.FieldUpdate__FieldID,pfu.FieldUpdate__Value" & _
                " From vwProcessFieldUpdateAssignment pfu" & _
                " Where pfu.ProcessID In (Select Distinct ProcessID From @ProcessTable) Order By pfu.ProcessID, pfu.[Order];"

                ' Queues the process's API job setups in the same way, ordered by ProcessID
                ' and then Order.
                sql &= "Insert Into [TransactionAPIJobSetupJobAssignment]" & _
                " (CreatedByID,LastModifiedByID,TransactionID,[Order],ProcessID,ParentID,ParentObjectID,APIJobSetupID)" & _
                " Select @createdByID,@lastModifiedByID,@transactionID,0,pas.ProcessID,@recordID,@objectID,pas.APIJobSetupID" & _
                " From vwProcessAPIJobSetupAssignment pas" & _
                " Where pas.ProcessID In (Select Distinct ProcessID From @ProcessTable) Order By pas.ProcessID, pas.[Order];"

                ' Without this delete, a matched process's ID would stay in the table, and its
                ' field updates and API jobs would be queued again on every later pass of the
                ' loop.
                sql &= "Delete From @ProcessTable;"

            Next
            Dim returnsql As String = sql

            If Len(Trim(sql)) > 0 Then


                _connection.Open()
                Try
                Dim command As SqlCommand = New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.Clear()
                If Not parameterhashtable Is Nothing Then
                    For Each k As String In parameterhashtable.Keys
                        command.Parameters.AddWithValue(k, parameterhashtable(k))
                    Next
                End If
                command.Parameters.AddWithValue("@ownerID", _currentuserID)
                ' Stamps every queued row with the current user as creator and last modifier.
                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@transactionID", transactionID)
                command.Parameters.AddWithValue("@recordID", recordID)
                command.Parameters.AddWithValue("@objectID", objectID)
                ' Runs the whole batch as one command. Any rows it returns are discarded,
                ' because only the inserted queue rows matter.
                command.ExecuteNonQuery()
                Finally
                _connection.Close()
                End Try


                ' True means the batch ran, not that any process matched or any job was
                ' queued.
                evaluationresult.Value = True

            End If
        End If

        Return evaluationresult
    End Function

End Class
