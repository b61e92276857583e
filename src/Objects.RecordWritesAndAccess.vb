Imports Core.Libraries

Partial Public Class Objects
    Inherits BaseBal

    ''' <summary>
    ''' Resolves external IDs to system IDs. The first loop loads each mapped object and collects,
    ''' across all maps, the first value seen for each distinct non-blank external ID string. The
    ''' second loop appends a value for the owning object's ID field holding the matched system ID,
    ''' with the same RecordID. The input list is changed in place and also returned. Example: a
    ''' value "X-7" on record 1 that maps to system ID 42 adds (1, ID field, 42).
    ''' </summary>
    Public Function ParseSystemIDRecordFieldValues(ByVal recordfieldvalues As List(Of RecordFieldValue), ByVal externalIDMaps As List(Of RecordExternalFieldIDMap)) As List(Of RecordFieldValue)
        ' Keys are compared against the value's ToString, so the external ID is matched as text.
        Dim externalIDToSystemIDMap As Hashtable = GetExternalIDToSystemIDMaps(recordfieldvalues, externalIDMaps)
        Dim externalIDToExternalIDRecordFieldValuesMap As New Hashtable
        Dim objectIDToObjectMap As New Hashtable

        For Each externalIDMap As RecordExternalFieldIDMap In externalIDMaps
            Dim _object As New [Object](externalIDMap.ObjectID, _connectionString, _currentuserID)
            ' A map whose object does not load (ID 0 or less) is skipped without error.
            If _object.ID > 0 Then
                ' Cached so the second loop can reach the ID field of the object that owns each
                ' matched value.
                If Not objectIDToObjectMap.ContainsKey(_object.ID) Then
                    objectIDToObjectMap.Add(_object.ID, _object)
                End If
                Dim externalField As Field = _object.GetField(externalIDMap.ExternalFieldID)
                ' A mapped field that is missing or not flagged as an external ID aborts the whole
                ' call with an exception, before anything is appended.
                If externalField.ID > 0 And externalField.IsExternalID Then
                    For Each recordFieldValue As RecordFieldValue In recordfieldvalues
                        ' Value must not be Nothing, because ToString is called on it. Empty and
                        ' whitespace-only values are ignored.
                        If recordFieldValue.RecordField.ID = externalField.ID And Len(Trim(recordFieldValue.Value.ToString)) > 0 Then
                            ' The key is only the value text, so the same external ID under two
                            ' objects or two records keeps only the first value found.
                            If Not externalIDToExternalIDRecordFieldValuesMap.ContainsKey(recordFieldValue.Value.ToString) Then
                                externalIDToExternalIDRecordFieldValuesMap.Add(recordFieldValue.Value.ToString, recordFieldValue)
                            End If
                        End If
                    Next
                Else
                    Throw New Exception("Invalid External ID")
                End If
            End If
        Next

        ' External IDs with no system match get no ID value, so UpsertObjectRecords later treats
        ' their records as inserts.
        For Each _str As String In externalIDToExternalIDRecordFieldValuesMap.Keys
            Dim _recordfieldvalue As RecordFieldValue = externalIDToExternalIDRecordFieldValuesMap(_str)

            If externalIDToSystemIDMap.ContainsKey(_str) Then
                ' Read from the map, which converts it implicitly to Integer.
                Dim ID As Integer = externalIDToSystemIDMap(_str)
                ' Relies on the value's field belonging to one of the objects cached in the first
                ' loop.
                Dim _object As [Object] = objectIDToObjectMap(_recordfieldvalue.RecordField.ObjectID)
                ' The loop walks the hashtable's keys rather than recordfieldvalues, so adding to
                ' the list here does not disturb the enumeration.
                recordfieldvalues.Add(New RecordFieldValue(_recordfieldvalue.RecordID, _object.GetField("ID"), ID))

            End If


        Next

        Return recordfieldvalues
    End Function

    ''' <summary>
    ''' Validates the whole list with the Insert event first; any message fails the call and nothing
    ''' is written. InsertObjectRecordFieldValues returns one record per inserted record, carrying
    ''' the RecordID the values were grouped by as InsertedGroupID. Each value gets its record's new
    ''' ID, also written into the ID field value, so the history rows refer to the new records.
    ''' </summary>
    Public Function InsertObjectRecords(ByVal recordfieldvalues As List(Of RecordFieldValue)) As ReturnItem
        Dim returnItem As ReturnItem

        ' Any message from validation counts as failure, whatever Value the validator itself
        ' reports.
        Dim validationReturnItem As New ReturnItem(True)
        For Each _message As String In ValidateRecordFieldValues(recordfieldvalues, ActionEvents.Insert).GetMessages
            validationReturnItem.Value = False
            validationReturnItem.AddMessage(_message)
        Next

        If validationReturnItem.Value Then
            returnItem = InsertObjectRecordFieldValues(recordfieldvalues)
            If returnItem.Value Then
                For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
                    ' Each value receives the new ID of the record it was grouped into.
                    For Each record As ReturnItem.Record In returnItem.GetRecords
                        If record.InsertedGroupID = recordfieldvalue.RecordID And record.ObjectID = recordfieldvalue.RecordField.ObjectID Then
                            recordfieldvalue.RecordID = record.ID
                            Exit For
                        End If
                    Next
                Next
                For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
                    If recordfieldvalue.RecordField.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                        recordfieldvalue.Value = recordfieldvalue.RecordID
                    End If
                Next
                ' Nothing is passed as prior data because a new record has no earlier state to
                ' compare against.
                Dim _returnItem As ReturnItem = InsertObjectRecordFieldHistories(recordfieldvalues, Nothing)
                ' A history failure does not remove the inserted values. The caller sees Value
                ' False, a single record with ID 0, and the history messages.
                If Not _returnItem.Value Then
                    returnItem.Value = False
                    returnItem.ClearRecords()
                    returnItem.AddRecord(New ReturnItem.Record(0))

                    For Each _message As String In _returnItem.GetMessages
                        returnItem.AddMessage(_message)
                    Next
                End If
            End If

            Return returnItem
        Else
            Return validationReturnItem
        End If

    End Function

    ''' <summary>
    ''' Validates with the Update event. It then snapshots the current rows of every touched record
    ''' before writing, updates the values, and writes histories against the snapshot so old and new
    ''' values can be compared.
    ''' </summary>
    Public Function UpdateObjectRecords(ByVal recordfieldvalues As List(Of RecordFieldValue)) As ReturnItem
        ' Starts as True; any validation message switches it to False and skips every write.
        Dim returnItem As New ReturnItem(True)

        For Each _message As String In ValidateRecordFieldValues(recordfieldvalues, ActionEvents.Update).GetMessages
            returnItem.Value = False
            returnItem.AddMessage(_message)
        Next


        If returnItem.Value Then
            Dim objectIDToIDsMap As New Hashtable

            For Each recordfieldvalue In recordfieldvalues
                ' Records are identified only by their ID field value. A record sent without one
                ' is not included in the snapshot.
                If recordfieldvalue.RecordField.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
                    If Not objectIDToIDsMap.ContainsKey(recordfieldvalue.RecordField.ObjectID) Then
                        objectIDToIDsMap.Add(recordfieldvalue.RecordField.ObjectID, New List(Of Integer))
                    End If
                    ' Value is narrowed implicitly to Integer, so a non-numeric ID value throws
                    ' here.
                    CType(objectIDToIDsMap(recordfieldvalue.RecordField.ObjectID), List(Of Integer)).Add(recordfieldvalue.Value)
                End If
            Next

            ' Must be read before UpdateObjectRecordFieldValues runs, or the history would compare
            ' the new values against themselves.
            Dim rdod As New List(Of RecordObjectData)
            For Each objectID As Integer In objectIDToIDsMap.Keys
                rdod.AddRange(GetRecordObjectDatas(objectID, objectIDToIDsMap(objectID)))
            Next


            ' Replaces the validation item, so a failed update returns the update's own messages.
            returnItem = UpdateObjectRecordFieldValues(recordfieldvalues)
            If returnItem.Value Then
                Dim _returnItem As ReturnItem = InsertObjectRecordFieldHistories(recordfieldvalues, rdod)
                If Not _returnItem.Value Then
                    returnItem.Value = False
                    returnItem.ClearRecords()
                    returnItem.AddRecord(New ReturnItem.Record(0))

                    For Each _message As String In _returnItem.GetMessages
                        returnItem.AddMessage(_message)
                    Next
                End If
            End If

        End If

        Return returnItem
    End Function

    ''' <summary>
    ''' Resolves external IDs first, then splits the values by RecordID. Records that now carry an
    ''' ID field value are updated, and all others are inserted. Example: record 1 matched system ID
    ''' 42 and gains an ID value, so it goes to update; record 2 had no match, so it goes to insert.
    ''' Only Value and messages are merged into the result.
    ''' </summary>
    Public Function UpsertObjectRecords(ByVal recordfieldvalues As List(Of RecordFieldValue), ByVal externalIDMaps As List(Of RecordExternalFieldIDMap)) As ReturnItem
        Dim returnItem As New ReturnItem(True)

        recordfieldvalues = ParseSystemIDRecordFieldValues(recordfieldvalues, externalIDMaps)

        Dim recordIDs As New List(Of Integer)
        For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
            ' Case-insensitive comparison, so "id" and "ID" both mark an existing record.
            If String.Compare(recordfieldvalue.RecordField.Name, "ID", True) = 0 Then
                If Not recordIDs.Contains(recordfieldvalue.RecordID) Then
                    recordIDs.Add(recordfieldvalue.RecordID)
                End If
            End If
        Next

        Dim createRecordValues As New List(Of RecordFieldValue)
        Dim updateRecordValues As New List(Of RecordFieldValue)

        For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
            ' The split is by RecordID, so all values of one record always go to the same side.
            If recordIDs.Contains(recordfieldvalue.RecordID) Then
                updateRecordValues.Add(recordfieldvalue)
            Else
                createRecordValues.Add(recordfieldvalue)
            End If
        Next

        ' Updates run first, and their outcome does not stop the inserts below.
        Dim updateReturnItem As ReturnItem = UpdateObjectRecords(updateRecordValues)
        If Not updateReturnItem.Value Then
            returnItem.Value = False
            returnItem.AddMessages(updateReturnItem.GetMessages)
        End If

        ' A partial success still returns Value False, carrying messages from both the update and
        ' the insert.
        Dim createReturnItem As ReturnItem = InsertObjectRecords(createRecordValues)
        If Not createReturnItem.Value Then
            returnItem.Value = False
            returnItem.AddMessages(createReturnItem.GetMessages)
        End If


        Return returnItem
    End Function

    ''' <summary>
    ''' Soft delete. For each ID it builds three values: the Name with a "__DELETED_" suffix and UTC
    ''' ticks, IsDeleted set to 1, and the ID itself. These are validated with the Delete event,
    ''' written through the normal update path, and recorded in history against the rows read
    ''' beforehand. Example: record 5 named "Alpha" becomes "Alpha__DELETED_" followed by the
    ''' current tick count.
    ''' </summary>
    Public Function DeleteObjectRecords(ByVal objectID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem

        Dim returnItem As New ReturnItem
        returnItem.Value = True
        Dim _object As New [Object](objectID, _connectionString, _currentuserID)
        ' An unknown object or an empty ID list returns failure with a generic message.
        If _object.ID > 0 And IDs.Count > 0 Then
            ' Current rows are read before any change, both to build the new Name and to serve as
            ' the history baseline.
            Dim rdod As List(Of RecordObjectData) = GetRecordObjectDatas(_object.ID, IDs)
            Dim idToRowMap As New Hashtable
            ' Rows of the first returned RecordObjectData are indexed by ID so each record's
            ' current Name can be found.
            For Each dr As DataRow In rdod(0).RecordData.Rows
                idToRowMap.Add(dr("ID"), dr)
            Next

            Dim NameField As Field = _object.GetField("Name")
            Dim IsDeletedField As Field = _object.GetField("IsDeleted")
            Dim IDField As Field = _object.GetField("ID")

            ' All three fields are required; if any is missing, nothing is changed.
            If Not NameField Is Nothing And Not IsDeletedField Is Nothing And Not IDField Is Nothing Then
                Dim recordfieldvalues As List(Of RecordFieldValue) = New List(Of RecordFieldValue)
                For Each ID As Integer In IDs
                    Dim nameRecordFieldValue As New RecordFieldValue
                    nameRecordFieldValue.RecordID = ID
                    nameRecordFieldValue.RecordField = NameField
                    If idToRowMap.ContainsKey(ID) Then
                        nameRecordFieldValue.Value = idToRowMap(ID)("Name").ToString & "__DELETED_" & DateTime.UtcNow.Ticks
                    Else
                        nameRecordFieldValue.Value = ID & "__DELETED_" & DateTime.UtcNow.Ticks
                    End If

                    recordfieldvalues.Add(nameRecordFieldValue)
                    ' The 1 sets the deletion flag; the ID value that follows identifies the row
                    ' for the update.
                    recordfieldvalues.Add(New RecordFieldValue(ID, IsDeletedField, 1))
                    recordfieldvalues.Add(New RecordFieldValue(ID, IDField, ID))
                Next

                For Each _message As String In ValidateRecordFieldValues(recordfieldvalues, ActionEvents.Delete).GetMessages
                    returnItem.Value = False
                    returnItem.AddMessage(_message)
                Next

                If returnItem.Value Then

                    If recordfieldvalues.Count > 0 Then

                        Dim _returnItem As ReturnItem = UpdateObjectRecordFieldValues(recordfieldvalues)
                        If _returnItem.Value Then

                            ' The pre-update snapshot lets the history show the old Name and
                            ' IsDeleted values.
                            Dim __returnItem As ReturnItem = InsertObjectRecordFieldHistories(recordfieldvalues, rdod)
                            If Not __returnItem.Value Then
                                returnItem.Value = False
                                returnItem.ClearRecords()
                                returnItem.AddRecord(New ReturnItem.Record(0))

                                For Each _message As String In __returnItem.GetMessages
                                    returnItem.AddMessage(_message)
                                Next
                            End If
                        Else
                            returnItem.Value = False
                            returnItem.ClearRecords()
                            returnItem.AddRecord(New ReturnItem.Record(0))

                            For Each _message As String In _returnItem.GetMessages
                                returnItem.AddMessage(_message)
                            Next
                        End If
                    End If


                End If
            Else
                returnItem.Value = False
                returnItem.ClearRecords()
                returnItem.AddRecord(New ReturnItem.Record(0))
                returnItem.AddMessage("Please contact your administrator. Missing fields.")
            End If

        Else
            returnItem.Value = False
            returnItem.ClearRecords()
            returnItem.AddRecord(New ReturnItem.Record(0))
            returnItem.AddMessage("Please contact your administrator")
        End If

        Return returnItem

    End Function

    ''' <summary>
    ''' Hard delete of rows from the object's table, followed by queueing an access-recalculation
    ''' job for the IDs with processImmediately False. With an unknown object or an empty list, it
    ''' returns a new ReturnItem without setting Value. Example: IDs {3, 8} on object "Invoice" give
    ''' Delete From [Invoice] Where [ID] In (3,8);
    ''' </summary>
    Public Function DeletePermanentObjectRecords(ByVal objectID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem
        Dim returnItem As New ReturnItem
        Dim _object As New [Object](objectID, _connectionString, _currentuserID)
        If _object.ID > 0 And IDs.Count > 0 Then
            Dim stringIDs As New List(Of String)
            For Each ID As Integer In IDs
                ' Each Integer is converted implicitly to String, so the In list holds only
                ' numeric text.
                stringIDs.Add(ID)
            Next
            Dim sqlQuery As String = "Delete From [" & _object.Name & "] Where [ID] In (" & String.Join(",", stringIDs.ToArray()) & ");"
            Try
                ' Called before the connection is opened, because the helper opens the same shared
                ' connection itself and reads the rows from the view. Its ReturnItem is not checked.
                InsertSystemJobRecordAccesses(_object.ID, IDs, False)
                _connection.Open()
                Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                returnItem.Value = True
            Catch ex As Exception
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                returnItem.Value = False
                returnItem.AddMessage(ex.ToString)
            End Try

        End If

        Return returnItem
    End Function


    ''' <summary>
    ''' Wraps a single record ID in a list for InsertSystemJobRecordAccesses.
    ''' </summary>
    Public Function InsertSystemJobRecordAccess(ByVal objectID As Integer, ByVal recordID As Integer, ByVal processImmediately As Boolean) As ReturnItem
        Dim recordIDs As New List(Of Integer)
        recordIDs.Add(recordID)

        Return InsertSystemJobRecordAccesses(objectID, recordIDs, processImmediately)
    End Function
    ''' <summary>
    ''' Queues one SystemJobRecordAccess row per given ID that exists in the vw view of the object.
    ''' Only active, non-setup objects of Standard type qualify; otherwise nothing is written. IDs
    ''' of 0 or less are dropped, and if none remain, no query runs. Example: IDs {0, 4, 7} produce
    ''' In (4,7), and rows are added only for those IDs present in the view.
    ''' </summary>
    Public Function InsertSystemJobRecordAccesses(ByVal objectID As Integer, ByVal recordIDs As List(Of Integer), ByVal processImmediately As Boolean) As ReturnItem
        Dim returnItem As New ReturnItem
        Dim _object As New [Object](objectID, _connectionString, _currentuserID)
        If _object.ID > 0 And recordIDs.Count > 0 And Not _object.IsSetup And _object.IsActive And _object.ObjectTypeID = ObjectTypes.Types.Standard Then
            Dim stringRecordIDs As New List(Of String)
            For Each recordID As Integer In recordIDs
                If recordID > 0 Then
                    stringRecordIDs.Add(recordID)
                End If
            Next
            If stringRecordIDs.Count > 0 Then
                ' The audit columns and the flag are parameters; the IDs are placed inline as
                ' integer text.
                Dim sqlQuery As String = "Insert Into [SystemJobRecordAccess] (OwnerID,CreatedByID,LastModifiedByID,ObjectID,RecordID, ProcessImmediately)  Select @OwnerID,@CreatedByID,@LastModifiedByID,@ObjectID,ID, @ProcessImmediately From vw" & _object.Name & " Where [ID] In (" & String.Join(",", stringRecordIDs.ToArray()) & ");"
                Try
                    _connection.Open()

                    Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
                    command.CommandTimeout = _sqlCommandTimeout
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("@OwnerID", _currentuserID)
                    command.Parameters.AddWithValue("@CreatedByID", _currentuserID)
                    command.Parameters.AddWithValue("@LastModifiedByID", _currentuserID)
                    command.Parameters.AddWithValue("@ObjectID", _object.ID)
                    ' Stored as 1 or 0.
                    command.Parameters.AddWithValue("@ProcessImmediately", IIf(processImmediately, 1, 0))
                    command.ExecuteNonQuery()
                    _connection.Close()
                    returnItem.Value = True
                Catch ex As Exception
                    If _connection.State = ConnectionState.Open Then
                        _connection.Close()
                    End If
                    returnItem.Value = False
                    returnItem.AddMessage(ex.ToString)
                End Try
            End If

        End If

        Return returnItem
    End Function

    ''' <summary>
    ''' Wraps a single setup ID in a list for InsertSystemJobObjectRecordAccessSetups.
    ''' </summary>
    Public Function InsertSystemJobObjectRecordAccessSetup(ByVal objectID As Integer, ByVal objectAccessSetupID As Integer) As ReturnItem
        Dim objectAccessSetupIDs As New List(Of Integer)
        objectAccessSetupIDs.Add(objectAccessSetupID)
        Return InsertSystemJobObjectRecordAccessSetups(objectID, objectAccessSetupIDs)
    End Function

    ''' <summary>
    ''' Queues one SystemJobRecordAccess row per given ObjectAccessSetup ID that exists in that
    ''' table, filling ObjectAccessSetupID instead of RecordID. It uses the same object checks and
    ''' positive-ID filtering as InsertSystemJobRecordAccesses.
    ''' </summary>
    Public Function InsertSystemJobObjectRecordAccessSetups(ByVal objectID As Integer, ByVal objectAccessSetupIDs As List(Of Integer)) As ReturnItem
        Dim returnItem As New ReturnItem
        Dim _object As New [Object](objectID, _connectionString, _currentuserID)
        If _object.ID > 0 And objectAccessSetupIDs.Count > 0 And Not _object.IsSetup And _object.IsActive And _object.ObjectTypeID = ObjectTypes.Types.Standard Then
            Dim stringObjectAccessSetupIDs As New List(Of String)
            For Each objectAccessSetupID As Integer In objectAccessSetupIDs
                If objectAccessSetupID > 0 Then
                    stringObjectAccessSetupIDs.Add(objectAccessSetupID)
                End If
            Next
            If stringObjectAccessSetupIDs.Count > 0 Then
                Dim sqlQuery As String = "Insert Into [SystemJobRecordAccess] (OwnerID,CreatedByID,LastModifiedByID,ObjectID,ObjectAccessSetupID)  Select @OwnerID,@CreatedByID,@LastModifiedByID,@ObjectID,ID From [ObjectAccessSetup] Where [ID] In (" & String.Join(",", stringObjectAccessSetupIDs.ToArray()) & ");"
                Try
                    _connection.Open()

                    Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
                    command.CommandTimeout = _sqlCommandTimeout
                    command.Parameters.Clear()
                    command.Parameters.AddWithValue("@OwnerID", _currentuserID)
                    command.Parameters.AddWithValue("@CreatedByID", _currentuserID)
                    command.Parameters.AddWithValue("@LastModifiedByID", _currentuserID)
                    command.Parameters.AddWithValue("@ObjectID", _object.ID)
                    command.ExecuteNonQuery()
                    _connection.Close()
                    returnItem.Value = True
                Catch ex As Exception
                    If _connection.State = ConnectionState.Open Then
                        _connection.Close()
                    End If
                    returnItem.Value = False
                    returnItem.AddMessage(ex.ToString)
                End Try


            End If
        End If

        Return returnItem
    End Function

    ''' <summary>
    ''' Queues a single object-wide SystemJobRecordAccess row carrying only ObjectID, with no record
    ''' or setup ID, under the same object checks.
    ''' </summary>
    Public Function InsertSystemJobObjectRecordAccess(ByVal objectID As Integer) As ReturnItem
        Dim returnItem As New ReturnItem
        Dim _object As New [Object](objectID, _connectionString, _currentuserID)
        If _object.ID > 0 And Not _object.IsSetup And _object.IsActive And _object.ObjectTypeID = ObjectTypes.Types.Standard Then
            Dim sqlQuery As String = "Insert Into [SystemJobRecordAccess] (OwnerID,CreatedByID,LastModifiedByID,ObjectID)  Values (@OwnerID,@CreatedByID,@LastModifiedByID,@ObjectID);"
            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@OwnerID", _currentuserID)
                command.Parameters.AddWithValue("@CreatedByID", _currentuserID)
                command.Parameters.AddWithValue("@LastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@ObjectID", _object.ID)
                command.ExecuteNonQuery()
                _connection.Close()
                returnItem.Value = True
            Catch ex As Exception
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                returnItem.Value = False
                returnItem.AddMessage(ex.ToString)
            End Try

        End If

        Return returnItem

    End Function

    ''' <summary>
    ''' Grants a group access to one record. If any ID is 0 or less, nothing is written and the
    ''' result is Value True with an empty message. Selecting from vwObject means no row is added
    ''' unless the object exists in that view. The Not Exists check skips an exact duplicate, but
    ''' the write flag is part of it. Example: granting (2, 10, 5, True) twice adds one row, and
    ''' granting (2, 10, 5, False) afterwards adds a second row.
    ''' </summary>
    Public Function InsertRecordAccess(ByVal objectID As Integer, ByVal recordID As Integer, ByVal groupID As Integer, ByVal isWriteAllowed As Boolean) As ReturnItem
        Dim value As Boolean = True
        Dim message As String = ""

        If objectID > 0 And recordID > 0 And groupID > 0 Then

            Dim sqlQuery As String = "Insert Into [RecordAccess] (createdByID,lastModifiedByID,ObjectID,RecordID,GroupID,IsWriteAllowed) Select @createdByID,@lastModifiedByID,@ObjectID,@RecordID,@GroupID,@IsWriteAllowed From vwObject Where ID=@ObjectID And Not Exists (Select ID From vwRecordAccess Where ObjectID=@ObjectID And RecordID=@RecordID And GroupID=@GroupID And IsWriteAllowed=@IsWriteAllowed);"

            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@ObjectID", objectID)
                command.Parameters.AddWithValue("@RecordID", recordID)
                command.Parameters.AddWithValue("@GroupID", groupID)
                command.Parameters.AddWithValue("@IsWriteAllowed", IIf(isWriteAllowed, 1, 0))
                command.ExecuteNonQuery()
                _connection.Close()
                value = True
            Catch ex As Exception
                ' The full exception text is returned as the message.
                message = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                value = False
            End Try

        End If


        Return New ReturnItem(value, message)
    End Function

    ''' <summary>
    ''' Removes one RecordAccess row by its ID. The affected-row count is not checked, so an ID that
    ''' does not exist still reports success.
    ''' </summary>
    Public Function DeleteRecordAccess(ByVal recordAccessID As Long) As ReturnItem
        Dim value As Boolean = True
        Dim message As String = ""

        Dim sqlQuery As String = "Delete From [RecordAccess] Where ID=@recordAccessID;"

        Try
            _connection.Open()

            Dim command As New SqlClient.SqlCommand(sqlQuery, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.AddWithValue("@recordAccessID", recordAccessID)
            command.ExecuteNonQuery()
            _connection.Close()
            value = True
        Catch ex As Exception
            message = ex.ToString
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            value = False
        End Try

        Return New ReturnItem(value, message)
    End Function

End Class
