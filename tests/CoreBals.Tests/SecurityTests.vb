Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 10 (jobs 32-40, 42-49): login, passwords, users, grants, roles, groups, permissions and record access.
Public Class SecurityTests

    ''' <summary>
    ''' The connection string is looked up by the name "Security", and every helper and test here
    ''' uses it. Records made by one test stay in place for the others, so each test works under its
    ''' own names and name prefixes.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Security")
    ''' <summary>
    ''' The key is read once, from configuration record 1 loaded as user 1. It is passed to every
    ''' password write and login, so Login checks a password against the same key
    ''' UpdateLoginPassword used to store it.
    ''' </summary>
    Private Shared ReadOnly key As String = New Core.Bals.Core(1, cs, 1).SecureKey

    ' Makes a user through the library (as the administrator); a group is given through UpdateUser.
    Private Shared Function NewUser(ByVal username As String, Optional ByVal usertypeID As Integer = 0, Optional ByVal groupID As Integer = 0, Optional ByVal roleID As Integer = 0, Optional ByVal callcenterID As Integer = 0) As Integer
        ' ID 0 gives a new, unsaved user. The last argument, 1, is the acting user, the
        ' administrator whose FullControl SchemaTests checks.
        Dim u As New User(0, cs, 1)
        u.Description = "" : u.Phone = ""
        u.Firstname = username : u.Lastname = "Test" : u.UserName = username : u.Email = username & "@example.com"
        ' usertypeID, roleID and callcenterID default to 0 and are passed through as given, so a
        ' plain NewUser call makes a user with no type, role or call centre.
        u.UserTypeID = usertypeID : u.UserRoleID = roleID : u.CallCenterID = callcenterID : u.IsActive = True
        Dim users As New Users(cs, 1)
        ' The new user's ID is the RecordID of the returned item, and the helper returns it.
        Dim r As ReturnItem = users.InsertUser(0, u)
        ' The insert's messages are joined into the assertion text, so a refused insert shows its
        ' reasons in the test output.
        Assert.True(r.Value, String.Join(" ", r.GetMessages()))
        ' The group is not part of the insert. The stored user is reloaded and written back with
        ' AssociatedGroupID set.
        If groupID > 0 Then
            ' Loading the saved record by its new ID means UpdateUser writes back what InsertUser
            ' stored, with only the group added.
            Dim saved As New User(r.RecordID, cs, 1)
            saved.AssociatedGroupID = groupID
            Assert.True(users.UpdateUser(0, saved).Value)
        End If
        Return r.RecordID
    End Function

    Private Shared Function NewGroup(ByVal name As String) As Integer
        Dim g As New Group(cs, 1)
        ' Every group the tests make has Type "User".
        g.Name = name : g.Type = "User"
        Return New Groups(cs, 1).InsertGroup(g).RecordID
    End Function

    ''' <summary>
    ''' ParentID 0 makes a top-level type. A non-zero parentID makes a child type, as Junior under
    ''' Staff in MakeWorld.
    ''' </summary>
    Private Shared Function NewUserType(ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        Dim t As New UserType(cs, 1)
        t.Name = name : t.Label = name : t.ParentID = parentID
        Return New UserTypes(cs, 1).InsertUserType(t).RecordID
    End Function

    ''' <summary>
    ''' Each role gets its own group. A non-zero parentID places the role under another role, which
    ''' MakeWorld uses to put SubRole below TopRole.
    ''' </summary>
    Private Shared Function NewRole(ByVal name As String, ByVal groupID As Integer, Optional ByVal parentID As Integer = 0) As Integer
        Dim r As New UserRole(cs, 1)
        r.Name = name : r.Label = name : r.AssociatedGroupID = groupID : r.ParentID = parentID
        Return New UserRoles(cs, 1).InsertUserRole(r).RecordID
    End Function

    ''' <summary>
    ''' Returns the status of each login history row of the user, ordered by ID. The tests compare
    ''' the list as the order in which the attempts were made.
    ''' </summary>
    Private Shared Function History(ByVal userID As Integer) As List(Of String)
        ' The parameter name here matches the @userID used in the filter text passed below.
        Dim p As New Hashtable From {{"@userID", userID}}
        Dim dt As DataTable = New LoginHistories(cs, 1).GetLoginHistories("*", "userID=@userID", p, "ID")
        Return dt.Rows.Cast(Of DataRow)().Select(Function(r) r("status").ToString()).ToList()
    End Function

    ' Job 32
    <Fact>
    Public Sub LoginSucceedsFailsAndLocksWithHistory()
        ' The new user has no password until UpdateLoginPassword sets one on the next lines.
        Dim id As Integer = NewUser("login1")
        Dim users As New Users(cs, 1)
        users.UpdateLoginPassword(id, "right", key)
        ' Login returns the user's ID on success and 0 on every refusal. The last argument is the
        ' number of failed attempts allowed.
        Assert.Equal(id, users.Login("login1", "right", key, 2))
        ' A successful login stamps LastLoginDate. Comparing with five minutes before the UTC
        ' clock allows for the time the test takes.
        Assert.True(New User(id, cs, 1).LastLoginDate > Date.UtcNow.AddMinutes(-5))
        ' The lock check counts the earlier attempts since the first row, so the third failure locks at 2 allowed.
        Assert.Equal(0, users.Login("login1", "wrong", key, 2))
        ' Two failures with 2 allowed still leave the user unlocked.
        Assert.Equal(0, users.Login("login1", "wrong", key, 2))
        Assert.False(New User(id, cs, 1).IsLocked)
        ' The third failure is the one that locks the user.
        Assert.Equal(0, users.Login("login1", "wrong", key, 2))
        Assert.True(New User(id, cs, 1).IsLocked)
        ' Once locked, even the right password is refused, and this attempt is recorded as
        ' "Locked".
        Assert.Equal(0, users.Login("login1", "right", key, 2))
        ' Worked trace: one success, three wrong passwords and one attempt while locked give five
        ' history rows in that order.
        Assert.Equal(New List(Of String) From {"Success", "Incorrect Password", "Incorrect Password", "Incorrect Password", "Locked"}, History(id))
        ' Unknown or blank usernames are refused without a history row; with 0 attempts allowed the first failure locks.
        Assert.Equal(0, users.Login("nobody", "right", key, 2))
        Assert.Equal(0, users.Login(" ", "right", key, 2))
        Dim id2 As Integer = NewUser("login2")
        users.UpdateLoginPassword(id2, "right", key)
        ' With 0 attempts allowed, a single wrong password locks the user at once.
        Assert.Equal(0, users.Login("login2", "wrong", key, 0))
        Assert.True(New User(id2, cs, 1).IsLocked)
    End Sub

    ' Jobs 33 and 34
    <Fact>
    Public Sub PasswordResetAndUnlock()
        Dim id As Integer = NewUser("reset1")
        Dim users As New Users(cs, 1)
        ' The stored Password differs from the plain text given, so the value is transformed with
        ' the key before it is saved.
        Assert.True(users.UpdateLoginPassword(id, "old", key).Value)
        Assert.NotEqual("old", New User(id, cs, 1).Password)
        ' Passing 0 allowed attempts locks the user straight away, matching Login's behaviour with
        ' 0.
        users.LockUserOnLoginFailure(id, 0)
        Assert.True(New User(id, cs, 1).IsLocked)
        Assert.True(users.UnlockUser(id).Value)
        Assert.False(New User(id, cs, 1).IsLocked)
        ' Unlocking leaves the password as it was, so the old password still logs in.
        Assert.Equal(id, users.Login("reset1", "old", key, 3))
        users.LockUserOnLoginFailure(id, 0)
        ' Setting a new password on a locked user also clears the lock, as the next assertion
        ' shows.
        Assert.True(users.UpdateLoginPassword(id, "new", key).Value)
        Assert.False(New User(id, cs, 1).IsLocked)
        ' The old password is now refused. With 3 attempts allowed, this single failure does not
        ' lock the user, so the new password still succeeds.
        Assert.Equal(0, users.Login("reset1", "old", key, 3))
        Assert.Equal(id, users.Login("reset1", "new", key, 3))
        ' Both writes leave field history on the user record.
        Dim p As New Hashtable From {{"@recordID", id}}
        ' Field history rows are tied to the user through parentID and the parent object's name.
        Dim h As DataTable = New FieldHistories(cs, 1).GetFieldHistories("*", "parentID=@recordID And parentObject__Name='User'", p)
        Assert.Contains(h.Rows.Cast(Of DataRow)(), Function(r) r("field__Name").ToString() = "password")
        Assert.Contains(h.Rows.Cast(Of DataRow)(), Function(r) r("field__Name").ToString() = "isLocked")
    End Sub

    ' Job 35
    <Fact>
    Public Sub LoginHistoryCrud()
        Dim id As Integer = NewUser("hist1")
        Dim bal As New LoginHistories(cs, 1)
        Dim item As New LoginHistory(cs, 1)
        ' The time has whole seconds so that the value read back can be compared exactly.
        item.UserID = id : item.LoginTime = New Date(2024, 1, 2, 3, 4, 5) : item.Status = "Success" : item.HostAddress = "10.0.0.1"
        Dim r As ReturnItem = bal.InsertLoginHistory(item)
        Assert.True(r.Value)
        Dim loaded As New LoginHistory(r.RecordID, cs, 1)
        Assert.Equal(id, loaded.UserID)
        Assert.Equal("10.0.0.1", loaded.HostAddress)
        Assert.Equal(New Date(2024, 1, 2, 3, 4, 5), loaded.LoginTime)
        ' User__Name joins the user's first and last names, here "hist1" and "Test" as set by
        ' NewUser.
        Assert.Equal("hist1 Test", loaded.User__Name)
        loaded.Status = "Locked"
        Assert.True(bal.UpdateLoginHistory(loaded).Value)
        ' GetLoginHistory returns a row read by column name, and returns Nothing once the record
        ' is deleted.
        Assert.Equal("Locked", bal.GetLoginHistory(r.RecordID)("status"))
        ' The GuID given on insert maps back to the record's ID.
        Assert.Equal(r.RecordID, bal.GetIdByGuID(loaded.GuID))
        Assert.True(bal.DeleteLoginHistory(r.RecordID).Value)
        Assert.Null(bal.GetLoginHistory(r.RecordID))
    End Sub

    ' Job 36
    <Fact>
    Public Sub ManageUsers()
        Dim groupID As Integer = NewGroup("usersgroup")
        ' The named argument skips usertypeID, so the user gets a group but no type.
        Dim id As Integer = NewUser("manage1", groupID:=groupID)
        Dim users As New Users(cs, 1)
        Assert.Equal(id, users.GetIdByUsername("manage1"))
        Assert.Equal(id, users.GetIdByEmail("manage1@example.com"))
        Assert.Equal(id, users.GetIdByAssciatedGroupID(groupID))
        Assert.Equal(id, users.GetIdByGuID(New User(id, cs, 1).GuID))
        ' The "name" column is first name and last name joined by a space.
        Assert.Equal("manage1 Test", users.GetUser(id)("name"))
        Assert.Contains(users.GetSelectorUsers().Rows.Cast(Of DataRow)(), Function(x) CInt(x("ID")) = id)
        Dim u As New User(id, cs, 1)
        ' Only LanguageID and Phone change. Every other field goes back as loaded.
        u.LanguageID = 1 : u.Phone = "416-555-0123"
        Assert.True(users.UpdateUser(0, u).Value)
        Assert.Equal(1, users.GetLanguageID(id))
        Assert.Equal("416-555-0123", New User(id, cs, 1).Phone)
        ' A taken or a missing username is refused.
        Dim dup As New User(0, cs, 1)
        dup.Description = "" : dup.Phone = ""
        dup.Firstname = "Dup" : dup.Lastname = "" : dup.UserName = "manage1" : dup.Email = ""
        ' The existing manage1 row is reported as the one duplicate, and the insert below is
        ' refused with messages.
        Assert.True(users.GetDuplicateUsers(0, "manage1").Rows.Count = 1)
        Dim r As ReturnItem = users.InsertUser(0, dup)
        Assert.False(r.Value)
        Assert.NotEmpty(r.GetMessages())
        ' A blank username is refused as well.
        dup.UserName = ""
        Assert.False(users.InsertUser(0, dup).Value)
        ' GetIdByUsername returns 0 when no user has that username.
        Assert.Equal(0, users.GetIdByUsername("Dup"))
        ' After the delete, lookup by username returns 0.
        Assert.True(users.DeleteUser(0, id).Value)
        Assert.Equal(0, users.GetIdByUsername("manage1"))
    End Sub

    ' Job 42
    <Fact>
    Public Sub UserTokensIssueAndLookUp()
        Dim id As Integer = NewUser("token1")
        Dim bal As New UserTokens(cs, 1)
        Dim t As New UserToken(cs, 1)
        ' The type is stored as the enum member's name. The "N" format gives 32 hex digits without
        ' hyphens, so each run's token is unique.
        t.UserID = id : t.Type = UserTokens.Types.PasswordReset.ToString() : t.Token = Guid.NewGuid().ToString("N")
        Dim r As ReturnItem = bal.InsertUserToken(t)
        Assert.True(r.Value)
        Assert.Equal(r.RecordID, bal.GetIdByToken(t.Token))
        ' An unknown token gives 0 rather than an error.
        Assert.Equal(0, bal.GetIdByToken("unknown"))
        Dim loaded As New UserToken(r.RecordID, cs, 1)
        Assert.Equal(id, loaded.UserID)
        ' A token inserted without NumberOfDaysToExpire comes back with 1.
        Assert.Equal(1, loaded.NumberOfDaysToExpire)
        loaded.NumberOfDaysToExpire = 3
        Assert.True(bal.UpdateUserToken(loaded).Value)
        Assert.Equal(3, New UserToken(r.RecordID, cs, 1).NumberOfDaysToExpire)
        Assert.True(bal.DeleteUserToken(r.RecordID).Value)
        Assert.Equal(0, bal.GetIdByToken(t.Token))
    End Sub

    ' Job 43
    <Fact>
    Public Sub UserTypesAndTheirGrants()
        Dim bal As New UserTypes(cs, 1)
        Dim parentID As Integer = NewUserType("Agents")
        Dim typeID As Integer = NewUserType("Juniors", parentID)
        Dim t As New UserType(typeID, cs, 1)
        ' Parent__Name is filled from the parent type's Name when the child is loaded.
        Assert.Equal("Agents", t.Parent__Name)
        t.Label = "Junior agents"
        Assert.True(bal.UpdateUserType(t).Value)
        Assert.Equal("Junior agents", bal.GetUserType(typeID)("label"))
        Assert.Equal(1, bal.GetDuplicateUserTypes(0, "Juniors").Rows.Count)
        Dim objects As New Objects(cs, 1)
        Dim orgID As Integer = objects.GetIdByName("Organization")
        Dim taskID As Integer = objects.GetIdByName("Task")
        ' Inserting grants skips objects and permissions already granted.
        Assert.True(bal.InsertObjectGrants(typeID, New List(Of UserTypes.ObjectGrant) From {New UserTypes.ObjectGrant(0, orgID, True, True, False, False)}).Value)
        ' Organization is offered again with all four flags, together with a Task read grant. The
        ' existing Organization row is kept unchanged, so update stays False and only the Task row
        ' is added, giving two rows.
        Assert.True(bal.InsertObjectGrants(typeID, New List(Of UserTypes.ObjectGrant) From {New UserTypes.ObjectGrant(0, orgID, True, True, True, True), New UserTypes.ObjectGrant(0, taskID, False, True, False, False)}).Value)
        Dim grants As New ObjectGrants(cs, 1)
        Dim p As New Hashtable From {{"@usertypeID", typeID}}
        Dim rows As DataTable = grants.GetObjectGrants("*", "usertypeID=@usertypeID", p, "objectID")
        Assert.Equal(2, rows.Rows.Count)
        ' DataTable.Select filters the loaded rows. The Organization row's update flag is still
        ' the one from the first insert.
        Assert.False(CBool(rows.Select("objectID=" & orgID)(0)("update")))
        ' The same permission listed twice in one call yields a single grant row.
        Assert.True(bal.InsertPermissionGrants(typeID, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageUser), New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageUser)}).Value)
        Assert.Equal(1, New PermissionGrants(cs, 1).GetPermissionGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        ' Deleting by object ID removes only the Task grant, leaving one row.
        Assert.True(bal.DeleteObjectGrants(typeID, New List(Of Integer) From {taskID}).Value)
        Assert.Equal(1, grants.GetObjectGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        Assert.True(bal.DeletePermissionGrants(typeID, New List(Of Integer) From {Core.Enums.Permissions.ManageUser}).Value)
        Assert.Equal(0, New PermissionGrants(cs, 1).GetPermissionGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        ' The shared world is built on first use and then reused by every test that reads it.
        Dim w As World = _world.Value
        ' The same app and tab are granted twice. The second pass must still report success while
        ' adding no row, as the counts of 1 below show.
        For i As Integer = 1 To 2
            Assert.True(bal.InsertAppGrants(typeID, New List(Of UserTypes.AppGrant) From {New UserTypes.AppGrant(0, w.AppID)}).Value)
            Assert.True(bal.InsertTabGrants(typeID, New List(Of UserTypes.TabGrant) From {New UserTypes.TabGrant(0, w.TabID)}).Value)
        Next
        Assert.Equal(1, New AppGrants(cs, 1).GetAppGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        Assert.Equal(1, New TabGrants(cs, 1).GetTabGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        Assert.True(bal.DeleteAppGrants(typeID, New List(Of Integer) From {w.AppID}).Value)
        Assert.True(bal.DeleteAllTabGrants(typeID).Value)
        Assert.Equal(0, New AppGrants(cs, 1).GetAppGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        Assert.Equal(0, New TabGrants(cs, 1).GetTabGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        ' DeleteAllObjectGrants removes the remaining Organization grant. The app and tab deletes
        ' that follow act on sets already emptied above and still report success.
        Assert.True(bal.DeleteAllObjectGrants(typeID).Value)
        Assert.True(bal.DeleteAllAppGrants(typeID).Value)
        Assert.True(bal.DeleteTabGrants(typeID, New List(Of Integer) From {w.TabID}).Value)
        Assert.Equal(0, grants.GetObjectGrants("*", "usertypeID=@usertypeID", p).Rows.Count)
        ' ObjectGrants CRUD.
        Dim g As ReturnItem = grants.InsertObjectGrant(orgID, typeID, False, True, False, False)
        Assert.True(g.Value)
        ' Setting the third flag is read back as the "update" column.
        Assert.True(grants.UpdateObjectGrant(g.RecordID, orgID, typeID, False, True, True, False).Value)
        Assert.True(CBool(grants.GetObjectGrant(g.RecordID)("update")))
        Assert.True(grants.DeleteObjectGrant(g.RecordID).Value)
        Assert.Null(grants.GetObjectGrant(g.RecordID))
        Assert.True(bal.DeleteUserType(typeID).Value)
        Assert.Null(bal.GetUserType(typeID))
    End Sub

    ' Job 44
    <Fact>
    Public Sub PermissionCatalogue()
        Dim bal As New Permissions(cs, 1)
        Dim p As New Permission(cs, 1)
        p.Name = "ExportData" : p.Description = "May export"
        Dim r As ReturnItem = bal.InsertPermission(p)
        Assert.True(r.Value)
        Dim loaded As New Permission(r.RecordID, cs, 1)
        Assert.Equal("ExportData", loaded.Name)
        loaded.Description = "May export data"
        Assert.True(bal.UpdatePermission(loaded).Value)
        Assert.Equal("May export data", bal.GetPermission(r.RecordID)("description"))
        Assert.Equal(1, bal.GetDuplicatePermissions(0, "ExportData").Rows.Count)
        ' The count is exact, so it depends on every permission present in this database while
        ' ExportData still exists.
        Assert.Equal(6, bal.GetSelectorPermissions().Rows.Count)
        Assert.True(bal.DeletePermission(r.RecordID).Value)
        Assert.Null(bal.GetPermission(r.RecordID))
    End Sub

    ' Job 45
    <Fact>
    Public Sub UserRolesAndHierarchy()
        Dim bal As New UserRoles(cs, 1)
        Dim topGroup As Integer = NewGroup("role-top")
        Dim subGroup As Integer = NewGroup("role-sub")
        Dim topID As Integer = NewRole("Top", topGroup)
        ' Sub is made under Top.
        Dim subID As Integer = NewRole("Sub", subGroup, topID)
        Dim r As New UserRole(subID, cs, 1)
        Assert.Equal(topID, r.ParentID)
        Assert.Equal("Top", r.Parent__Name)
        ' A role can be found through its own group.
        Assert.Equal(subID, bal.GetIdByAssciatedGroupID(subGroup))
        r.Label = "Subordinates"
        Assert.True(bal.UpdateUserRole(r).Value)
        Assert.Equal("Subordinates", bal.GetUserRole(subID)("label"))
        Assert.Equal(1, bal.GetDuplicateUserRoles(0, "Sub").Rows.Count)
        Assert.True(bal.DeleteUserRole(subID).Value)
        ' Once the role is deleted, lookup by its group returns 0.
        Assert.Equal(0, bal.GetIdByAssciatedGroupID(subGroup))
    End Sub

    ' Job 46
    <Fact>
    Public Sub GroupsAndMembership()
        Dim bal As New Groups(cs, 1)
        Dim parentID As Integer = NewGroup("members-parent")
        Dim childID As Integer = NewGroup("members-child")
        Dim grandID As Integer = NewGroup("members-grand")
        Dim g As New Group(childID, cs, 1)
        Assert.Equal("members-child", g.Name)
        g.Description = "child group"
        Assert.True(bal.UpdateGroup(g).Value)
        Assert.Equal("child group", bal.GetGroup(childID)("description"))
        ' The method returns a Boolean rather than a ReturnItem. The child listed twice ends up as
        ' one member row.
        Assert.True(bal.InsertGroupMembers(parentID, New List(Of Groups.GroupMember) From {New Groups.GroupMember(0, childID), New Groups.GroupMember(0, childID)}))
        Assert.Equal(1, bal.GetGroupMembers(parentID).Rows.Count)
        Dim members As New GroupMembers(cs, 1)
        ' The first argument is the containing group and the second is the member, so grand is
        ' placed inside child.
        Dim m As ReturnItem = members.InsertGroupMember(childID, grandID)
        Assert.True(m.Value)
        ' The grandchild is reached from both groups above it.
        Dim parents As DataTable = bal.GetGroupMemberHierachyParents(grandID)
        ' Grand is reached through child directly and through parent by way of child. Both sides
        ' are sorted, so the order of returned rows does not matter.
        Assert.Equal(New Integer() {parentID, childID}.OrderBy(Function(x) x), parents.Rows.Cast(Of DataRow)().Select(Function(x) CInt(x("RecordID"))).OrderBy(Function(x) x))
        ' The member row's guID maps to the member group, which is grand.
        Assert.Equal(grandID, members.GetMemberGroupIdByGuID(members.GetGroupMember(m.RecordID)("guID").ToString()))
        Assert.True(members.DeleteGroupMember(m.RecordID).Value)
        ' After removing grand from child, child keeps its one parent and grand has none.
        Assert.Equal(1, bal.GetGroupMemberHierachyParents(childID).Rows.Count)
        Assert.Equal(0, bal.GetGroupMemberHierachyParents(grandID).Rows.Count)
        Assert.True(bal.DeleteAllGroupMembers(parentID))
        Assert.Equal(0, bal.GetGroupMembers(parentID).Rows.Count)
        Assert.True(bal.DeleteGroup(grandID).Value)
        Assert.Null(bal.GetGroup(grandID))
    End Sub

    ' The restricted world for jobs 37-40 and 47-49: user type Staff (no FullControl; Organization C/R/U, ManageUser,
    ' one app and one tab) with child type Junior; role Top over role Sub, each with its group; U1 (Staff, role Top,
    ' own group inside a parent group, call centre Home) and U2 (Staff, role Sub, call centre Far).
    Private Class World
        ''' <summary>
        ''' Every field holds a record ID filled in by MakeWorld.
        ''' </summary>
        Public StaffType, JuniorType, OtherType, AppID, TabID As Integer
        Public Own1, Own2, TopGroup, SubGroup, ParentGroup, TopRole, SubRole As Integer
        Public Home, SubCenter, TopCenter, Far, U1, U2 As Integer
        ''' <summary>
        ''' The Organization object ID is looked up as user 1 when the instance is created.
        ''' </summary>
        Public OrgObject As Integer = New Objects(cs, 1).GetIdByName("Organization")
    End Class
    ''' <summary>
    ''' Lazy runs MakeWorld once, on the first .Value, and by default lets only one thread run it.
    ''' All tests then share the same records, so a test that changes them must restore them, as
    ''' ListViewAccess does for OtherType.
    ''' </summary>
    Private Shared ReadOnly _world As New Lazy(Of World)(AddressOf MakeWorld)

    ''' <summary>
    ''' Name, label and code are all set to the given name. The insert must succeed or the test
    ''' stops here.
    ''' </summary>
    Private Shared Function NewCallCenter(ByVal name As String) As Integer
        Dim c As New CallCenter(cs, 1)
        c.Name = name : c.Label = name : c.Code = name : c.Description = "" : c.CurrencyIsoCode = "CAD"
        Dim r As ReturnItem = New CallCenters(cs, 1).InsertCallCenter(0, c)
        Assert.True(r.Value, String.Join(" ", r.GetMessages()))
        Return r.RecordID
    End Function

    Private Shared Function MakeWorld() As World
        Dim w As New World()
        Dim types As New UserTypes(cs, 1)
        ' Junior is made as a child of Staff. Other has no parent and, for now, no grants.
        w.StaffType = NewUserType("Staff") : w.JuniorType = NewUserType("Junior", w.StaffType) : w.OtherType = NewUserType("Other")
        ' The app is inserted with SQL, and SCOPE_IDENTITY returns its new ID.
        w.AppID = CInt(TestServer.Execute(cs, "Insert Into [App] (name,label) Values ('SalesApp','Sales');Select SCOPE_IDENTITY();"))
        Dim tab As New Tab(cs, 1)
        tab.Name = "OrgTab" : tab.Label = "Organizations" : tab.Description = "" : tab.Target = "" : tab.URL = ""
        w.TabID = New Tabs(cs, 1).InsertTab(tab).RecordID
        ' Staff gets create, read and update on Organization, but not delete.
        types.InsertObjectGrants(w.StaffType, New List(Of UserTypes.ObjectGrant) From {New UserTypes.ObjectGrant(0, w.OrgObject, True, True, True, False)})
        types.InsertPermissionGrants(w.StaffType, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageUser)})
        types.InsertAppGrants(w.StaffType, New List(Of UserTypes.AppGrant) From {New UserTypes.AppGrant(0, w.AppID)})
        types.InsertTabGrants(w.StaffType, New List(Of UserTypes.TabGrant) From {New UserTypes.TabGrant(0, w.TabID)})
        ' Junior gets ManageUser and ManageCallCenter, but none of Staff's object, app or tab
        ' grants.
        types.InsertPermissionGrants(w.JuniorType, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageUser), New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageCallCenter)})
        w.Own1 = NewGroup("own1") : w.Own2 = NewGroup("own2") : w.ParentGroup = NewGroup("parent1")
        w.TopGroup = NewGroup("top") : w.SubGroup = NewGroup("sub")
        ' Own1 is placed inside ParentGroup, so U1 also belongs to ParentGroup.
        Call New Groups(cs, 1).InsertGroupMembers(w.ParentGroup, New List(Of Groups.GroupMember) From {New Groups.GroupMember(0, w.Own1)})
        ' SubRole is placed under TopRole, so call centres and records given to SubGroup reach
        ' users in TopRole.
        w.TopRole = NewRole("TopRole", w.TopGroup) : w.SubRole = NewRole("SubRole", w.SubGroup, w.TopRole)
        w.Home = NewCallCenter("Home") : w.SubCenter = NewCallCenter("SubCenter") : w.TopCenter = NewCallCenter("TopCenter") : w.Far = NewCallCenter("Far")
        ' Each role's group gets its own call centre: SubCenter for SubGroup and, on the next
        ' line, TopCenter for TopGroup.
        Call New Groups(cs, 1).InsertCallCenterAccesses(w.SubGroup, New List(Of Groups.CallCenterAccess) From {New Groups.CallCenterAccess(0, w.SubCenter)})
        Call New Groups(cs, 1).InsertCallCenterAccesses(w.TopGroup, New List(Of Groups.CallCenterAccess) From {New Groups.CallCenterAccess(0, w.TopCenter)})
        ' The positional arguments are type, own group, role and call centre: U1 is Staff, in
        ' Own1, with TopRole, at Home.
        w.U1 = NewUser("u1", w.StaffType, w.Own1, w.TopRole, w.Home)
        ' U2 is Staff, in Own2, with SubRole, at Far.
        w.U2 = NewUser("u2", w.StaffType, w.Own2, w.SubRole, w.Far)
        Return w
    End Function

    Private Shared Function NewOrganization(ByVal userID As Integer, ByVal name As String, Optional ByVal code As String = "") As Integer
        ' The organization is created through the library acting as userID, and that user then has
        ' the record, as acc-D shows.
        Dim o As New Organization(cs, userID)
        o.Name = name : o.Code = code : o.Description = ""
        Dim r As ReturnItem = New Organizations(cs, userID).InsertOrganization(0, o)
        Assert.True(r.Value, String.Join(" ", r.GetMessages()))
        Return r.RecordID
    End Function

    ' An organization written straight to the table, so that no access is queued for it.
    Private Shared Function UnqueuedOrganization(ByVal userID As Integer, ByVal name As String) As Integer
        ' The row is owned, created and last modified by userID.
        Return CInt(TestServer.Execute(cs, "Insert Into [Organization] (name,ownerID,createdByID,lastModifiedByID) Values ('" & name & "'," & userID & "," & userID & "," & userID & ");Select SCOPE_IDENTITY();"))
    End Function

    ' The names of the organizations starting with prefix that the user can read.
    Private Shared Function Readable(ByVal userID As Integer, ByVal prefix As String) As String
        ' The trailing % makes the Like filter match names that start with prefix.
        Dim p As New Hashtable From {{"@prefix", prefix & "%"}}
        ' Records are read as the given user, so the result holds only the rows that user may
        ' read. They are ordered by name, so the joined string has a fixed order.
        Dim dt As DataTable = New Objects(cs, userID).GetObjectRecords("Organization", "*", "name Like @prefix", p, "name")
        ' Names are joined with commas. The result is an empty string when the user reads none.
        Return String.Join(",", dt.Rows.Cast(Of DataRow)().Select(Function(r) r("name").ToString()))
    End Function

    Private Shared Function Rec(ByVal w As World, ByVal id As Integer) As Core.Bals.Record
        ' The row is read as user 1 so that it is found whatever access the tested user has. The
        ' owner comes from that row.
        Dim row As DataRow = New Objects(cs, 1).GetObjectRecordByID(w.OrgObject, id)
        Dim r As New Core.Bals.Record()
        r.ID = id : r.OwnerID = CInt(row("ownerID")) : r.ObjectID = w.OrgObject : r.Object__Name = "Organization"
        Return r
    End Function

    ' Works the SystemJobRecordAccess queue as the database's scheduled job would.
    Private Shared Sub WorkQueue()
        ' Passing 0 for @ProcessImmediatelyOnly also works the items queued for later.
        TestServer.Execute(cs, "Exec spProcessSystemJobRecordAccess @ProcessImmediatelyOnly = 0;")
    End Sub

    ' Job 37
    <Fact>
    Public Sub UserProfileCarriesTheGrantsOfItsType()
        Dim w As World = _world.Value
        ' The user is loaded acting as itself.
        Dim u As New User(w.U1, cs, w.U1)
        Assert.True(u.HasPermission(Core.Enums.Permissions.ManageUser))
        Assert.False(u.HasPermission(Core.Enums.Permissions.FullControl))
        ' And evaluates both calls, so both the ID and the name form of each grant check run.
        Assert.True(u.HasAppGrant(w.AppID) And u.HasAppGrantName("SalesApp"))
        Assert.True(u.HasTabGrant(w.TabID) And u.HasTabGrantName("OrgTab"))
        Assert.True(u.HasObjectGrant(w.OrgObject, ObjectGrants.Operations.Update))
        Assert.False(u.HasObjectGrant(w.OrgObject, ObjectGrants.Operations.Delete))
        Assert.True(u.HasObjectGrantName("Organization", ObjectGrants.Operations.Read))
        Assert.False(u.HasObjectGrantName("Task", ObjectGrants.Operations.Read))
        ' Call centres come through the role's group and the groups of the roles below it, not above.
        Assert.True(u.HasCallCenter(w.TopCenter))
        Assert.True(u.HasCallCenter(w.SubCenter))
        Assert.False(u.HasCallCenter(w.Far))
        Dim u2 As New User(w.U2, cs, w.U2)
        ' U2 in SubRole gets SubCenter but not TopCenter, which belongs to the role above.
        Assert.True(u2.HasCallCenter(w.SubCenter))
        Assert.False(u2.HasCallCenter(w.TopCenter))
        Dim users As New Users(cs, 1)
        Assert.Equal(1, users.GetAppGrants(w.U1).Rows.Count)
        Assert.Equal(1, users.GetTabGrants(w.U1).Rows.Count)
        Assert.Equal(1, users.GetObjectGrants(w.U1).Rows.Count)
        Assert.Equal(1, users.GetPermissionGrants(w.U1).Rows.Count)
        ' The two rows are TopCenter and SubCenter.
        Assert.Equal(2, users.GetCallCenterAccesses(w.U1).Rows.Count)
        ' U1's groups are Own1, ParentGroup (which contains Own1), TopGroup and SubGroup. Both
        ' sides are sorted before they are compared.
        Dim groups As IEnumerable(Of Integer) = users.GetAssociatedGroups(w.U1).Rows.Cast(Of DataRow)().Select(Function(r) CInt(r("GroupID"))).OrderBy(Function(x) x)
        Assert.Equal(New Integer() {w.Own1, w.ParentGroup, w.TopGroup, w.SubGroup}.OrderBy(Function(x) x), groups)
        ' U2 has two groups, Own2 and SubGroup.
        Assert.Equal(2, users.GetAssociatedGroups(w.U2).Rows.Count)
    End Sub

    ' Jobs 38 and 49
    <Fact>
    Public Sub RecordAccessFollowsTheGroupsOfARestrictedUser()
        Dim w As World = _world.Value
        Dim objects As New Objects(cs, 1)
        ' Organization can have access enforced, but Group cannot.
        Assert.True(objects.GetIsAccessEnforceableByName("Organization"))
        Assert.False(objects.GetIsAccessEnforceableByName("Group"))
        ' Access is enforced for restricted U1, but not for the administrator.
        Assert.True(objects.GetIsAccessEnforcedByName("Organization", w.U1))
        Assert.False(objects.GetIsAccessEnforcedByName("Organization", 1))
        ' These rows skip the queue, so U1 can read none of the three at first.
        Dim a As Integer = UnqueuedOrganization(1, "acc-A")
        Dim b As Integer = UnqueuedOrganization(1, "acc-B")
        UnqueuedOrganization(1, "acc-C")
        Assert.Equal("", Readable(w.U1, "acc-"))
        ' The last argument False gives read access only. The repeated insert still succeeds and
        ' leaves a single row.
        Assert.True(objects.InsertRecordAccess(w.OrgObject, a, w.Own1, False).Value)
        Assert.True(objects.InsertRecordAccess(w.OrgObject, a, w.Own1, False).Value)
        ' B is shared to SubGroup with write allowed, which U1 reaches through the role below and
        ' U2 through its own role.
        Assert.True(objects.InsertRecordAccess(w.OrgObject, b, w.SubGroup, True).Value)
        Assert.Equal(1, objects.GetObjectRecords("RecordAccess", "*", "recordID=" & a & " And objectID=" & w.OrgObject).Rows.Count)
        ' U1 reads A through Own1 and B through SubGroup. C was given to no group.
        Assert.Equal("acc-A,acc-B", Readable(w.U1, "acc-"))
        Assert.Equal("acc-B", Readable(w.U2, "acc-"))
        Assert.Equal("acc-A,acc-B,acc-C", Readable(1, "acc-"))
        Dim u As New User(w.U1, cs, w.U1)
        ' A was given read only, so U1 may read it but not update it.
        Assert.True(u.HasRecordAccess(Rec(w, a), Users.RecordAccessModes.Read))
        Assert.False(u.HasRecordAccess(Rec(w, a), Users.RecordAccessModes.Update))
        ' B was given with write allowed, so update passes but delete is still refused.
        Assert.True(u.HasRecordAccess(Rec(w, b), Users.RecordAccessModes.Update))
        Assert.False(u.HasRecordAccess(Rec(w, b), Users.RecordAccessModes.Delete))
        ' There are two rows for B with U1 first and write allowed. Passing "u2" narrows the
        ' result to one row.
        Dim access As DataTable = New Users(cs, 1).GetUserRecordAccesses(w.U1, w.OrgObject, b)
        Assert.Equal(2, access.Rows.Count)
        Assert.Equal(w.U1, CInt(access.Rows(0)("UserID")))
        Assert.True(CBool(access.Rows(0)("IsWriteAllowed")))
        Assert.Equal(1, New Users(cs, 1).GetUserRecordAccesses(w.U1, w.OrgObject, b, "u2").Rows.Count)
        ' A record the user writes is his to read and change; the administrator may do everything.
        Dim own As Integer = NewOrganization(w.U1, "acc-D")
        Assert.True(u.HasRecordAccess(Rec(w, own), Users.RecordAccessModes.Update))
        Assert.True(New User(1, cs, 1).HasRecordAccess(Rec(w, b), Users.RecordAccessModes.Delete))
        ' Removing the grant takes the record away again.
        Dim raID As Integer = CInt(objects.GetObjectRecords("RecordAccess", "*", "recordID=" & a & " And objectID=" & w.OrgObject).Rows(0)("ID"))
        Assert.True(objects.DeleteRecordAccess(raID).Value)
        ' A is gone, and D appears because U1 created it.
        Assert.Equal("acc-B,acc-D", Readable(w.U1, "acc-"))
    End Sub

    ' Job 49
    <Fact>
    Public Sub QueuedAccessWorkGivesOwnersTheirRecords()
        Dim w As World = _world.Value
        ' The objects are written acting as U1.
        Dim objects As New Objects(cs, w.U1)
        Dim d As Integer = UnqueuedOrganization(w.U1, "queue-D")
        Assert.Equal("", Readable(w.U1, "queue-"))
        ' Queued to be processed at once: the trigger gives the owner's own and role groups the record.
        Assert.True(objects.InsertSystemJobRecordAccess(w.OrgObject, d, True).Value)
        Assert.Equal("queue-D", Readable(w.U1, "queue-"))
        ' U2 gets nothing from a record owned by U1.
        Assert.Equal("", Readable(w.U2, "queue-"))
        ' Queued for later: nothing changes until the queue is worked.
        Dim e As Integer = UnqueuedOrganization(w.U2, "queue-E")
        ' The list holds E and a 0. False queues the work for later, and the call still reports
        ' success.
        Assert.True(New Objects(cs, w.U2).InsertSystemJobRecordAccesses(w.OrgObject, New List(Of Integer) From {e, 0}, False).Value)
        Assert.Equal("", Readable(w.U2, "queue-"))
        WorkQueue()
        Assert.Equal("queue-E", Readable(w.U2, "queue-"))
        ' U1 also sees queue-E, because U1's groups include SubGroup, the group of U2's role.
        Assert.Equal("queue-D,queue-E", Readable(w.U1, "queue-"))
        ' Object-wide work, and no work for objects that are not Standard enforceable ones.
        UnqueuedOrganization(w.U2, "queue-F")
        ' One object-wide item covers the Organization records, including F, which was never
        ' queued on its own.
        Assert.True(objects.InsertSystemJobObjectRecordAccess(w.OrgObject).Value)
        WorkQueue()
        Assert.Equal("queue-E,queue-F", Readable(w.U2, "queue-"))
        ' Group does not qualify, so no item is queued and False is returned.
        Assert.False(objects.InsertSystemJobObjectRecordAccess(objects.GetIdByName("Group")).Value)
        ' Working the queue leaves no unprocessed item.
        Assert.Equal(0, CInt(TestServer.Execute(cs, "Select Count(*) From [SystemJobRecordAccess] Where isProcessed=0;")))
    End Sub

    ' Job 48
    <Fact>
    Public Sub SharingRuleGivesItsGroupTheMatchingRecords()
        Dim w As World = _world.Value
        ' Only the first of these two records has the code the rule matches.
        NewOrganization(1, "rule-VIP", "VIP")
        NewOrganization(1, "rule-Plain", "Plain")
        Dim c As New Criteria(cs, 1)
        c.Name = "VIP organizations" : c.Description = "" : c.ObjectID = w.OrgObject : c.Condition = "AND"
        Dim criteriaID As Integer = New Criterias(cs, 1).InsertCriteria(c).RecordID
        Dim bal As New ObjectAccessSetups(cs, 1)
        Dim s As New ObjectAccessSetup(cs, 1)
        s.Name = "VIP to own2" : s.Label = "VIP to own2" : s.Description = "" : s.IsActive = True : s.ObjectID = w.OrgObject : s.CriteriaID = criteriaID
        ' The rule shares to Own2. Its filter compares code with a parameter that the params
        ' script declares and sets.
        s.ShareToGroupID = w.Own2 : s.CriteriaSQLString = "code=@code" : s.CriteriaSQLParams = "Declare @code As nvarchar(4000); Set @code = N'VIP';"
        Dim r As ReturnItem = bal.InsertObjectAccessSetup(s)
        Assert.True(r.Value)
        Assert.Equal("VIP to own2", bal.GetObjectAccessSetup(r.RecordID)("name"))
        Assert.Equal(1, bal.GetDuplicateObjectAccessSetups(0, w.OrgObject, "VIP to own2").Rows.Count)
        ' The rule takes effect only when the queue is worked.
        Assert.Equal("", Readable(w.U2, "rule-"))
        ' Working the queue applies the rule: U2, a member of Own2, reads rule-VIP but not
        ' rule-Plain.
        WorkQueue()
        Assert.Equal("rule-VIP", Readable(w.U2, "rule-"))
        Dim vip As Integer = New Organizations(cs, 1).GetOrganizations("*", "name='rule-VIP'").Rows(0)("ID")
        Dim u2 As New User(w.U2, cs, w.U2)
        ' The rule allows read only, so U2 may not update the record.
        Assert.False(u2.HasRecordAccess(Rec(w, vip), Users.RecordAccessModes.Update))
        Dim loaded As New ObjectAccessSetup(r.RecordID, cs, 1)
        Assert.Equal("Organization", loaded.Object__Name)
        ' Once write is allowed and the queue is worked again, update is granted.
        loaded.IsWriteAllowed = True
        Assert.True(bal.UpdateObjectAccessSetup(loaded).Value)
        WorkQueue()
        Assert.True(u2.HasRecordAccess(Rec(w, vip), Users.RecordAccessModes.Update))
        ' Deleting the rule also removes the access it gave, as the empty read below shows.
        Assert.True(bal.DeleteObjectAccessSetup(r.RecordID).Value)
        Assert.Null(bal.GetObjectAccessSetup(r.RecordID))
        Assert.Equal("", Readable(w.U2, "rule-"))
        ' A second delete of the same rule returns False.
        Assert.False(bal.DeleteObjectAccessSetup(r.RecordID).Value)
        ' A rule with a group but no saved criteria keeps its group.
        s.Name = "Group only" : s.CriteriaID = 0 : s.CriteriaSQLString = "" : s.CriteriaSQLParams = ""
        Assert.Equal(w.Own2, CInt(bal.GetObjectAccessSetup(bal.InsertObjectAccessSetup(s).RecordID)("shareToGroupID")))
    End Sub

    ' Job 39
    <Fact>
    Public Sub EditAccessToUserProfiles()
        Dim w As World = _world.Value
        ' Junior is a child type of Staff and shares U1's Home call centre.
        Dim junior As Integer = NewUser("junior1", w.JuniorType, callcenterID:=w.Home)
        Dim viaRole As Integer = NewUser("staff-sub", w.StaffType, callcenterID:=w.SubCenter)
        Dim far As Integer = NewUser("staff-far", w.StaffType, callcenterID:=w.Far)
        Dim other As Integer = NewUser("other1", w.OtherType, callcenterID:=w.Home)
        Dim juniorFar As Integer = NewUser("junior-far", w.JuniorType, callcenterID:=w.Far)
        ' Each check asks whether the acting user, here U1, may edit the given user.
        Dim asU1 As New Users(cs, w.U1)
        Assert.True(asU1.HasEditAccess(w.U1))
        Assert.True(asU1.HasEditAccess(junior))
        ' viaRole sits at SubCenter, which U1 reaches through the role below.
        Assert.True(asU1.HasEditAccess(viaRole))
        ' Far is outside U1's call centres.
        Assert.False(asU1.HasEditAccess(far))
        ' Other is neither Staff nor a child of Staff.
        Assert.False(asU1.HasEditAccess(other))
        Assert.True(New Users(cs, 1).HasEditAccess(far))
        ' ManageCallCenter lifts the call-centre limit but not the user-type one.
        Dim asJunior As New Users(cs, junior)
        ' The junior's ManageCallCenter lets it edit a Junior at Far.
        Assert.True(asJunior.HasEditAccess(juniorFar))
        ' U1 is Staff, the parent type, so the junior may not edit U1.
        Assert.False(asJunior.HasEditAccess(w.U1))
        ' A user of type Other may not edit the junior.
        Assert.False(New Users(cs, other).HasEditAccess(junior))
    End Sub

    ' Job 40 (list views)
    <Fact>
    Public Sub ListViewAccess()
        Dim w As World = _world.Value
        Dim bal As New ListViews(cs, 1)
        Dim lv As New ListView(cs, 1)
        lv.Name = "orgs" : lv.Label = "Organizations" : lv.Description = "" : lv.ObjectID = w.OrgObject : lv.OrderByArrangement = ""
        ' The view is created by the administrator.
        Dim id As Integer = bal.InsertListView(lv).RecordID
        Assert.True(id > 0)
        ' U2 has no access until a group is granted.
        Assert.False(New ListViews(cs, w.U2).HasListViewAccess(id))
        Assert.True(bal.InsertAccesses(id, New List(Of ListViews.AccessibleTo) From {New ListViews.AccessibleTo(0, w.SubGroup)}).Value)
        Assert.True(New ListViews(cs, w.U2).HasListViewAccess(id))
        ' U1 reaches SubGroup through the role below.
        Assert.True(New ListViews(cs, w.U1).HasListViewAccess(id))
        ' The same object is inserted again by U1. Its creator has access, and U2 does not.
        Dim own As Integer = New ListViews(cs, w.U1).InsertListView(lv).RecordID
        Assert.True(New ListViews(cs, w.U1).HasListViewAccess(own))
        Assert.False(New ListViews(cs, w.U2).HasListViewAccess(own))
        Dim outsider As Integer = NewUser("lv-outsider", w.OtherType)
        Assert.False(New ListViews(cs, outsider).HasListViewAccess(id))
        ' Giving ManageListView to type Other opens the view to the outsider.
        Call New UserTypes(cs, 1).InsertPermissionGrants(w.OtherType, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageListView)})
        Assert.True(New ListViews(cs, outsider).HasListViewAccess(id))
        ' Removes the grant so that the shared OtherType is left without permissions for the other
        ' tests.
        Call New UserTypes(cs, 1).DeleteAllPermissionGrants(w.OtherType)
    End Sub

    ' Job 47
    <Fact>
    Public Sub GroupAccessToAnnouncementsAndCallCenters()
        Dim w As World = _world.Value
        Dim bal As New Groups(cs, 1)
        Dim g As Integer = NewGroup("desk")
        ' The user is in group g and belongs to type Other.
        Dim user As Integer = NewUser("desk1", w.OtherType, g)
        Dim cc As Integer = NewCallCenter("Desk")
        ' The call centre listed twice yields one access, as the count below shows.
        Assert.True(bal.InsertCallCenterAccesses(g, New List(Of Groups.CallCenterAccess) From {New Groups.CallCenterAccess(0, cc), New Groups.CallCenterAccess(0, cc)}))
        ' The call centre reaches the user through group g.
        Assert.True(New User(user, cs, user).HasCallCenter(cc))
        Assert.Equal(1, New Users(cs, 1).GetCallCenterAccesses(user).Rows.Count)
        ' With the group's accesses gone, the user no longer has the call centre.
        Assert.True(bal.DeleteAllCallCenterAccesses(g))
        Assert.False(New User(user, cs, user).HasCallCenter(cc))
        Dim a As New Announcement(cs, 1)
        ' The announcement runs from now until one day later.
        a.Name = "Desk news" : a.Description = "" : a.Category = "" : a.StartDate = Date.UtcNow : a.EndDate = Date.UtcNow.AddDays(1)
        Dim annID As Integer = New Announcements(cs, 1).InsertAnnouncement(0, a).RecordID
        Assert.True(annID > 0)
        Assert.True(bal.InsertAnnouncementAccesses(g, New List(Of Groups.AnnouncementAccess) From {New Groups.AnnouncementAccess(0, annID)}))
        ' Inserting the same access again still returns True and adds no row.
        Assert.True(bal.InsertAnnouncementAccesses(g, New List(Of Groups.AnnouncementAccess) From {New Groups.AnnouncementAccess(0, annID)}))
        Dim p As New Hashtable From {{"@groupID", g}}
        Dim accesses As New AnnouncementAccesses(cs, 1)
        Assert.Equal(1, accesses.GetAnnouncementAccesses("*", "groupID=@groupID", p).Rows.Count)
        Assert.True(bal.DeleteAllAnnouncementAccesses(g))
        Assert.Equal(0, accesses.GetAnnouncementAccesses("*", "groupID=@groupID", p).Rows.Count)
    End Sub

End Class
