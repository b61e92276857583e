Imports System.Data.SqlClient
Imports Core.Enums
Imports System.Web


Partial Public Class Objects
    Inherits Libraries.BaseBal

#Region " Fields "

#End Region

    ''' <summary>
    ''' Two lookups in a row. First the object definition is found by objectGuID, and its "name"
    ''' column is read. Then that object's records are searched for one whose GuID is recordGuID.
    ''' Returns the first matching record row. Returns Nothing when either the object or the record
    ''' is not found.
    ''' </summary>
    Public Function GetObjectRecordByGuID(ByVal objectGuID As String, ByVal recordGuID As String) As DataRow

        Dim objectwhereConditionList As New List(Of String), objectparameters As Hashtable, objectsBal As Objects
        Dim objectdatatable As DataTable
        objectparameters = New Hashtable
        objectwhereConditionList.Add("guid=@guid")
        objectparameters.Add("@guid", objectGuID)
        ' A separate Objects instance, built with the same connection string and user, runs the
        ' definition query.
        objectsBal = New Objects(_connectionString, _currentuserID)
        objectdatatable = objectsBal.GetObjects("*", String.Join(" And ", objectwhereConditionList.ToArray), objectparameters, "", 0, 0)
        If objectdatatable.Rows.Count > 0 Then
            Dim whereConditionList As List(Of String), parameters As Hashtable, recordTable As DataTable
            whereConditionList = New List(Of String)
            whereConditionList.Add("GuID=@GuID")
            parameters = New Hashtable
            parameters.Add("@GuID", recordGuID)
            ' The object name from the first definition row picks which object's records
            ' GetObjectRecords searches. The GuID filter is sent as a parameter, not pasted into
            ' the text.
            recordTable = GetObjectRecords(objectdatatable.Rows(0)("name").ToString(), "*", String.Join(" And ", whereConditionList.ToArray), parameters, "", 0, 0, "", "")
            If recordTable.Rows.Count > 0 Then
                Return recordTable.Rows(0)
            End If
        End If
        Return Nothing

    End Function

