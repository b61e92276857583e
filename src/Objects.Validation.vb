Option Compare Text

Imports System.Data.SqlClient

Partial Public Class Objects
    Inherits Libraries.BaseBal

#Region "Methods - Validations"
    ''' <summary>
    ''' Gathers the submitted values by object and record, then adds derived Boolean "__Name"
    ''' values and, on Update or Delete, the stored values of each record. It runs type,
    ''' required and uniqueness checks on the submitted list only. Field messages are translated
    ''' into the user's language. Database validation rules become one SQL batch, and every rule
    ''' whose condition is true adds its message. The result is successful exactly when no
    ''' message was collected from any source.
    ''' </summary>
    Public Function ValidateRecordFieldValues(ByVal recordfieldvalues As List(Of RecordFieldValue), ByVal actionevent As ActionEvents) As Libraries.ReturnItem
        ' Messages are collected in the order produced: translated field messages first, then
        ' messages from matching validation rules, then the text of any exception raised while
        ' running them.
        Dim errors As New List(Of String)
        Dim fieldvalues As New Hashtable(StringComparer.OrdinalIgnoreCase) 'Key/Value - Store the fieldvalues pass it to the DB/validation in the comparison

        ' Maps an object ID, as a string, to its loaded [Object] definition, with one entry
        ' per distinct object in the batch. It is read later to find sibling fields and to get
        ' the field list when expanding stored rows.
        Dim loadedobjects As New Hashtable
        ' Maps a parent object ID, as a string, to the distinct numeric record IDs referenced
        ' by Lookup or LookupName values. It is used to preload the referenced parent records
        ' into fieldvalues.
        Dim lookupfields As New Hashtable

        ' Holds the distinct object IDs of the batch as strings, in first-seen order. They are
        ' joined straight into an "ObjectID In (...)" list and used to fetch stored records.
        Dim objectnames As New List(Of String)
        ' Two-level index: ObjectID to a Hashtable of RecordID to the list of values for that
        ' record. Submitted values go in first, then derived Boolean sibling values and stored
        ' values. The rule pass therefore sees a fuller picture of each record than the
        ' per-field checks do.
        Dim recordIDs As New Hashtable

        'Define the objects list
        For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
            If Not objectnames.Contains(recordfieldvalue.RecordField.ObjectID.ToString) Then
                objectnames.Add(recordfieldvalue.RecordField.ObjectID.ToString)
                ' The definition is loaded once per object ID, and later values of the same
                ' object reuse it.
                loadedobjects.Add(recordfieldvalue.RecordField.ObjectID.ToString, New [Object](recordfieldvalue.RecordField.ObjectID, _connectionString, _currentuserID))
            End If

            'Define the recordIDs dictionary
            If Not recordIDs.ContainsKey(recordfieldvalue.RecordField.ObjectID) Then recordIDs.Add(recordfieldvalue.RecordField.ObjectID, New Hashtable)
            ' Creates the per-record list the first time a RecordID is seen, so values of one
            ' record submitted in any order end up together.
            If Not CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable).ContainsKey(recordfieldvalue.RecordID) Then CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable).Add(recordfieldvalue.RecordID, New List(Of RecordFieldValue))
            CType(CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable)(recordfieldvalue.RecordID), List(Of RecordFieldValue)).Add(recordfieldvalue)

            'Load in advanced the lookup fields values to check if the foreignkey exists
            If recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Lookup Or recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.LookupName Then
                ' Only numeric values are kept, because they are later joined unquoted into an
                ' "ID In (...)" list. An empty or textual lookup value is not preloaded.
                If IsNumeric(recordfieldvalue.Value) Then
                    If Not lookupfields.ContainsKey(recordfieldvalue.RecordField.Parent__ObjectID.ToString) Then lookupfields.Add(recordfieldvalue.RecordField.Parent__ObjectID.ToString, New List(Of String))
                    ' Duplicates are dropped so each parent record is fetched once. For
                    ' example, three values pointing at record 42 of the same parent give a
                    ' single "42".
                    If Not CType(lookupfields(recordfieldvalue.RecordField.Parent__ObjectID.ToString), List(Of String)).Contains(recordfieldvalue.Value.ToString) Then CType(lookupfields(recordfieldvalue.RecordField.Parent__ObjectID.ToString), List(Of String)).Add(recordfieldvalue.Value.ToString)
                End If
            End If
        Next

        'Take care of the Boolean field type + BooleanName Type
        For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
            ' A Boolean field may have a companion field on the same object, named with
            ' "__Name" appended. When the batch has no value for that companion on the same
            ' record, one is derived so rule criteria can refer to it.
            If recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Boolean Then
                If recordIDs.ContainsKey(recordfieldvalue.RecordField.ObjectID) Then
                    If CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable).ContainsKey(recordfieldvalue.RecordID) Then
                        'Check to see if the associated Boolean Type is well in the recordIDs as well
                        Dim obj_ As [Object] = loadedobjects(recordfieldvalue.RecordField.ObjectID.ToString)
                        ' For a field named "IsActive" this looks up "IsActive__Name". Objects
                        ' without such a field are left alone.
                        Dim fld_ As Field = obj_.GetField(recordfieldvalue.RecordField.Name & "__Name")
                        If fld_ IsNot Nothing Then
                            Dim exist__ As Boolean = False
                            ' A value submitted explicitly for the companion takes precedence
                            ' over the derived one.
                            For Each recordfieldvalue_ As RecordFieldValue In CType(CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable)(recordfieldvalue.RecordID), List(Of RecordFieldValue))
                                If recordfieldvalue_.RecordField.ID = fld_.ID And recordfieldvalue_.RecordID = recordfieldvalue.RecordID Then
                                    exist__ = True
                                    Exit For
                                End If
                            Next

                            If Not exist__ Then
                                Dim recordfieldvalue_ As New RecordFieldValue
                                recordfieldvalue_.RecordID = recordfieldvalue.RecordID
                                recordfieldvalue_.RecordField = fld_
                                ' Option Compare Text makes the comparison ignore case after
                                ' Trim. So "1", "True", "true" or " TRUE " become "True", and
                                ' anything else, including an empty value, becomes "False".
                                ' The derived value sits only in recordIDs, never in
                                ' recordfieldvalues, so the per-field loop never checks it.
                                recordfieldvalue_.Value = IIf(Trim(recordfieldvalue.Value.ToString) = "1" Or Trim(recordfieldvalue.Value.ToString) = "True", "True", "False")
                                CType(CType(recordIDs(recordfieldvalue_.RecordField.ObjectID), Hashtable)(recordfieldvalue_.RecordID), List(Of RecordFieldValue)).Add(recordfieldvalue_)
                            End If
                        End If
                    End If
                End If
            End If
        Next

        'Load the existing values in the DB into the recordfieldvalues ArrayList (only for the update and the deletion event)
        If actionevent = ActionEvents.Update Or actionevent = ActionEvents.Delete Then
            ' On Update and Delete the stored row of every touched record is merged in, so
            ' validation rules can test fields that were not submitted. On other events only
            ' submitted and derived values are available.
            For Each objectname As String In objectnames
                If IsNumeric(objectname) Then
                    ' The key is converted back to Integer because recordIDs is keyed by the
                    ' ObjectID value itself, while objectnames holds its string form.
                    Dim _recordIDs As Hashtable = recordIDs(CType(objectname, Integer))
                    Dim IDs As New List(Of Integer)
                    If _recordIDs IsNot Nothing Then
                        For Each recordid As Integer In _recordIDs.Keys
                            If IsNumeric(recordid) Then IDs.Add(recordid)
                        Next
                    End If
                    ' Fetches the stored rows for this object, restricted to the record IDs
                    ' present in the batch.
                    Dim records As List(Of RecordObjectData) = GetRecordObjectDatas(objectname, IDs)

                    If records IsNot Nothing Then
                        For Each record As RecordObjectData In records
                            ' The loaded definition decides which columns are read: one value
                            ' is built per defined field for every returned row.
                            Dim _object As [Object] = loadedobjects(record.ObjectID.ToString)
                            For Each _row As DataRow In record.RecordData.Rows
                                For Each objectfield As Field In _object.Fields
                                    Dim recordfieldvalue As New RecordFieldValue
                                    recordfieldvalue.RecordID = _row("ID")
                                    recordfieldvalue.RecordField = objectfield
                                    If objectfield.FieldTypeID = Enums.FieldTypes.LookupName Then
                                        ' The stored value of a LookupName field is taken from
                                        ' the matching ID column, so it carries a numeric key
                                        ' like the Lookup field. For example, "Account__Name"
                                        ' reads column "AccountID".
                                        recordfieldvalue.Value = _row.Item(Replace(objectfield.Name, "__Name", "ID")).ToString
                                    Else
                                        ' The column is read by the field name, so every
                                        ' defined field is expected to exist as a column of
                                        ' the returned row. A DBNull becomes an empty string
                                        ' through ToString.
                                        recordfieldvalue.Value = _row.Item(objectfield.Name).ToString
                                    End If

                                    Dim exist As Boolean = False
                                    ' Each returned row ID is expected to be one of the
                                    ' requested record IDs, so its list already exists in
                                    ' recordIDs.
                                    For Each recordfieldvalue_ As RecordFieldValue In CType(CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable)(recordfieldvalue.RecordID), List(Of RecordFieldValue))
                                        If recordfieldvalue_.RecordField.ID = recordfieldvalue.RecordField.ID And recordfieldvalue_.RecordID = recordfieldvalue.RecordID Then
                                            exist = True
                                            Exit For
                                        End If
                                    Next

                                    ' Stored values only fill gaps: a field the caller
                                    ' submitted keeps the submitted value. Rules therefore see
                                    ' the record as it would be after the change.
                                    If Not exist Then
                                        CType(CType(recordIDs(recordfieldvalue.RecordField.ObjectID), Hashtable)(recordfieldvalue.RecordID), List(Of RecordFieldValue)).Add(recordfieldvalue)
                                        ' Stored lookup keys are queued for preloading just
                                        ' like submitted ones, so rules can also reach parent
                                        ' fields of lookups that did not change.
                                        If recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Lookup Or recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.LookupName Then
                                            If IsNumeric(recordfieldvalue.Value) Then
                                                If Not lookupfields.ContainsKey(recordfieldvalue.RecordField.Parent__ObjectID.ToString) Then lookupfields.Add(recordfieldvalue.RecordField.Parent__ObjectID.ToString, New List(Of String))
                                                If Not CType(lookupfields(recordfieldvalue.RecordField.Parent__ObjectID.ToString), List(Of String)).Contains(recordfieldvalue.Value.ToString) Then CType(lookupfields(recordfieldvalue.RecordField.Parent__ObjectID.ToString), List(Of String)).Add(recordfieldvalue.Value.ToString)
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                        Next
                    End If
                End If
            Next
        End If

        'an easy way to retrieve the field.name based on the ID could be useful
        Dim _fields As New Hashtable
        ' Loads every field definition of the batch's objects, keyed by field ID string. These
        ' drive the uniqueness check and are the full set of names that rule criteria may
        ' contain. With no values at all the table stays empty.
        If objectnames.Count > 0 Then
            Dim fieldcriterias As New List(Of String)
            Dim parameters As New Hashtable
            ' Example: objects 3 and 7 give the criterion "ObjectID In (3,7)".
            fieldcriterias.Add("ObjectID In (" & String.Join(",", objectnames.ToArray) & ")")
            ' The parameter table stays empty because the ID list is written straight into the
            ' criterion.
            Dim data As DataTable = New Fields(_connectionString, _currentuserID).GetFields("*", String.Join(" And ", fieldcriterias.ToArray), parameters, "", 0, 0)
            For Each row As DataRow In data.Rows
                Dim newfield As New Field(_connectionString, _currentuserID)
                newfield.LoadDataRow(row)
                _fields.Add(row("ID").ToString, newfield)
            Next
        End If

        ' Preloads the parent records named by lookup values. Every column of each loaded
        ' parent row is stored in fieldvalues under "ObjectName__FieldName_RecordID", so a
        ' rule criterion on a parent field can later be bound to a concrete value.
        For Each objectname As String In lookupfields.Keys
            If Len(Trim(objectname)) > 0 Then
                Dim data As List(Of String) = lookupfields(objectname)
                If data IsNot Nothing Then
                    If data.Count > 0 Then
                        Dim _object As New [Object](CInt(objectname), _connectionString, _currentuserID)
                        ' A parent whose loaded ID is not positive is skipped and contributes
                        ' no values.
                        If _object.ID > 0 Then
                            'let's give a shot
                            Dim campaigns As New List(Of String)
                            Dim parameters As New Hashtable
                            ' For lookup values 42 and 57 the criterion becomes "ID In
                            ' (42,57)".
                            campaigns.Add("ID In (" & String.Join(",", data.ToArray) & ")")
                            'Load the data records
                            Dim dataCampaigns As DataTable = New Objects(_connectionString, _currentuserID).GetObjectRecords(_object.Name, "*", String.Join(" And ", campaigns.ToArray), parameters, "", 0, 0, "", "")
                            For Each row As DataRow In dataCampaigns.Rows
                                For Each fld As Field In _object.Fields
                                    ' For a parent object "Companies", field "Industry" and
                                    ' row 42, the key is "Companies__Industry_42".
                                    Dim key As String = _object.Name & "__" & fld.Name & "_" & row("ID").ToString
                                    ' The first value stored under a key is kept.
                                    If Not fieldvalues.ContainsKey(key) Then
                                        Try
                                            ' A field whose name is not a column of the returned
                                            ' row raises an error here. The exception is
                                            ' swallowed, so that field simply has no entry.
                                            fieldvalues.Add(key, row(fld.Name).ToString)
                                        Catch ex As Exception
                                            'not worth throwing exceptions
                                        End Try
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End If
        Next

        ' n is the 1-based position of a value in the submitted list and keys rfieldmessages,
        ' so each message stays tied to the value that caused it.
        Dim n As Integer = 0
        Dim rfieldmessages As New Dictionary(Of Integer, RecordFieldMessage)
        For Each recordfieldvalue As RecordFieldValue In recordfieldvalues
            n += 1
            ' Looked up by field ID from the definitions loaded above. The uniqueness check
            ' uses it for the column and object names.
            Dim currentfield As Field = _fields(recordfieldvalue.RecordField.ID.ToString)

            ' Boolean and BooleanName values pass without a check. Any field type not listed
            ' below also passes unchecked, apart from uniqueness.
            If recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Boolean Then
                'Nothing - fine (maybe change on this?)
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.BooleanName Then
                'Skipping (at least for now)
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.ComboBox Then
                If recordfieldvalue.RecordField.IsRequired Then
                    ' Trim before Len means a value made only of spaces counts as empty.
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Currency Then
                ' Format checks run only on non-empty values. An empty optional field passes,
                ' and an empty required one is caught by the IsRequired test that follows.
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    ' A non-numeric amount, such as "12a", is reported with the IsRequired
                    ' message key, the same one used for a missing value.
                    If Not IsNumeric(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))

                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Date Then
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    ' Date and DateTime use the same Tools check and differ only in the
                    ' message key.
                    If Not Libraries.Tools.IsValidDate(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsNotAValidDate"))
                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.DateTime Then
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    If Not Libraries.Tools.IsValidDate(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsNotAValidDateTime"))
                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Email Then
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    ' Libraries.Tools.IsValidEmail judges the address format itself.
                    If Not Libraries.Tools.IsValidEmail(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsNotAValidEmail"))
                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.EncryptedText Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Lookup Or recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.LookupName Then
                ' Required lookups need a numeric, non-zero key. "" and "abc" fail the
                ' IsNumeric test, "0" fails the zero test, and "42" passes.
                If recordfieldvalue.RecordField.IsRequired Then
                    'Check if it is a number
                    If Not IsNumeric(recordfieldvalue.Value) Then
                        rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                    Else
                        ' Only numeric values reach the conversion, and a key of 0 is treated
                        ' like an empty value.
                        If CType(recordfieldvalue.Value, Integer) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                    End If
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.MultiSelectlist Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Number Then
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    ' Number and Percent follow the same pattern as Currency: non-empty,
                    ' non-numeric values get the IsRequired message key.
                    If Not IsNumeric(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Password Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Percent Then
                If Len(Trim(recordfieldvalue.Value.ToString)) > 0 Then
                    If Not IsNumeric(recordfieldvalue.Value.ToString) Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If

                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Phone Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Selectlist Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Text Or recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.TextLong Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            ElseIf recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.TextRich Then
                If recordfieldvalue.RecordField.IsRequired Then
                    If Len(Trim(recordfieldvalue.Value.ToString)) = 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__IsRequired"))
                End If
            End If

            'A check of Uniqueness at the Field Level
            If recordfieldvalue.RecordField.IsUniqueEnforced Then
                ' Uniqueness is checked against stored records. The check fails when another
                ' record (a different ID from this RecordID) holds the same non-empty value in
                ' the field's column. A value whose RecordID matches no stored row is compared
                ' with every row.
                Dim uniquecriterias As New List(Of String)
                Dim parameters As New Hashtable
                uniquecriterias.Add("[ID]<>@uniqueenforcedID")
                uniquecriterias.Add("IsNull([" & currentfield.Name & "],'')<>''") 'Must be filled to make sense (IsUnique is only if IsEncrypted=0)
                uniquecriterias.Add("[" & currentfield.Name & "]=@uniqueenforcedvalue")
                ' The record ID and the value are bound as parameters. Only the column name,
                ' taken from the field definition, is written into the criterion.
                parameters.Add("@uniqueenforcedID", recordfieldvalue.RecordID)
                parameters.Add("@uniqueenforcedvalue", recordfieldvalue.Value.ToString)
                ' currentfield.Object__Name names the set of records searched, so the check
                ' spans all records of the field's object. Any row found means the value is
                ' already taken.
                Dim data As DataTable = GetAllObjectRecords(currentfield.Object__Name, "*", String.Join(" And ", uniquecriterias.ToArray), parameters, "", 0, 0, "", "")
                If data.Rows.Count > 0 Then rfieldmessages.Add(n, New RecordFieldMessage(recordfieldvalue.RecordField, "Core__Message__MustBeUnique"))
            End If

        Next

        ' Maps a validation rule ID, as a string, to the SQL condition built from its
        ' criteria, with field references rewritten into parameters. All conditions are
        ' evaluated together in one batch at the end.
        Dim criteriavalidations As New Hashtable 'validationID - criteria
        ' One parameter set is shared by every rule of every record, because all conditions
        ' run in a single command. Parameter names carry the rule's criteria ID and the
        ' running counter c_, which is shared too, so no two records or rules reuse a name.
        Dim parameters_ As New Hashtable
        Dim c_ As Integer = 0
        Dim criterias_ As New Criterias(_connectionString, _currentuserID)

        For Each objectID As Integer In recordIDs.Keys
            Dim recordids_ As Hashtable = recordIDs(objectID)
            If recordids_ IsNot Nothing Then
                For Each recordid As Integer In recordids_.Keys
                    Dim recordfieldvalues_ As List(Of RecordFieldValue) = recordids_(recordid)
                    ' The rules for this object and action event are fetched again for every
                    ' record of the object.
                    Dim validationrules As DataTable = GetValidations(objectID, actionevent)

                    For Each validationrow As DataRow In validationrules.Rows 'validation - criterias
                        If IsNumeric(validationrow("criteriaID")) Then
                            Dim _parameters As New Hashtable
                            Dim _criterias As New List(Of String)
                            ' GetEvaluatedCriteria fills _criterias with the rule's individual
                            ' conditions and _parameters with their own parameters. The string
                            ' it returns is placed between the rewritten conditions when they
                            ' are joined.
                            Dim _technical_criteria As String = criterias_.GetEvaluatedCriteria(validationrow("criteriaID"), _criterias, _parameters)

                            Dim _criteria As New List(Of String)
                            ' c_ keeps rising across all conditions and passes of every rule and
                            ' record. For example, the third placeholder made is
                            ' "@validationparam_12_3" for criteria 12, even if it belongs to the
                            ' second condition.
                            For Each criteria_ As String In _criterias
                                'fieldvalues is a shortcut to the value in the table(s)
                                'Check on adding records
                                For Each _recordfieldvalue As RecordFieldValue In recordfieldvalues_
                                    If _recordfieldvalue.RecordField.FieldTypeID <> Enums.FieldTypes.LookupName And _recordfieldvalue.RecordField.FieldTypeID <> Enums.FieldTypes.Boolean Then 'we don't accept lookupnames (values); booleans are bound below
                                        c_ += 1 'parameter repetitivity

                                        Dim fieldname_ As String = _recordfieldvalue.RecordField.Name
                                        Dim key As String = "[" & fieldname_ & "]"
                                        Dim parametername_ As String = "@validationparam_" & validationrow("criteriaID").ToString & "_" & c_

                                        ' Each bracketed field name, such as "[Amount]" in
                                        ' "[Amount]>1000", is swapped for the parameter and
                                        ' bound to the record's value, whether submitted or
                                        ' stored. Once swapped, the name is gone from the
                                        ' condition, so later passes cannot bind it again.
                                        If criteria_.Contains(key) Then
                                            criteria_ = Libraries.Tools.ReplaceString(criteria_, key, parametername_)
                                            parameters_.Add(parametername_, _recordfieldvalue.Value)
                                        End If
                                    End If
                                Next

                                ' Second pass: criteria may name fields reached through a
                                ' lookup. For each lookup value of the record, every known
                                ' field name still present in the condition is turned into a
                                ' fieldvalues key of the preloaded parent record.
                                For Each _recordfieldvalue As RecordFieldValue In recordfieldvalues_
                                    If _recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Lookup Or _recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.LookupName Then
                                        'We are looping
                                        For Each fld_ As String In _fields.Keys
                                            c_ += 1

                                            Dim field_ As Field = _fields(fld_)
                                            Dim key As String = "[" & field_.Name & "]"
                                            Dim parametername_ As String = "@validationparam_" & validationrow("criteriaID").ToString & "_" & c_

                                            If criteria_.Contains(key) Then
                                                Dim fieldname_ As String = _recordfieldvalue.RecordField.Name
                                                ' Derives the lookup's base name. A Lookup field
                                                ' "AccountID" loses its last two characters and
                                                ' gives "Account", and a LookupName field
                                                ' "Account__Name" drops "__Name" and also gives
                                                ' "Account".
                                                If _recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Lookup Then fieldname_ = Left(_recordfieldvalue.RecordField.Name, Len(_recordfieldvalue.RecordField.Name) - 2)
                                                If _recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.LookupName Then fieldname_ = Replace(_recordfieldvalue.RecordField.Name, "__Name", "")
                                                ' Example: field_ named "Account__Industry", base
                                                ' name "Account", parent object "Companies" and
                                                ' lookup value 42 give the key
                                                ' "Companies__Industry_42". This matches the entry
                                                ' stored when parent record 42 was preloaded.
                                                Dim _key As String = Libraries.Tools.ReplaceString(field_.Name, fieldname_, _recordfieldvalue.RecordField.Parent__Object__Name) & "_" & _recordfieldvalue.Value.ToString
                                                ' Without a preloaded value the placeholder stays in
                                                ' the condition, and the final pass binds it to an
                                                ' empty string.
                                                If fieldvalues.ContainsKey(_key) Then
                                                    criteria_ = Libraries.Tools.ReplaceString(criteria_, key, parametername_)
                                                    parameters_.Add(parametername_, fieldvalues(_key))
                                                End If

                                            End If
                                        Next
                                    End If
                                Next

                                ' Third pass: Boolean fields are bound to "True" or "False"
                                ' using the same case-insensitive normalisation as the derived
                                ' "__Name" values, whatever form the caller sent.
                                For Each _recordfieldvalue As RecordFieldValue In recordfieldvalues_
                                    If _recordfieldvalue.RecordField.FieldTypeID = Enums.FieldTypes.Boolean Then
                                        'We are looping
                                        For Each fld_ As String In _fields.Keys
                                            c_ += 1

                                            Dim key As String = "[" & _recordfieldvalue.RecordField.Name & "]"
                                            Dim parametername_ As String = "@validationparam_" & validationrow("criteriaID").ToString & "_" & c_

                                            If criteria_.Contains(key) Then
                                                'conversion from boolean to string
                                                criteria_ = Libraries.Tools.ReplaceString(criteria_, key, parametername_)
                                                parameters_.Add(parametername_, IIf(Trim(_recordfieldvalue.Value.ToString) = "1" Or Trim(_recordfieldvalue.Value.ToString) = "True", "True", "False"))

                                            End If
                                        Next
                                    End If

                                Next

                                ' Final pass: any known field name still left in the condition
                                ' was not bound by the earlier passes and is bound to an empty
                                ' string. Only names of fields loaded into _fields are handled
                                ' here.
                                For Each fld_ As String In _fields.Keys
                                    c_ += 1

                                    Dim field_ As Field = _fields(fld_)
                                    Dim key As String = "[" & field_.Name & "]" 'We are looking for a field not in the recordfieldvalues (these are not being manipulated).. those could exist though and having a null value probably in the criteria but they won't be explicitely tested though.
                                    Dim parametername_ As String = "@validationparam_" & validationrow("criteriaID").ToString & "_" & c_

                                    If criteria_.Contains(key) Then
                                        criteria_ = Libraries.Tools.ReplaceString(criteria_, key, parametername_)
                                        parameters_.Add(parametername_, "")
                                    End If
                                Next

                                ' Keeps the rewritten condition, in the order the evaluator
                                ' returned the conditions.
                                _criteria.Add(criteria_)
                            Next

                            ' Example: with a returned joiner of "And", conditions
                            ' "@validationparam_12_1>1000" and "@validationparam_12_2=''" are
                            ' joined as "@validationparam_12_1>1000 And
                            ' @validationparam_12_2=''". The entry is keyed by the rule's ID,
                            ' not its criteria ID; a rule met by several records joins their
                            ' conditions with Or, so it fails when any record fails it.
                            Dim condition_ As String = String.Join(" " & _technical_criteria & " ", _criteria.ToArray)
                            If criteriavalidations.ContainsKey(validationrow("ID").ToString) Then condition_ = "(" & criteriavalidations(validationrow("ID").ToString) & ") Or (" & condition_ & ")"
                            criteriavalidations(validationrow("ID").ToString) = condition_
                            ' The evaluator's own parameters are copied into the shared set so
                            ' they travel with the single batch command; a criteria evaluated
                            ' for several records adds them once.
                            For Each key As String In _parameters.Keys
                                If Not parameters_.ContainsKey(key) Then parameters_.Add(key, _parameters(key))
                            Next
                        End If
                    Next

                Next
            End If
        Next

        ' Translation runs only when a field-level message exists. It gathers the field IDs,
        ' object IDs and message label names involved, loads the needed translations with one
        ' call per kind, then composes every message in the user's language.
        If rfieldmessages.Count > 0 Then
            Dim users__ As New Users(_connectionString, _currentuserID)
            Dim labels__ As New Labels(_connectionString, _currentuserID)

            ' The user's language ID selects which translations are returned below.
            Dim l_ As Integer = users__.GetLanguageID(_currentuserID)
            Dim labelIDs As New Dictionary(Of String, Integer)
            Dim labels_ As New Dictionary(Of String, String)
            ' The three keys name the kinds of item whose translations are requested. Each
            ' list collects the IDs needed for that kind.
            Dim translationids As New Dictionary(Of String, List(Of Integer))
            translationids.Add("Object", New List(Of Integer))
            translationids.Add("Field", New List(Of Integer))
            translationids.Add("Label", New List(Of Integer))
            Dim labelnames As New List(Of String) 'keys to the lookup table

            For Each key As Integer In rfieldmessages.Keys
                Dim rfieldmessage As RecordFieldMessage = rfieldmessages(key)
                If rfieldmessage.RecordField.ID > 0 Then
                    If Not translationids("Field").Contains(rfieldmessage.RecordField.ID) Then translationids("Field").Add(rfieldmessage.RecordField.ID)
                End If
                If rfieldmessage.RecordField.ObjectID > 0 Then
                    If Not translationids("Object").Contains(rfieldmessage.RecordField.ObjectID) Then translationids("Object").Add(rfieldmessage.RecordField.ObjectID)
                End If
                ' The label name is wrapped in single quotes because the list is joined
                ' straight into a "Name In (...)" criterion, for example "Name In
                ' ('Core__Message__IsRequired','Core__Message__MustBeUnique')".
                If Len(Trim(rfieldmessage.Message)) > 0 And Not labelnames.Contains(rfieldmessage.Message) Then labelnames.Add("'" & rfieldmessage.Message & "'")
            Next
            If labelnames.Count > 0 Then
                Dim criterias_x As New List(Of String)
                criterias_x.Add("IsActive=1")
                ' Only active labels are loaded. A message key with no active label keeps its
                ' raw key as its text.
                criterias_x.Add("Name In (" & String.Join(",", labelnames.ToArray) & ")")
                Dim data As DataTable = labels__.GetLabels("*", String.Join(" And ", criterias_x.ToArray), Nothing, "", 0, 0)
                For Each row As DataRow In data.Rows
                    ' Label names are lowercased as keys, so lookups by LCase(Message) below
                    ' match whatever case the stored name has.
                    If Not labelIDs.ContainsKey(LCase(row("Name").ToString)) Then labelIDs.Add(LCase(row("Name").ToString), row("ID"))
                    If Not labels_.ContainsKey(LCase(row("Name").ToString)) Then labels_.Add(LCase(row("Name").ToString), row("Label").ToString)

                    'Adding the labels that are basis for future references
                    If Not translationids("Label").Contains(row("ID")) Then translationids("Label").Add(row("ID"))
                Next
            End If

            Dim translations__ As New Translations(_connectionString, _currentuserID)
            ' Kinds are stored lowercased ("object", "field", "label") and are read back under
            ' those lowercase keys.
            Dim translationlabels As New Dictionary(Of String, Dictionary(Of Integer, Translations.TranslationLabel)) 'Key 1 = Object Name
            For Each key As String In translationids.Keys
                Dim idpositions As List(Of Integer) = translationids(key)
                Dim translationdictionary As Dictionary(Of Integer, Translations.TranslationLabel) = translations__.GetTranslationDictionaryByObjectName(l_, key, idpositions)
                If Not translationlabels.ContainsKey(LCase(key)) Then translationlabels.Add(LCase(key), translationdictionary)
            Next

            For Each key As Integer In rfieldmessages.Keys
                Dim rfieldmessage As RecordFieldMessage = rfieldmessages(key)

                Dim label_lo As String = rfieldmessage.RecordField.Object__Label 'replaces the {#PARAM01#}
                Dim label_lf As String = rfieldmessage.RecordField.Label
                Dim label_m As String = rfieldmessage.Message
                ' Message text goes from general to specific: the raw key, then the label's
                ' default text, then the label's translation. The object and field labels
                ' likewise start from the definition and are replaced by a translation when
                ' one exists for the user's language.
                If labels_.ContainsKey(LCase(rfieldmessage.Message)) Then label_m = labels_(LCase(rfieldmessage.Message))

                If translationlabels.ContainsKey("object") Then
                    If translationlabels("object").ContainsKey(rfieldmessage.RecordField.ObjectID) Then label_lo = translationlabels("object")(rfieldmessage.RecordField.ObjectID).Label
                End If
                If translationlabels.ContainsKey("field") Then
                    If translationlabels("field").ContainsKey(rfieldmessage.RecordField.ID) Then label_lf = translationlabels("field")(rfieldmessage.RecordField.ID).Label
                End If
                If translationlabels.ContainsKey("label") Then
                    If labelIDs.ContainsKey(LCase(rfieldmessage.Message)) Then
                        Dim l_id As Integer = labelIDs(LCase(rfieldmessage.Message))
                        If translationlabels("label").ContainsKey(l_id) Then label_m = translationlabels("label")(l_id).Label
                    End If
                End If

                Dim parameters__ As New Dictionary(Of String, String)
                ' {#PARAM01#} becomes "ObjectLabel:FieldLabel", such as "Contacts:Email", so a
                ' label text like "{#PARAM01#} is required" reads "Contacts:Email is
                ' required".
                parameters__.Add("{#PARAM01#}", label_lo & ":" & label_lf)
                For Each key_ As String In parameters__.Keys
                    label_m = Libraries.Tools.ReplaceString(label_m, key_, parameters__(key_))
                Next

                errors.Add(label_m)
            Next
        End If

        ' Rule conditions are evaluated in the database in one round trip. A table variable
        ' receives one row per rule, with 1 when its condition is true and 0 otherwise. The
        ' vwValidation rows of the rules that returned 1 are then selected, so a true
        ' condition marks a failed rule and its Message becomes an error.
        If criteriavalidations.Count > 0 Then
            Dim query As String = "Declare @validationresult Table (ValidationID int, ReturnValue int);"
            For Each key As String In criteriavalidations.Keys
                ' For rule 5 the statement reads "Insert Into @validationresult
                ' (ValidationID,ReturnValue) Select 5,Case When <condition> Then 1 Else 0
                ' End;". Keys that are not numeric are skipped.
                If IsNumeric(key) Then query &= String.Concat("Insert Into @validationresult (ValidationID,ReturnValue) Select " & key, ",Case When ") & criteriavalidations(key) & " Then 1 Else 0 End;"
            Next
            query &= "Select v.* From vwValidation v Where ID In (Select Distinct ValidationID From @validationresult Where ReturnValue=1);"

            Try
                ' _connection belongs to the instance, so it is opened only for this command
                ' and closed right after the fill or on failure.
                _connection.Open()
                Dim command As New SqlCommand(query, _connection)
                ' Allows the batch up to 1200 seconds, since it holds one statement per rule
                ' and record.
                command.CommandTimeout = 1200
                command.Parameters.Clear()
                If parameters_ IsNot Nothing Then
                    For Each key As String In parameters_.Keys
                        ' AddWithValue infers each SQL type from the .NET value, so
                        ' placeholders bound to "" are sent as strings.
                        command.Parameters.AddWithValue(key, parameters_(key))
                    Next
                End If

                Dim data As New DataTable
                Dim dataAdapter As New SqlDataAdapter
                dataAdapter.SelectCommand = command
                ' The data comes from the final Select, since the inserts before it return no
                ' rows.
                dataAdapter.Fill(data)
                _connection.Close()
                For Each row As DataRow In data.Rows
                    ' Each matching rule contributes its Message column as it is, without
                    ' translation by this method.
                    errors.Add(row("Message").ToString)
                Next
            Catch ex As Exception
                ' Closing on failure keeps the connection from staying open for the next call.
                If _connection.State = ConnectionState.Open Then _connection.Close()
                ' The full exception text becomes a message, so a failing batch makes the
                ' result unsuccessful instead of throwing to the caller.
                errors.Add(ex.ToString)
            End Try
        End If

        ' Success simply means the message list is empty. The same list, in collection order,
        ' is returned either way.
        Return New Libraries.ReturnItem(errors.Count = 0, errors)
    End Function

#End Region

End Class
