Imports System.Data
Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 12 (jobs 62-69): announcements, posts, tasks, attachments, call centres, agent types, help articles,
' organizations, with the automation pipeline and record access.
Public Class CollaborationTests

    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Collaboration")

    ' A process on the object that, on insert and/or update, sets one field to a value (a criteria without filters).
    Private Shared Sub AddFieldUpdateProcess(ByVal objectName As String, ByVal fieldName As String, ByVal value As String, ByVal onCreate As Boolean, ByVal onUpdate As Boolean)
        Dim objectID As Integer = New Objects(cs, 1).GetIdByName(objectName)
        Dim criteria As New Criteria(cs, 1) With {.Name = objectName & " all", .ObjectID = objectID, .Condition = "AND"}
        Dim criteriaID As Integer = New Criterias(cs, 1).InsertCriteria(criteria).RecordID
        Dim fu As New FieldUpdate(cs, 1) With {.Name = objectName & " " & fieldName, .ObjectID = objectID, .FieldID = New Core.Bals.Object(objectID, cs, 1).GetField(fieldName).ID, .Value = value}
        Dim fuID As Integer = New FieldUpdates(cs, 1).InsertFieldUpdate(fu).RecordID
        Dim p As New Process(cs, 1) With {.Name = objectName & " process", .ObjectID = objectID, .CriteriaID = criteriaID, .Create = onCreate, .Update = onUpdate, .IsActive = True}
        Dim processID As Integer = New Processes(cs, 1).InsertProcess(p).RecordID
        Dim assignments As New List(Of Processes.FieldUpdateAssignment)
        assignments.Add(New Processes.FieldUpdateAssignment(0, fuID, 1))
        Assert.True(New Processes(cs, 1).InsertFieldUpdates(processID, assignments).Value)
    End Sub

    ' Runs a write inside a real transaction and completes it, as the web application does.
    Private Shared Function InTransaction(ByVal write As Func(Of Integer, ReturnItem)) As ReturnItem
        Dim objectsBal As New Objects(cs, 1)
        Dim tx As Integer = objectsBal.BeginTransaction("test")
        Assert.True(tx > 0)
        Dim result As ReturnItem = write(tx)
        Assert.True(objectsBal.EndTransaction(tx).Value)
        Return result
    End Function

    ' A user without FullControl (no user type) whose own group is a new group.
    Private Shared Function AddPlainUser(ByVal username As String) As User
        Dim groupID As Integer = New Groups(cs, 1).InsertGroup(New Group(cs, 1) With {.Name = username, .Type = "User"}).RecordID
        Dim u As New User(0, cs, 1) With {.Firstname = username, .Lastname = "Plain", .UserName = username, .Email = username & "@example.com"}
        Dim userID As Integer = New Users(cs, 1).InsertUser(0, u).RecordID
        Dim saved As New User(userID, cs, 1)
        saved.AssociatedGroupID = groupID
        Assert.True(New Users(cs, 1).UpdateUser(0, saved).Value)
        Return New User(userID, cs, 1)
    End Function

    <Fact>
    Public Sub AnnouncementsAreWrittenReadAndDeleted()
        Dim bal As New Announcements(cs, 1)
        Dim a As New Announcement(cs, 1) With {.Name = "Launch", .Description = "We launch", .Order = 2, .Category = "News", .IsPublic = True, .StartDate = New Date(2030, 1, 1)}
        Dim ins As ReturnItem = bal.InsertAnnouncement(0, a)
        Assert.True(ins.Value, String.Join(";", ins.GetMessages()))
        Dim loaded As New Announcement(ins.RecordID, cs, 1)
        Assert.Equal("Launch", loaded.Name)
        Assert.Equal(2, loaded.Order)
        Assert.Equal("News", loaded.Category)
        Assert.True(loaded.IsPublic And loaded.IsActive)
        Assert.Equal(New Date(2030, 1, 1), loaded.StartDate)
        Assert.Equal("System Administrator", loaded.Owner__Name)
        Assert.Equal(ins.RecordID, bal.GetIdByGuID(loaded.GuID))
        Assert.Contains(bal.GetSelectorAnnouncements().Rows.Cast(Of DataRow)(), Function(r) r("name").ToString = "Launch")
        ' The duplicate check finds the name on another record, but not on the record itself.
        Assert.Equal(1, bal.GetDuplicateAnnouncements(0, "launch").Rows.Count)
        Assert.Equal(0, bal.GetDuplicateAnnouncements(ins.RecordID, "Launch").Rows.Count)

        loaded.Name = "Launched"
        loaded.IsActive = False
        Assert.True(bal.UpdateAnnouncement(0, loaded).Value)
        Assert.Equal("Launched", bal.GetAnnouncement(ins.RecordID)("name"))
        Assert.DoesNotContain(bal.GetSelectorAnnouncements().Rows.Cast(Of DataRow)(), Function(r) CInt(r("ID")) = ins.RecordID)
        Assert.True(bal.DeleteAnnouncement(ins.RecordID).Value)
        Assert.Equal(0, New Announcement(ins.RecordID, cs, 1).ID)
    End Sub

    <Fact>
    Public Sub AnnouncementInsertRunsTheInsertProcessOfItsTransaction()
        AddFieldUpdateProcess("Announcement", "description", "set on insert", True, False)
        Dim bal As New Announcements(cs, 1)
        Dim ins As ReturnItem = InTransaction(Function(tx) bal.InsertAnnouncement(tx, New Announcement(cs, 1) With {.Name = "Piped"}))
        Assert.True(ins.Value)
        Assert.Equal("set on insert", New Announcement(ins.RecordID, cs, 1).Description)
        ' Without a transaction no process runs.
        Dim plain As ReturnItem = bal.InsertAnnouncement(0, New Announcement(cs, 1) With {.Name = "Plain", .Description = "own"})
        Assert.Equal("own", New Announcement(plain.RecordID, cs, 1).Description)
    End Sub

    <Fact>
    Public Sub AnnouncementsAreReadOnlyWhereTheirAccessReachesTheUsersGroups()
        Dim adminID As Integer = New Announcements(cs, 1).InsertAnnouncement(0, New Announcement(cs, 1) With {.Name = "For admins"}).RecordID
        Dim plain As User = AddPlainUser("ann.reader")
        Dim own As ReturnItem = New Announcements(cs, plain.ID).InsertAnnouncement(0, New Announcement(cs, plain.ID) With {.Name = "Mine"})
        Assert.True(own.Value)
        Dim seen As DataTable = New Announcements(cs, plain.ID).GetAnnouncements()
        Assert.Equal({own.RecordID}, seen.Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("ID"))).ToArray())
        Assert.Equal(0, New Announcement(adminID, cs, plain.ID).ID)
        Assert.Equal("Mine", New Announcement(own.RecordID, cs, plain.ID).Name)
        ' The administrator (FullControl) reads both.
        Assert.True(New Announcements(cs, 1).GetAnnouncements().Rows.Count >= 2)

        ' Announcement accesses: the announcements a group is shown.
        Dim accesses As New List(Of Groups.AnnouncementAccess)
        accesses.Add(New Groups.AnnouncementAccess(0, adminID))
        Assert.True(New Groups(cs, 1).InsertAnnouncementAccesses(plain.AssociatedGroupID, accesses))
        Dim prm As New Hashtable
        prm.Add("@groupID", plain.AssociatedGroupID)
        Dim rows As DataTable = New AnnouncementAccesses(cs, 1).GetAnnouncementAccesses("*", "groupID=@groupID", prm)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("For admins", rows.Rows(0)("announcement__Name"))
        Dim accessID As Integer = rows.Rows(0)("ID")
        Assert.Equal(accessID, New AnnouncementAccesses(cs, 1).GetIdByGuID(rows.Rows(0)("guID").ToString))
        Assert.Equal(adminID, CInt(New AnnouncementAccesses(cs, 1).GetAnnouncementAccess(accessID)("announcementID")))
    End Sub

End Class
