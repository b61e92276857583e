Imports System.Data
Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 12 (jobs 62-69): announcements, posts, tasks, attachments, call centres, agent types, help articles,
' organizations, with the automation pipeline and record access.
Public Class CollaborationTests

    ''' <summary>
    ''' Connection string for the Collaboration test database; every test in this class writes to
    ''' it, so the counts asserted below depend on what the other tests have left there.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Collaboration")

    ' A process on the object that, on insert and/or update, sets one field to a value (a criteria without filters).
    Private Shared Sub AddFieldUpdateProcess(ByVal objectName As String, ByVal fieldName As String, ByVal value As String, ByVal onCreate As Boolean, ByVal onUpdate As Boolean)
        ' Resolves the object's ID by name, and the criteria, field update and process built below
        ' all point at it.
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName(objectName)
        ' The criteria is named after the object plus " all", and the process below refers to it
        ' by the ID the insert returns.
        Dim criteria As New Criteria(cs, 1) With {.Name = objectName & " all", .ObjectID = objectID, .Condition = "AND"}
        Dim criteriaID As Integer = New Criterias(cs, 1).InsertCriteria(criteria).RecordID
        ' The target field is looked up by name in the object's metadata, and the field update
        ' stores that field's ID together with the literal value to write.
        Dim fu As New FieldUpdate(cs, 1) With {.Name = objectName & " " & fieldName, .ObjectID = objectID, .FieldID = New Core.Bals.Object(objectID, cs, 1).GetField(fieldName).ID, .Value = value}
        Dim fuID As Integer = New FieldUpdates(cs, 1).InsertFieldUpdate(fu).RecordID
        ' The two flags choose whether the process applies on insert, on update or on both; the
        ' tests below pass (True, False), (False, True) or (True, True).
        Dim p As New Process(cs, 1) With {.Name = objectName & " process", .ObjectID = objectID, .CriteriaID = criteriaID, .Create = onCreate, .Update = onUpdate, .IsActive = True}
        Dim processID As Integer = New Processes(cs, 1).InsertProcess(p).RecordID
        Dim assignments As New List(Of Processes.FieldUpdateAssignment)
        ' Only this one assignment is inserted, and it links the new field update to the process.
        assignments.Add(New Processes.FieldUpdateAssignment(0, fuID, 1))
        ' Asserting here stops the test at the setup step, rather than later when the expected
        ' field value fails to appear.
        Assert.True(New Processes(cs, 1).InsertFieldUpdates(processID, assignments).Value)
    End Sub

    ' Runs a write inside a real transaction and completes it, as the web application does.
    Private Shared Function InTransaction(ByVal write As Func(Of Integer, ReturnItem)) As ReturnItem
        ' Transactions are opened and closed through an Objects instance that acts as user 1.
        Dim objectsBal As New Objects(cs, 1)
        ' The write receives this ID, and it must be positive, because elsewhere in these tests
        ' passing 0 as the transaction means no process runs.
        Dim tx As Integer = objectsBal.BeginTransaction("test")
        Assert.True(tx > 0)
        ' The write runs between begin and end, so any process it triggers runs inside this
        ' transaction.
        Dim result As ReturnItem = write(tx)
        ' The transaction must end successfully before the result is returned, so callers read the
        ' stored record only after the transaction is complete.
        Assert.True(objectsBal.EndTransaction(tx).Value)
        Return result
    End Function

    ''' <summary>
    ''' Follows an announcement through its whole life without a transaction: insert, reload, GuID
    ''' lookup, selector, duplicate check, update and delete.
    ''' </summary>
    <Fact>
    Public Sub AnnouncementsAreWrittenReadAndDeleted()
        Dim bal As New Announcements(cs, 1)
        Dim a As New Announcement(cs, 1) With {.Name = "Launch", .Description = "We launch", .Order = 2, .Category = "News", .IsPublic = True, .StartDate = New Date(2030, 1, 1)}
        ' Passing 0 as the transaction ID means no automation process runs for this insert.
        Dim ins As ReturnItem = bal.InsertAnnouncement(0, a)
        Assert.True(ins.Value, String.Join(";", ins.GetMessages()))
        Dim loaded As New Announcement(ins.RecordID, cs, 1)
        Assert.Equal("Launch", loaded.Name)
        Assert.Equal(2, loaded.Order)
        Assert.Equal("News", loaded.Category)
        ' IsActive was never set on the new object, yet the test expects it to read back as True.
        Assert.True(loaded.IsPublic And loaded.IsActive)
        Assert.Equal(New Date(2030, 1, 1), loaded.StartDate)
        ' The owner name comes from the writing user, ID 1.
        Assert.Equal("System Administrator", loaded.Owner__Name)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(loaded.GuID))
        Assert.Contains(bal.GetSelectorAnnouncements().Rows.Cast(Of DataRow)(), Function(r) r("name").ToString = "Launch")
        ' The duplicate check finds the name on another record, but not on the record itself.
        Assert.Equal(1, bal.GetDuplicateAnnouncements(0, "launch").Rows.Count)
        ' Passing the record's own ID excludes that record, so the same name yields zero rows; the
        ' lowercase probe above also shows that name matching ignores case.
        Assert.Equal(0, bal.GetDuplicateAnnouncements(ins.RecordID, "Launch").Rows.Count)

        loaded.Name = "Launched"
        ' Deactivating the record is what removes it from the selector list that is checked below.
        loaded.IsActive = False
        Assert.True(bal.UpdateAnnouncement(0, loaded).Value)
        ' GetAnnouncement returns a row indexed by column name, not an entity.
        Assert.Equal("Launched", bal.GetAnnouncement(ins.RecordID)("name"))
        Assert.DoesNotContain(bal.GetSelectorAnnouncements().Rows.Cast(Of DataRow)(), Function(r) CInt(r("ID")) = ins.RecordID)
        Assert.True(bal.DeleteAnnouncement(ins.RecordID).Value)
        ' Loading a deleted ID gives an entity whose ID is 0 instead of throwing, and these tests
        ' use that as their "not found" check.
        Assert.Equal(0, New Announcement(ins.RecordID, cs, 1).ID)
    End Sub

    ''' <summary>
    ''' Adds an insert-only process that sets description, then compares an insert made inside a
    ''' transaction with one made outside it.
    ''' </summary>
    <Fact>
    Public Sub AnnouncementInsertRunsTheInsertProcessOfItsTransaction()
        AddFieldUpdateProcess("Announcement", "description", "set on insert", True, False)
        Dim bal As New Announcements(cs, 1)
        ' The announcement is written with no description, so the value read back can only have
        ' come from the process.
        Dim ins As ReturnItem = InTransaction(Function(tx) bal.InsertAnnouncement(tx, New Announcement(cs, 1) With {.Name = "Piped"}))
        Assert.True(ins.Value)
        Assert.Equal("set on insert", New Announcement(ins.RecordID, cs, 1).Description)
        ' Without a transaction no process runs.
        Dim plain As ReturnItem = bal.InsertAnnouncement(0, New Announcement(cs, 1) With {.Name = "Plain", .Description = "own"})
        ' The caller's description is kept, which shows that the active process is skipped when
        ' the transaction ID is 0.
        Assert.Equal("own", New Announcement(plain.RecordID, cs, 1).Description)
    End Sub

    ''' <summary>
    ''' Checks record-level access: a plain user sees only the records they own, and a group access
    ''' row lists an announcement for the user's group.
    ''' </summary>
    <Fact>
    Public Sub AnnouncementsAreReadOnlyWhereTheirAccessReachesTheUsersGroups()
        ' Written by user 1, so the administrator owns it and the plain user created next cannot
        ' see it.
        Dim adminID As Integer = New Announcements(cs, 1).InsertAnnouncement(0, New Announcement(cs, 1) With {.Name = "For admins"}).RecordID
        Dim plain As User = TestServer.AddPlainUser(cs, "ann.reader")
        ' Both the BAL and the entity carry the plain user's ID, so the user becomes the owner of
        ' the new record.
        Dim own As ReturnItem = New Announcements(cs, plain.ID).InsertAnnouncement(0, New Announcement(cs, plain.ID) With {.Name = "Mine"})
        Assert.True(own.Value)
        Dim seen As DataTable = New Announcements(cs, plain.ID).GetAnnouncements()
        ' The list must contain exactly the user's own record; any other announcement visible to
        ' this user would make the assertion fail.
        Assert.Equal({own.RecordID}, seen.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).ToArray())
        ' A record the user cannot read loads with ID 0, the same result as a record that does not
        ' exist.
        Assert.Equal(0, New Announcement(adminID, cs, plain.ID).ID)
        Assert.Equal("Mine", New Announcement(own.RecordID, cs, plain.ID).Name)
        ' The administrator (FullControl) reads both.
        Assert.True(New Announcements(cs, 1).GetAnnouncements().Rows.Count >= 2)
        ' Tasks queue their owner's access on insert as well.
        Dim ownTask As ReturnItem = New Tasks(cs, plain.ID).InsertTask(0, New Task(cs, plain.ID) With {.Description = "", .Body = "", .Priority = "", .Status = "", .Type = "", .Name = "My task", .Subject = "Mine"})
        Assert.Equal("My task", New Task(ownTask.RecordID, cs, plain.ID).Name)
        ' The filter excludes the user's own task, so zero rows means no task owned by anyone else
        ' is visible to this user.
        Assert.Equal(0, New Tasks(cs, plain.ID).GetTasks("*", "name<>'My task'").Rows.Count)

        ' Announcement accesses: the announcements a group is shown.
        Dim accesses As New List(Of Groups.AnnouncementAccess)
        accesses.Add(New Groups.AnnouncementAccess(0, adminID))
        ' The access is granted to the plain user's associated group rather than to the user, and
        ' this call returns a Boolean instead of a ReturnItem.
        Assert.True(New Groups(cs, 1).InsertAnnouncementAccesses(plain.AssociatedGroupID, accesses))
        Dim prm As New Hashtable
        prm.Add("@groupID", plain.AssociatedGroupID)
        ' Read back as the administrator with a parameterised filter; the Hashtable key has to
        ' match the @groupID placeholder.
        Dim rows As DataTable = New AnnouncementAccesses(cs, 1).GetAnnouncementAccesses("*", "groupID=@groupID", prm)
        Assert.Equal(1, rows.Rows.Count)
        ' Joined values come back in columns named relation__Column, here the name of the related
        ' announcement.
        Assert.Equal("For admins", rows.Rows(0)("announcement__Name"))
        Dim accessID As Integer = rows.Rows(0)("ID")
        Assert.Equal(accessID, New AnnouncementAccesses(cs, 1).GetIdByGuID(rows.Rows(0)("guID").ToString))
        ' Reading the single access row by its ID yields the announcement that was granted.
        Assert.Equal(adminID, CInt(New AnnouncementAccesses(cs, 1).GetAnnouncementAccess(accessID)("announcementID")))
    End Sub

    ''' <summary>
    ''' Adds an update-only process that sets imageURL, so the insert leaves the image empty and
    ''' only the transactional update fills it.
    ''' </summary>
    <Fact>
    Public Sub PostsAreWrittenThroughThePipelineAndTheirAccessesRead()
        AddFieldUpdateProcess("Post", "imageURL", "http://img/updated.png", False, True)
        Dim bal As New Posts(cs, 1)
        Dim ins As ReturnItem = bal.InsertPost(0, New Post(cs, 1) With {.Name = "Hello", .Message = "First post", .IsPublic = True})
        Assert.True(ins.Value)
        Dim p As New Post(ins.RecordID, cs, 1)
        Assert.Equal("First post", p.Message)
        Assert.True(p.IsPublic)
        ' Empty, because the process has Create turned off and this insert ran without a
        ' transaction in any case.
        Assert.Equal("", p.ImageURL)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(p.GuID))
        Assert.Equal(1, bal.GetDuplicatePosts(0, "Hello").Rows.Count)
        ' The update under a transaction runs the update process.
        p.Message = "Edited"
        ' Only Message was changed, so the new ImageURL can only come from the update process run
        ' inside the transaction.
        Assert.True(InTransaction(Function(tx) bal.UpdatePost(tx, p)).Value)
        Dim edited As New Post(ins.RecordID, cs, 1)
        Assert.Equal("Edited", edited.Message)
        Assert.Equal("http://img/updated.png", edited.ImageURL)

        ' Post accesses (no writer in the library): the groups a post is shown to.
        TestServer.Execute(cs, "Insert Into [PostAccess] (postID, groupID) Values (" & ins.RecordID & ", 1);")
        ' The access row was inserted for group 1 with raw SQL; the Hashtable binds @postID to the
        ' new post.
        Dim prm As New Hashtable
        prm.Add("@postID", ins.RecordID)
        Dim rows As DataTable = New PostAccesses(cs, 1).GetPostAccesses("*", "postID=@postID", prm)
        ' Group 1 is named admin in the test database, and its name arrives through the group
        ' relation column.
        Assert.Equal("admin", rows.Rows(0)("group__Name"))
        Assert.Equal(ins.RecordID, CInt(New PostAccesses(cs, 1).GetPostAccess(rows.Rows(0)("ID"))("postID")))
        Assert.Equal(CInt(rows.Rows(0)("ID")), New PostAccesses(cs, 1).GetIdByGuID(rows.Rows(0)("guID").ToString))

        ' DeletePost takes a transaction ID first, unlike DeleteAnnouncement.
        Assert.True(bal.DeletePost(0, ins.RecordID).Value)
        ' After deletion GetPost returns Nothing rather than an empty row.
        Assert.Null(bal.GetPost(ins.RecordID))

        ' A user without FullControl reads back the post they wrote.
        Dim plain As User = TestServer.AddPlainUser(cs, "post.writer")
        Dim own As ReturnItem = New Posts(cs, plain.ID).InsertPost(0, New Post(cs, plain.ID) With {.Name = "Mine"})
        Assert.Equal(own.RecordID, New Post(own.RecordID, cs, plain.ID).ID)
    End Sub

    ''' <summary>
    ''' Adds an insert-only process that sets status, then finds tasks by parent object, parent ID
    ''' and type.
    ''' </summary>
    <Fact>
    Public Sub TasksAreFoundByParentAndType()
        AddFieldUpdateProcess("Task", "status", "Open", True, False)
        Dim orgObjectID As Integer = New Objects(cs, 1).GetIdByName("Organization")
        Dim bal As New Tasks(cs, 1)
        ' A task whose texts are left unset fails to insert; the same Tasks instance still works after.
        Assert.ThrowsAny(Of Exception)(Function() bal.InsertTask(0, New Task(cs, 1) With {.Name = "Unset", .Subject = "Unset"}))
        ' Runs inside a transaction, so the status process fires; the parent is record 7 under the
        ' Organization object, and the start time is checked after reload.
        Dim call1 As ReturnItem = InTransaction(Function(tx) bal.InsertTask(tx, New Task(cs, 1) With {.Description = "", .Body = "", .Priority = "", .Status = "", .Name = "Call back", .Subject = "Call the client", .Type = "Call", .ParentObjectID = orgObjectID, .ParentID = 7, .StartTime = New Date(2030, 5, 1, 9, 0, 0)}))
        Assert.True(call1.Value, String.Join(";", call1.GetMessages()))
        ' Same parent but with type Email and no transaction, so its status stays empty.
        Dim mail1 As ReturnItem = bal.InsertTask(0, New Task(cs, 1) With {.Description = "", .Body = "", .Priority = "", .Status = "", .Name = "Write", .Subject = "Write to the client", .Type = "Email", .ParentObjectID = orgObjectID, .ParentID = 7})
        Assert.True(mail1.Value)
        ' The filter uses parent object, parent ID and type together, so the Email task under the
        ' same parent is left out.
        Dim calls As DataTable = bal.GetTasksByParentAndType(orgObjectID, 7, "Call")
        Assert.Equal({call1.RecordID}, calls.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).ToArray())
        ' The parent object's name arrives through the parentObject relation column.
        Assert.Equal("Organization", calls.Rows(0)("parentObject__Name"))
        ' The same type under a different parent ID returns no rows.
        Assert.Equal(0, bal.GetTasksByParentAndType(orgObjectID, 8, "Call").Rows.Count)

        ' The insert process set the status; the entity loads the stored task.
        Dim t As New Task(call1.RecordID, cs, 1)
        Assert.Equal("Open", t.Status)
        Assert.Equal(New Date(2030, 5, 1, 9, 0, 0), t.StartTime)
        ' EndTime was never set and reads back as a fixed placeholder date rather than Nothing.
        Assert.Equal(New Date(1900, 1, 1), t.EndTime)
        ' This task was inserted with transaction 0, so the process left its status empty.
        Assert.Equal("", New Task(mail1.RecordID, cs, 1).Status)
        t.IsClosed = True
        t.IsActive = True
        Assert.True(bal.UpdateTask(0, t).Value)
        Assert.True(New Task(call1.RecordID, cs, 1).IsClosed)
        ' Both tasks are deleted in a single call by passing a list of IDs.
        Assert.True(bal.DeleteTasks(0, New List(Of Integer)({call1.RecordID, mail1.RecordID})).Value)
        Assert.Equal(0, bal.GetTasksByParentAndType(orgObjectID, 7, "Email").Rows.Count)
    End Sub

    ''' <summary>
    ''' Adds an insert-only process that sets contentType, so the value the caller supplies in the
    ''' transaction is replaced.
    ''' </summary>
    <Fact>
    Public Sub AttachmentMetadataIsWrittenThroughThePipeline()
        AddFieldUpdateProcess("Attachment", "contentType", "application/octet-stream", True, False)
        Dim taskObjectID As Integer = New Objects(cs, 1).GetIdByName("Task")
        Dim bal As New Attachments(cs, 1)
        ' The caller passes a content type that differs from the process value, and the reload
        ' shows which one was stored.
        Dim ins As ReturnItem = InTransaction(Function(tx) bal.InsertAttachment(tx, New Attachment(cs, 1) With {.Name = "report.pdf", .Filename = "report.pdf", .ContentType = "application/pdf", .BodyLength = 2048, .ParentObjectID = taskObjectID, .ParentID = 3}))
        Assert.True(ins.Value)
        Dim a As New Attachment(ins.RecordID, cs, 1)
        ' The stored value is the one the process wrote, not the one supplied on insert.
        Assert.Equal("application/octet-stream", a.ContentType)
        Assert.Equal(2048, a.BodyLength)
        Assert.Equal("report.pdf", a.Filename)
        Assert.Equal(taskObjectID, a.ParentObjectID)
        Assert.Equal(3, a.ParentID)
        ' A field that was not set on insert reads back as an empty string.
        Assert.Equal("", a.DLinkSalesforceID)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(a.GuID))
        a.ContentType = "application/pdf"
        a.IsActive = True
        ' This update runs outside a transaction and no update process exists for Attachment, so
        ' the caller's content type is kept.
        Assert.True(bal.UpdateAttachment(0, a).Value)
        Assert.Equal("application/pdf", New Attachment(ins.RecordID, cs, 1).ContentType)
        ' Exactly one selector row is expected, so this assertion assumes no other active
        ' attachment exists at this point.
        Assert.Equal(1, bal.GetSelectorAttachments().Rows.Count)
        Assert.True(bal.DeleteAttachment(0, ins.RecordID).Value)
        Assert.Equal(0, New Attachment(ins.RecordID, cs, 1).ID)

        ' A user without FullControl reads back the attachment they wrote.
        Dim plain As User = TestServer.AddPlainUser(cs, "attachment.writer")
        Dim own As ReturnItem = New Attachments(cs, plain.ID).InsertAttachment(0, New Attachment(cs, plain.ID) With {.Name = "mine.txt", .Filename = "mine.txt", .ContentType = "text/plain"})
        Assert.Equal(own.RecordID, New Attachment(own.RecordID, cs, plain.ID).ID)
    End Sub

    ''' <summary>
    ''' Covers call centres: an update-only process on label, product assignments read back, and
    ''' group access rows.
    ''' </summary>
    <Fact>
    Public Sub CallCentersWithTheirProductsAndAccesses()
        AddFieldUpdateProcess("CallCenter", "label", "Set by process", False, True)
        Dim bal As New CallCenters(cs, 1)
        ' Label starts out as Toronto, and only the transactional update below changes it.
        Dim ins As ReturnItem = bal.InsertCallCenter(0, New CallCenter(cs, 1) With {.Name = "Toronto", .Label = "Toronto", .Code = "TOR"})
        Assert.True(ins.Value)
        Dim c As New CallCenter(ins.RecordID, cs, 1)
        Assert.Equal("TOR", c.Code)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(c.GuID))
        Assert.Equal(1, bal.GetDuplicateCallCenters(0, "Toronto").Rows.Count)
        c.Code = "YYZ"
        ' Runs under a transaction, so the process rewrites label while the changed Code is kept.
        Assert.True(InTransaction(Function(tx) bal.UpdateCallCenter(tx, c)).Value)
        Dim updated As New CallCenter(ins.RecordID, cs, 1)
        Assert.Equal("YYZ", updated.Code)
        Assert.Equal("Set by process", updated.Label)

        ' Product assignments (no writer in the library), in their order.
        TestServer.Execute(cs, "Insert Into [CallCenterProductAssignment] (callcenterID, productID, [order]) Values (" & ins.RecordID & ", 11, 1), (" & ins.RecordID & ", 12, 2);")
        ' Two assignments were inserted for this call centre, for products 11 and 12 with orders 1
        ' and 2.
        Dim products As DataTable = bal.GetProductAssignments(ins.RecordID)
        Assert.Equal(2, products.Rows.Count)
        Assert.Equal("Toronto", products.Rows(0)("callcenter__Name"))
        ' The ID one past the new call centre has no assignments, which shows the rows are
        ' filtered by call centre ID.
        Assert.Equal(0, bal.GetProductAssignments(ins.RecordID + 1).Rows.Count)

        ' Call centre accesses: the call centres a group works for.
        Dim accesses As New List(Of Groups.CallCenterAccess)
        accesses.Add(New Groups.CallCenterAccess(0, ins.RecordID))
        ' Grants the call centre to group 1; this call returns a Boolean.
        Assert.True(New Groups(cs, 1).InsertCallCenterAccesses(1, accesses))
        Dim prm As New Hashtable
        prm.Add("@callcenterID", ins.RecordID)
        Dim rows As DataTable = New CallCenterAccesses(cs, 1).GetCallCenterAccesses("*", "callcenterID=@callcenterID", prm)
        ' The access row shows the updated code, so the join reads the current call centre row.
        Assert.Equal("YYZ", rows.Rows(0)("callcenter__Code"))
        Assert.Equal(1, CInt(New CallCenterAccesses(cs, 1).GetCallCenterAccess(rows.Rows(0)("ID"))("groupID")))
        Assert.Equal(CInt(rows.Rows(0)("ID")), New CallCenterAccesses(cs, 1).GetIdByGuID(rows.Rows(0)("guID").ToString))

        Assert.True(bal.DeleteCallCenter(0, ins.RecordID).Value)
        Assert.Equal(0, New CallCenter(ins.RecordID, cs, 1).ID)

        ' A user without FullControl reads back the call centre they wrote.
        Dim plain As User = TestServer.AddPlainUser(cs, "callcenter.writer")
        Dim own As ReturnItem = New CallCenters(cs, plain.ID).InsertCallCenter(0, New CallCenter(cs, plain.ID) With {.Name = "Mine", .Label = "Mine", .Code = "MIN"})
        Assert.Equal(own.RecordID, New CallCenter(own.RecordID, cs, plain.ID).ID)
    End Sub

    ''' <summary>
    ''' Adds an insert-only process that fills description, then checks read-back, the duplicate
    ''' check, deactivation and delete.
    ''' </summary>
    <Fact>
    Public Sub AgentTypesAreWrittenThroughThePipeline()
        AddFieldUpdateProcess("AgentType", "description", "Handles calls", True, False)
        Dim bal As New AgentTypes(cs, 1)
        ' No description is supplied, so the value read back must come from the process.
        Dim ins As ReturnItem = InTransaction(Function(tx) bal.InsertAgentType(tx, New AgentType(cs, 1) With {.Name = "Tier1", .Label = "Tier 1"}))
        Assert.True(ins.Value)
        Dim a As New AgentType(ins.RecordID, cs, 1)
        Assert.Equal("Tier 1", a.Label)
        Assert.Equal("Handles calls", a.Description)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(a.GuID))
        Assert.Equal(1, bal.GetDuplicateAgentTypes(0, "Tier1").Rows.Count)
        a.Label = "First tier"
        a.IsActive = False
        Assert.True(bal.UpdateAgentType(0, a).Value)
        Assert.Equal("First tier", New AgentType(ins.RecordID, cs, 1).Label)
        ' Once this agent type is deactivated the selector is empty, so the test assumes it made
        ' the only active agent type.
        Assert.Equal(0, bal.GetSelectorAgentTypes().Rows.Count)
        Assert.True(bal.DeleteAgentType(0, ins.RecordID).Value)
        Assert.Equal(0, New AgentType(ins.RecordID, cs, 1).ID)
    End Sub

    ''' <summary>
    ''' Covers finding a help article by name and by URL name, listing its categories by type, and
    ''' counting its views.
    ''' </summary>
    <Fact>
    Public Sub HelpArticlesAreFoundAndTheirViewsCounted()
        ' Help articles are published elsewhere: the library only reads them and counts views.
        TestServer.Execute(cs, "Insert Into [HelpArticlePublication] (name, urlName, title, [type], [language]) Values ('Getting started', 'getting-started', 'Getting started', 'FAQ', 'en');")
        Dim bal As New HelpArticlePublications(cs, 1)
        ' The article was inserted with raw SQL, so its ID is found by name.
        Dim id As Integer = bal.GetIdByName("Getting started")
        Assert.True(id > 0)
        Assert.Equal(id, bal.GetIdByURLName("getting-started"))
        ' An unknown URL name, and on the next line an empty name, return 0 rather than raising an
        ' error.
        Assert.Equal(0, bal.GetIdByURLName("missing"))
        Assert.Equal(0, bal.GetIdByName(""))
        TestServer.Execute(cs, "Insert Into [HelpArticlePublicationCategory] (helpArticlePublicationID, [type], category) Values (" & id & ", 'Topic', 'Setup'), (" & id & ", 'Topic', 'Basics'), (" & id & ", 'Product', 'Core');")
        ' Three category rows were inserted, two of type Topic and one of type Product, so
        ' filtering by type gives 2 rows and then 1.
        Assert.Equal(2, bal.GetPublicationCategories(id, "Topic").Rows.Count)
        Assert.Equal("Core", bal.GetPublicationCategories(id, "Product").Rows(0)("category"))

        Assert.True(bal.AddHelpArticlePublicationView(id).Value)
        Assert.True(bal.AddHelpArticlePublicationView(id).Value)
        Dim article As New HelpArticlePublication(id, cs, 1)
        ' The row was inserted without a view count, and the two calls above bring ViewCount to 2.
        Assert.Equal(2, article.ViewCount)
        Assert.Equal("getting-started", article.URLName)
        Assert.Equal(1, bal.GetSelectorHelpArticlePublications().Rows.Count)
        Assert.Equal(id, bal.GetIdByGuID(article.GuID))
    End Sub

    ''' <summary>
    ''' Adds a process for both insert and update that sets description, then compares a plain
    ''' update with a transactional one.
    ''' </summary>
    <Fact>
    Public Sub OrganizationsAreWrittenThroughThePipeline()
        AddFieldUpdateProcess("Organization", "description", "Customer", True, True)
        Dim bal As New Organizations(cs, 1)
        Dim ins As ReturnItem = InTransaction(Function(tx) bal.InsertOrganization(tx, New Organization(cs, 1) With {.Name = "Acme", .Code = "ACME"}))
        Assert.True(ins.Value)
        Dim o As New Organization(ins.RecordID, cs, 1)
        Assert.Equal("ACME", o.Code)
        ' Set by the insert process; the caller supplied no description.
        Assert.Equal("Customer", o.Description)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(o.GuID))
        Assert.Equal(1, bal.GetDuplicateOrganizations(0, "Acme").Rows.Count)
        o.Code = "ACME2"
        o.Description = "Supplier"
        ' Outside a transaction the process does not run, so the caller's value Supplier is
        ' stored.
        Assert.True(bal.UpdateOrganization(0, o).Value)
        Assert.Equal("Supplier", New Organization(ins.RecordID, cs, 1).Description)
        ' Writing the record back unchanged inside a transaction lets the update process set
        ' description to Customer again.
        Assert.True(InTransaction(Function(tx) bal.UpdateOrganization(tx, New Organization(ins.RecordID, cs, 1))).Value)
        Assert.Equal("Customer", New Organization(ins.RecordID, cs, 1).Description)
        ' A row stored without an owner is updated and keeps having none.
        Dim rawID As Integer = CInt(TestServer.Execute(cs, "Insert Into [Organization] (name,code) Values ('Raw','RAW'); Select SCOPE_IDENTITY();"))
        ' The row inserted by raw SQL has no owner; it is loaded and given a description before
        ' the update.
        Dim raw As New Organization(rawID, cs, 1) With {.Description = "No owner"}
        Assert.True(bal.UpdateOrganization(0, raw).Value)
        ' Both values are compared as strings in one array, so the description and the OwnerID of
        ' 0 are checked together.
        Assert.Equal({"No owner", "0"}, {New Organization(rawID, cs, 1).Description, New Organization(rawID, cs, 1).OwnerID.ToString()})
        Assert.True(bal.DeleteOrganizations(0, New List(Of Integer)({ins.RecordID, rawID})).Value)
        ' The test expects no organization to remain after the batch delete.
        Assert.Equal(0, bal.GetOrganizations().Rows.Count)

        ' A user without FullControl reads back the organization they wrote.
        Dim plain As User = TestServer.AddPlainUser(cs, "organization.writer")
        Dim own As ReturnItem = New Organizations(cs, plain.ID).InsertOrganization(0, New Organization(cs, plain.ID) With {.Name = "Mine", .Code = "MINE"})
        Assert.Equal(own.RecordID, New Organization(own.RecordID, cs, plain.ID).ID)
    End Sub

    ''' <summary>
    ''' Makes the organization code field required, checks that an insert and an update both fail,
    ''' then makes the field optional again.
    ''' </summary>
    <Fact>
    Public Sub AWriteThatFailsValidationIsSkipped()
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName("Organization")
        ' The Field entity is loaded using the ID of the code field on the Organization object.
        Dim code As New Field(New Core.Bals.Object(objectID, cs, 1).GetField("code").ID, cs, 1)
        code.IsRequired = True
        Assert.True(New Fields(cs, 1).UpdateField(code).Value)
        Dim bal As New Organizations(cs, 1)
        Dim missing As ReturnItem = InTransaction(Function(tx) bal.InsertOrganization(tx, New Organization(cs, 1) With {.Name = "No code", .Code = ""}))
        ' The failed insert returns Value False, RecordID 0 and at least one message.
        Assert.False(missing.Value)
        Assert.Equal(0, missing.RecordID)
        Assert.NotEmpty(missing.GetMessages())
        ' No row with this name exists, which confirms that nothing was written.
        Assert.Equal(0, bal.GetDuplicateOrganizations(0, "No code").Rows.Count)
        ' An update that blanks the required field leaves the stored row as it was.
        Dim ok As ReturnItem = bal.InsertOrganization(0, New Organization(cs, 1) With {.Name = "Coded", .Code = "C1"})
        Assert.True(ok.Value)
        Dim o As New Organization(ok.RecordID, cs, 1)
        o.Code = ""
        ' Blanking the required field makes the update return False.
        Assert.False(bal.UpdateOrganization(0, o).Value)
        Assert.Equal("C1", New Organization(ok.RecordID, cs, 1).Code)
        ' Restored before the delete so the shared database goes back to an optional code.
        code.IsRequired = False
        Assert.True(New Fields(cs, 1).UpdateField(code).Value)
        Assert.True(bal.DeleteOrganization(0, ok.RecordID).Value)
    End Sub

End Class
