Imports System.Web
Imports Core.Enums
Imports Core.Libraries
Imports System.Text.RegularExpressions

Partial Public Class Objects
    Inherits BaseBal

    ''' <summary>
    ''' Explicit values 0, 1 and 2, so each action keeps the same integer if it is stored or
    ''' compared as a number.
    ''' </summary>
    Public Enum ActionEvents
        Insert = 0
        Update = 1
        Delete = 2
    End Enum

    ''' <summary>
    ''' Builds one parameterised UPDATE per record and runs the updates in batches of ITEMSPERBATCH
    ''' records, each batch in its own transaction. It returns a ReturnItem holding one Record per
    ''' update, with success or "Record not found". Every record group is checked for a non-zero ID
    ''' before any SQL runs.
    ''' </summary>
    Private Function UpdateObjectRecordFieldValues(ByVal recordfieldvalues As Generic.List(Of RecordFieldValue)) As ReturnItem
        Dim rtn As ReturnItem = New ReturnItem(True)
        'Filter the result set. Each table will have multiple rowIDs and recordFieldValues. Each rowID represents an record in the table,
        'and each recordFieldValue is a column within that record. First we need to group each of the recordFieldValues that have the same rowID together
        'before we do updates.
        '
        'This dictionary is ObjectID -> RowID -> List of recordFieldValues
        Dim recordfieldvaluesDict As Hashtable = New Hashtable
        ' Two values with the same RecordID but different ObjectIDs land in separate groups,
        ' because the outer key is the object and the inner key is the record.
        For Each rfv As RecordFieldValue In recordfieldvalues
            If Not recordfieldvaluesDict.ContainsKey(rfv.RecordField.ObjectID) Then
                recordfieldvaluesDict.Add(rfv.RecordField.ObjectID, New Hashtable)
            End If
            If Not DirectCast(recordfieldvaluesDict.Item(rfv.RecordField.ObjectID), Hashtable).ContainsKey(rfv.RecordID) Then
                DirectCast(recordfieldvaluesDict.Item(rfv.RecordField.ObjectID), Hashtable).Add(rfv.RecordID, New Generic.List(Of RecordFieldValue))
            End If
            DirectCast(DirectCast(recordfieldvaluesDict.Item(rfv.RecordField.ObjectID), Hashtable).Item(rfv.RecordID), Generic.List(Of RecordFieldValue)).Add(rfv)
        Next rfv

        'Batch the update queries
        Dim batchSQL As Hashtable = New Hashtable
        Dim batchParams As Hashtable = New Hashtable
        Dim batchCount As Integer = 0
        ' Hashtable key order is unspecified, so objects, and the records within them, are
        ' numbered into batches in no guaranteed order.
        For Each recordObjectID As Integer In recordfieldvaluesDict.Keys
            ' count is reset per object, not per record; with batchCount also in each name, every
            ' parameter name in a batch stays unique.
            Dim count As Integer = 0
            Dim curRecordFieldValuesDict As Hashtable = DirectCast(recordfieldvaluesDict.Item(recordObjectID), Hashtable)
            If Not curRecordFieldValuesDict Is Nothing Then
                For Each curRecordID As Integer In curRecordFieldValuesDict.Keys
                    ' Computed before batchCount is incremented, so it uses the zero-based index
                    ' of this record. With ITEMSPERBATCH = 2, indexes 0 and 1 give batch 1 and
                    ' index 2 gives batch 2. The Mod test opens the batch's SQL list and parameter
                    ' table on its first record.
                    Dim batchNumber As Integer = Math.Floor(batchCount / ITEMSPERBATCH) + 1
                    If batchCount Mod ITEMSPERBATCH = 0 Then
                        batchSQL.Add(batchNumber, New Generic.List(Of String))
                        batchParams.Add(batchNumber, New Hashtable)
                    End If

                    ' Incremented before use, so the first record's parameters end in _1, and
                    ' every later record gets a distinct suffix.
                    batchCount += 1

                    ' The table name for the UPDATE comes from the first value's field. Every
                    ' value in this group shares the object, so any of them would do.
                    Dim curRecordField As Field = DirectCast(curRecordFieldValuesDict.Item(curRecordID), Generic.List(Of RecordFieldValue))(0).RecordField

                    Dim curRecordFieldValues As Generic.List(Of RecordFieldValue) = DirectCast(curRecordFieldValuesDict.Item(curRecordID), Generic.List(Of RecordFieldValue))

                    Dim myfields As Generic.List(Of String) = New Generic.List(Of String)
                    Dim recordID As Integer = 0
                    For Each rfv In curRecordFieldValues
                        count += 1
                        Dim fieldName As String = rfv.RecordField.Name
                        ' A LookupName field such as "Owner__Name" is written to its ID column,
                        ' giving "OwnerID"; Replace changes every "__Name" in the name.
                        If rfv.RecordField.FieldTypeID = FieldTypes.LookupName Then
                            fieldName = Replace(fieldName, "__Name", "ID")
                        End If
                        ' ID and the four audit columns never enter the SET list. The audit
                        ' columns are set from the current user and UTC time further down, and ID
                        ' only supplies the WHERE key.
                        If fieldName.Equals("ID", StringComparison.OrdinalIgnoreCase) = False And fieldName.Equals("LastModifiedByID", StringComparison.OrdinalIgnoreCase) = False And fieldName.Equals("LastModifiedDate", StringComparison.OrdinalIgnoreCase) = False And fieldName.Equals("CreatedByID", StringComparison.OrdinalIgnoreCase) = False And fieldName.Equals("CreatedDate", StringComparison.OrdinalIgnoreCase) = False Then
                            myfields.Add("[" & fieldName & "]=" & "@myparamvalue_" & batchCount & "_" & count)

                            If rfv.RecordField.FieldTypeID = FieldTypes.DateTime Then
                                ' The 1900-01-01 value is written as NULL here; any other value is
                                ' passed through unchanged.
                                If rfv.RecordFieldValue.Equals(New Date(1900, 1, 1)) = False Then
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, rfv.RecordFieldValue)
                                Else
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, DBNull.Value)
                                End If
                            ElseIf rfv.RecordField.FieldTypeID = FieldTypes.Date Then
                                If rfv.RecordFieldValue.Equals(New Date(1900, 1, 1)) = False Then
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, rfv.RecordFieldValue)
                                Else
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, DBNull.Value)
                                End If
                            ElseIf rfv.RecordField.FieldTypeID = FieldTypes.Lookup Or rfv.RecordField.FieldTypeID = FieldTypes.LookupName Then
                                ' A non-numeric lookup value is overwritten with 0 on the caller's
                                ' own RecordFieldValue object, and then falls into the NULL branch
                                ' below.
                                If Not IsNumeric(rfv.RecordFieldValue) Then
                                    rfv.RecordFieldValue = 0
                                End If

                                If rfv.RecordFieldValue > 0 Then
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, rfv.RecordFieldValue)
                                Else
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, DBNull.Value)
                                End If
                            ElseIf rfv.RecordField.FieldTypeID = FieldTypes.Boolean Then
                                ' Trimmed "1" or "true", in any case, stores 1; anything else,
                                ' including an empty string, stores 0. A Nothing value would fail
                                ' on ToString.
                                DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, IIf(String.Compare(Trim(rfv.RecordFieldValue.ToString), "1", True) = 0 Or String.Compare(Trim(rfv.RecordFieldValue.ToString), "True", True) = 0, 1, 0))
                            ElseIf rfv.RecordField.FieldTypeID = FieldTypes.Number Then
                                ' Non-numeric text is stored as NULL rather than raising a
                                ' conversion error in SQL.
                                If IsNumeric(rfv.RecordFieldValue) Then
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, rfv.RecordFieldValue)
                                Else
                                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, DBNull.Value)
                                End If
                            Else
                                DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@myparamvalue_" & batchCount & "_" & count, rfv.RecordFieldValue)
                            End If
                        ElseIf fieldName.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                            ' A Nothing ID leaves recordID at 0, and the check after the loop then
                            ' rejects the whole call.
                            If Not rfv.RecordFieldValue Is Nothing Then
                                recordID = rfv.RecordFieldValue
                            End If
                        End If
                    Next rfv

                    ' Returns at once, before any batch has run, so one record group without an ID
                    ' stops every update in the call.
                    If recordID = 0 Then 'no id specified
                        Return New Libraries.ReturnItem(False, "ID cannot be null")
                    End If

                    ' The SET list always starts with the two audit columns; the comma is added
                    ' only when there are other fields. A group holding only ID still updates
                    ' those two columns.
                    DirectCast(batchSQL.Item(batchNumber), Generic.List(Of String)).Add("Update [" & curRecordField.Object__Name & "] Set lastModifiedByID=@lastModifiedByID_" & batchCount & ",lastModifiedDate=@lastModifiedDate_" & batchCount & IIf(myfields.Count > 0, ",", "") & String.Join(",", myfields.ToArray) & " Where ID=@ID_" & batchCount & ";")
                    ' @@ROWCOUNT here reads the row count of the UPDATE just before it. 0 rows
                    ' logs IsSuccess 0 with "Record not found" and does not roll back the batch.
                    ' The ObjectID and RecordID values are Integers written straight into the
                    ' text.
                    DirectCast(batchSQL.Item(batchNumber), Generic.List(Of String)).Add("Insert Into @InsertedIDTable ([ObjectID], [RecordID], [TransactionID], [IsSuccess], [Message]) Select " & recordObjectID & "," & recordID & ",0,Case When r.rc > 0 Then 1 Else 0 End,Case When r.rc > 0 Then '' Else 'Record not found' End From (Select @@ROWCOUNT As rc) r;")
                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@lastModifiedByID_" & batchCount, _currentuserID)
                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@lastModifiedDate_" & batchCount, Date.UtcNow)
                    DirectCast(batchParams.Item(batchNumber), Hashtable).Add("@ID_" & batchCount, recordID)
                Next curRecordID
            End If
        Next recordObjectID

        For Each batchNumber As Integer In batchSQL.Keys
            Dim mysql As List(Of String) = DirectCast(batchSQL.Item(batchNumber), List(Of String))
            Dim myparams As Hashtable = DirectCast(batchParams.Item(batchNumber), Hashtable)

            ' A batch list is created only when its first record is added, so this count is never
            ' 0 in practice.
            If mysql.Count > 0 Then
                Try
                    Dim mytable As DataTable = New DataTable
                    Using myconnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(_connectionString)
                        myconnection.Open()
                        Dim mysqlcommand As New SqlClient.SqlCommand
                        mysqlcommand.Connection = myconnection
                        mysqlcommand.CommandTimeout = _sqlCommandTimeout
                        mysqlcommand.Parameters.Clear()
                        If Not myparams Is Nothing Then
                            For Each parameter As String In myparams.Keys
                                mysqlcommand.Parameters.AddWithValue(parameter, myparams.Item(parameter))
                            Next parameter
                        End If

                        ' With XACT_ABORT an update that fails rolls back the batch's earlier updates too.
                        mysqlcommand.CommandText = "Set XACT_ABORT On;Declare @InsertedIDTable Table ([ObjectID] int, [RecordID] int, [TransactionID] int, [IsSuccess] bit, [Message] nvarchar(4000));Begin Transaction;" & String.Join("", mysql.ToArray()) & "Commit Transaction;Select * From @InsertedIDTable;"

                        Dim mysqladapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
                        mysqladapter.SelectCommand = mysqlcommand
                        ' Fill runs the whole script; the only result set is the closing Select
                        ' From @InsertedIDTable.
                        mysqladapter.Fill(mytable)
                        myconnection.Close()
                    End Using

                    Dim recordIDs As Dictionary(Of Integer, Generic.List(Of Integer)) = New Dictionary(Of Integer, List(Of Integer))
                    For Each myrow As DataRow In mytable.Rows
                        ' Every row is added to the result, failed "Record not found" rows
                        ' included, with the Message column as the record's text.
                        rtn.AddRecord(New ReturnItem.Record(myrow.Item("RecordID"), myrow.Item("ObjectID"), myrow.Item("Message").ToString, False, myrow.Item("IsSuccess")))

                        ' Only rows where the UPDATE touched a record are grouped by ObjectID and
                        ' passed to InsertSystemJobRecordAccesses, one call per object.
                        If CBool(myrow("IsSuccess")) Then
                            If Not recordIDs.ContainsKey(myrow("ObjectID")) Then
                                recordIDs.Add(myrow("ObjectID"), New List(Of Integer))
                            End If
                            recordIDs.Item(myrow("ObjectID")).Add(myrow("RecordID"))
                        End If
                    Next myrow

                    For Each curRecordObjectID In recordIDs.Keys
                        InsertSystemJobRecordAccesses(curRecordObjectID, recordIDs.Item(curRecordObjectID), False)
                    Next curRecordObjectID
                Catch ex As Exception
                    If _connection.State = ConnectionState.Open Then _connection.Close()
                    ' Returns a failure with the exception text and drops the records gathered so
                    ' far. Batches that ran earlier have already committed and stay committed.
                    Return New ReturnItem(False, ex.ToString, 0)
                End Try
            End If
        Next batchNumber

        ' Reached only when every batch ran without an exception; individual records may still be
        ' marked unsuccessful.
        Return rtn
    End Function

    Private Function GetSetupEmailNotificationJobSQL(ByVal tableSQL As String) As String
        Return "Insert Into [TransactionEmailNotificationJobAssignment] (CreatedByID,LastModifiedByID,TransactionID,[Order],ProcessID,ParentID,ParentObjectID,EmailTemplateID,SendEmailFromAddress,toAddress) " & _
        "Select @createdByID,@lastModifiedByID,@transactionID,0,pen.ProcessID,@recordID,@objectID,en.EmailTemplateID,en.SendEmailFromAddress,enra.Email " & _
        "From vwProcessEmailNotificationAssignment pen " & _
        "Inner Join (" & tableSQL & ") enra On enra.EmailNotificationID=pen.EmailNotificationID " & _
        "Inner Join vwEmailNotification en On en.ID=enra.EmailNotificationID " & _
        "Where pen.ProcessID In (Select Distinct ProcessID From @ProcessTable);"
    End Function

    ''' <summary>
    ''' Reads rows of myobject through its "vw" view, with optional filtering, ordering, grouping
    ''' and row-number paging, and returns them in a DataTable. The SQL itself is built by
    ''' GetRecordSQLString, which always receives False for deleted records here. On error the
    ''' exception goes into _exceptions and an empty or partly filled table is returned.
    ''' </summary>
    Private Function GetAllObjectRecords(ByVal myobject As String, Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0, Optional ByVal groupbystring As String = "", Optional ByVal havingstring As String = "") As DataTable
        Dim getDeletedRecords As Boolean = False
        Dim myid As String = "ID"
        Dim mytable As String = "vw" & myobject

        ' Adds ID as a tiebreaker so that paging is stable. Any "id" substring in the text, such
        ' as in "Paid", counts as already ordered by ID. Grouped queries are skipped because ID
        ' would not be a grouped column.
        If Len(Trim(orderbystring)) > 0 And LCase(orderbystring).Contains("id") = False And Len(groupbystring) = 0 Then
            orderbystring += ",ID"
        End If

        'check startRowNumber and endRowNumber
        If startRowNumber > 0 And endRowNumber > startRowNumber Then
            If startRowNumber = 1 Then
                ' From row 1 a plain TOP endRowNumber is enough. For example, 1 to 20 gives " Top
                ' 20 *".
                selectString = " Top " & endRowNumber & " " & selectString
            Else
                ' The right side is evaluated with the caller's original whereString, so the inner
                ' subqueries carry the same filter. For start 11 and end 20, it keeps IDs among
                ' the first 20 in the sort order and removes the IDs from a subquery limited to
                ' the first 10, leaving rows 11 to 20.
                whereString = whereString & IIf(Len(Trim(whereString)) > 0, " And ", "") & " " & myid & " In (Select " & myid & " From " & mytable & " Where " & myid & " In (Select Top " & endRowNumber & " " & myid & " From (" & GetRecordSQLString(myobject, "endrow", "Top " & endRowNumber & " " & myid, whereString, orderbystring, "", "", getDeletedRecords) & ")endrow2 Order By " & myid & ") And " & myid & " Not In (Select Top " & startRowNumber & " " & myid & " From (" & GetRecordSQLString(myobject, "startrow", "Top " & (startRowNumber - 1) & " " & myid, whereString, orderbystring, "", "", getDeletedRecords) & ")startrow2 Order By " & myid & "))"
            End If
        End If

        Dim mysql As String = GetRecordSQLString(myobject, "main", selectString, whereString, orderbystring, groupbystring, havingstring, getDeletedRecords) & ";"

        Dim mytable1 As DataTable = New DataTable
        Try
            Dim myquery As String = ""
            ' Uses the shared _connection, not a new one, so it must be closed before the next
            ' call; both the success and error paths close it.
            _connection.Open()
            Dim mysqlcommand As SqlClient.SqlCommand = New SqlClient.SqlCommand(mysql, _connection)
            mysqlcommand.CommandTimeout = _sqlCommandTimeout
            mysqlcommand.Parameters.Clear()
            If Not whereParams Is Nothing Then
                For Each parameter As String In whereParams.Keys
                    ' Parameter names in whereParams must match the placeholders written into
                    ' whereString.
                    mysqlcommand.Parameters.AddWithValue(parameter, whereParams.Item(parameter))
                    myquery &= parameter & "=" & whereParams(parameter) & "<br/>"
                Next
            End If
            Dim mysqladapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
            mysqladapter.SelectCommand = mysqlcommand
            mysqladapter.Fill(mytable1)
            _connection.Close()
        Catch ex As Exception
            _exceptions.Add(ex)
            If _connection.State = ConnectionState.Open Then _connection.Close()
        End Try
        Return mytable1
    End Function

    ''' <summary>
    ''' Holds one column value for one record. RecordFieldValue and Value both read and write the
    ''' same _value, so either name can be used.
    ''' </summary>
    Public Class RecordFieldValue
        Private _recordID As Integer = 0
        Private _recordField As Field = Nothing
        ''' <summary>
        ''' Friend, so code in this assembly can set the value without going through either
        ''' property.
        ''' </summary>
        Friend _value As Object = Nothing
        Public Property RecordID() As Integer
            Get
                Return _recordID
            End Get
            Set(ByVal value As Integer)
                _recordID = value
            End Set
        End Property
        Public Property RecordField() As Field
            Get
                Return _recordField
            End Get
            Set(ByVal value As Field)
                _recordField = value
            End Set
        End Property
        Public Property RecordFieldValue() As Object
            Get
                Return _value
            End Get
            Set(ByVal value As Object)
                _value = value
            End Set
        End Property
        Public Property Value() As Object
            Get
                Return _value
            End Get
            Set(ByVal value As Object)
                _value = value
            End Set
        End Property
        Public Sub New()
        End Sub
        ''' <summary>
        ''' The field supplies both the column name and the ObjectID used to group values for
        ''' updates.
        ''' </summary>
        Public Sub New(ByVal recordID As Integer, ByVal recordField As Field, ByVal recordFieldValue As Object)
            _recordID = recordID
            _recordField = recordField
            _value = recordFieldValue
        End Sub
    End Class
    ''' <summary>
    ''' Pairs a field with a message text; Message starts as an empty string rather than Nothing.
    ''' </summary>
    Public Class RecordFieldMessage
        Private _recordField As Field = Nothing
        Private _message As String = ""
        Public Property RecordField() As Field
            Get
                Return _recordField
            End Get
            Set(ByVal value As Field)
                _recordField = value
            End Set
        End Property
        Public Property Message() As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal recordField As Field, ByVal message As String)
            _recordField = recordField
            _message = message
        End Sub
    End Class
    ''' <summary>
    ''' Pairs an object's ID with a DataTable of its record rows; RecordData is Nothing until it is
    ''' set.
    ''' </summary>
    Public Class RecordObjectData
        Private _objectID As Integer = 0
        Private _recordData As DataTable = Nothing
        Public Property ObjectID() As Integer
            Get
                Return _objectID
            End Get
            Set(ByVal value As Integer)
                _objectID = value
            End Set
        End Property
        Public Property RecordData() As DataTable
            Get
                Return _recordData
            End Get
            Set(ByVal value As DataTable)
                _recordData = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal objectID As Integer, ByVal recordData As DataTable)
            _objectID = objectID
            _recordData = recordData
        End Sub
    End Class
    ''' <summary>
    ''' Pairs an object ID with an external field ID; both default to 0.
    ''' </summary>
    Public Class RecordExternalFieldIDMap
        Private _objectID As Integer = 0
        Private _externalFieldID As Integer = 0
        Public Property ObjectID() As Integer
            Get
                Return _objectID
            End Get
            Set(ByVal value As Integer)
                _objectID = value
            End Set
        End Property
        Public Property ExternalFieldID() As Integer
            Get
                Return _externalFieldID
            End Get
            Set(ByVal value As Integer)
                _externalFieldID = value
            End Set
        End Property
        Public Sub New()
        End Sub
        Public Sub New(ByVal objectID As Integer, ByVal externalFieldID As Integer)
            _objectID = objectID
            _externalFieldID = externalFieldID
        End Sub
    End Class
End Class
