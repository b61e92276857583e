Imports Core.Enums
Imports Core.Extensions
Imports Core.Libraries

Imports System.Data.SqlClient
Imports System.Data
Imports Microsoft.VisualBasic.FileIO
Imports System.Linq.Expressions


Partial Public Class Objects
    Inherits BaseBal

    ''' <summary>
    ''' Groups the values by object and then by record, builds one parameterised INSERT per record
    ''' plus a statement capturing its new identity, and runs them in one round trip per batch of
    ''' 200 records. It returns a success item holding one Record per inserted row, or a failure
    ''' item with the exception text from the first batch that throws.
    ''' </summary>
    Private Function InsertObjectRecordFieldValues(recordfieldvalues As List(Of RecordFieldValue)) As Libraries.ReturnItem
        Dim rtnItem As New Libraries.ReturnItem(True)
        Dim objectfieldvalues As New Hashtable, objectrecords As Hashtable
        Dim objectID As Integer
        Dim batchRecordCount As Integer = 0
        For Each rfv As RecordFieldValue In recordfieldvalues
            ' The first pass builds object ID to (record ID to list of values), so values that
            ' share an object and record ID are merged into a single insert.
            If Not objectfieldvalues.ContainsKey(rfv.RecordField.ObjectID) Then objectfieldvalues.Add(rfv.RecordField.ObjectID, New Hashtable)
            If Not CType(objectfieldvalues(rfv.RecordField.ObjectID), Hashtable).ContainsKey(rfv.RecordID) Then CType(objectfieldvalues(rfv.RecordField.ObjectID), Hashtable).Add(rfv.RecordID, New List(Of RecordFieldValue))
            CType(CType(objectfieldvalues(rfv.RecordField.ObjectID), Hashtable)(rfv.RecordID), List(Of RecordFieldValue)).Add(rfv)
        Next
        Dim sqlInsertStatements As New Hashtable, sqlParameters As New Hashtable
        Dim batchCount As Integer = 0
        ' Hashtable keys have no defined order, so which objects' records land together in a batch
        ' depends on how the keys enumerate.
        For Each _objectID As Integer In objectfieldvalues.Keys
            ' The object helper is used here only to ask whether the object has an owner field.
            Dim objectBal As New [Object](_objectID, _connectionString, _currentuserID)
            ' parmCount runs across all records of this object and is not reset per record;
            ' together with batchCount it keeps parameter names unique within a batch.
            Dim parmCount As Integer = 0

            objectrecords = CType(objectfieldvalues(_objectID), Hashtable)
            If Not objectrecords Is Nothing Then
                For Each _recordID As Integer In objectrecords.Keys
                    ' objectID holds the batch number here, counting from 1. A new batch starts
                    ' when the current one already holds ITEMSPERBATCH records or when this
                    ' record's parameters would take it past the server's limit of 2100 per
                    ' command. batchCount runs across all objects, so one batch can mix records
                    ' from several objects.
                    Dim recordParamCount As Integer = CType(objectrecords(_recordID), List(Of RecordFieldValue)).Count + 6
                    ' The test runs before the increments, so the first record of each batch
                    ' creates that batch's statement list and parameter table.
                    If objectID = 0 OrElse batchRecordCount >= ITEMSPERBATCH OrElse _
                        CType(sqlParameters(objectID), Hashtable).Count + recordParamCount > 2100 Then
                        objectID += 1
                        batchRecordCount = 0
                        sqlInsertStatements.Add(objectID, New List(Of String))
                        sqlParameters.Add(objectID, New Hashtable)
                    End If
                    batchRecordCount += 1
                    ' The increment comes before any names are built, so record suffixes start at
                    ' 1 and stay unique for the whole call.
                    batchCount += 1
                    'hack. assume all fields are from same object
                    Dim recordfield As Field = CType(objectrecords(_recordID), List(Of RecordFieldValue)).Item(0).RecordField
                    Dim alST As List(Of RecordFieldValue) = CType(objectrecords(_recordID), List(Of RecordFieldValue))
                    Dim fieldNames As New List(Of String), fieldParameters As New List(Of String)
                    For Each recordfieldvalue As RecordFieldValue In alST
                        parmCount += 1
                        Dim _fieldName As String = recordfieldvalue.RecordField.Name

                        ' Lookup-name fields are written to the ID column, for example
                        ' "Account__Name" becomes "AccountID".
                        If recordfieldvalue.RecordField.FieldTypeID = FieldTypes.LookupName Then _fieldName = Replace(_fieldName, "__Name", "ID")
                        ' The identity and audit columns are skipped here because the database
                        ' generates ID and the audit columns are filled below from the current
                        ' user and the clock.
                        If Not (_fieldName.Equals("ID", StringComparison.OrdinalIgnoreCase) Or _fieldName.Equals("LastModifiedByID", StringComparison.OrdinalIgnoreCase) Or _
                            _fieldName.Equals("LastModifiedDate", StringComparison.OrdinalIgnoreCase) Or _fieldName.Equals("CreatedByID", StringComparison.OrdinalIgnoreCase) Or _
                            _fieldName.Equals("CreatedDate", StringComparison.OrdinalIgnoreCase)) Then

                            ' The column name is bracket-quoted, and any "]" inside it is doubled
                            ' to "]]".
                            fieldNames.Add("[" & Replace(_fieldName, "]", "]]") & "]")
                            fieldParameters.Add("@myparamvalue_" & batchCount & "_" & parmCount)

                            ' A date equal to 1 Jan 1900 counts as empty and is sent as NULL.
                            If recordfieldvalue.RecordField.FieldTypeID = FieldTypes.DateTime Then
                                If Not recordfieldvalue._value.Equals(#1/1/1900#) Then
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, recordfieldvalue._value)
                                Else
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, System.DBNull.Value)
                                End If
                            ElseIf recordfieldvalue.RecordField.FieldTypeID = FieldTypes.Date Then
                                If Not recordfieldvalue._value.Equals(#1/1/1900#) Then
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, recordfieldvalue._value)
                                Else
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, System.DBNull.Value)
                                End If
                            ElseIf (recordfieldvalue.RecordField.FieldTypeID = FieldTypes.Lookup Or recordfieldvalue.RecordField.FieldTypeID = FieldTypes.LookupName) Then
                                ' A non-numeric lookup value becomes 0, and 0 or less is sent as
                                ' NULL, so a blank lookup is stored as NULL.
                                If IsNumeric(recordfieldvalue._value) = False Then recordfieldvalue._value = 0
                                If recordfieldvalue._value > 0 Then
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, recordfieldvalue._value)
                                Else
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, System.DBNull.Value)
                                End If
                            ElseIf recordfieldvalue.RecordField.FieldTypeID = FieldTypes.Boolean Then
                                ' Only "1" or "True", trimmed and compared case-insensitively,
                                ' gives 1. Any other text, such as "yes" or "0", gives 0.
                                CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, _
                                                        IIf(String.Compare(Trim(recordfieldvalue._value.ToString()), "1", True) = 0 Or _
                                                        String.Compare(Trim(recordfieldvalue._value.ToString()), "True", True) = 0, 1, 0))
                            ElseIf recordfieldvalue.RecordField.FieldTypeID = FieldTypes.Number Then
                                ' Non-numeric text in a number field is sent as NULL instead of
                                ' raising a conversion error.
                                If IsNumeric(recordfieldvalue._value) = True Then
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, recordfieldvalue._value)
                                Else
                                    CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, System.DBNull.Value)
                                End If
                            Else
                                ' Values of all other field types are passed through as they are,
                                ' and AddWithValue infers the SQL type from the .NET value.
                                CType(sqlParameters(objectID), Hashtable).Add("@myparamvalue_" & batchCount & "_" & parmCount, recordfieldvalue._value)
                            End If
                        End If
                    Next
                    ' When the object has an owner field, the current user is written as OwnerID.
                    If objectBal.HasField("Owner__Name") Then
                        fieldNames.Add("[OwnerID]")
                        fieldParameters.Add("@ownerID_" & batchCount)
                        CType(sqlParameters(objectID), Hashtable).Add("@ownerID_" & batchCount, _currentuserID)
                    End If
                    ' The four audit columns always come first, and the separating comma is added
                    ' only when other columns follow. A record whose fields were all skipped
                    ' therefore still inserts with just the audit columns.
                    CType(sqlInsertStatements(objectID), List(Of String)).Add("Insert Into [" & Replace(recordfield.Object__Name, "]", "]]") & "]" & _
                                                   " (createdByID,lastModifiedByID,CreatedDate,LastModifiedDate" & IIf(fieldNames.Count > 0, ",", "") & String.Join(",", fieldNames.ToArray) & ")" & _
                                                   " Values (@createdByID_" & batchCount & ",@lastModifiedByID_" & batchCount & ",@CreatedDate_" & batchCount & ",@LastModifiedDate_" & batchCount & IIf(fieldParameters.Count > 0, ",", "") & String.Join(",", fieldParameters.ToArray) & ");")
                    ' SCOPE_IDENTITY() runs directly after its insert, so it captures that row's
                    ' new identity. The caller's record ID is stored as InsertedGroupID so each
                    ' result row maps back to the record it came from.
                    CType(sqlInsertStatements(objectID), List(Of String)).Add("Insert Into @InsertedIDTable ([ObjectID], [RecordID], [TransactionID], [IsSuccess], [Message],[InsertedGroupID]) Select " & _
                                                                              _objectID & ", SCOPE_IDENTITY(), 0,1,''," & _recordID & ";")

                    CType(sqlParameters(objectID), Hashtable).Add("@createdByID_" & batchCount, _currentuserID)
                    CType(sqlParameters(objectID), Hashtable).Add("@lastModifiedByID_" & batchCount, _currentuserID)
                    ' Each date comes from its own call to UtcNow, so CreatedDate and
                    ' LastModifiedDate can differ by a few ticks.
                    CType(sqlParameters(objectID), Hashtable).Add("@CreatedDate_" & batchCount, Date.UtcNow)
                    CType(sqlParameters(objectID), Hashtable).Add("@LastModifiedDate_" & batchCount, Date.UtcNow)
                    CType(sqlParameters(objectID), Hashtable).Add("@ID_" & batchCount, _recordID)
                Next
            End If
        Next
        ' Each batch runs on its own connection in its own transaction, with no transaction
        ' spanning batches, so every batch commits or fails as a whole, independently.
        For Each batchID As Integer In sqlInsertStatements.Keys
            Dim sqlStatements As List(Of String) = CType(sqlInsertStatements(batchID), List(Of String))
            Dim paramHash As Hashtable = CType(sqlParameters(batchID), Hashtable)
            If sqlStatements.Count > 0 Then
                Try
                    Dim dt As New DataTable

                    ' The Using block closes the connection even when Fill throws.
                    Using _connection As New SqlConnection(_connectionString)
                        _connection.Open()
                        Dim command As New SqlClient.SqlCommand
                        command.Connection = _connection
                        command.CommandTimeout = _sqlCommandTimeout
                        command.Parameters.Clear()
                        If Not paramHash Is Nothing Then
                            For Each _key As String In paramHash.Keys
                                command.Parameters.AddWithValue(_key, paramHash(_key))
                            Next
                        End If
                        ' The table variable is declared first so that every statement in the
                        ' batch can insert into it. The final SELECT is the only statement that
                        ' produces rows, so it alone fills dt. With XACT_ABORT an insert that fails
                        ' rolls back the batch's earlier inserts too.
                        command.CommandText = "Set XACT_ABORT On;Declare @InsertedIDTable Table ([ObjectID] int, [RecordID] int, [TransactionID] int, [IsSuccess] bit, [Message] nvarchar(4000), [InsertedGroupID] int);Begin Transaction;" & String.Join("", sqlStatements.ToArray) & "Commit Transaction;Select * From @InsertedIDTable;"
                        Dim da As New SqlDataAdapter
                        da.SelectCommand = command
                        da.Fill(dt)
                        _connection.Close()
                    End Using

                    ' New record IDs are grouped by object so that access registration runs once
                    ' per object for each batch.
                    Dim insertedObjectRecords As New Dictionary(Of Integer, List(Of Integer))
                    For Each dr As DataRow In dt.Rows
                        ' RecordID in the result holds the new identity rather than the caller's
                        ' record ID, which is kept in InsertedGroupID.
                        Dim record As New Libraries.ReturnItem.Record(CInt(dr("RecordID")), CInt(dr("ObjectID")), dr("Message").ToString, True, CBool(dr("IsSuccess")))
                        record.InsertedGroupID = CInt(dr("InsertedGroupID"))
                        rtnItem.AddRecord(record)

                        If Not insertedObjectRecords.ContainsKey(CInt(dr("ObjectID"))) Then insertedObjectRecords.Add(CInt(dr("ObjectID")), New List(Of Integer))
                        insertedObjectRecords(CInt(dr("ObjectID"))).Add(CInt(dr("RecordID")))
                    Next
                    For Each _objectID As Integer In insertedObjectRecords.Keys
                        ' Access is registered only after the batch's rows have been read back,
                        ' and only for rows that came back from that batch.
                        Me.InsertSystemJobRecordAccesses(_objectID, insertedObjectRecords(_objectID), True)
                    Next
                Catch ex As Exception
                    If _connection.State = ConnectionState.Open Then
                        _connection.Close()
                    End If
                    ' A failure returns at once, so later batches are never run. The failed batch
                    ' leaves no rows; batches that already ran stay in the database, and their
                    ' records are not included in the returned item.
                    Return New Libraries.ReturnItem(False, ex.ToString, 0)
                End Try
            End If
        Next
        ' This line is reached only when every batch succeeded, and the item then holds the
        ' records from all batches.
        Return rtnItem
    End Function

    
End Class