#Region "Get Record Field Values"


    ''' <summary>
    ''' Wraps a single ID in a list so the batch version does the work.
    ''' </summary>
    Public Function GetRecordObjectData(ByVal objectID As Integer, ByVal recordID As Integer) As List(Of RecordObjectData)

        Dim recordids As New List(Of Integer)
        recordids.Add(recordID)
        Return GetRecordObjectDatas(objectID, recordids)

    End Function

    ''' <summary>
    ''' Fetches every requested record of one object in a single query. Returns a list that always
    ''' holds exactly one RecordObjectData, whose RecordData table has one row per record found.
    ''' </summary>
    Public Function GetRecordObjectDatas(ByVal objectID As Integer, ByVal recordIDs As List(Of Integer)) As List(Of RecordObjectData)

        ' An empty list would produce "id In ()". Adding 0 gives "id In (0)" instead. The 0 is
        ' added to the list the caller passed in.
        If recordIDs.Count = 0 Then recordIDs.Add(0)

        Dim recordStrids As New List(Of String)
        For Each myid As Integer In recordIDs
            ' The Integer is converted to text, so the In list holds only digits. For IDs 5 and 9
            ' the condition becomes "id In (5,9)".
            recordStrids.Add(myid)
        Next

        Dim recordObjectDataList As New List(Of RecordObjectData)
        ' Loaded by ID only to get the object's Name, which chooses the records to query, and its
        ' ID for the result.
        Dim recordObj As New [Object](objectID, _connectionString, _currentuserID)
        Dim obj As New Objects(_connectionString, _currentuserID)

        Dim whereConditionList As New List(Of String), parameters As New Hashtable
        whereConditionList.Add("id In (" & String.Join(",", recordStrids.ToArray) & ")")
        Dim rawdt As DataTable = obj.GetObjectRecords(recordObj.Name, "*", String.Join(" And ", whereConditionList.ToArray), parameters, "", 0, 0, "", "")
        Dim objectData As New RecordObjectData()
        objectData.ObjectID = recordObj.ID
        objectData.RecordData = rawdt

        recordObjectDataList.Add(objectData)

        Return recordObjectDataList

    End Function


    ''' <summary>
    ''' Wraps a single record ID for GetRecordFieldValues.
    ''' </summary>
    Public Function GetRecordFieldValue(ByVal objectID As Integer, ByVal recordID As Integer) As List(Of RecordFieldValue)

        Dim recordids As New List(Of Integer)
        recordids.Add(recordID)
        Return GetRecordFieldValues(objectID, recordids)

    End Function

    ''' <summary>
    ''' Builds one RecordFieldValue per record and field by pairing each fetched record row with the
    ''' object's field definitions. Only the id key field and fields marked editable are included.
    ''' Empty values get type defaults. Any exception is logged to the error store, and whatever had
    ''' been collected so far is returned.
    ''' </summary>
    Public Function GetRecordFieldValues(ByVal objectID As Integer, ByVal recordIDs As List(Of Integer)) As List(Of RecordFieldValue)

        Dim recordfieldvalues As New List(Of RecordFieldValue)

        Try

            ' Same empty-list handling as GetRecordObjectDatas: the caller's list gets a 0, so the
            ' query becomes "id In (0)".
            If recordIDs.Count = 0 Then recordIDs.Add(0)

            Dim recordStrids As New List(Of String)
            For Each myid As Integer In recordIDs
                recordStrids.Add(myid)
            Next

            Dim recordObj As New [Object](objectID, _connectionString, _currentuserID)
            Dim obj As New Objects(_connectionString, _currentuserID)
            Dim whereConditionList As New List(Of String), parameters As New Hashtable
            whereConditionList.Add("id In (" & String.Join(",", recordStrids.ToArray) & ")")
            Dim rawdt As DataTable = obj.GetObjectRecords(recordObj.Name, "*", String.Join(" And ", whereConditionList.ToArray), parameters, "", 0, 0, "", "")

            ' Field definitions are loaded only when at least one record came back. Otherwise the
            ' result is an empty list.
            If rawdt.Rows.Count > 0 Then
                Dim objectdatatable As DataTable
                Dim fieldwhereConditionList As New List(Of String), fieldparameters As Hashtable

                fieldwhereConditionList.Add("objectID=@objectID")
                fieldparameters = New Hashtable
                fieldparameters.Add("@objectID", objectID)
                Dim fieldsBal As New Fields(_connectionString, _currentuserID)
                objectdatatable = fieldsBal.GetFields("*", String.Join(" And ", fieldwhereConditionList.ToArray), fieldparameters, "", 0, 0)

                ' fieldhash maps lowercased field names to definition rows. This lets record
                ' columns be matched without regard to case. A field name that repeats once
                ' lowercased makes Add throw, which sends control to the logging catch.
                Dim fieldhash As New Hashtable
                ' Clone copies the schema only. The loop below fills it with just the editable
                ' definitions.
                Dim objecteditableDatatable As DataTable = objectdatatable.Clone
                For Each objectrow As DataRow In objectdatatable.Rows
                    fieldhash.Add(LCase(objectrow("Name").ToString()), objectrow)
                    ' A DBNull isEditable counts as not editable, so that field is left out of the
                    ' editable set.
                    If Not IsDBNull(objectrow("isEditable")) Then
                        If objectrow("isEditable") Then
                            Dim newiseditableobjectrow As DataRow = objecteditableDatatable.NewRow
                            For Each column As DataColumn In objecteditableDatatable.Columns
                                newiseditableobjectrow(column.ColumnName) = objectrow(column.ColumnName)
                            Next
                            objecteditableDatatable.Rows.Add(newiseditableobjectrow)
                        End If
                    End If
                Next

                ' For each record, the key field value (when an "id" definition exists) is added
                ' before the editable fields are walked.
                For Each rawrow As DataRow In rawdt.Rows
                    'Default Key Field
                    If fieldhash.ContainsKey("id") Then
                        Dim keyField As New Field(_connectionString, _currentuserID)
                        keyField.LoadDataRow(fieldhash("id"))
                        recordfieldvalues.Add(New RecordFieldValue(rawrow("ID"), keyField, rawrow("ID")))
                    End If
                    For Each objectrow As DataRow In objecteditableDatatable.Rows
                        Dim fieldName As String = LCase(objectrow("Name").ToString())
                        Dim fieldTypeID As FieldTypes = CInt(objectrow("FieldTypeID"))
                        ' LookupName fields may be stored under an id-form name. When the column
                        ' named by swapping "__name" for "id" holds a number in the first fetched
                        ' row, the id-form name is used to find the definition.
                        If fieldTypeID = FieldTypes.LookupName Then
                            If IsNumeric(rawdt.Rows(0)(Libraries.Tools.ReplaceString(fieldName, "__name", "id"))) Then
                                fieldName = Libraries.Tools.ReplaceString(fieldName, "__name", "id")
                            End If
                        End If
                        Dim fieldDef As New Field(_connectionString, _currentuserID)
                        If fieldhash.ContainsKey(fieldName) Then
                            fieldDef.LoadDataRow(fieldhash(fieldName))
                            ' The column is read by the definition's own Name, so the record table
                            ' must contain a column for every editable field that is found.
                            Dim value As Object = rawrow(fieldDef.Name)
                            ' Normalises empty or textual values by field type. DBNull.ToString
                            ' gives an empty string, so null columns fall into the empty cases.
                            ' For Boolean, "true" in any casing becomes 1; anything else,
                            ' including null, becomes 0.
                            If fieldDef.FieldTypeID = FieldTypes.Boolean Then
                                If String.Equals(value.ToString(), "True", StringComparison.OrdinalIgnoreCase) Then
                                    value = 1
                                Else
                                    value = 0
                                End If
                            ElseIf fieldDef.FieldTypeID = FieldTypes.DateTime Then
                                ' An empty or blank DateTime value becomes the fixed default date
                                ' literal, so later consumers never get an empty date.
                                If Len(Trim(value.ToString())) = 0 Then
                                    Dim defaultDate As DateTime = #1/1/1900#
                                    value = defaultDate
                                End If
                            ElseIf fieldDef.FieldTypeID = FieldTypes.Date Then
                                If Len(Trim(value.ToString())) = 0 Then
                                    Dim defaultDate As DateTime = #1/1/1900#
                                    value = defaultDate
                                End If
                            ElseIf fieldDef.FieldTypeID = FieldTypes.Lookup Then
                                ' An empty Lookup reference becomes 0.
                                If Len(Trim(value.ToString())) = 0 Then
                                    value = 0
                                End If
                            ElseIf fieldDef.FieldTypeID = FieldTypes.LookupName Then
                                If Len(Trim(value.ToString())) = 0 Then
                                    value = 0
                                End If
                            End If
                            ' Skips a field already listed for this record. Field ID and record ID
                            ' (compared as text, ignoring case) must both match. This prevents
                            ' duplicates when the same definition is reached twice.
                            Dim processed As Boolean = False
                            For Each existingValue As RecordFieldValue In recordfieldvalues
                                If fieldDef.ID = existingValue.RecordField.ID And String.Equals(rawrow("ID").ToString(), existingValue.RecordID.ToString, StringComparison.OrdinalIgnoreCase) Then
                                    processed = True
                                    Exit For
                                End If
                            Next
                            If Not processed Then
                                Dim newValue As New RecordFieldValue
                                newValue.RecordID = rawrow("ID")
                                newValue.RecordField = fieldDef
                                newValue.Value = value
                                recordfieldvalues.Add(newValue)
                            End If
                        End If
                    Next
                Next
            End If

        Catch ex As Exception
            ' Logging is best-effort. The message, the inner exception text and, inside a web
            ' request, the path plus query string and client address are stored through
            ' Errors.InsertError. A failure here is swallowed, so the method still returns.
            Try
                Dim err As [Error] = New [Error](_connectionString, _currentuserID)
                err.Description = ex.Message.ToString
                If ex.InnerException IsNot Nothing Then
                    err.InnerException = ex.InnerException.ToString
                End If
                If HttpContext.Current IsNot Nothing Then
                    ' Rebuilds the requested URL as path, then "?", then the raw QUERY_STRING. The
                    ' "?" is added even when the query is empty.
                    err.URL = HttpContext.Current.Request.Path & "?" & HttpContext.Current.Request.ServerVariables("QUERY_STRING")
                    err.HostAddress = HttpContext.Current.Request.UserHostAddress.ToString
                End If
                Dim errs As Errors = New Errors(_connectionString, _currentuserID)
                Dim errorID As Integer = errs.InsertError(err, True).RecordID
            Catch ex2 As Exception

            End Try
        End Try

        Return recordfieldvalues

    End Function

    ''' <summary>
    ''' Turns a SQL parameter collection into field values for one record. Each parameter is matched
    ''' by name to a field of the named object, and the parameter's value is used as the field
    ''' value.
    ''' </summary>
    Public Function GetRecordFieldValuesBySQLParameters(ByVal objectName As String _
                                                                , ByVal recordID As Integer _
                                                                , ByVal parameters As System.Data.SqlClient.SqlParameterCollection) As List(Of RecordFieldValue)

        Dim fieldhash As New Hashtable

        Dim whereConditionList As New List(Of String), objectfieldparameters As Hashtable
        whereConditionList = New List(Of String)
        ' Field definitions are filtered by their object__Name column, not by object ID.
        whereConditionList.Add("object__Name=@object__Name")
        objectfieldparameters = New Hashtable
        objectfieldparameters.Add("@object__Name", objectName)
        Dim fieldsBal As New Fields(_connectionString, _currentuserID)
        Dim objectdatatable As DataTable = fieldsBal.GetFields("*", String.Join(" And ", whereConditionList.ToArray), objectfieldparameters, "", 0, 0)

        For Each row As DataRow In objectdatatable.Rows
            If Not fieldhash.ContainsKey(row("Name").ToString) Then
                Dim fieldDef As New Field(_connectionString, _currentuserID)
                fieldDef.LoadDataRow(row)
                ' Keys are lowercased so parameter names match regardless of case.
                fieldhash.Add(LCase(row("Name").ToString()), fieldDef)
            End If
        Next

        Dim recordfieldvalues As New List(Of RecordFieldValue)

        For Each sqlParam As SqlClient.SqlParameter In parameters
            ' The "@" is stripped and the rest lowercased, so "@FirstName" looks up "firstname".
            ' The Hashtable indexer gives Nothing for an unknown key, so parameters with no
            ' matching field are dropped.
            Dim fieldDef As Field = fieldhash(LCase(Replace(sqlParam.ParameterName, "@", "")))
            If fieldDef IsNot Nothing Then
                Dim newValue As New RecordFieldValue
                newValue.RecordID = recordID
                newValue.RecordField = fieldDef
                ' The value is taken as-is from the parameter, without the type defaults used in
                ' GetRecordFieldValues.
                newValue.Value = sqlParam.Value
                recordfieldvalues.Add(newValue)
            End If
        Next

        Return recordfieldvalues

    End Function

#End Region

    ''' <summary>
    ''' Returns active objects of the given type, sorted by Label.
    ''' </summary>
    Public Function GetSelectorObjects(ByVal ObjectTypeID As ObjectTypes.Types) As DataTable

        Dim whereConditionList As New List(Of String), parameters As Hashtable
        whereConditionList = New List(Of String)
        whereConditionList.Add("isActive=@isActive")
        whereConditionList.Add("objectTypeID=@objectTypeID")
        parameters = New Hashtable
        parameters.Add("@isActive", 1)
        parameters.Add("@objectTypeID", ObjectTypeID)

        Dim resultTable As DataTable = GetObjects("*", String.Join(" And ", whereConditionList.ToArray), parameters, "Label", 0, 0)
        Return resultTable

    End Function

    ''' <summary>
    ''' Returns active objects flagged isProcessSetupable, sorted by Label.
    ''' </summary>
    Public Function GetProcessSetupableObjects() As DataTable

        Dim whereConditionList As New List(Of String), parameters As Hashtable
        whereConditionList = New List(Of String)
        whereConditionList.Add("isActive=@isActive")
        whereConditionList.Add("isProcessSetupable=@isProcessSetupable")
        parameters = New Hashtable
        parameters.Add("@isActive", 1)
        parameters.Add("@isProcessSetupable", 1)
        Dim resultTable As DataTable = GetObjects("*", String.Join(" And ", whereConditionList.ToArray), parameters, "Label", 0, 0)
        Return resultTable

    End Function

    ''' <summary>
    ''' Returns active objects flagged isValidationSetupable, sorted by Label.
    ''' </summary>
    Public Function GetValidationSetupableObjects() As DataTable

        Dim whereConditionList As New List(Of String), parameters As Hashtable
        whereConditionList = New List(Of String)
        whereConditionList.Add("isActive=@isActive")
        whereConditionList.Add("isValidationSetupable=@isValidationSetupable")
        parameters = New Hashtable
        parameters.Add("@isActive", 1)
        parameters.Add("@isValidationSetupable", 1)
        Dim resultTable As DataTable = GetObjects("*", String.Join(" And ", whereConditionList.ToArray), parameters, "Label", 0, 0)
        Return resultTable

    End Function

    ''' <summary>
    ''' A blank or whitespace GUID returns 0 without querying. Otherwise it returns the id from the
    ''' first vwObject row with that guid, or 0 when none exists.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer

        If Len(Trim(guID)) > 0 Then
            Dim tsql As String
            tsql = "Select id as myid From vwObject Where guID=@guID;"
            Dim resultTable As New DataTable()
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim adapter As New SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(resultTable)
            Finally
            _connection.Close()
            End Try
            If resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("myid")
            End If
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Same pattern as GetIdByGuID, but keyed on the object name.
    ''' </summary>
    Public Function GetIdByName(ByVal name As String) As Integer

        If Len(Trim(name)) > 0 Then
            Dim tsql As String
            tsql = "Select id as myid From vwObject Where name=@name;"
            Dim resultTable As New DataTable()
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@name", name)
            Dim adapter As New SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(resultTable)
            Finally
            _connection.Close()
            End Try
            If resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("myid")
            End If
        End If
        Return 0

    End Function

    ''' <summary>
    ''' IsNull(BaseObjectID, ID) returns the base object's ID when one is set, and otherwise the
    ''' object's own ID. An object with ID 12 and a null BaseObjectID gives 12; with BaseObjectID 4
    ''' it gives 4. A blank name or no match gives 0.
    ''' </summary>
    Public Function GetBaseObjectIdByName(ByVal name As String) As Integer

        If Len(Trim(name)) > 0 Then
            Dim tsql As String
            tsql = "Select IsNull(BaseObjectID,ID) as myid From vwObject Where name=@name;"
            Dim resultTable As New DataTable()
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@name", name)
            Dim adapter As New SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(resultTable)
            Finally
            _connection.Close()
            End Try
            If resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("myid")
            End If
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Asks a stored procedure whether access rules can apply to the named object. A blank name
    ''' skips the call and returns False.
    ''' </summary>
    Public Function GetIsAccessEnforceableByName(ByVal name As String) As Boolean

        Dim isAccessEnforceable As Boolean = False

        If Len(Trim(name)) > 0 Then
            Dim tsql As String = "spGetIsAccessEnforceable"
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ObjectName", name)
            ' The parameter is created with the starting value False, then switched to Output. The
            ' procedure's answer is read back from it after execution. The scalar result of
            ' ExecuteScalar is ignored.
            command.Parameters.AddWithValue("@IsAccessEnforceable", isAccessEnforceable)
            command.Parameters("@IsAccessEnforceable").Direction = ParameterDirection.Output
            command.ExecuteScalar()
            isAccessEnforceable = command.Parameters("@IsAccessEnforceable").Value
            Finally
            _connection.Close()
            End Try
        End If

        Return isAccessEnforceable

    End Function

    Public Function GetIsAccessEnforcedByName(ByVal name As String, ByVal userID As Integer) As Boolean

        Dim isAccessEnforced As Boolean = False

        If Len(Trim(name)) > 0 Then
            Dim tsql As String = "spGetIsAccessEnforced"
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.CommandType = CommandType.StoredProcedure
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@ObjectName", name)
            command.Parameters.AddWithValue("@UserID", userID)
            command.Parameters.AddWithValue("@IsAccessEnforced", isAccessEnforced)
            command.Parameters("@IsAccessEnforced").Direction = ParameterDirection.Output
            command.ExecuteScalar()
            isAccessEnforced = command.Parameters("@IsAccessEnforced").Value
            Finally
            _connection.Close()
            End Try
        End If

        Return isAccessEnforced

    End Function

    ''' <summary>
    ''' Returns the guid of the named object, or an empty string when the name is blank or no row
    ''' matches.
    ''' </summary>
    Public Function GetGuIdByName(ByVal name As String) As String

        If Len(Trim(name)) > 0 Then
            Dim tsql As String
            tsql = "Select guid as myid From vwObject Where name=@name;"
            Dim resultTable As New DataTable()
            _connection.Open()
            Try
            Dim command As New SqlCommand(tsql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@name", name)
            Dim adapter As New SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(resultTable)
            Finally
            _connection.Close()
            End Try
            If resultTable.Rows.Count > 0 Then
                Return resultTable.Rows(0)("myid")
            End If
        End If
        Return ""

    End Function


    ''' <summary>
    ''' Finds other objects that already use this name, leaving out the object with the given id.
    ''' Passing an id that no object has, such as 0, checks against every object.
    ''' </summary>
    Public Function GetDuplicateObjects(ByVal id As Integer _
                                          , ByVal name As String) As DataTable

        Dim tsql As String, resultTable As DataTable
        tsql = "Select * From vwObject Where id<>@id And name=@name;"
        _connection.Open()
        Try
        Dim command As New SqlCommand(tsql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        resultTable = New DataTable()
        Dim adapter As New SqlDataAdapter
        adapter.SelectCommand = command
        adapter.Fill(resultTable)
        Finally
        _connection.Close()
        End Try
        Return resultTable

    End Function

    ''' <summary>
    ''' Returns the active validation rules of an object for one action. Only one of the three IIf
    ''' clauses can add text, because actionevent equals at most one of Insert, Update and Delete.
    ''' For Update the query gains " And xyz.[Update]=1". Any other event adds no action filter.
    ''' </summary>
    Public Function GetValidations(ByVal objectID As Integer, ByVal actionevent As ActionEvents) As DataTable

        Dim tsql As String, resultTable As DataTable
        tsql = "Select xyz.* From vwValidation xyz Where xyz.objectID=@objectID And xyz.isActive In (@isActive)" _
               & IIf(actionevent = ActionEvents.Insert, " And xyz.[Create]=1", "") _
               & IIf(actionevent = ActionEvents.Update, " And xyz.[Update]=1", "") _
               & IIf(actionevent = ActionEvents.Delete, " And xyz.[Delete]=1", "") _
               & ";"
        _connection.Open()
        Try
        Dim command As New SqlCommand(tsql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@objectID", objectID)
        ' The active status value is bound to the In list as a single parameter.
        command.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        resultTable = New DataTable()
        Dim adapter As New SqlDataAdapter
        adapter.SelectCommand = command
        adapter.Fill(resultTable)
        Finally
        _connection.Close()
        End Try
        Return resultTable

    End Function

    ''' <summary>
    ''' Resolves external IDs to internal record IDs. All lookups are batched into one SQL script
    ''' that collects ID and ExternalID pairs in a table variable, and the result is returned as a
    ''' hashtable from external ID text to internal ID.
    ''' </summary>
    Public Function GetExternalIDToSystemIDMaps(ByVal recordfieldvalues As List(Of RecordFieldValue) _
                                                 , ByVal externalIDMaps As List(Of RecordExternalFieldIDMap)) As Hashtable

        Dim resultTable As DataTable

        Dim externalIDToSystemIDMap As New Hashtable()
        Dim externalIDTointernalIDValueHash As New Hashtable
        Dim externalToSystemIDSql As String = "Declare @IDTable Table([ID] int, [ExternalID] nvarchar(4000));"
        Dim i As Integer = 0
        For Each externalIDMap As RecordExternalFieldIDMap In externalIDMaps
            Dim obj As New [Object](externalIDMap.ObjectID, _connectionString, _currentuserID)
            ' Maps whose object cannot be loaded (ID not above 0) are passed over without error.
            If obj.ID > 0 Then
                Dim externalfield As Field = obj.GetField(externalIDMap.ExternalFieldID)
                ' A field that is missing or not flagged IsExternalID throws "Invalid External
                ' ID". This happens before the query's Try, so the exception reaches the caller.
                If externalfield.ID > 0 And externalfield.IsExternalID Then
                    For Each fieldValue As RecordFieldValue In recordfieldvalues
                        ' Only values of this map's external field that are not blank are looked
                        ' up.
                        If fieldValue.RecordField.ID = externalfield.ID And Len(Trim(fieldValue.Value.ToString)) > 0 Then
                            ' i counts every matching value, repeats included, so parameter
                            ' numbers can skip. For values "A1", "B2", "A1", the parameters are
                            ' @ExternalID_1 = "A1" and @ExternalID_2 = "B2"; the third value
                            ' raises i to 3 but adds nothing.
                            i += 1
                            If Not externalIDTointernalIDValueHash.ContainsKey(fieldValue.Value.ToString) Then
                                externalIDTointernalIDValueHash.Add(fieldValue.Value.ToString, fieldValue)
                                ' One Insert statement is added per distinct value. The field name
                                ' and the object's view name are written into the SQL text, while
                                ' the value itself is passed as the numbered parameter.
                                externalToSystemIDSql += "Insert Into @IDTable ([ID], [ExternalID]) Select [ID], [" & externalfield.Name & "] From vw" & obj.Name & " Where [" & externalfield.Name & "]=@ExternalID_" & i & ";"
                                externalIDToSystemIDMap.Add("@ExternalID_" & i, fieldValue.Value.ToString)
                            End If
                        End If
                    Next
                Else
                    Throw New Exception("Invalid External ID")
                End If
            End If
        Next

        ' The final Select returns every pair gathered by the Insert statements.
        externalToSystemIDSql += "Select * From @IDTable;"

        resultTable = New DataTable()
        Try
            _connection.Open()
            Dim command As New SqlCommand(externalToSystemIDSql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            If externalIDToSystemIDMap IsNot Nothing Then
                ' Binds each numbered parameter name to its external ID text, matching the
                ' placeholders in the script.
                For Each key As String In externalIDToSystemIDMap.Keys
                    command.Parameters.AddWithValue(key, externalIDToSystemIDMap(key))
                Next key
            End If
            Dim adapter As New SqlDataAdapter
            adapter.SelectCommand = command
            adapter.Fill(resultTable)
            _connection.Close()
        Catch ex As Exception
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            ' A failed lookup is not an empty one: the caller would insert records that exist.
            Throw
        End Try

        Dim rethash As New Hashtable
        For Each row As DataRow In resultTable.Rows
            ' When several records share one external ID, the first row returned wins, and later
            ' ones are ignored.
            If Not rethash.ContainsKey(row("ExternalID").ToString()) Then
                rethash.Add(row("ExternalID").ToString(), row("ID"))
            End If
        Next
        Return rethash

    End Function

    ''' <summary>
    ''' Exposes the _exceptions list as is. The same list object is returned, not a copy.
    ''' </summary>
    Public Function GetExceptions() As List(Of Exception)
        Return _exceptions
    End Function


End Class
