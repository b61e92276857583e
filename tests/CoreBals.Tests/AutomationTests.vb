Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 11 (jobs 50-61, 70, 71): the automation pipeline, its set-up records, and e-mail.
Public Class AutomationTests

    ''' <summary>
    ''' Every test and helper uses this one connection string for the "Automation" test database.
    ''' The 1 passed beside it everywhere is the acting user's ID, as the plain user's ID in the
    ''' message test shows, and the merged templates render that user as admin.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Automation")

    ''' <summary>
    ''' Builds an active organization in memory only. Nothing is stored until a caller passes it to
    ''' InsertOrganization, and the transaction ID given there decides whether any process runs on
    ''' it.
    ''' </summary>
    Private Shared Function NewOrg(ByVal name As String, ByVal code As String) As Organization
        Dim o As New Organization(cs, 1)
        o.Name = name : o.Code = code : o.IsActive = True
        Return o
    End Function

    ''' <summary>
    ''' Every test reads the same TestServer.DeliveredMessages list, so each one filters by text
    ''' unique to it, such as its code P50 or C50, to count only its own mail. The match is a plain
    ''' substring test over the whole raw message, headers included.
    ''' </summary>
    Private Shared Function MailsWith(ByVal text As String) As List(Of String)
        Return TestServer.DeliveredMessages().FindAll(Function(m) m.Contains(text))
    End Function

    ' A process on <objectName> whose criteria is <field> = <code> (none without a field): it mails the given recipients
    ' (the owner, group 1 and a service address when none are given) with a template naming the
    ' record, sets <updateField> to <updateValue> and queues an API job.
    Private Shared Function SetupProcess(ByVal objectName As String, ByVal field As String, ByVal code As String, ByVal updateConditional As Boolean,
                                         Optional ByVal recipients As List(Of EmailNotifications.RecipientAssignment) = Nothing,
                                         Optional ByVal updateField As String = "description", Optional ByVal updateValue As String = Nothing) As Integer
        ' The object's ID ties the criteria, notification, field update, job type and process to
        ' one object. obj resolves field names to field IDs for the filter, the owner recipient
        ' and the field update.
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName(objectName)
        Dim obj As New [Object](objectID, cs, 1)

        ' Zero is kept when no field is given, so the process is stored without criteria; the
        ' no-criteria test relies on that to run the process on every insert.
        Dim criteriaID As Integer = 0
        If field IsNot Nothing Then
            Dim criteria As New Criteria(cs, 1)
            criteria.Name = "Code " & code : criteria.ObjectID = objectID : criteria.Condition = "and"
            criteriaID = New Criterias(cs, 1).InsertCriteria(criteria).RecordID
            ' The filter compares the named field with the code, so the test records pass or fail
            ' the criteria only by the value they hold in that field, for example code P50 against
            ' other.
            Dim filter As New Criterias.FilterAssignment(0, obj.GetField(field).ID)
            filter.CriteriaOperatorID = 1 : filter.Value = code
            ' Asserting Value makes a failed filter insert stop the test here, instead of showing
            ' up later as a process that queues nothing.
            Assert.True(New Criterias(cs, 1).InsertFilters(criteriaID, New List(Of Criterias.FilterAssignment) From {filter}).Value)
        End If

        Dim template As New EmailTemplate(cs, 1)
        template.Name = "Notice " & code : template.IsActive = True
        ' Tokens take the form {#Object.Field#}. The subject merges the record's Name, so each
        ' mail can be found as "Notice <record name> <code>", as MailsWith("Notice Acme50 P50")
        ' does.
        template.Subject = "Notice {#" & objectName & ".Name#} " & code
        ' When field is Nothing, the concatenation leaves the token {#Object.#} in the body, and
        ' the no-criteria test then checks only the subject. {#User.username#} renders as admin
        ' for user 1.
        template.Body = "Code {#" & objectName & "." & field & "#} at {#" & objectName & ".DetailViewURL#} by {#User.username#}"
        ' The template, like the route address below, is inserted with transaction 0, which runs
        ' no automation, so building the setup never triggers a process itself.
        Dim templateID As Integer = New EmailTemplates(cs, 1).InsertEmailTemplate(0, template).RecordID

        ' The default recipients are the record's owner through the owner__Name field, group 1,
        ' and a freshly stored service address. With these three rows, one matching insert yields
        ' three mails and three email job assignments.
        If recipients Is Nothing Then
            Dim address As New EmailServiceAddress(cs, 1)
            address.Name = "Route " & code : address.Category = "Support" : address.IsActive = True
            address.RoutingEmailLocal = "route" & code : address.RoutingEmailDomain = "example.com"
            Dim addressID As Integer = New EmailServiceAddresses(cs, 1).InsertEmailServiceAddress(0, address).RecordID
            recipients = New List(Of EmailNotifications.RecipientAssignment) From {
                New EmailNotifications.RecipientAssignment(0, obj.GetField("owner__Name").ID, 0, 0, 1),
                New EmailNotifications.RecipientAssignment(0, 0, 1, 0, 2),
                New EmailNotifications.RecipientAssignment(0, 0, 0, addressID, 3)}
        End If
        Dim notification As New EmailNotification(cs, 1)
        notification.Name = "Notify " & code : notification.ObjectID = objectID : notification.IsActive = True
        notification.EmailTemplateID = templateID : notification.SendEmailFromAddress = "from" & code & "@example.com"
        Dim notifications As New EmailNotifications(cs, 1)
        Dim notificationID As Integer = notifications.InsertEmailNotification(notification).RecordID
        ' Recipients are written only after the notification exists, because they are inserted
        ' against its new ID.
        Assert.True(notifications.InsertRecipients(notificationID, recipients).Value)

        Dim update As New FieldUpdate(cs, 1)
        update.Name = "Describe " & code : update.ObjectID = objectID : update.IsActive = True
        ' If keeps the caller's value when one is given, and otherwise uses "set by process
        ' <code>". A caller can pass a value that fails validation, as the role test does by
        ' writing "not-an-email" into the email field.
        update.FieldID = obj.GetField(updateField).ID : update.Value = If(updateValue, "set by process " & code)
        Dim updateID As Integer = New FieldUpdates(cs, 1).InsertFieldUpdate(update).RecordID

        ' The job type reads from this object and names a destination object and external field.
        ' The setup wraps the type, and the process queues the setup, so each run of the process
        ' adds one API job for the record.
        Dim jobType As New APIJobType(cs, 1)
        jobType.Name = "Push " & code : jobType.IsActive = True : jobType.SourceObjectID = objectID
        jobType.DestinationObjectName = "Account" : jobType.DestinationObjectExternalFieldName = "Code__c"
        Dim jobTypeID As Integer = New APIJobTypes(cs, 1).InsertAPIJobType(jobType).RecordID
        Dim setup As New APIJobSetup(cs, 1)
        setup.Name = "Push setup " & code : setup.IsActive = True : setup.APIJobTypeID = jobTypeID
        Dim setupID As Integer = New APIJobSetups(cs, 1).InsertAPIJobSetup(setup).RecordID

        Dim process As New Process(cs, 1)
        process.Name = "On code " & code : process.ObjectID = objectID : process.CriteriaID = criteriaID
        ' Create and Update both fire. updateConditional decides whether an update fires only when
        ' it newly brings the record into the criteria.
        process.Create = True : process.Update = True : process.UpdateConditional = updateConditional : process.IsActive = True
        Dim processes As New Processes(cs, 1)
        ' Actions are attached only after the process is stored. Each Insert call below adds one
        ' assignment row against the process ID and is asserted so a failed link stops the test.
        Dim processID As Integer = processes.InsertProcess(process).RecordID
        Assert.True(processes.InsertEmailNotifications(processID, New List(Of Processes.EmailNotificationAssignment) From {New Processes.EmailNotificationAssignment(0, notificationID, 1)}).Value)
        Assert.True(processes.InsertFieldUpdates(processID, New List(Of Processes.FieldUpdateAssignment) From {New Processes.FieldUpdateAssignment(0, updateID, 1)}).Value)
        Assert.True(processes.InsertAPIJobSetups(processID, New List(Of Processes.APIJobSetupAssignment) From {New Processes.APIJobSetupAssignment(0, setupID, 1)}).Value)
        ' Only the process ID is returned. Tests reach the notification, field update and setup
        ' again through the process's Get lists.
        Return processID
    End Function

    ' Job 50: inserting an organization runs the pipeline of an active process, and of a second
    ' process on the same saved criteria that queues the same API job.
    <Fact>
    Public Sub PipelineSendsMailUpdatesFieldsAndQueuesJobs()
        ' UpdateConditional is True here, but on an insert it does not matter: the new record
        ' meeting code = P50 is enough to queue the actions.
        Dim processID As Integer = SetupProcess("Organization", "code", "P50", True)
        Dim processes As New Processes(cs, 1)
        ' Loading the first process and inserting it again stores a second process with the same
        ' object, criteria and flags under a new name. Its actions are not carried over: the
        ' field-update count below stays at 1, and only the API setup is attached by hand.
        Dim second As New Process(processID, cs, 1)
        second.Name = "Also on code P50"
        Dim secondID As Integer = processes.InsertProcess(second).RecordID
        ' The setup ID is taken from the first process's assignments, so both processes point at
        ' the same API job setup.
        Dim setupID As Integer = CInt(processes.GetAPIJobSetups(processID).Rows(0)("ID"))
        Assert.True(processes.InsertAPIJobSetups(secondID, New List(Of Processes.APIJobSetupAssignment) From {New Processes.APIJobSetupAssignment(0, setupID, 1)}).Value)
        Dim objects As New Objects(cs, 1)
        Dim organizations As New Organizations(cs, 1)

        ' Actions are queued while the transaction is open and run only at EndTransaction, so the
        ' counts are checked between the insert and the end.
        Dim tx As Integer = objects.BeginTransaction("insert Acme")
        Assert.True(tx > 0)
        Dim inserted As ReturnItem = organizations.InsertOrganization(tx, NewOrg("Acme50", "P50"))
        Assert.True(inserted.Value)
        Dim transactions As New Transactions(cs, 1)
        ' Three email rows match the one notification's three recipients. The single field update
        ' comes only from the first process, and the two API setup rows come from the two
        ' processes sharing one setup.
        Assert.Equal(3, transactions.GetEmailNotificationJobAssignments(tx).Rows.Count)
        Assert.Equal(1, transactions.GetFieldUpdateJobAssignments(tx).Rows.Count)
        Assert.Equal(2, transactions.GetAPIJobSetupJobAssignments(tx).Rows.Count)
        Dim ended As ReturnItem = objects.EndTransaction(tx)
        ' The ReturnItem's messages are joined into the failure text, so a failed end shows why.
        Assert.True(ended.Value, String.Join(";", ended.GetMessages()))

        Dim mails As List(Of String) = MailsWith("Notice Acme50 P50")
        ' There are three mails for the three recipients. The assertions only require the route
        ' address and admin@localhost to be among them, not which recipient row produced which
        ' mail.
        Assert.Equal(3, mails.Count)
        Assert.Contains(mails, Function(m) m.Contains("routeP50@example.com"))
        Assert.Contains(mails, Function(m) m.Contains("admin@localhost"))
        ' All three mails share one merged body, so mails(0) is enough to check it: the code
        ' field, the detail view URL on localhost, and admin as user 1's username.
        Assert.Contains("Code P50 at http://localhost/pages/detailview.aspx?obj=", mails(0))
        Assert.Contains(" by admin", mails(0))
        Dim record As New Organization(inserted.RecordID, cs, 1)
        ' The field update ran in the same end, so reloading the record shows the new description.
        Assert.Equal("set by process P50", record.Description)
        ' Two jobs exist for this one record, one per process, even though both processes use the
        ' same setup.
        Assert.Equal(2, New APIJobs(cs, 1).GetAPIJobs("*", "recordID=" & inserted.RecordID).Rows.Count)
        Dim done As New Transaction(tx, cs, 1)
        ' A successful end marks the transaction completed without the error flag.
        Assert.True(done.IsCompleted)
        Assert.False(done.IsError)
    End Sub

    ' Job 50: UpdateConditional fires only when an update makes the record meet the criteria;
    ' a record that does not meet them queues nothing; cancel deletes the transaction; 0 is a no-op.
    <Fact>
    Public Sub PipelineRulesConditionalUpdateCancelAndNoTransaction()
        ' This process fires on an insert that meets code = C50. On an update it fires only when
        ' the update brings the record into the criteria.
        SetupProcess("Organization", "code", "C50", True)
        Dim objects As New Objects(cs, 1)
        Dim organizations As New Organizations(cs, 1)
        Dim transactions As New Transactions(cs, 1)
        ' Sums the three kinds of queued rows for a transaction. With one notification of three
        ' recipients, one field update and one setup, a matching change gives 3 + 1 + 1 = 5.
        Dim queued = Function(t As Integer) transactions.GetEmailNotificationJobAssignments(t).Rows.Count + transactions.GetFieldUpdateJobAssignments(t).Rows.Count + transactions.GetAPIJobSetupJobAssignments(t).Rows.Count

        Dim tx As Integer = objects.BeginTransaction("insert other")
        Dim org As Organization = NewOrg("Beta50", "other")
        Dim id As Integer = organizations.InsertOrganization(tx, org).RecordID
        ' Code "other" fails the criteria, so nothing is queued, yet the transaction still ends
        ' and completes normally.
        Assert.Equal(0, queued(tx))
        Assert.True(objects.EndTransaction(tx).Value)
        Assert.True(New Transaction(tx, cs, 1).IsCompleted)

        org = New Organization(id, cs, 1) : org.Code = "C50"
        tx = objects.BeginTransaction("update to C50")
        Assert.True(organizations.UpdateOrganization(tx, org).Value)
        ' The stored record had code other and the update sets C50, so the conditional process
        ' fires and queues 5 rows.
        Assert.Equal(5, queued(tx))
        Assert.True(objects.CancelTransaction(tx).Value)
        ' Cancelling deletes the transaction itself, so loading it gives ID 0. The code change
        ' stays on the record, which is why the next update finds C50 already stored.
        Assert.Equal(0, New Transaction(tx, cs, 1).ID)

        ' The stored record already has code C50: the update-conditional process is skipped.
        org = New Organization(id, cs, 1) : org.Name = "Beta50b"
        tx = objects.BeginTransaction("update again")
        Assert.True(organizations.UpdateOrganization(tx, org).Value)
        ' Only the name changes while the record already met the criteria, so nothing is queued.
        ' This transaction is left open.
        Assert.Equal(0, queued(tx))

        ' A record gone before its transaction ends: the end fails and closes the transaction as an error.
        tx = objects.BeginTransaction("insert gone")
        ' This insert matches C50 and queues actions. The record is then deleted permanently
        ' before the transaction ends.
        Dim goneID As Integer = organizations.InsertOrganization(tx, NewOrg("Gone50", "C50")).RecordID
        Assert.True(objects.DeletePermanentObjectRecords(objects.GetIdByName("Organization"), New List(Of Integer) From {goneID}).Value)
        ' Ending finds its record gone, returns False and closes the transaction with the error
        ' flag set.
        Assert.False(objects.EndTransaction(tx).Value)
        Assert.True(New Transaction(tx, cs, 1).IsError)

        ' Transaction 0 runs no automation.
        Assert.Null(objects.InitiateTransactionProcess(0, objects.GetIdByName("Organization"), id, Objects.ActionEvents.Update))
        Assert.True(organizations.UpdateOrganization(0, org).Value)
        Assert.True(objects.EndTransaction(0).Value)
        Assert.False(objects.CancelTransaction(0).Value)
        ' No mail carries C50: the cancelled transaction, the open one and the failed end all sent
        ' nothing.
        Assert.Empty(MailsWith("C50"))
    End Sub

    ' Job 50: a process without criteria runs on every insert; update-conditional, it never
    ' runs on an update.
    <Fact>
    Public Sub PipelineRunsAProcessWithoutCriteria()
        ' No field means no criteria. Recipients default, which also stores the address Route N50
        ' with transaction 0, so this process does not fire for it.
        SetupProcess("EmailServiceAddress", Nothing, "N50", True)
        Dim objects As New Objects(cs, 1)
        Dim addresses As New EmailServiceAddresses(cs, 1)
        Dim a As New EmailServiceAddress(cs, 1)
        a.Name = "Plain50" : a.Category = "Plain50" : a.IsActive = True
        Dim tx As Integer = objects.BeginTransaction("insert address")
        ' The inserted address has no criteria to meet, so the process runs on it when the
        ' transaction ends.
        Dim id As Integer = addresses.InsertEmailServiceAddress(tx, a).RecordID
        Assert.True(objects.EndTransaction(tx).Value)
        Assert.Equal("set by process N50", New EmailServiceAddress(id, cs, 1).Description)
        ' The subject merges the new address's name Plain50 and the code, giving three mails for
        ' three recipients.
        Assert.Equal(3, MailsWith("Notice Plain50 N50").Count)
        a = New EmailServiceAddress(id, cs, 1) : a.Description = "manual"
        tx = objects.BeginTransaction("update address")
        Assert.True(addresses.UpdateEmailServiceAddress(tx, a).Value)
        ' On an update, the conditional process needs the update to bring the record into its
        ' criteria. With no criteria, no field update is queued. This transaction is not ended.
        Assert.Equal(0, New Transactions(cs, 1).GetFieldUpdateJobAssignments(tx).Rows.Count)
    End Sub

    ' Job 50: recipients from a role and from an e-mail field; a field update that fails
    ' validation leaves the record as it was and marks the transaction as an error.
    <Fact>
    Public Sub PipelineMailsRoleAndEmailFieldAndReportsInvalidFieldUpdate()
        ' The role's group is used as a recipient below, and the user created later holds this
        ' role through UserRoleID.
        Dim roleGroup As New Group(cs, 1)
        roleGroup.Name = "Role R50" : roleGroup.Type = "Role" : roleGroup.IsActive = True
        Dim roleGroupID As Integer = New Groups(cs, 1).InsertGroup(roleGroup).RecordID
        Dim role As New UserRole(cs, 1)
        role.Name = "R50" : role.Label = "R50" : role.AssociatedGroupID = roleGroupID
        Dim roleID As Integer = New UserRoles(cs, 1).InsertUserRole(role).RecordID
        Dim userObject As New [Object](New Objects(cs, 1).GetIdByName("User"), cs, 1)
        ' The first process matches lastname = R50, mails the role group and the user's email
        ' field, and writes "not-an-email" into email, which fails validation.
        SetupProcess("User", "lastname", "R50", False, New List(Of EmailNotifications.RecipientAssignment) From {
            New EmailNotifications.RecipientAssignment(0, 0, roleGroupID, 0, 1),
            New EmailNotifications.RecipientAssignment(0, userObject.GetField("email").ID, 0, 0, 2)}, "email", "not-an-email")
        ' The second process has the same criteria, mails only the email field and writes Checked
        ' into firstname. Neither process is conditional, so both fire on the insert.
        SetupProcess("User", "lastname", "R50", False, New List(Of EmailNotifications.RecipientAssignment) From {
            New EmailNotifications.RecipientAssignment(0, userObject.GetField("email").ID, 0, 0, 1)}, "firstname", "Checked")

        Dim objects As New Objects(cs, 1)
        Dim tx As Integer = objects.BeginTransaction("insert user")
        Dim user As New User(0, cs, 1)
        user.Description = "" : user.Phone = ""
        user.Firstname = "Rita" : user.Lastname = "R50" : user.UserName = "rita50" : user.Email = "rita50@example.com"
        user.UserTypeID = 1 : user.UserRoleID = roleID : user.LanguageID = 1 : user.LocaleID = 1 : user.TimeZoneID = 1
        ' The insert itself succeeds. The invalid value only surfaces when the queued field update
        ' runs at the end.
        Dim inserted As ReturnItem = New Users(cs, 1).InsertUser(tx, user)
        Assert.True(inserted.Value, String.Join(";", inserted.GetMessages()))
        Dim ended As ReturnItem = objects.EndTransaction(tx)
        ' The end returns False with messages and marks the transaction as an error, yet the mails
        ' still go out.
        Assert.False(ended.Value)
        Assert.NotEmpty(ended.GetMessages())
        Assert.True(New Transaction(tx, cs, 1).IsError)
        ' The count of three is two recipient rows of the first notification plus one of the
        ' second, each counted by a mail that carries rita50's address.
        Assert.Equal(3, MailsWith("rita50@example.com").Count)
        ' The invalid e-mail is not written; the other process's field update still is.
        Assert.Equal("rita50@example.com", New User(inserted.RecordID, cs, 1).Email)
        ' The second process's valid update is written even though the first one failed, so one
        ' failing action does not undo the others.
        Assert.Equal("Checked", New User(inserted.RecordID, cs, 1).Firstname)
    End Sub

    ' Job 51: a transaction is read back, updated, completed with an error, then deleted.
    <Fact>
    Public Sub TransactionsAreReadUpdatedCompletedAndDeleted()
        ' A transaction inserted directly, without BeginTransaction, still loads as active and not
        ' completed.
        Dim transactions As New Transactions(cs, 1)
        Dim t As New Transaction(cs, 1)
        t.Description = "manual T51"
        Dim id As Integer = transactions.InsertTransaction(t).RecordID
        Dim loaded As New Transaction(id, cs, 1)
        Assert.Equal("manual T51", loaded.Description)
        Assert.True(loaded.IsActive)
        Assert.False(loaded.IsCompleted)
        ' The GuID lookup maps back to the same ID. Each record type tested below is checked the
        ' same way.
        Assert.Equal(id, transactions.GetIdByGuID(loaded.GuID))
        ' The filter text uses a named parameter whose value comes from the Hashtable.
        Assert.Equal(1, transactions.GetTransactions("*", "description=@d", New Hashtable From {{"@d", "manual T51"}}).Rows.Count)
        loaded.Description = "manual T51b"
        Assert.True(transactions.UpdateTransaction(loaded).Value)
        Assert.Equal("manual T51b", transactions.GetTransaction(id)("description"))
        ' Passing True completes the transaction and also sets its error flag.
        Assert.True(transactions.CompleteTransaction(id, True).Value)
        loaded = New Transaction(id, cs, 1)
        Assert.True(loaded.IsCompleted)
        Assert.True(loaded.IsError)
        ' A transaction made by hand has no queued jobs.
        Assert.Equal(0, transactions.GetEmailNotificationJobAssignments(id).Rows.Count)
        Assert.True(transactions.DeleteTransactions(New List(Of Integer) From {id}).Value)
        ' Reading a deleted transaction gives Nothing.
        Assert.Null(transactions.GetTransaction(id))
    End Sub

    ' Job 52: a process is read with its actions, updated, stripped of its actions and deleted.
    <Fact>
    Public Sub ProcessesAreReadUpdatedAndDeleted()
        Dim processID As Integer = SetupProcess("Organization", "code", "P52", False)
        Dim processes As New Processes(cs, 1)
        Dim process As New Process(processID, cs, 1)
        ' The process reads back its object's and criteria's names as Object__Name and
        ' Criteria__Name.
        Assert.Equal("On code P52", process.Name)
        Assert.Equal("Organization", process.Object__Name)
        Assert.Equal("Code P52", process.Criteria__Name)
        Assert.True(process.Create)
        Assert.False(process.UpdateConditional)
        Assert.Equal(processID, processes.GetIdByGuID(process.GuID))
        ' The first argument is an ID to leave out. With 0, the process itself is found as a
        ' duplicate of its name on the object; with its own ID, it is not. The other duplicate
        ' checks in this class follow the same pattern.
        Assert.Equal(1, processes.GetDuplicateProcesses(0, process.ObjectID.ToString, "On code P52").Rows.Count)
        Assert.Equal(0, processes.GetDuplicateProcesses(processID, process.ObjectID.ToString, "On code P52").Rows.Count)
        Assert.Contains(processes.GetSelectorProcesses().Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = processID)
        ' Each list returns the attached actions with their own columns, so the names and values
        ' set in SetupProcess read back.
        Assert.Equal("Notify P52", processes.GetEmailNotifications(processID).Rows(0)("name"))
        Assert.Equal("set by process P52", processes.GetFieldUpdates(processID).Rows(0)("value"))
        Assert.Equal("Push setup P52", processes.GetAPIJobSetups(processID).Rows(0)("name"))

        process.Label = "Changed" : process.Update = False
        ' Only Label and Update change, and reloading confirms both.
        Assert.True(processes.UpdateProcess(process).Value)
        process = New Process(processID, cs, 1)
        Assert.Equal("Changed", process.Label)
        Assert.False(process.Update)

        ' The actions are removed first, and the process is deleted once it has none.
        Assert.True(processes.DeleteAllEmailNotifications(processID).Value)
        Assert.True(processes.DeleteAllFieldUpdates(processID).Value)
        Assert.True(processes.DeleteAllAPIJobSetups(processID).Value)
        Assert.Equal(0, processes.GetEmailNotifications(processID).Rows.Count + processes.GetFieldUpdates(processID).Rows.Count + processes.GetAPIJobSetups(processID).Rows.Count)
        Assert.True(processes.DeleteProcess(processID).Value)
        Assert.Null(processes.GetProcess(processID))
        ' A second delete of a process that no longer exists returns False.
        Assert.False(processes.DeleteProcess(processID).Value)
    End Sub

    ' Job 53: a field update is read, changed and deleted together with its process assignments.
    <Fact>
    Public Sub FieldUpdatesAreReadUpdatedAndDeleted()
        Dim processID As Integer = SetupProcess("Organization", "code", "P53", False)
        Dim fieldUpdates As New FieldUpdates(cs, 1)
        ' The field update's ID is found through its process's assignments.
        Dim id As Integer = CInt(New Processes(cs, 1).GetFieldUpdates(processID).Rows(0)("ID"))
        Dim update As New FieldUpdate(id, cs, 1)
        ' Field__Name and Object__Name come from the field and object that SetupProcess stored.
        Assert.Equal("description", update.Field__Name)
        Assert.Equal("Organization", update.Object__Name)
        Assert.Equal(id, fieldUpdates.GetIdByGuID(update.GuID))
        Assert.Equal(1, fieldUpdates.GetDuplicateFieldUpdates(0, update.ObjectID.ToString, "Describe P53").Rows.Count)
        update.Value = "changed"
        Assert.True(fieldUpdates.UpdateFieldUpdate(update).Value)
        Assert.Equal("changed", New FieldUpdate(id, cs, 1).Value)
        ' Deleting the field update also removes its assignment, so the process's list becomes
        ' empty.
        Assert.True(fieldUpdates.DeleteFieldUpdate(id).Value)
        Assert.Null(fieldUpdates.GetFieldUpdate(id))
        Assert.Equal(0, New Processes(cs, 1).GetFieldUpdates(processID).Rows.Count)
        ' Deleting it again fails.
        Assert.False(fieldUpdates.DeleteFieldUpdate(id).Value)
    End Sub

    ' Job 54: a notification is read, changed, loses its recipients and is deleted.
    <Fact>
    Public Sub EmailNotificationsAreReadUpdatedAndDeleted()
        Dim processID As Integer = SetupProcess("Organization", "code", "P54", False)
        Dim notifications As New EmailNotifications(cs, 1)
        Dim id As Integer = CInt(New Processes(cs, 1).GetEmailNotifications(processID).Rows(0)("ID"))
        Dim notification As New EmailNotification(id, cs, 1)
        ' Counts the recipient rows directly from the assignment table with SQL.
        Dim recipients = Function() CInt(TestServer.Execute(cs, "Select Count(*) From [EmailNotificationRecipientAssignment] Where emailnotificationID=" & id))
        Assert.Equal("Notice P54", notification.EmailTemplate__Name)
        Assert.Equal("Organization", notification.Object__Name)
        Assert.Equal("fromP54@example.com", notification.SendEmailFromAddress)
        Assert.Equal(id, notifications.GetIdByGuID(notification.GuID))
        Assert.Equal(1, notifications.GetDuplicateEmailNotifications(0, notification.ObjectID.ToString, "Notify P54").Rows.Count)
        ' These are the three default recipients from SetupProcess.
        Assert.Equal(3, recipients())
        notification.SendEmailFromAddress = "other@example.com"
        Assert.True(notifications.UpdateEmailNotification(notification).Value)
        Assert.Equal("other@example.com", notifications.GetEmailNotification(id)("sendEmailFromAddress"))
        ' Recipients are removed before the notification is deleted. Deleting the notification
        ' also drops its process assignment.
        Assert.True(notifications.DeleteAllRecipients(id).Value)
        Assert.Equal(0, recipients())
        Assert.True(notifications.DeleteEmailNotification(id).Value)
        Assert.Null(notifications.GetEmailNotification(id))
        Assert.Equal(0, New Processes(cs, 1).GetEmailNotifications(processID).Rows.Count)
    End Sub

    ' Job 55: a template is written through the pipeline, read back, changed and deleted.
    <Fact>
    Public Sub EmailTemplatesAreWrittenReadAndDeleted()
        Dim objects As New Objects(cs, 1)
        Dim templates As New EmailTemplates(cs, 1)
        Dim template As New EmailTemplate(cs, 1)
        template.Name = "T55" : template.Subject = "Subject 55" : template.Body = "<b>Body</b>" : template.IsHTMLBody = True : template.IsActive = True
        ' The insert and the update share one open transaction, which ends only after both.
        Dim tx As Integer = objects.BeginTransaction("template")
        Dim id As Integer = templates.InsertEmailTemplate(tx, template).RecordID
        Assert.True(id > 0)
        template = New EmailTemplate(id, cs, 1)
        Assert.Equal("Subject 55", template.Subject)
        Assert.True(template.IsHTMLBody)
        Assert.Equal(id, templates.GetIdByGuID(template.GuID))
        Assert.Equal(1, templates.GetDuplicateEmailTemplates(0, "T55").Rows.Count)
        Assert.Contains(templates.GetSelectorEmailTemplates().Rows.Cast(Of DataRow), Function(r) CStr(r("name")) = "T55")
        template.Subject = "Subject 55b"
        Assert.True(templates.UpdateEmailTemplate(tx, template).Value)
        Assert.True(objects.EndTransaction(tx).Value)
        Assert.Equal("Subject 55b", templates.GetEmailTemplate(id)("subject"))
        ' Delete takes a transaction ID first; 0 runs no automation.
        Assert.True(templates.DeleteEmailTemplate(0, id).Value)
        Assert.Null(templates.GetEmailTemplate(id))
        ' Loading a deleted ID yields an object with ID 0 rather than failing.
        Assert.Equal(0, New EmailTemplate(id, cs, 1).ID)
    End Sub

    ' Job 56: record fields, custom parameters and the date tokens are merged into a template.
    <Fact>
    Public Sub TemplateMergesRecordFieldsAndParameters()
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName("Organization")
        ' The organization is stored with transaction 0, so no process runs on it.
        Dim orgID As Integer = New Organizations(cs, 1).InsertOrganization(0, NewOrg("Merge56", "M56")).RecordID
        Dim template As New EmailTemplate(cs, 1)
        template.Name = "T56" : template.Subject = "About {#Org.Name#} {#Custom#}"
        template.Body = "Code {#Org.code#} on {#TODAY#} at {#NOW#} see {#Org.DetailViewURL#} {#Other#}"
        template = New EmailTemplate(New EmailTemplates(cs, 1).InsertEmailTemplate(0, template).RecordID, cs, 1)
        ' When a token is added twice, the first value stays, as the subject's "first" shows.
        template.AddParameter("{#Custom#}", "first")
        template.AddParameter("{#Custom#}", "second")
        template.AddParameter("{#Other#}", "gone")
        ' A removed token is left unmerged in the text.
        template.RemoveParameter("{#Other#}")
        ' Adds the record's field values as tokens under the prefix Org, for example {#Org.Name#},
        ' {#Org.code#} and {#Org.DetailViewURL#}.
        template.AddObjectFieldParameters(objectID, orgID, "Org")
        template.ParseTemplate()
        Assert.Equal("About Merge56 first", template.ParsedSubject)
        Dim row As DataRow = New Organizations(cs, 1).GetOrganization(orgID)
        ' TODAY and NOW both begin with the UTC date in M/d/yyyy form, so the body must start with
        ' "Code M56 on <date> at <date> ".
        Dim today As String = Date.UtcNow.ToString("M/d/yyyy")
        Assert.StartsWith("Code M56 on " & today & " at " & today & " ", template.ParsedBody)
        ' The URL is built from the object's GuID and the record's guID, both lower-cased. The
        ' removed {#Other#} stays literal at the end.
        Assert.EndsWith(" see http://localhost/pages/detailview.aspx?obj=" & LCase(New [Object](objectID, cs, 1).GuID) & "&id=" & LCase(row("guID").ToString) & " {#Other#}", template.ParsedBody)

        ' Cleared parameters replace nothing; an unknown record gives only the date tokens.
        template = New EmailTemplate(template.ID, cs, 1)
        template.AddObjectFieldParameters(objectID, orgID, "Org")
        ' ClearParameters drops every added token, including the record's fields added just
        ' before.
        template.ClearParameters()
        ' An unknown record ID adds no tokens, so only the date tokens are still merged.
        template.AddObjectFieldParameters(objectID, 999999, "Org")
        template.ParseTemplate()
        Assert.Equal("About {#Org.Name#} {#Custom#}", template.ParsedSubject)
        Assert.StartsWith("Code {#Org.code#} on " & today, template.ParsedBody)
    End Sub

    ' Job 57: service addresses are written, listed by category, changed and deleted.
    <Fact>
    Public Sub EmailServiceAddressesAreListedByCategory()
        Dim addresses As New EmailServiceAddresses(cs, 1)
        Dim ids As New List(Of Integer)
        ' One address is made per category, in this order, so ids(0) is Sales57 and ids(1) is
        ' Help57.
        For Each category As String In {"Sales57", "Help57"}
            Dim a As New EmailServiceAddress(cs, 1)
            a.Name = category : a.Category = category : a.RoutingEmailLocal = category : a.RoutingEmailDomain = "example.com" : a.IsActive = True
            ids.Add(addresses.InsertEmailServiceAddress(0, a).RecordID)
        Next
        Dim sales As DataTable = addresses.GetSelectorEmailServiceAddresses("Sales57")
        Assert.Equal(1, sales.Rows.Count)
        Assert.Equal(ids(0), CInt(sales.Rows(0)("ID")))
        ' Without a category, the selector lists all addresses, at least these two.
        Assert.True(addresses.GetSelectorEmailServiceAddresses().Rows.Count >= 2)
        Dim address As New EmailServiceAddress(ids(1), cs, 1)
        Assert.Equal("Help57", address.RoutingEmailLocal)
        Assert.Equal(ids(1), addresses.GetIdByGuID(address.GuID))
        Assert.Equal(1, addresses.GetDuplicateEmailServiceAddresses(0, "Help57").Rows.Count)
        ' Moving the Help57 address into Sales57 leaves two addresses in that category.
        address.Category = "Sales57" : address.RoutingEmailLocal = "help"
        Dim tx As Integer = New Objects(cs, 1).BeginTransaction("address")
        Assert.True(addresses.UpdateEmailServiceAddress(tx, address).Value)
        Assert.Equal(2, addresses.GetSelectorEmailServiceAddresses("Sales57").Rows.Count)
        Assert.Equal("help", addresses.GetEmailServiceAddress(ids(1))("routingEmailLocal"))
        ' Both addresses are deleted in one call with transaction 0.
        Assert.True(addresses.DeleteEmailServiceAddresses(0, ids).Value)
        Assert.Equal(0, addresses.GetSelectorEmailServiceAddresses("Sales57").Rows.Count)
    End Sub

    ' Job 58: a message is logged by a user without FullControl, read back, marked replied and deleted.
    <Fact>
    Public Sub EmailMessagesAreLoggedAndDeleted()
        Dim userID As Integer = TestServer.AddPlainUser(cs, "mail.clerk").ID
        ' The acting user here is the plain user rather than 1, and every message read and write
        ' goes through that user's ID.
        Dim messages As New EmailMessages(cs, userID)
        Dim m As New EmailMessage(cs, userID)
        m.Name = "M58" : m.Subject = "Subject 58" : m.Body = "Body" : m.ToAddress = "a@example.com;b@example.com"
        m.FromAddress = "noreply@localhost" : m.Status = EmailMessages.Statuses.[New].ToString() : m.IsInbound = True : m.IsActive = True
        Dim id As Integer = messages.InsertEmailMessage(m).RecordID
        ' Unlike the other records, the message constructor takes the ID last.
        m = New EmailMessage(cs, userID, id)
        Assert.Equal("Subject 58", m.Subject)
        Assert.Equal("New", m.Status)
        Assert.True(m.IsInbound)
        ' DeliveredDate reads as 1 January 1900 when it was never set.
        Assert.Equal(New Date(1900, 1, 1), m.DeliveredDate)
        Assert.Equal(id, messages.GetIdByGuID(m.GuID))
        Assert.Equal(1, messages.GetDuplicateEmailMessages(0, "M58").Rows.Count)
        ' Statuses are stored as the enum member's name, so Replied reads back as "Replied".
        m.Status = EmailMessages.Statuses.Replied.ToString() : m.IsViewed = True
        Assert.True(messages.UpdateEmailMessage(m).Value)
        Assert.Equal("Replied", messages.GetEmailMessage(id)("status"))
        Assert.True(messages.DeleteEmailMessage(id).Value)
        Assert.Null(messages.GetEmailMessage(id))
    End Sub

    ' Jobs 59, 60 and 61: job types and setups are written and read; jobs are queued and soft-deleted.
    <Fact>
    Public Sub APIJobTypesSetupsAndJobs()
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName("Organization")
        Dim types As New APIJobTypes(cs, 1)
        Dim jobType As New APIJobType(cs, 1)
        jobType.Name = "Type59" : jobType.Label = "Type 59" : jobType.SourceObjectID = objectID : jobType.IsActive = True
        jobType.DestinationObjectName = "Account" : jobType.DestinationObjectExternalFieldName = "Ext__c"
        ' The type reads from Organization, and GetAPIJobType returns that object's name as
        ' sourceObject__Name.
        Dim typeID As Integer = types.InsertAPIJobType(jobType).RecordID
        jobType = New APIJobType(typeID, cs, 1)
        Assert.Equal("Account", jobType.DestinationObjectName)
        Assert.Equal("Type 59", jobType.Label)
        Assert.Equal(typeID, types.GetIdByGuID(jobType.GuID))
        Assert.Equal(1, types.GetDuplicateAPIJobTypes(0, "Type59").Rows.Count)
        Assert.Equal("Organization", types.GetAPIJobType(typeID)("sourceObject__Name"))
        jobType.DestinationObjectExternalFieldName = "Code__c" : jobType.Label = "Orders 59"
        Assert.True(types.UpdateAPIJobType(jobType).Value)
        Assert.Equal("Code__c", New APIJobType(typeID, cs, 1).DestinationObjectExternalFieldName)
        Assert.Equal("Orders 59", New APIJobType(typeID, cs, 1).Label)

        Dim setups As New APIJobSetups(cs, 1)
        Dim setup As New APIJobSetup(cs, 1)
        setup.Name = "Setup60" : setup.APIJobTypeID = typeID : setup.IsActive = True
        Dim setupID As Integer = setups.InsertAPIJobSetup(setup).RecordID
        setup = New APIJobSetup(setupID, cs, 1)
        Assert.Equal("Type59", setup.APIJobType__Name)
        Assert.Equal(setupID, setups.GetIdByGuID(setup.GuID))
        Assert.Equal(1, setups.GetDuplicateAPIJobSetups(0, "Setup60").Rows.Count)
        setup.Label = "Setup 60"
        Assert.True(setups.UpdateAPIJobSetup(setup).Value)
        Assert.Equal("Setup 60", New APIJobSetup(setupID, cs, 1).Label)
        ' The setup is deleted before any job is queued, because jobs are queued by type ID, not
        ' by setup.
        Assert.True(setups.DeleteAPIJobSetup(setupID).Value)
        Assert.Null(setups.GetAPIJobSetup(setupID))

        Dim jobs As New APIJobs(cs, 1)
        ' Queues a job of this type against record ID 4242. The job starts with status New.
        Dim queued As ReturnItem = jobs.InsertAPIJob(typeID, 4242)
        Assert.True(queued.Value)
        Dim job As New APIJob(queued.RecordID, cs, 1)
        Assert.Equal("New", job.Status)
        Assert.Equal("Type59", job.APIJobType__Name)
        Assert.Equal(4242, CInt(jobs.GetAPIJob(queued.RecordID)("recordID")))
        ' An unknown type ID is refused.
        Assert.False(jobs.InsertAPIJob(999999, 1).Value)
        Assert.True(jobs.DeleteAPIJob(queued.RecordID).Value)
        ' Deleting a job keeps its row and sets IsDeleted, so it still loads.
        Assert.True(New APIJob(queued.RecordID, cs, 1).IsDeleted)
        ' The type can then be deleted while its soft-deleted job remains.
        Assert.True(types.DeleteAPIJobType(typeID).Value)
        Assert.Null(types.GetAPIJobType(typeID))
    End Sub

    ' Job 70: a message with To, CC, Bcc and an attachment reaches the SMTP server; a refused
    ' connection is retried and then reported.
    <Fact>
    Public Sub MailerSendsToCcBccWithAttachmentAndRetries()
        ' A unique temporary file name keeps runs apart, and the file is deleted once the mail is
        ' sent.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "corebals-70-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(file, "attached text 70")
        Dim mailer As New Mailer()
        ' Recipient and AddTo both land in the To header, with Recipient first.
        mailer.Sender = "sender70@example.com" : mailer.Recipient = "to70@example.com" : mailer.AddTo("to70b@example.com")
        mailer.AddCC("cc70@example.com") : mailer.AddBcc("bcc70@example.com") : mailer.AddAttachment(file, "report70.txt")
        mailer.Subject = "Mailer 70" : mailer.Body = "<p>Hello 70</p>"
        mailer.SmtpServer = "127.0.0.1" : mailer.SmtpServerPort = TestServer.SmtpPort.ToString()
        mailer.Sendmail()
        IO.File.Delete(file)
        mailer.ClearAttachments()
        ' Assert.Single fails the test if the mail arrived more than once.
        Dim mail As String = Assert.Single(MailsWith("Subject: Mailer 70"))
        Assert.Contains("To: to70@example.com, to70b@example.com", mail)
        Assert.Contains("Cc: cc70@example.com", mail)
        ' Bcc appears only in the X-RcptTo part of the captured message, never as a header. If
        ' X-RcptTo were missing, IndexOf would return -1 and Substring would throw, failing the
        ' test.
        Assert.Contains("bcc70@example.com", mail.Substring(mail.IndexOf("X-RcptTo:")))
        Assert.DoesNotContain("Bcc:", mail)
        Assert.Contains("YXR0YWNoZWQgdGV4dCA3MA==", mail)
        ' The attachment carries the name given to AddAttachment, not the temporary file's name.
        Assert.Contains("filename=report70.txt", mail)

        ' A server that drops every connection: the send is tried SendEmailMaximumRetry + 1 times
        ' (once with no retry set), then the error reaches the caller.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ' Port 0 lets the system pick a free loopback port, which is read back from LocalEndpoint
        ' below.
        listener.Start()
        Dim attempts As Integer = 0
        ' Each accepted connection is closed at once and counted with Interlocked, because the
        ' count is read on the test thread. Stopping the listener makes AcceptTcpClient throw, and
        ' the empty Catch ends the loop.
        Dim acceptor As New Threading.Thread(Sub()
                                                 Try
                                                     While True
                                                         listener.AcceptTcpClient().Close()
                                                         Threading.Interlocked.Increment(attempts)
                                                     End While
                                                 Catch ex As Exception
                                                 End Try
                                             End Sub)
        ' As a background thread it cannot keep the test process alive.
        acceptor.IsBackground = True
        acceptor.Start()
        mailer.SmtpServerPort = CType(listener.LocalEndpoint, Net.IPEndPoint).Port.ToString() : mailer.Subject = "Mailer 70 refused"
        ' attempts is never reset. A retry setting of 2 gives 3 tries; a setting of 0 then adds
        ' one more, so the total is 3 + 1 = 4.
        For Each retry As String() In {New String() {"2", "3"}, New String() {"0", "4"}}
            mailer.SendEmailMaximumRetry = retry(0)
            Assert.ThrowsAny(Of Exception)(Sub() mailer.Sendmail())
            ' The pause lets the acceptor count the last connection before the check.
            Threading.Thread.Sleep(300)
            Assert.Equal(CInt(retry(1)), attempts)
        Next
        listener.Stop()
        ' None of the refused sends was delivered.
        Assert.Empty(MailsWith("Mailer 70 refused"))
    End Sub

    ' Job 71: a template e-mail is delivered and logged; a failed send is logged as undelivered.
    <Fact>
    Public Sub SendTemplateEmailDeliversAndLogs()
        Dim template As New EmailTemplate(cs, 1)
        template.Name = "T71" : template.Subject = "Template 71 for {#Sender.username#}" : template.Body = "Visit {#SiteURL#}"
        Dim templateID As Integer = New EmailTemplates(cs, 1).InsertEmailTemplate(0, template).RecordID
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "corebals-71-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(file, "attached 71")
        ' The second argument is the From address, which is checked in the header and in the log.
        Dim sender As New SendTemplateEmail(New EmailTemplate(templateID, cs, 1), "from71@example.com")
        sender.AddTo("to71@example.com") : sender.AddTo("to71b@example.com") : sender.AddCC("cc71@example.com") : sender.AddBcc("bcc71@example.com")
        sender.AddAttachment(file, "file71.txt")
        ' One SendEmail call both delivers and logs, and returns True.
        Assert.True(sender.SendEmail(cs, 1))
        IO.File.Delete(file)
        Dim mail As String = Assert.Single(MailsWith("Subject: Template 71 for admin"))
        Assert.Contains("From: from71@example.com", mail)
        Assert.Contains("Cc: cc71@example.com", mail)
        Assert.Contains("Visit http://localhost/", mail)
        Dim logged As DataTable = New EmailMessages(cs, 1).GetEmailMessages("*", "subject=@s", New Hashtable From {{"@s", "Template 71 for admin"}})
        Assert.Equal(1, logged.Rows.Count)
        Assert.Equal("Sent", logged.Rows(0)("status"))
        ' The log keeps only the To addresses, joined with a semicolon. CC and Bcc are not part of
        ' this value.
        Assert.Equal("to71@example.com;to71b@example.com", logged.Rows(0)("toAddress"))
        Assert.Equal("from71@example.com", logged.Rows(0)("fromAddress"))
        ' The attachment is stored against the logged message's ID as parentID.
        Assert.Equal(1, New Attachments(cs, 1).GetAttachments("*", "parentID=" & CInt(logged.Rows(0)("ID"))).Rows.Count)

        ' No recipient: the send fails, the message is still logged as undelivered.
        sender = New SendTemplateEmail(New EmailTemplate(templateID, cs, 1))
        ' With no From address and no recipient, the send returns False but still logs one message
        ' with status Undelivered under the same subject.
        Assert.False(sender.SendEmail(cs, 1))
        Assert.Equal(1, New EmailMessages(cs, 1).GetEmailMessages("*", "subject=@s And status=@st", New Hashtable From {{"@s", "Template 71 for admin"}, {"@st", "Undelivered"}}).Rows.Count)
    End Sub

    ' Job 71: with e-mail notification disabled in the configuration nothing is sent or logged.
    <Fact>
    Public Sub SendTemplateEmailDoesNothingWhenDisabled()
        ' A separate database means turning the flag off leaves the other tests' configuration
        ' untouched.
        Dim off As String = TestServer.ConnectionString("AutomationMailOff")
        ' Clears the e-mail notification flag on the Core row with ID 1, which governs the send
        ' below.
        TestServer.Execute(off, "Update [Core] Set isEmailNotificationEnabled=0 Where ID=1;")
        Dim template As New EmailTemplate(off, 1)
        template.Name = "T71off" : template.Subject = "Template 71 disabled"
        Dim sender As New SendTemplateEmail(New EmailTemplate(New EmailTemplates(off, 1).InsertEmailTemplate(0, template).RecordID, off, 1))
        sender.AddTo("off71@example.com")
        ' With notifications off, SendEmail still returns True, yet nothing is sent or logged, so
        ' the message table stays empty.
        Assert.True(sender.SendEmail(off, 1))
        Assert.Empty(MailsWith("Template 71 disabled"))
        Assert.Equal(0, New EmailMessages(off, 1).GetEmailMessages().Rows.Count)
    End Sub

End Class
