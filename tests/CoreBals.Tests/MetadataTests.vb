Imports System.Data
Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 6, jobs 6-16: the metadata engine (objects, records, validation, fields, criteria).
Public Class MetadataTests

    ''' <summary>
    ''' Connection string for the Metadata test database, shared by every test and helper. The 1
    ''' passed beside it to the constructors is the acting user ID; user 1 is the administrator
    ''' (username admin, "System Administrator").
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Metadata")

    Private Shared Function ObjectID(name As String) As Integer
        ' Returns 0 for an unknown name, as Job06 checks.
        Return New Objects(cs, 1).GetIdByName(name)
    End Function

    ' Values of one record: field name, value, field name, value ...
    Private Shared Function Values(objectName As String, recordID As Integer, ParamArray pairs() As Object) As List(Of Objects.RecordFieldValue)
        ' One [Object] is built so each field can be looked up by name; pairs must alternate field
        ' name and value, because each step reads pairs(i + 1).
        Dim obj As New [Object](ObjectID(objectName), cs, 1)
        Dim list As New List(Of Objects.RecordFieldValue)
        For i As Integer = 0 To pairs.Length - 1 Step 2
            ' Every value carries the given recordID: callers pass 0 for a single new record, or
            ' distinct small numbers to keep several records apart in one batch.
            list.Add(New Objects.RecordFieldValue(recordID, obj.GetField(CStr(pairs(i))), pairs(i + 1)))
        Next
        Return list
    End Function

    Private Shared Function Insert(objectName As String, ParamArray pairs() As Object) As Integer
        ' A failed insert fails the test and shows all returned messages joined by " | "; a
        ' successful one returns the new record's ID.
        Dim result As ReturnItem = New Objects(cs, 1).InsertObjectRecords(Values(objectName, 0, pairs))
        Assert.True(result.Value, String.Join(" | ", result.GetMessages()))
        Return result.RecordID
    End Function

    Private Shared Function Names(dt As DataTable, Optional column As String = "Name") As List(Of String)
        ' Takes one column from every row as a string, in table order, so results can be compared
        ' with arrays.
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r(column).ToString()).ToList()
    End Function

    <Fact>
    Public Sub Job06_ObjectDefinitionsAreReadByNameGuidAndType()
        Dim o As New Objects(cs, 1)
        Dim taskID As Integer = o.GetIdByName("Task")
        Assert.True(taskID > 0)
        ' Name to GUID and back to ID gives the same ID.
        Assert.Equal(taskID, o.GetIdByGuID(o.GetGuIdByName("Task")))
        Assert.Equal(taskID, o.GetBaseObjectIdByName("Task"))
        Assert.Equal("Task", o.GetObject(taskID)("Name"))
        ' Unknown names give 0 and an empty GUID rather than an exception.
        Assert.Equal(0, o.GetIdByName("NoSuchObject"))
        Assert.Equal("", o.GetGuIdByName("NoSuchObject"))
        Dim standard As List(Of String) = Names(o.GetSelectorObjects(ObjectTypes.Types.Standard))
        Assert.Contains("Task", standard)
        Assert.DoesNotContain("Field", standard)
        Assert.Contains("Organization", Names(o.GetProcessSetupableObjects()))
        Assert.DoesNotContain("Field", Names(o.GetValidationSetupableObjects()))
        ' The first argument is an ID to leave out: with 0 the existing Task counts as a
        ' duplicate, while with Task's own ID nothing does, so an object can keep its name when
        ' updated.
        Assert.Equal(1, o.GetDuplicateObjects(0, "Task").Rows.Count)
        Assert.Equal(0, o.GetDuplicateObjects(taskID, "Task").Rows.Count)

        Dim task As New [Object](taskID, cs, 1)
        Assert.Equal("Tasks", task.PluralLabel)
        ' Field lookup by name ignores case: "SUBJECT" and "subject" both find the field named
        ' "subject", and lookup by the field's ID finds it too.
        Assert.True(task.HasField("SUBJECT"))
        Dim subject As Field = task.GetField("subject")
        Assert.Equal("subject", task.GetField(subject.ID).Name)
        Assert.Equal(Core.Enums.FieldTypes.Selectlist, task.GetField("status").FieldTypeID)
        ' Columns ending in "__Name" carry the name of the record a lookup points at
        ' (row("owner__Name") gives the owner's name in Job07), and ownerID points at User.
        Assert.Equal(Core.Enums.FieldTypes.LookupName, task.GetField("owner__Name").FieldTypeID)
        Assert.Equal("User", task.GetField("ownerID").Parent__Object__Name)
        ' An unknown field name gives Nothing, and an unknown object ID gives an object whose ID
        ' is 0.
        Assert.Null(task.GetField("nothing"))
        Assert.Equal(0, New [Object](99999, cs, 1).ID)
    End Sub

    <Fact>
    Public Sub Job07_RecordsArePagedAndFilteredByAccess()
        Dim orgID As Integer = ObjectID("Organization")
        Dim ids As New List(Of Integer)
        For i As Integer = 1 To 5
            ' The "Page" prefix lets the LIKE filter below keep rows from other tests out of every
            ' count.
            ids.Add(Insert("Organization", "ID", 0, "name", "Page" & i, "code", "P-" & i))
        Next
        Dim o As New Objects(cs, 1)
        Dim p As New Hashtable From {{"@n", "Page%"}}
        Assert.Equal({"Page1", "Page2", "Page3", "Page4", "Page5"}, Names(o.GetObjectRecords("Organization", "*", "name Like @n", p, "name")))
        ' The last two arguments are the first and last row numbers, inclusive, counted from 1: in
        ' descending order rows 2 to 4 are Page4, Page3, Page2, and rows 1 to 2 are Page5, Page4.
        Assert.Equal({"Page4", "Page3", "Page2"}, Names(o.GetObjectRecords("Organization", "*", "name Like @n", p, "name Desc", 2, 4)))
        Assert.Equal({"Page5", "Page4"}, Names(o.GetObjectRecords("Organization", "*", "name Like @n", p, "name Desc", 1, 2)))
        ' The select list may be an aggregate; four of the five rows pass because P-1 is excluded.
        Assert.Equal(4, CInt(o.GetObjectRecords("Organization", "Count(*) As c", "name Like @n And code<>@c", New Hashtable From {{"@n", "Page%"}, {"@c", "P-1"}}).Rows(0)(0)))

        ' The SQL text declares and sets its parameters, so it runs on its own.
        Dim sql As String = o.GetObjectRecordsSQL("Organization", "ID", "name Like @n", p)
        ' Each parameter is declared as nvarchar(4000) and assigned inside the text, so a fresh
        ' command with no parameters returns all five Page rows.
        Assert.Contains("Declare @n As nvarchar(4000);", sql)
        Using conn As New SqlClient.SqlConnection(cs)
            conn.Open()
            Dim dt As New DataTable
            dt.Load(New SqlClient.SqlCommand(sql, conn).ExecuteReader())
            Assert.Equal(5, dt.Rows.Count)
        End Using

        Dim row As DataRow = o.GetObjectRecordByID(orgID, ids(0))
        Assert.Equal("Page1", row("name"))
        ' The row comes back with the owner's name joined in; the inserting user 1 became the
        ' owner.
        Assert.Equal("System Administrator", row("owner__Name"))
        Assert.Equal("Page1", o.GetObjectRecordByGuID(o.GetGuIdByName("Organization"), row("guID").ToString())("name"))
        ' One entry comes back for the object, and its RecordData has one row per requested ID.
        Assert.Equal(2, o.GetRecordObjectDatas(orgID, New List(Of Integer) From {ids(0), ids(1)})(0).RecordData.Rows.Count)
        Assert.Equal(1, o.GetRecordObjectData(orgID, ids(0))(0).RecordData.Rows.Count)
        Dim fv As List(Of Objects.RecordFieldValue) = o.GetRecordFieldValue(orgID, ids(0))
        ' The stored record is returned as field/value pairs, and ID is among them.
        Assert.Equal("P-1", fv.First(Function(v) v.RecordField.Name = "code").Value)
        Assert.Equal(ids(0), fv.First(Function(v) v.RecordField.Name = "ID").Value)
        Dim cmd As New SqlClient.SqlCommand()
        cmd.Parameters.AddWithValue("@Name", "X")
        cmd.Parameters.AddWithValue("@code", "Y")
        cmd.Parameters.AddWithValue("@nofield", "Z")
        ' Parameter names match fields without the "@" and regardless of case ("@Name" finds
        ' "name"); "@nofield" matches no field and is dropped, and every value gets record ID 7.
        Dim byParams As List(Of Objects.RecordFieldValue) = o.GetRecordFieldValuesBySQLParameters("Organization", 7, cmd.Parameters)
        Assert.Equal({"name", "code"}, byParams.Select(Function(v) v.RecordField.Name).ToArray())
        Assert.Equal(7, byParams(0).RecordID)

        ' A broken query is swallowed into GetExceptions.
        Assert.Equal(0, o.GetObjectRecords("Organization", "nosuchcolumn").Rows.Count)
        Assert.Single(o.GetExceptions())

        ' A user without FullControl reads only the records granted to one of his groups.
        Dim groupID As Integer = Insert("Group", "ID", 0, "name", "Readers", "type", "User")
        Dim typeID As Integer = Insert("UserType", "ID", 0, "name", "Reader", "label", "Reader")
        Dim userID As Integer = Insert("User", "ID", 0, "firstname", "Rita", "lastname", "Reader", "username", "rita", "usertypeID", typeID, "associatedGroupID", groupID, "languageID", 1)
        Dim reader As New Objects(cs, userID)
        ' Access is enforced on Organization for the new user but not for user 1, and Field is not
        ' an object on which access can be enforced.
        Assert.True(reader.GetIsAccessEnforcedByName("Organization", userID))
        Assert.False(reader.GetIsAccessEnforceableByName("Field"))
        Assert.False(o.GetIsAccessEnforcedByName("Organization", 1))
        ' Before any grant the user sees none of the five rows, and a read by ID returns Nothing
        ' instead of the row.
        Assert.Empty(Names(reader.GetObjectRecords("Organization", "*", "name Like @n", p)))
        Assert.Null(reader.GetObjectRecordByID(orgID, ids(2)))
        ' A grant for Page3 to the user's group makes exactly that row visible to the user.
        Assert.True(o.InsertRecordAccess(orgID, ids(2), groupID, False).Value)
        Assert.Equal({"Page3"}, Names(New Objects(cs, userID).GetObjectRecords("Organization", "*", "name Like @n", p)))
    End Sub

    <Fact>
    Public Sub Job08_ValuesAreValidatedAgainstFieldsAndRules()
        Dim o As New Objects(cs, 1)
        ' A username of only a space counts as missing; each message is prefixed "Object:field".
        Dim messages As List(Of String) = o.ValidateRecordFieldValues(Values("User", 0, "username", " ", "email", "not-an-address", "lastLoginDate", "31/31/2020"), Objects.ActionEvents.Insert).GetMessages()
        Assert.Equal({"User:username is required.", "User:email is not a valid e-mail address.", "User:lastLoginDate is not a valid date and time."}, messages)
        ' Uniqueness ignores case: "ADMIN" clashes with the existing "admin".
        Assert.Equal({"User:username must be unique."}, o.ValidateRecordFieldValues(Values("User", 0, "username", "ADMIN"), Objects.ActionEvents.Insert).GetMessages())
        ' The record itself may keep its own unique value.
        Assert.True(o.ValidateRecordFieldValues(Values("User", 1, "ID", 1, "username", "admin"), Objects.ActionEvents.Update).Value)
        ' "abc" for the numeric order field is reported as required, not as an invalid number.
        Assert.Equal({"FieldValue:order is required."}, o.ValidateRecordFieldValues(Values("FieldValue", 0, "order", "abc"), Objects.ActionEvents.Insert).GetMessages())

        ' A rule: an organization whose code equals REFUSED may not be created or updated.
        Dim orgID As Integer = ObjectID("Organization")
        ' The rule's condition is a saved criteria with one filter: code equals REFUSED.
        Dim criteriaID As Integer = SaveCriteria(orgID, "Refused code", "code", "equals", "REFUSED")
        Dim rule As New Validation(cs, 1) With {.Name = "NoRefused", .Label = "No refused", .ObjectID = orgID, .CriteriaID = criteriaID, .Create = True, .Update = True, .Message = "The code REFUSED is not allowed.", .IsActive = True}
        Dim ruleID As Integer = New Validations(cs, 1).InsertValidation(rule).RecordID
        ' The rule is set for Create and Update only, so it is found for Insert and not for
        ' Delete.
        Assert.Equal(1, o.GetValidations(orgID, Objects.ActionEvents.Insert).Rows.Count)
        Assert.Equal(0, o.GetValidations(orgID, Objects.ActionEvents.Delete).Rows.Count)
        ' The lower-case "refused" still matches the rule, so the comparison ignores case, and the
        ' insert returns the rule's message instead of a record.
        Assert.Equal({"The code REFUSED is not allowed."}, o.InsertObjectRecords(Values("Organization", 0, "ID", 0, "name", "Bad", "code", "refused")).GetMessages())
        Dim okID As Integer = Insert("Organization", "ID", 0, "name", "Fine", "code", "FINE")
        ' On update the stored values fill in what was not sent.
        Assert.False(o.ValidateRecordFieldValues(Values("Organization", okID, "ID", okID, "code", "REFUSED"), Objects.ActionEvents.Update).Value)
        Assert.True(o.ValidateRecordFieldValues(Values("Organization", okID, "ID", okID, "name", "Still fine"), Objects.ActionEvents.Update).Value)
        ' Two records checked in one batch each meet the rule.
        Dim pair As List(Of Objects.RecordFieldValue) = Values("Organization", 1, "ID", 0, "name", "Pair 1", "code", "P-1")
        pair.AddRange(Values("Organization", 2, "ID", 0, "name", "Pair 2", "code", "REFUSED"))
        Assert.Equal({"The code REFUSED is not allowed."}, o.InsertObjectRecords(pair).GetMessages())
        ' The rule is removed so it cannot block Organization writes elsewhere.
        Assert.True(New Validations(cs, 1).DeleteValidation(ruleID).Value)

        ' A rule may test a field of the record a lookup points at: tasks of the administrator.
        Dim taskID As Integer = ObjectID("Task")
        Dim parentRule As New Validation(cs, 1) With {.Name = "NotAdmin", .ObjectID = taskID, .CriteriaID = SaveCriteria(taskID, "Admin tasks", "user__Name", "equals", "System Administrator"), .Create = True, .Message = "Not for the administrator.", .IsActive = True}
        ruleID = New Validations(cs, 1).InsertValidation(parentRule).RecordID
        ' user__Name is read through the userID lookup: with userID 1 it is "System Administrator"
        ' and the rule fires; without a userID there is no name to match and the insert passes.
        Assert.Equal({"Not for the administrator."}, o.ValidateRecordFieldValues(Values("Task", 0, "name", "T", "userID", 1), Objects.ActionEvents.Insert).GetMessages())
        Assert.True(o.ValidateRecordFieldValues(Values("Task", 0, "name", "T"), Objects.ActionEvents.Insert).Value)
        Assert.True(New Validations(cs, 1).DeleteValidation(ruleID).Value)
        ' A checkbox is compared as True/False, whatever form the value was sent in.
        Dim closedRule As New Validation(cs, 1) With {.Name = "OnlyOpen", .ObjectID = taskID, .CriteriaID = SaveCriteria(taskID, "Closed", "isClosed", "equals", "True"), .Create = True, .Message = "Only open tasks.", .IsActive = True}
        ruleID = New Validations(cs, 1).InsertValidation(closedRule).RecordID
        ' "1" for a checkbox is taken as True and matches the rule; "false" does not.
        Assert.Equal({"Only open tasks."}, o.ValidateRecordFieldValues(Values("Task", 0, "name", "T", "isClosed", "1"), Objects.ActionEvents.Insert).GetMessages())
        Assert.True(o.ValidateRecordFieldValues(Values("Task", 0, "name", "T", "isClosed", "false"), Objects.ActionEvents.Insert).Value)
        Assert.True(New Validations(cs, 1).DeleteValidation(ruleID).Value)

        ' Messages come in the user's language.
        Dim langID As Integer = Insert("Language", "ID", 0, "name", "Deutsch", "label", "Deutsch", "code", "de")
        ' The ID of the message label is found by name, and a German translation is added whose
        ' {#PARAM01#} receives "User:username".
        Dim labelID As Integer = CInt(New Labels(cs, 1).GetLabels("ID", "name=@n", New Hashtable From {{"@n", "Core__Message__IsRequired"}}).Rows(0)(0))
        Insert("Translation", "ID", 0, "objectID", ObjectID("Label"), "recordID", labelID, "languageID", langID, "label", "{#PARAM01#} fehlt.")
        Dim userID As Integer = Insert("User", "ID", 0, "firstname", "Dora", "lastname", "Deutsch", "username", "dora", "usertypeID", 1, "associatedGroupID", 1, "languageID", langID)
        ' Validating as the German-speaking user returns the translated text.
        Assert.Equal({"User:username fehlt."}, New Objects(cs, userID).ValidateRecordFieldValues(Values("User", 0, "username", ""), Objects.ActionEvents.Insert).GetMessages())
    End Sub

    Private Shared Function SaveCriteria(objectID As Integer, name As String, field As String, op As String, value As String) As Integer
        Dim c As New Criterias(cs, 1)
        ' The criteria header is saved first so its ID can own the filter; the field and the
        ' operator are resolved from their names to IDs.
        Dim id As Integer = c.InsertCriteria(New Criteria(cs, 1) With {.Name = name, .ObjectID = objectID, .Condition = "AND"}).RecordID
        Dim filters As New List(Of Criterias.FilterAssignment) From {New Criterias.FilterAssignment With {.FieldID = New [Object](objectID, cs, 1).GetField(field).ID, .CriteriaOperatorID = OperatorID(op), .Value = value}}
        Assert.True(c.InsertFilters(id, filters).Value)
        Return id
    End Function

    Private Shared Function OperatorID(name As String) As Integer
        ' Takes the ID from the first row of the operator table that has this name.
        Return CInt(New CriteriaOperators(cs, 1).GetCriteriaOperators("ID", "name=@n", New Hashtable From {{"@n", name}}).Rows(0)(0))
    End Function

    <Fact>
    Public Sub Job09_RecordsAreInsertedUpdatedUpsertedAndDeleted()
        Dim o As New Objects(cs, 1)
        Dim orgID As Integer = ObjectID("Organization")
        Dim id As Integer = Insert("Organization", "ID", 0, "name", "Acme", "code", "A-1")
        Dim row As DataRow = o.GetObjectRecordByID(orgID, id)
        ' The insert sets ownerID and createdByID to the acting user, 1.
        Assert.Equal({"Acme", "A-1", "1", "1"}, {row("name"), row("code"), row("ownerID"), row("createdByID")}.Select(Function(v) v.ToString()).ToArray())

        Assert.True(o.UpdateObjectRecords(Values("Organization", id, "ID", id, "name", "Acme Ltd")).Value)
        Assert.Equal("Acme Ltd", o.GetObjectRecordByID(orgID, id)("name"))
        ' An update without an ID value is refused with this message.
        Assert.Equal({"ID cannot be null"}, o.UpdateObjectRecords(Values("Organization", id, "name", "No ID")).GetMessages())

        ' Upsert: A-1 is found by its external ID and updated, B-2 is new and inserted; the call
        ' center's code is a second map.
        Dim ccID As Integer = ObjectID("CallCenter")
        Dim center As Integer = Insert("CallCenter", "ID", 0, "name", "Center", "code", "CC-1")
        ' Each map names, for one object, the field that holds the external ID: code for both
        ' Organization and CallCenter.
        Dim maps As New List(Of Objects.RecordExternalFieldIDMap) From {
            New Objects.RecordExternalFieldIDMap(orgID, New [Object](orgID, cs, 1).GetField("code").ID),
            New Objects.RecordExternalFieldIDMap(ccID, New [Object](ccID, cs, 1).GetField("code").ID)}
        Dim upsert As List(Of Objects.RecordFieldValue) = Values("Organization", 1, "code", "A-1", "name", "Acme Group")
        upsert.AddRange(Values("Organization", 2, "code", "B-2", "name", "Beta"))
        upsert.AddRange(Values("CallCenter", 3, "code", "CC-1", "name", "Center 2"))
        ' The external values already stored are mapped to record IDs; B-2 has none yet.
        Dim found As Hashtable = o.GetExternalIDToSystemIDMaps(upsert, maps)
        Assert.Equal({id, center}, {CInt(found("A-1")), CInt(found("CC-1"))})
        ' A-1 and CC-1 are updated in place, and B-2 is inserted as a new Organization.
        Assert.True(o.UpsertObjectRecords(upsert, maps).Value)
        Assert.Equal("Acme Group", o.GetObjectRecordByID(orgID, id)("name"))
        Assert.Equal("Center 2", o.GetObjectRecordByID(ccID, center)("name"))
        Dim beta As DataTable = o.GetObjectRecords("Organization", "*", "code=@c", New Hashtable From {{"@c", "B-2"}})
        Assert.Equal("Beta", beta.Rows(0)("name"))
        Dim nameMap As New List(Of Objects.RecordExternalFieldIDMap) From {New Objects.RecordExternalFieldIDMap(orgID, New [Object](orgID, cs, 1).GetField("name").ID)}
        ' With name as the external ID field, parsing throws an Exception whose message is
        ' "Invalid External ID".
        Assert.Equal("Invalid External ID", Assert.Throws(Of Exception)(Function() o.ParseSystemIDRecordFieldValues(Values("Organization", 1, "name", "Beta"), nameMap)).Message)

        ' Soft delete renames and flags the record; a hard delete removes it.
        Assert.True(o.DeleteObjectRecords(orgID, New List(Of Integer) From {id}).Value)
        row = o.GetObjectRecordByID(orgID, id)
        Assert.StartsWith("Acme Group__DELETED_", row("name").ToString())
        Assert.True(CBool(row("isDeleted")))
        Assert.False(o.DeleteObjectRecords(99999, New List(Of Integer) From {id}).Value)
        Dim betaID As Integer = CInt(beta.Rows(0)("ID"))
        ' A permanent delete removes the row and queues one SystemJobRecordAccess entry for it
        ' with processImmediately = 0.
        Assert.True(o.DeletePermanentObjectRecords(orgID, New List(Of Integer) From {betaID}).Value)
        Assert.Null(o.GetObjectRecordByID(orgID, betaID))
        Assert.Equal(1, CInt(TestServer.Execute(cs, "Select Count(*) From [SystemJobRecordAccess] Where objectID=" & orgID & " And recordID=" & betaID & " And processImmediately=0")))
        ' Updating a record that is gone reports it as not updated.
        Assert.False(o.UpdateObjectRecords(Values("Organization", betaID, "ID", betaID, "name", "Gone")).GetRecords().Single().IsSuccess)

        ' A write batch that fails part-way leaves none of its rows written.
        TestServer.Execute(cs, "Create Unique Index uxOrganizationDup On [Organization] (code) Where code='DUP'")
        Dim dup As List(Of Objects.RecordFieldValue) = Values("Organization", 1, "ID", 0, "name", "Dup 1", "code", "DUP")
        dup.AddRange(Values("Organization", 2, "ID", 0, "name", "Dup 2", "code", "DUP"))
        Assert.False(o.InsertObjectRecords(dup).Value)
        Assert.Empty(Names(o.GetObjectRecords("Organization", "*", "code=@c", New Hashtable From {{"@c", "DUP"}})))
        Dim pair() As Integer = {Insert("Organization", "ID", 0, "name", "Dup 3"), Insert("Organization", "ID", 0, "name", "Dup 4")}
        dup = Values("Organization", pair(0), "ID", pair(0), "code", "DUP")
        dup.AddRange(Values("Organization", pair(1), "ID", pair(1), "code", "DUP"))
        Assert.False(o.UpdateObjectRecords(dup).Value)
        Assert.Empty(Names(o.GetObjectRecords("Organization", "*", "code=@c", New Hashtable From {{"@c", "DUP"}})))
    End Sub

    <Fact>
    Public Sub Job10_OnlyChangedFieldsAreWrittenToHistory()
        Dim o As New Objects(cs, 1)
        Dim orgID As Integer = ObjectID("Organization")
        ' The empty description is not recorded; only code and name get history rows when
        ' inserted.
        Dim id As Integer = Insert("Organization", "ID", 0, "name", "Hist", "code", "H-1", "description", "")
        Dim h As New FieldHistories(cs, 1)
        Dim where As String = "parentID=@p And parentObjectID=@o"
        Dim p As New Hashtable From {{"@p", id}, {"@o", orgID}}
        Assert.Equal({"code", "name"}, Names(h.GetFieldHistories("*", where, p, "field__Name"), "field__Name"))
        ' code is sent unchanged, so only name gets a new history row: two for name, three in all.
        Assert.True(o.UpdateObjectRecords(Values("Organization", id, "ID", id, "name", "Hist 2", "code", "H-1")).Value)
        Dim rows As DataTable = h.GetFieldHistories("*", where & " And field__Name=@f", New Hashtable From {{"@p", id}, {"@o", orgID}, {"@f", "name"}}, "ID")
        Assert.Equal(2, rows.Rows.Count)
        ' Ordered by ID, row 1 is the update, holding the old and new name.
        Assert.Equal({"Hist", "Hist 2"}, {rows.Rows(1)("oldValue").ToString(), rows.Rows(1)("newValue").ToString()})
        Assert.Equal(3, h.GetFieldHistories("*", where, p).Rows.Count)
        Dim last As DataRow = h.GetFieldHistory(CInt(rows.Rows(1)("ID")))
        ' Reading a history entry by ID and resolving its GUID back gives the same ID.
        Assert.Equal(CInt(last("ID")), h.GetIdByGuID(last("guID").ToString()))

        ' Several records inserted at once each get their own history.
        Dim two As List(Of Objects.RecordFieldValue) = Values("Organization", 1, "ID", 0, "name", "Twin 1")
        two.AddRange(Values("Organization", 2, "ID", 0, "name", "Twin 2"))
        Dim inserted As ReturnItem = o.InsertObjectRecords(two)
        Assert.Equal(2, inserted.GetRecords().Count)
        For Each record As ReturnItem.Record In inserted.GetRecords()
            Dim named As String = o.GetObjectRecordByID(orgID, record.ID)("name").ToString()
            ' Each record's history holds exactly one entry, whose newValue is its own name.
            Assert.Equal({named}, Names(h.GetFieldHistories("*", where, New Hashtable From {{"@p", record.ID}, {"@o", orgID}}), "newValue"))
        Next
    End Sub

    <Fact>
    Public Sub Job11_FieldsAreManagedAndListedByPurpose()
        Dim f As New Fields(cs, 1)
        Dim orgID As Integer = ObjectID("Organization")
        ' The new field is selectable and editable but not filterable, which the lists below
        ' check.
        Dim id As Integer = f.InsertField(New Field(cs, 1) With {.Name = "region", .Label = "Region", .ObjectID = orgID, .FieldTypeID = Core.Enums.FieldTypes.Text, .IsSelectable = True, .IsEditable = True, .Order = 50}).RecordID
        Dim loaded As New Field(id, cs, 1)
        Assert.Equal({"Region", "Organization", "Text"}, {loaded.Label, loaded.Object__Name, loaded.FieldType__Name})
        loaded.Label = "Area"
        Assert.True(f.UpdateField(loaded).Value)
        Assert.Equal("Area", f.GetField(id)("label"))
        ' The field's own history has one row from its insert and one from the label change, so
        ' the count less one is 1.
        Assert.Equal(1, New FieldHistories(cs, 1).GetFieldHistories("*", "parentID=@p And field__Name=@f", New Hashtable From {{"@p", id}, {"@f", "label"}}).Rows.Count - 1)
        Assert.Equal(id, f.GetIdByGuID(loaded.GuID))
        ' Duplicate check by name: with 0 the new field itself counts, with its own ID nothing
        ' does.
        Assert.Single(f.GetDuplicateFields(0, "region").Rows)
        Assert.Empty(f.GetDuplicateFields(id, "region").Rows)

        Assert.Contains("region", Names(f.GetSelectableFields(orgID)))
        ' Field IDs passed as strings are left out of the selectable list.
        Assert.DoesNotContain("region", Names(f.GetSelectableFields(orgID, New List(Of String) From {id.ToString()})))
        Dim editable As List(Of String) = Names(f.GetEditableFields(orgID))
        Assert.Contains("code", editable)
        Assert.DoesNotContain("createdDate", editable)
        Assert.DoesNotContain("region", Names(f.GetFilterableFields(orgID)))
        ' Task's picklist fields are sorted here, since the order they come back in is not
        ' asserted.
        Assert.Equal({"order"}, Names(f.GetAggregateableFields(ObjectID("FieldValue"))))
        Assert.Equal({"priority", "status", "type"}, Names(f.GetPicklistFields(ObjectID("Task"))).OrderBy(Function(n) n).ToArray())

        Assert.True(f.DeleteField(id).Value)
        ' After deletion the field is not found, and loading it gives ID 0.
        Assert.Null(f.GetField(id))
        Assert.Equal(0, New Field(id, cs, 1).ID)
    End Sub

    <Fact>
    Public Sub Job12_PicklistValuesAreListedInOrderAndTranslated()
        Dim task As New [Object](ObjectID("Task"), cs, 1)
        Dim fvs As New FieldValues(cs, 1)
        ' Open has order 2 and Done order 1, so the selector lists Done first; the priority value
        ' belongs to another field and is not listed.
        Dim openID As Integer = fvs.InsertFieldValue(New FieldValue(cs, 1) With {.Name = "Open", .Label = "Open", .Order = 2, .ObjectID = task.ID, .FieldID = task.GetField("status").ID}).RecordID
        Dim doneID As Integer = fvs.InsertFieldValue(New FieldValue(cs, 1) With {.Name = "Done", .Label = "Done", .Order = 1, .ObjectID = task.ID, .FieldID = task.GetField("status").ID}).RecordID
        fvs.InsertFieldValue(New FieldValue(cs, 1) With {.Name = "High", .Label = "High", .Order = 1, .ObjectID = task.ID, .FieldID = task.GetField("priority").ID})
        ' Language 0 gives the base labels.
        Assert.Equal({"Done", "Open"}, Names(fvs.GetSelectorFieldValues("Task", "status", 0), "Label"))
        Dim langID As Integer = Insert("Language", "ID", 0, "name", "Francais", "label", "Francais", "code", "fr")
        ' A Translation row for the Open value replaces its label in French; Done has no
        ' translation and keeps its base label.
        Insert("Translation", "ID", 0, "objectID", ObjectID("FieldValue"), "recordID", openID, "languageID", langID, "label", "Ouvert")
        Assert.Equal({"Done", "Ouvert"}, Names(fvs.GetSelectorFieldValues("Task", "status", langID), "Label"))

        Dim fv As New FieldValue(openID, cs, 1)
        Assert.Equal({"status", "Task"}, {fv.Field__Name, fv.Field__Object__Name})
        fv.Label = "Opened"
        Assert.True(fvs.UpdateFieldValue(fv).Value)
        Assert.Equal("Opened", fvs.GetFieldValue(openID)("label"))
        Assert.Equal(openID, fvs.GetIdByGuID(fv.GuID))
        Assert.Single(fvs.GetDuplicateFieldValues(0, "Open").Rows)
        Assert.True(fvs.DeleteFieldValue(doneID).Value)
        ' After Done is deleted only the relabelled Open value remains.
        Assert.Equal({"Opened"}, Names(fvs.GetSelectorFieldValues("Task", "status", 0), "Label"))
    End Sub

    <Fact>
    Public Sub Job13_ReferenceListsAreRead()
        ' The counts and names in these lists come from seed data.
        Assert.Equal({"Core", "Report", "Standard"}, Names(New ObjectTypes(cs, 1).GetSelectorObjectTypes()).OrderBy(Function(n) n).ToArray())
        Dim charts As New ChartTypes(cs, 1)
        Assert.Equal(5, charts.GetSelectorChartTypes().Rows.Count)
        Assert.Equal("pie", charts.GetChartType(ChartTypes.Types.PieChart)("settingName"))
        ' The sort column is bracketed because order is a reserved word in SQL.
        Assert.Equal({"Detail", "Summary", "Matrix"}, Names(New ReportTypes(cs, 1).GetReportTypes("*", "", Nothing, "[order]")))
        Assert.Equal({"Avg", "Count", "Max", "Min", "Sum"}, Names(New AggregateFunctions(cs, 1).GetSelectorAggregateFunctions()).OrderBy(Function(n) n).ToArray())
        Dim ops As New CriteriaOperators(cs, 1)
        Assert.Equal(11, ops.GetSelectorCriteriaOperators().Rows.Count)
        Dim isIn As DataRow = ops.GetCriteriaOperator(OperatorID("is in"))
        ' The operator's logic is a template whose {#fFieldName#} and {#FieldValue#} tokens are
        ' filled when criteria are evaluated.
        Assert.Equal("{#fFieldName#} In ({#FieldValue#})", isIn("logic"))
        Assert.Equal(CInt(isIn("ID")), ops.GetIdByGuID(isIn("guID").ToString()))
        Dim rtID As Integer = Insert("RecordType", "ID", 0, "name", "Retail", "label", "Retail")
        ' Only Retail is listed, so this database has no other record types.
        Assert.Equal({"Retail"}, Names(New RecordTypes(cs, 1).GetSelectorRecordTypes()))
        Assert.Equal("Retail", New RecordType(rtID, cs, 1).Name)
    End Sub

    <Fact>
    Public Sub Job14_ValidationRulesAreManaged()
        Dim v As New Validations(cs, 1)
        Dim orgID As Integer = ObjectID("Organization")
        Dim id As Integer = v.InsertValidation(New Validation(cs, 1) With {.Name = "V14", .Label = "V14", .ObjectID = orgID, .Create = True, .Message = "first", .IsActive = True}).RecordID
        Dim loaded As New Validation(id, cs, 1)
        Assert.Equal("Organization", loaded.Object__Name)
        Assert.True(loaded.Create)
        ' Update was not set on insert and reads back False.
        Assert.False(loaded.Update)
        loaded.Message = "second"
        loaded.Update = True
        Assert.True(v.UpdateValidation(loaded).Value)
        Assert.Equal({"second", "True"}, {v.GetValidation(id)("message").ToString(), v.GetValidation(id)("update").ToString()})
        Assert.Contains("V14", Names(v.GetSelectorValidations()))
        Assert.Equal(id, v.GetIdByGuID(loaded.GuID))
        ' The duplicate check takes the object ID as a string and the name; with the validation's
        ' own ID nothing is found.
        Assert.Single(v.GetDuplicateValidations(0, orgID.ToString(), "V14").Rows)
        Assert.Empty(v.GetDuplicateValidations(id, orgID.ToString(), "V14").Rows)
        Assert.True(v.DeleteValidation(id).Value)
        ' Deleting the same ID a second time returns False.
        Assert.False(v.DeleteValidation(id).Value)
        Assert.Null(v.GetValidation(id))
    End Sub

    <Fact>
    Public Sub Job15_SavedCriteriaHoldGroupsAndFilters()
        Dim c As New Criterias(cs, 1)
        Dim org As New [Object](ObjectID("Organization"), cs, 1)
        ' The criteria joins its parts with Or, while the group joins its own filters with And.
        Dim id As Integer = c.InsertCriteria(New Criteria(cs, 1) With {.Name = "C15", .ObjectID = org.ID, .Condition = "Or"}).RecordID
        Assert.True(c.InsertFilterGroups(id, New List(Of Criterias.FilterGroup) From {New Criterias.FilterGroup With {.Name = "G1", .Condition = "And"}}).Value)
        Dim groups As DataTable = New CriteriaFilterGroups(cs, 1).GetCriteriaFilterGroups("*", "criteriaID=@c", New Hashtable From {{"@c", id}})
        Dim groupID As Integer = CInt(groups.Rows(0)("ID"))
        Assert.Equal("C15", New CriteriaFilterGroups(cs, 1).GetCriteriaFilterGroup(groupID)("criteria__Name"))
        ' The first filter sits in group G1; the second has no group.
        Dim filters As New List(Of Criterias.FilterAssignment) From {
            New Criterias.FilterAssignment With {.FieldID = org.GetField("code").ID, .CriteriaOperatorID = OperatorID("equals"), .Value = "X", .CriteriaFilterGroupID = groupID},
            New Criterias.FilterAssignment With {.FieldID = org.GetField("name").ID, .CriteriaOperatorID = OperatorID("contains"), .Value = "Y"}}
        Assert.True(c.InsertFilters(id, filters).Value)
        Dim read As List(Of Criterias.FilterAssignment) = c.GetFilterAssignments(id)
        Dim coded As Criterias.FilterAssignment = read.First(Function(a) a.Field__Name = "code")
        ' Reading back joins in the operator name and the group's name and condition.
        Assert.Equal({"equals", "X", "G1", "And"}, {coded.CriteriaOperator__Name, coded.Value, coded.CriteriaFilterGroup__Name, coded.CriteriaFilterGroup__Condition})
        Assert.Equal(2, New CriteriaFilterAssignments(cs, 1).GetCriteriaFilterAssignments("*", "criteriaID=@c", New Hashtable From {{"@c", id}}).Rows.Count)
        ' Replacing the filters: delete all, then insert; an empty list inserts nothing.
        Assert.True(c.DeleteAllFilters(id).Value)
        Assert.True(c.InsertFilters(id, New List(Of Criterias.FilterAssignment)).Value)
        Assert.Empty(c.GetFilterAssignments(id))
        ' The groups are deleted after the filters that point at them.
        Assert.True(c.DeleteAllFilterGroups(id).Value)

        Dim loaded As New Criteria(id, cs, 1)
        Assert.Equal({"Or", "Organization"}, {loaded.Condition, loaded.Object__Name})
        loaded.Name = "C15b"
        Assert.True(c.UpdateCriteria(loaded).Value)
        Assert.Contains("C15b", Names(c.GetSelectorCriterias()))
        Assert.Equal(id, c.GetIdByGuID(loaded.GuID))
        Assert.Single(c.GetDuplicateCriterias(0, "C15b").Rows)
        Assert.True(c.DeleteCriteria(id).Value)
        Assert.Null(c.GetCriteria(id))
    End Sub

    ' Names of the Crit organizations that match one filter evaluated by the criteria engine.
    Private Shared Function Matching(field As String, op As String, ParamArray values() As String) As String()
        ' Assignments are built in memory, with field type, operator name and logic filled in, so
        ' nothing is saved; each value gives its own assignment, which is how "is in" receives a
        ' list.
        Dim org As New [Object](ObjectID("Organization"), cs, 1)
        Dim opRow As DataRow = New CriteriaOperators(cs, 1).GetCriteriaOperator(OperatorID(op))
        Dim list As New List(Of Criterias.FilterAssignment)
        For Each v As String In values
            list.Add(New Criterias.FilterAssignment With {.Field__Name = field, .Field__FieldTypeID = org.GetField(field).FieldTypeID, .CriteriaOperator__Name = opRow("name").ToString(), .CriteriaOperator__Logic = opRow("logic").ToString(), .Value = v})
        Next
        Dim wheres As New List(Of String), params As New Hashtable
        ' With criteria ID 0 and no current record, the conditions are appended to wheres and
        ' their values to params; the Crit name filter is then added so only this test's three
        ' rows can match.
        Call New Criterias(cs, 1).EvaluateCriteria(0, list, wheres, params, Nothing)
        wheres.Add("name Like @crit")
        params.Add("@crit", "Crit%")
        Return Names(New Objects(cs, 1).GetObjectRecords("Organization", "*", String.Join(" And ", wheres), params, "name")).ToArray()
    End Function

    <Fact>
    Public Sub Job16_CriteriaBecomeSqlConditions()
        ' Crit_Gamma has an underscore to show whether it is treated as a LIKE wildcard.
        Dim alpha As Integer = Insert("Organization", "ID", 0, "name", "Crit Alpha", "code", "C1")
        Insert("Organization", "ID", 0, "name", "Crit Beta", "code", "C2")
        Insert("Organization", "ID", 0, "name", "Crit_Gamma", "code", "C3")
        Dim all As String() = {"Crit Alpha", "Crit Beta", "Crit_Gamma"}
        Assert.Equal({"Crit Alpha"}, Matching("name", "equals", "Crit Alpha"))
        Assert.Equal({"Crit Beta", "Crit_Gamma"}, Matching("name", "not equal to", "Crit Alpha"))
        ' Codes compare as text: C1 < C2 < C3.
        Assert.Equal({"Crit Alpha"}, Matching("code", "less than", "C2"))
        Assert.Equal({"Crit_Gamma"}, Matching("code", "greater than", "C2"))
        Assert.Equal({"Crit Alpha", "Crit Beta"}, Matching("code", "less or equal", "C2"))
        Assert.Equal({"Crit Beta", "Crit_Gamma"}, Matching("code", "greater or equal", "C2"))
        Assert.Equal({"Crit Beta"}, Matching("name", "contains", "bet"))
        ' Only Crit_Gamma contains "_", so the underscore is matched literally; as a wildcard it
        ' would match all three names.
        Assert.Equal({"Crit_Gamma"}, Matching("name", "contains", "_"))
        Assert.Equal({"Crit Beta", "Crit_Gamma"}, Matching("name", "does not contain", "Alpha"))
        ' "Crit_" as a prefix leaves out "Crit Alpha" and "Crit Beta", again showing the
        ' underscore is literal.
        Assert.Equal({"Crit_Gamma"}, Matching("name", "starts with", "Crit_"))
        Assert.Equal({"Crit Alpha", "Crit_Gamma"}, Matching("code", "is in", "C1", "C3"))
        Assert.Equal({"Crit Beta"}, Matching("code", "is not in", "C1", "C3"))
        ' {#CURRENTUSER.ID#} becomes user 1, the owner of all three rows.
        Assert.Equal(all, Matching("ownerID", "equals", "{#CURRENTUSER.ID#}"))
        ' {#TODAY#} accepts a day offset, with or without spaces and in either case; rows created
        ' today are after yesterday and before tomorrow, and none is before yesterday.
        Assert.Equal(all, Matching("createdDate", "greater than", "{#TODAY#} - 1"))
        Assert.Empty(Matching("createdDate", "less than", "{#today#}-1"))
        Assert.Equal(all, Matching("createdDate", "less than", "{#TODAY#}+1"))

        ' A saved criteria: a group joined by Or, and a value taken from the current record.
        Dim org As New [Object](ObjectID("Organization"), cs, 1)
        Dim c As New Criterias(cs, 1)
        Dim id As Integer = c.InsertCriteria(New Criteria(cs, 1) With {.Name = "C16", .ObjectID = org.ID, .Condition = "And"}).RecordID
        c.InsertFilterGroups(id, New List(Of Criterias.FilterGroup) From {New Criterias.FilterGroup With {.Name = "Either", .Condition = "Or"}})
        Dim groupID As Integer = CInt(New CriteriaFilterGroups(cs, 1).GetCriteriaFilterGroups("ID", "criteriaID=@c", New Hashtable From {{"@c", id}}).Rows(0)(0))
        c.InsertFilters(id, New List(Of Criterias.FilterAssignment) From {
            New Criterias.FilterAssignment With {.FieldID = org.GetField("code").ID, .CriteriaOperatorID = OperatorID("equals"), .Value = "C1", .CriteriaFilterGroupID = groupID},
            New Criterias.FilterAssignment With {.FieldID = org.GetField("code").ID, .CriteriaOperatorID = OperatorID("equals"), .Value = "{#CURRENTRECORD.code#}", .CriteriaFilterGroupID = groupID}})
        Dim wheres As New List(Of String), params As New Hashtable
        ' The criteria's own condition is returned, and the two grouped filters come back as a
        ' single condition joined by Or.
        Assert.Equal("And", c.GetEvaluatedCriteria(id, wheres, params))
        Assert.Single(wheres)
        Assert.Contains(" Or ", wheres(0))
        Dim current As DataTable = New Objects(cs, 1).GetObjectRecords("Organization", "*", "code=@c", New Hashtable From {{"@c", "C3"}})
        ' Evaluated again with the C3 row as current record, more conditions are added to the same
        ' lists; together they keep Crit Alpha (C1) and Crit_Gamma (C3).
        c.EvaluateCriteria(id, c.GetFilterAssignments(id), wheres, params, current)
        Assert.Equal({"Crit Alpha", "Crit_Gamma"}, Names(New Objects(cs, 1).GetObjectRecords("Organization", "*", String.Join(" And ", wheres), params, "name")))

        Dim admin As New User(1, cs, 1)
        ' A value that is not a number fails for a Number field with this message.
        Assert.Equal({"The value is not a valid number."}, c.ValidateCondition(admin, Core.Enums.FieldTypes.Number, "abc", False).GetMessages())
        ' "{#TODAY#}+2" is accepted only when the last argument is True, a bad offset "x" is
        ' refused even then, and an empty value passes.
        Assert.True(c.ValidateCondition(admin, Core.Enums.FieldTypes.Date, "{#TODAY#}+2", True).Value)
        Assert.False(c.ValidateCondition(admin, Core.Enums.FieldTypes.Date, "{#TODAY#}+2", False).Value)
        Assert.False(c.ValidateCondition(admin, Core.Enums.FieldTypes.Date, "{#TODAY#}+x", True).Value)
        Assert.True(c.ValidateCondition(admin, Core.Enums.FieldTypes.DateTime, "", False).Value)
        ' The token with an offset is turned into the date two days before today.
        Assert.Equal(Today.AddDays(-2), c.ReplaceCriteriaDateTimeValue("{#TODAY#} - 2"))
        ' {#CURRENTUSER.username#} is filled from the given user row, giving "admin".
        Assert.Equal("admin", c.ReplaceCriteriaGlobalField("User", "CURRENTUSER", New Users(cs, 1).GetUser(1), "{#CURRENTUSER.username#}"))
        Assert.True(c.MatchCriteria(id, Nothing).Value)
    End Sub

End Class
