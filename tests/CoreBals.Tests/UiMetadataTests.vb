Imports System.Data
Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 8 (jobs 17-26): apps, tabs, components, buttons, page overrides, list views, detail views.
Public Class UiMetadataTests

    ''' <summary>
    ''' Built once when the class is first used, so every fact here shares one database named
    ''' UiMetadata. Facts avoid clashes by giving each record its own name. Row counts such as the
    ''' three apps below hold only while no other fact writes the same table.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("UiMetadata")

    ''' <summary>
    ''' Resolves a seeded object such as Component, Button, Tab or FieldType to its ID, acting as
    ''' user 1. Views, tabs, buttons and criteria are bound to objects through this ID.
    ''' </summary>
    Private Shared Function ObjectID(ByVal name As String) As Integer
        Return New Objects(cs, 1).GetIdByName(name)
    End Function

    Private Shared Function FieldID(ByVal objectName As String, ByVal fieldName As String) As Integer
        Dim p As New Hashtable From {{"@o", ObjectID(objectName)}, {"@n", fieldName}}
        Return CInt(New Fields(cs, 1).GetFields("*", "objectID=@o And name=@n", p).Rows(0)("ID"))
    End Function

    ''' <summary>
    ''' Sets only the name before inserting and returns the new RecordID. Facts use it both for the
    ''' component a view hangs on and, in the summary fact, for the Component records a criteria
    ''' counts.
    ''' </summary>
    Private Shared Function NewComponent(ByVal name As String) As Integer
        Dim c As New Component(cs, 1)
        c.Name = name
        Return New Components(cs, 1).InsertComponent(c).RecordID
    End Function

    ' A criteria on an object with one filter "field operator value" (operators are the seeded CriteriaOperators).
    Private Shared Function NewCriteria(ByVal objectName As String, ByVal fieldName As String, ByVal op As String, ByVal value As String) As Integer
        ' The criteria row is inserted first because InsertFilters needs its ID. Its condition
        ' "and" is what a loaded view later shows as Criteria__Condition.
        Dim criterias As New Criterias(cs, 1)
        Dim c As New Criteria(cs, 1)
        c.Name = fieldName & " " & op & " " & value
        c.ObjectID = ObjectID(objectName)
        c.Condition = "and"
        Dim id As Integer = criterias.InsertCriteria(c).RecordID
        Dim f As New Criterias.FilterAssignment()
        f.FieldID = FieldID(objectName, fieldName)
        ' Finds the operator by name in the selector table. Indexing (0) throws if no seeded
        ' operator has that name, for example "starts with" or "contains".
        f.CriteriaOperatorID = CInt(New CriteriaOperators(cs, 1).GetSelectorCriteriaOperators().Select("name='" & op & "'")(0)("ID"))
        f.Value = value
        ' The filter is written as a one-item list, and Value True is the library's success flag.
        Assert.True(criterias.InsertFilters(id, New List(Of Criterias.FilterAssignment) From {f}).Value)
        Return id
    End Function

    ''' <summary>
    ''' By default the view is public, has no criteria (0) and no call centre (0), and is made by
    ''' user 1. A componentID of 0 leaves the view without a component.
    ''' </summary>
    Private Shared Function NewListView(ByVal name As String, ByVal objectName As String, ByVal componentID As Integer, Optional ByVal criteriaID As Integer = 0,
                                        Optional ByVal isPublic As Boolean = True, Optional ByVal callCenterID As Integer = 0, Optional ByVal userID As Integer = 1) As Integer
        ' The view and the ListViews that inserts it both run as userID. The access fact uses this
        ' to give the agent a private view of its own.
        Dim lv As New ListView(cs, userID)
        lv.Name = name : lv.Label = name : lv.ObjectID = ObjectID(objectName) : lv.ComponentID = componentID
        lv.CriteriaID = criteriaID : lv.IsPublic = isPublic : lv.ComponentCallCenterID = callCenterID
        Return New ListViews(cs, userID).InsertListView(lv).RecordID
    End Function

    ' A user of a new call centre whose role's group is returned, made through the library's own jobs.
    Private Shared Function NewAgent(ByVal username As String, ByRef groupID As Integer, ByRef callCenterID As Integer) As User
        ' Builds a group of type "Role", a role tied to that group, a new call centre, and a user
        ' in both. groupID and callCenterID come back ByRef so callers can share views with the
        ' group and bind views to the centre.
        Dim g As New Group(cs, 1)
        g.Name = username & " group" : g.Type = "Role"
        groupID = New Groups(cs, 1).InsertGroup(g).RecordID
        Dim role As New UserRole(cs, 1)
        role.Name = username & " role" : role.Label = role.Name : role.AssociatedGroupID = groupID
        Dim roleID As Integer = New UserRoles(cs, 1).InsertUserRole(role).RecordID
        Dim cc As New CallCenter(cs, 1)
        cc.Name = username & " centre"
        callCenterID = New CallCenters(cs, 1).InsertCallCenter(0, cc).RecordID
        Dim u As New User(0, cs, 1)
        u.Description = "" : u.Phone = ""
        u.Firstname = "Agent" : u.Lastname = username : u.UserName = username : u.Email = username & "@example.com"
        ' The permission grant in the access fact is written for user type 1, and that grant
        ' reaches this agent because of the type set here.
        u.UserTypeID = 1 : u.UserRoleID = roleID : u.CallCenterID = callCenterID
        Dim userID As Integer = New Users(cs, 1).InsertUser(0, u).RecordID
        Assert.True(userID > 0)
        ' The user is loaded with its own ID as the acting user rather than 1.
        Return New User(userID, cs, userID)
    End Function

    ''' <summary>
    ''' Apps have no writer in the library, so they go in by raw SQL. The two Sales rows, one of
    ''' them inactive, give the selector something to skip and GetDuplicateApps something to find.
    ''' </summary>
    <Fact>
    Public Sub Job17_AppsAndAppGrantsAreRead()
        TestServer.Execute(cs, "Insert Into [App] (name,label,target,url,isActive) Values ('Sales','Sales','_self','/sales',1),('Sales','Old sales','_self','/old',0),('Admin','Admin','_blank','/admin',1);")
        Dim apps As New Apps(cs, 1)
        Assert.Equal(3, apps.GetApps().Rows.Count)
        Dim selector As DataTable = apps.GetSelectorApps()
        ' Only active apps reach the selector, and the expected order is by name: Admin, then
        ' Sales. That is why Rows(1) is the active Sales app.
        Assert.Equal({"Admin", "Sales"}, selector.Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString()).ToArray())
        Dim salesID As Integer = CInt(selector.Rows(1)("ID"))
        Assert.Equal("/sales", apps.GetApp(salesID)("url"))
        ' An unknown ID gives Nothing from GetApp, and a guID of a single space gives 0 from
        ' GetIdByGuID.
        Assert.Null(apps.GetApp(999))
        Assert.Equal(salesID, apps.GetIdByGuID(selector.Rows(1)("guID").ToString()))
        Assert.Equal(0, apps.GetIdByGuID(" "))
        ' The app itself is left out of its duplicate check, so the one match is the inactive row
        ' labelled "Old sales".
        Assert.Equal("Old sales", apps.GetDuplicateApps(salesID, "Sales").Rows(0)("label"))
        Dim app As New App(salesID, cs, 1)
        Assert.Equal("Sales", app.Label) : Assert.Equal("_self", app.Target) : Assert.Equal("/sales", app.URL) : Assert.True(app.IsActive)
        ' Loading an unknown ID does not throw; the object is left with ID 0.
        Assert.Equal(0, New App(999, cs, 1).ID)

        ' App grants are written by the user type (job 43) and read here; a granted app is not granted twice.
        Dim grant As New UserTypes.AppGrant(0, salesID) With {.Order = 2, .IsHidden = True}
        ' The same grant is listed twice for user type 1, and the count of 1 below shows only one
        ' row is stored.
        Dim userTypes As New UserTypes(cs, 1)
        Assert.True(userTypes.InsertAppGrants(1, New List(Of UserTypes.AppGrant) From {grant, grant}).Value)
        Dim appGrants As New AppGrants(cs, 1)
        Dim grants As DataTable = appGrants.GetAppGrants("*", "usertypeID=@u", New Hashtable From {{"@u", 1}})
        Assert.Equal(1, grants.Rows.Count)
        ' Grant rows carry joined App columns such as App__Name and App__URL beside their own
        ' order and isHidden.
        Assert.Equal("Sales", grants.Rows(0)("App__Name")) : Assert.Equal(2, grants.Rows(0)("order")) : Assert.True(CBool(grants.Rows(0)("isHidden")))
        Dim grantID As Integer = appGrants.GetIdByGuID(grants.Rows(0)("guID").ToString())
        Assert.Equal("/sales", appGrants.GetAppGrant(grantID)("App__URL"))
        Assert.Equal(0, appGrants.GetIdByGuID("no-such-guid"))
    End Sub

    ''' <summary>
    ''' Covers the tab lifecycle: insert with joined names, duplicate check, deactivation, a tab
    ''' grant, and deletion.
    ''' </summary>
    <Fact>
    Public Sub Job18_TabsAreManagedAndGranted()
        Dim tabs As New Tabs(cs, 1)
        Dim t As New Tab(cs, 1)
        t.Name = "Leads" : t.Label = "Leads" : t.ObjectID = ObjectID("Component") : t.Target = "_self" : t.URL = "/leads"
        Dim id As Integer = tabs.InsertTab(t).RecordID
        Assert.True(id > 0)
        Dim loaded As New Tab(id, cs, 1)
        Assert.Equal("Leads", loaded.Name) : Assert.Equal("Component", loaded.Object__Name) : Assert.Equal("/leads", loaded.URL)
        ' With no owner given, the owner is the creating user 1, whose seeded name is "System
        ' Administrator".
        Assert.Equal(1, loaded.OwnerID) : Assert.Equal("System Administrator", loaded.Owner__Name)
        Assert.Equal(id, tabs.GetIdByGuID(loaded.GuID))
        Assert.Equal(1, tabs.GetSelectorTabs().Select("ID=" & id).Length)

        ' A second tab of the same name is a duplicate of the first; inactive tabs leave the selector.
        Dim t2 As New Tab(cs, 1)
        t2.Name = "Leads" : t2.Label = "Leads 2"
        Dim id2 As Integer = tabs.InsertTab(t2).RecordID
        ' Passing id leaves the first tab out of its own duplicate check, so the only row is id2.
        ' With 0 and a name nobody uses, nothing matches.
        Assert.Equal(id2, CInt(tabs.GetDuplicateTabs(id, "Leads").Rows(0)("ID")))
        Assert.Equal(0, tabs.GetDuplicateTabs(0, "Nothing like it").Rows.Count)
        ' ObjectID 0 reads back as 0, and an inactive tab no longer appears in GetSelectorTabs.
        loaded.Label = "Open leads" : loaded.IsActive = False : loaded.ObjectID = 0
        Assert.True(tabs.UpdateTab(loaded).Value)
        Dim updated As New Tab(id, cs, 1)
        Assert.Equal("Open leads", updated.Label) : Assert.False(updated.IsActive) : Assert.Equal(0, updated.ObjectID)
        Assert.Empty(tabs.GetSelectorTabs().Select("ID=" & id))

        ' Tab grants are written by the user type and read through TabGrants.
        Assert.True(New UserTypes(cs, 1).InsertTabGrants(1, New List(Of UserTypes.TabGrant) From {New UserTypes.TabGrant(0, id2) With {.Order = 3}}).Value)
        Dim tabGrants As New TabGrants(cs, 1)
        Dim grants As DataTable = tabGrants.GetTabGrants("*", "tabID=@t", New Hashtable From {{"@t", id2}})
        Assert.Equal(1, grants.Rows.Count)
        ' The grant row read back by its own ID keeps the order 3 set on the TabGrant.
        Assert.Equal(3, tabGrants.GetTabGrant(CInt(grants.Rows(0)("ID")))("order"))
        Assert.Equal(CInt(grants.Rows(0)("ID")), tabGrants.GetIdByGuID(grants.Rows(0)("guID").ToString()))

        ' Deletes both tabs in one call. An empty list still reports success.
        Assert.True(tabs.DeleteTabs(New List(Of Integer) From {id, id2}).Value)
        Assert.Equal(0, New Tab(id, cs, 1).ID)
        Assert.True(tabs.DeleteTabs(New List(Of Integer)).Value)
    End Sub

    ''' <summary>
    ''' Components are found by name, and GetIdByName follows a rename.
    ''' </summary>
    <Fact>
    Public Sub Job19_ComponentsAreManagedAndFoundByName()
        Dim components As New Components(cs, 1)
        Dim home As New Component(cs, 1)
        home.Name = "Home" : home.Label = "Home page"
        Dim id As Integer = components.InsertComponent(home).RecordID
        Assert.Equal(id, components.GetIdByName("Home"))
        Assert.Equal(0, components.GetIdByName("Nowhere"))
        ' An empty name is treated like an unknown one and gives 0.
        Assert.Equal(0, components.GetIdByName(""))
        Dim c As New Component(id, cs, 1)
        Assert.Equal("Home", c.Name) : Assert.Equal("Home page", c.Label) : Assert.True(c.IsActive) : Assert.Equal(1, c.CreatedByID)
        Assert.Equal(id, components.GetIdByGuID(c.GuID))
        Assert.Equal(1, components.GetSelectorComponents().Select("ID=" & id).Length)
        ' Leaving out the component's own ID gives no duplicates; with 0 the component itself
        ' counts as one.
        Assert.Equal(0, components.GetDuplicateComponents(id, "Home").Rows.Count)
        Assert.Equal(1, components.GetDuplicateComponents(0, "Home").Rows.Count)
        c.Name = "Start" : c.Label = "Start page" : c.Description = "landing" : c.IsActive = False
        Assert.True(components.UpdateComponent(c).Value)
        c = New Component(id, cs, 1)
        Assert.Equal("Start", c.Name) : Assert.Equal("Start page", c.Label) : Assert.Equal("landing", c.Description) : Assert.False(c.IsActive)
        Assert.Equal(id, components.GetIdByName("Start"))
        Assert.True(components.DeleteComponent(id).Value)
        ' After deletion GetComponent returns Nothing rather than an empty row.
        Assert.Null(components.GetComponent(id))
    End Sub

    ''' <summary>
    ''' A button's type is stored as the integer value of Buttons.Types and read back as the enum.
    ''' </summary>
    <Fact>
    Public Sub Job20_ButtonsAreManagedWithTheirTypes()
        Dim buttons As New Buttons(cs, 1)
        Dim b As New Button(cs, 1)
        b.Name = "Print" : b.Label = "Print" : b.ObjectID = ObjectID("Component") : b.Type = Buttons.Types.ListViewButton
        b.URL = "/print" : b.Javascript = "window.print();"
        Dim id As Integer = buttons.InsertButton(b).RecordID
        Dim loaded As New Button(id, cs, 1)
        Assert.Equal(Buttons.Types.ListViewButton, loaded.Type) : Assert.Equal("window.print();", loaded.Javascript)
        Assert.Equal("/print", loaded.URL) : Assert.Equal("Component", loaded.Object__Name) : Assert.Equal(1, loaded.OwnerID)
        Assert.Equal(id, buttons.GetIdByGuID(loaded.GuID))
        ' The type filter passes CInt of the enum because the column holds its integer value.
        Assert.Equal(1, buttons.GetButtons("*", "type=@t", New Hashtable From {{"@t", CInt(Buttons.Types.ListViewButton)}}).Select("ID=" & id).Length)

        loaded.Type = Buttons.Types.DetailViewButton : loaded.URL = "/print2"
        Assert.True(buttons.UpdateButton(0, loaded).Value)
        Assert.Equal(Buttons.Types.DetailViewButton, New Button(id, cs, 1).Type)
        ' The Unknown type is stored as NULL and read back as Unknown.
        loaded.Type = Buttons.Types.Unknown : loaded.ObjectID = 0
        ' Reusing loaded carries URL "/print2" from the previous update, which the next assertion
        ' checks survived the change to Unknown.
        Assert.True(buttons.UpdateButton(0, loaded).Value)
        Dim again As New Button(id, cs, 1)
        Assert.Equal(Buttons.Types.Unknown, again.Type) : Assert.Equal(0, again.ObjectID) : Assert.Equal("/print2", again.URL)
        ' Only one button named Print exists, and it is left out of its own check, so there are no
        ' rows.
        Assert.Equal(0, buttons.GetDuplicateButtons(id, "Print").Rows.Count)
        Assert.True(buttons.DeleteButton(id).Value)
        Assert.Equal(0, New Button(id, cs, 1).ID)
    End Sub

    ''' <summary>
    ''' A page override is found through the object's guID together with a page type, not through
    ''' the object's ID.
    ''' </summary>
    <Fact>
    Public Sub Job21_PageOverridesAreManagedAndFoundPerObjectAndType()
        Dim pageOverrides As New PageOverrides(cs, 1)
        Dim p As New PageOverride(cs, 1)
        p.Name = "Custom list" : p.ObjectID = ObjectID("Component") : p.Type = "ListView" : p.URL = "/custom/list.aspx"
        Dim id As Integer = pageOverrides.InsertPageOverride(p).RecordID
        ' GetRecord expects the object's guID, so it is read from the object row first.
        Dim objectGuID As String = New Objects(cs, 1).GetObject(ObjectID("Component"))("guID").ToString()
        Dim found As PageOverride = pageOverrides.GetRecord(objectGuID, "ListView")
        Assert.Equal(id, found.ID) : Assert.Equal("/custom/list.aspx", found.URL) : Assert.Equal("Component", found.Object__Name)
        ' A lookup that misses, whether for a different type or an empty one, returns a record
        ' with ID 0 rather than Nothing.
        Assert.Equal(0, pageOverrides.GetRecord(objectGuID, "DetailView").ID)
        Assert.Equal(0, pageOverrides.GetRecord(objectGuID, "").ID)
        Assert.Equal(id, pageOverrides.GetIdByGuID(found.GuID))
        ' After the update the override is found under DetailView and is gone from ListView.
        found.Type = "DetailView" : found.URL = "/custom/detail.aspx"
        Assert.True(pageOverrides.UpdatePageOverride(found).Value)
        Assert.Equal("/custom/detail.aspx", pageOverrides.GetRecord(objectGuID, "DetailView").URL)
        Assert.Equal(0, pageOverrides.GetRecord(objectGuID, "ListView").ID)
        Assert.Equal(1, pageOverrides.GetDuplicatePageOverrides(0, "Custom list").Rows.Count)
        Assert.True(pageOverrides.DeletePageOverride(id).Value)
        Assert.Null(pageOverrides.GetPageOverride(id))
    End Sub

    ''' <summary>
    ''' A list view bound to the ListHome component with a "name starts with Pump" criteria, marked
    ''' default, 25 per page and ordered by name ascending.
    ''' </summary>
    <Fact>
    Public Sub Job22_ListViewsAreManagedWithDefaultsAccessesAndFields()
        Dim listViews As New ListViews(cs, 1)
        Dim home As Integer = NewComponent("ListHome")
        Dim criteriaID As Integer = NewCriteria("Component", "name", "starts with", "Pump")
        Dim lv As New ListView(cs, 1)
        lv.Name = "Pumps" : lv.Label = "Pumps" : lv.ObjectID = ObjectID("Component") : lv.ComponentID = home : lv.CriteriaID = criteriaID
        lv.IsDefault = True : lv.IsSystem = True : lv.RecordPerPage = 25 : lv.OrderByFieldID = FieldID("Component", "name") : lv.OrderByArrangement = "Asc"
        Dim id As Integer = listViews.InsertListView(lv).RecordID
        Dim loaded As New ListView(id, cs, 1)
        ' A loaded view carries joined columns: object, component and order-by field names, plus
        ' the criteria condition "and" set by NewCriteria.
        Assert.Equal("Component", loaded.Object__Name) : Assert.Equal("ListHome", loaded.Component__Name) : Assert.Equal("and", loaded.Criteria__Condition)
        Assert.Equal(25, loaded.RecordPerPage) : Assert.Equal("name", loaded.OrderByField__Name) : Assert.True(loaded.IsDefault)
        Assert.Equal(id, listViews.GetIdByGuID(loaded.GuID))
        ' Matches on both component and object name, so the same component with object "Tab" gives
        ' ID 0.
        Assert.Equal(id, listViews.GetComponentListViewByObjectName(home, "Component").ID)
        Assert.Equal(0, listViews.GetComponentListViewByObjectName(home, "Tab").ID)
        Assert.Equal(id, listViews.GetLookupListView(ObjectID("Component")).ID)
        Assert.Equal(0, listViews.GetLookupListView(0).ID)

        ' The criteria of the view gives its where conditions.
        Dim wheres As New List(Of String) : Dim whereParams As New Hashtable
        ' Appends to the lists passed in. One filter gives one where clause, and the test checks
        ' the value "Pump" rather than a parameter name, since that name is the library's choice.
        listViews.GetCriteriaConditions(loaded, wheres, whereParams)
        Assert.Equal(1, wheres.Count) : Assert.Contains("Pump", whereParams.Values.Cast(Of Object).Select(Function(v) v.ToString()))

        ' Duplicate names count per object only.
        Dim second As Integer = NewListView("Pumps", "Tab", home)
        Assert.Equal(0, listViews.GetDuplicateListViews(id, ObjectID("Component"), "Pumps").Rows.Count)
        Dim third As Integer = NewListView("Pumps", "Component", home)
        Assert.Equal(third, CInt(listViews.GetDuplicateListViews(id, ObjectID("Component"), "Pumps").Rows(0)("ID")))

        ' One default per object and component: setting the third clears the first; a view without component is apart.
        Dim loose As Integer = NewListView("Loose", "Component", 0)
        Assert.True(listViews.SetDefaultListView(loose, ObjectID("Component"), 0).Value)
        Assert.Equal(id, listViews.GetDefaultListView(ObjectID("Component"), home).ID)
        Assert.True(listViews.SetDefaultListView(third, ObjectID("Component"), home).Value)
        Assert.Equal(third, listViews.GetDefaultListView(ObjectID("Component"), home).ID)
        Assert.False(New ListView(id, cs, 1).IsDefault)
        Assert.Equal(loose, listViews.GetDefaultListView(ObjectID("Component"), 0).ID)

        ' Group accesses: unknown groups and repeats are skipped; DeleteAllAccesses empties the list.
        Dim accesses As New List(Of ListViews.AccessibleTo) From {New ListViews.AccessibleTo(0, 1), New ListViews.AccessibleTo(0, 1), New ListViews.AccessibleTo(0, 999)}
        Assert.True(listViews.InsertAccesses(id, accesses).Value)
        Dim lva As New ListViewAccesses(cs, 1)
        Dim rows As DataTable = lva.GetListViewAccesses("*", "listviewID=@l", New Hashtable From {{"@l", id}})
        ' Access rows carry the joined listview__Name.
        Assert.Equal(1, rows.Rows.Count) : Assert.Equal(1, rows.Rows(0)("groupID")) : Assert.Equal("Pumps", rows.Rows(0)("listview__Name"))
        Dim accessID As Integer = lva.GetIdByGuID(rows.Rows(0)("guID").ToString())
        Assert.Equal(id, lva.GetListViewAccess(accessID)("listviewID"))
        Assert.True(listViews.DeleteAllAccesses(id).Value)
        Assert.Equal(0, lva.GetListViewAccesses("*", "listviewID=@l", New Hashtable From {{"@l", id}}).Rows.Count)

        ' Columns: InsertFields skips fields already placed; DeleteAllFelds clears them.
        Dim fields As New List(Of ListViews.FieldAssignment) From {New ListViews.FieldAssignment(0, FieldID("Component", "name")) With {.Order = 1}, New ListViews.FieldAssignment(0, FieldID("Component", "label")) With {.Order = 2}}
        Assert.True(listViews.InsertFields(id, fields).Value)
        Assert.True(listViews.InsertFields(id, fields).Value)
        Dim lvfa As New ListViewFieldAssignments(cs, 1)
        Dim cols As DataTable = lvfa.GetListViewFieldAssignments("*", "listviewID=@l", New Hashtable From {{"@l", id}}, "[order]")
        Assert.Equal({"name", "label"}, cols.Rows.Cast(Of DataRow).Select(Function(r) r("field__Name").ToString()).ToArray())
        Assert.True(listViews.DeleteAllFelds(id).Value)
        Assert.Equal(0, lvfa.GetListViewFieldAssignments("*", "listviewID=@l", New Hashtable From {{"@l", id}}).Rows.Count)

        ' Reloaded so the update starts from the stored row, in which SetDefaultListView cleared
        ' IsDefault, and not from the copy read right after the insert.
        loaded = New ListView(id, cs, 1)
        loaded.Label = "All pumps" : loaded.IsActive = False : loaded.CriteriaID = 0
        Assert.True(listViews.UpdateListView(loaded).Value)
        loaded = New ListView(id, cs, 1)
        Assert.Equal("All pumps", loaded.Label) : Assert.False(loaded.IsActive) : Assert.Equal(0, loaded.CriteriaID)
        Assert.Equal(0, listViews.GetLookupListView(ObjectID("Component")).ID)
        ' An inactive view leaves GetSelectorListViews.
        Assert.Empty(listViews.GetSelectorListViews().Select("ID=" & id))

        ' spDeleteListView removes the view with its accesses and columns and reports the count.
        Assert.True(listViews.InsertAccesses(id, accesses).Value)
        Assert.True(listViews.InsertFields(id, fields).Value)
        Dim deleted As ReturnItem = listViews.DeleteListView(id)
        ' RecordID holds the count the delete reports, here 1. Deleting the same ID again returns
        ' False.
        Assert.True(deleted.Value) : Assert.Equal(1, deleted.RecordID)
        Assert.Null(listViews.GetListView(id))
        Assert.Equal(0, CInt(TestServer.Execute(cs, "Select Count(*) From [ListViewAccess] Where listviewID=" & id)))
        Assert.Equal(0, CInt(TestServer.Execute(cs, "Select Count(*) From [ListViewFieldAssignment] Where listviewID=" & id)))
        Assert.False(listViews.DeleteListView(id).Value)
        ' Removes the other views this fact made, ignoring the results.
        For Each other As Integer In {second, third, loose}
            listViews.DeleteListView(other)
        Next
    End Sub

    ''' <summary>
    ''' Four views on Component with no component: admins and shared1 are private and made by user
    ''' 1, own is private and made by the agent, and everyone is public.
    ''' </summary>
    <Fact>
    Public Sub Job22_ListViewAccessIsOwnPublicOrSharedWithAGroup()
        Dim groupID, centreID As Integer
        Dim agent As User = NewAgent("access.agent", groupID, centreID)
        Dim admins As Integer = NewListView("Admin only", "Component", 0, isPublic:=False)
        Dim shared1 As Integer = NewListView("Shared", "Component", 0, isPublic:=False)
        Dim own As Integer = NewListView("Own", "Component", 0, isPublic:=False, userID:=agent.ID)
        Dim everyone As Integer = NewListView("Everyone", "Component", 0)
        Dim listViews As New ListViews(cs, agent.ID)
        ' User 1 sees the private admin view while the agent does not. The agent sees its own view
        ' and the public one.
        Assert.True(New ListViews(cs, 1).HasListViewAccess(admins))
        Assert.False(listViews.HasListViewAccess(admins))
        Assert.True(listViews.HasListViewAccess(own))
        Assert.True(listViews.HasListViewAccess(everyone))
        Assert.False(listViews.HasListViewAccess(shared1))
        ' User ID 0 is refused even the public view.
        Assert.False(New ListViews(cs, 0).HasListViewAccess(everyone))
        ' Shared with the group of the agent's role.
        Assert.True(New ListViews(cs, 1).InsertAccesses(shared1, New List(Of ListViews.AccessibleTo) From {New ListViews.AccessibleTo(0, groupID)}).Value)
        Assert.True(listViews.HasListViewAccess(shared1))
        ' ManageListView opens every view.
        Assert.True(New UserTypes(cs, 1).InsertPermissionGrants(1, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant(0, Core.Enums.Permissions.ManageListView)}).Value)
        Assert.True(listViews.HasListViewAccess(admins))
        For Each id As Integer In {admins, shared1, own, everyone}
            listViews.DeleteListView(id)
        Next
    End Sub

    ''' <summary>
    ''' Column rows of a list view are handled directly through ListViewFieldAssignments, one at a
    ''' time or in batches.
    ''' </summary>
    <Fact>
    Public Sub Job23_ListViewColumnsAreInsertedUpdatedReorderedAndDeleted()
        Dim lvid As Integer = NewListView("Columns", "Component", 0)
        Dim lvfa As New ListViewFieldAssignments(cs, 1)
        ' Arguments are list view, field and order; each call returns the new assignment's ID.
        Dim nameID As Integer = lvfa.InsertListViewFieldAssignment(lvid, FieldID("Component", "name"), 1).RecordID
        Dim labelID As Integer = lvfa.InsertListViewFieldAssignment(lvid, FieldID("Component", "label"), 2).RecordID
        Dim a As New ListViewFieldAssignment(nameID, cs, 1)
        Assert.Equal(lvid, a.ListViewID) : Assert.Equal(1, a.Order) : Assert.Equal(FieldID("Component", "name"), a.FieldID)
        Assert.Equal(nameID, lvfa.GetIdByGuID(a.GuID))

        ' Order 0 is stored as NULL.
        Assert.True(lvfa.UpdateListViewFieldAssignment(labelID, lvid, FieldID("Component", "description"), 0).Value)
        Dim b As New ListViewFieldAssignment(labelID, cs, 1)
        ' GetListViewFieldAssignment returns the raw row, where the order of 0 shows as DBNull.
        Assert.Equal(FieldID("Component", "description"), b.FieldID) : Assert.True(IsDBNull(lvfa.GetListViewFieldAssignment(labelID)("order")))

        ' Reorder both in one batch.
        a.Order = 2 : b.Order = 1
        ' a moves to order 2 and b to 1, so sorting by [order] puts description before name. An
        ' empty batch also reports True.
        Assert.True(lvfa.UpdateListViewFieldAssignments(New List(Of ListViewFieldAssignment) From {a, b}).Value)
        Dim cols As DataTable = lvfa.GetListViewFieldAssignments("*", "listviewID=@l", New Hashtable From {{"@l", lvid}}, "[order]")
        Assert.Equal({"description", "name"}, cols.Rows.Cast(Of DataRow).Select(Function(r) r("field__Name").ToString()).ToArray())
        Assert.True(lvfa.UpdateListViewFieldAssignments(New List(Of ListViewFieldAssignment)).Value)

        Assert.True(lvfa.DeleteListViewFieldAssignment(nameID).Value)
        Assert.Equal(0, New ListViewFieldAssignment(nameID, cs, 1).ID)
        ' Deletes by a list of IDs; with both rows gone, the view has no columns.
        Assert.True(lvfa.DeleteListViewFieldAssignments(New List(Of Integer) From {labelID}).Value)
        Assert.Equal(0, lvfa.GetListViewFieldAssignments("*", "listviewID=@l", New Hashtable From {{"@l", lvid}}).Rows.Count)
        ' Call is needed because the statement begins with a New expression.
        Call New ListViews(cs, 1).DeleteListView(lvid)
    End Sub

    ''' <summary>
    ''' An agent and a home component with several views. Some views the agent sees, each with a
    ''' criteria or none. Counts come from GetSummaryListViews under the update modes None, Always
    ''' and Hourly.
    ''' </summary>
    <Fact>
    Public Sub Job24_SummaryListViewsCountTheRecordsTheirCriteriaSelect()
        Dim groupID, centreID, otherCentre As Integer
        Dim agent As User = NewAgent("summary.agent", groupID, centreID)
        Dim cc As New CallCenter(cs, 1) : cc.Name = "Other centre"
        otherCentre = New CallCenters(cs, 1).InsertCallCenter(0, cc).RecordID
        Dim home As Integer = NewComponent("Summary home")
        ' Records to count: CntPump1 and CntPump2 start with "CntPump", and CntValve is the one
        ' name containing "Valve".
        For Each n As String In {"CntPump1", "CntPump2", "CntValve"}
            NewComponent(n)
        Next
        ' Views the agent does not see: of another call centre, private, of another component, inactive.
        Dim listViews As New ListViews(cs, 1)
        NewListView("D other centre", "Component", home, 0, callCenterID:=otherCentre)
        NewListView("E private", "Component", home, 0, isPublic:=False)
        NewListView("F elsewhere", "Component", NewComponent("Elsewhere"), 0)
        ' NewListView has no parameter for activity, so G is created active and then deactivated
        ' by an update.
        Dim inactive As New ListView(NewListView("G inactive", "Component", home), cs, 1)
        inactive.IsActive = False : listViews.UpdateListView(inactive)
        Dim pumps As Integer = NewListView("A pumps", "Component", home, NewCriteria("Component", "name", "starts with", "CntPump"))
        Dim valvesCriteria As Integer = NewCriteria("Component", "name", "contains", "Valve")
        ' B is private but shared with the agent's role group, so it is visible.
        Dim valves As Integer = NewListView("B valves", "Component", home, valvesCriteria, isPublic:=False)
        Assert.True(listViews.InsertAccesses(valves, New List(Of ListViews.AccessibleTo) From {New ListViews.AccessibleTo(0, groupID)}).Value)
        ' The centre's view reuses the valves' saved criteria.
        Dim centre As Integer = NewListView("C centre", "Component", home, valvesCriteria, callCenterID:=centreID)
        ' A view without criteria counts every record of its object (the 20 seeded field types).
        Dim all As Integer = NewListView("H field types", "FieldType", home)

        Dim users As New Users(cs, agent.ID)
        ' Mode None only lists: the four visible views, in label order, with RecordCount null
        ' because nothing has been counted yet.
        Dim summary As DataTable = users.GetSummaryListViews(agent, home, True, Users.SummaryListViewUpdateModes.None)
        Assert.Equal({"A pumps", "B valves", "C centre", "H field types"}, summary.Rows.Cast(Of DataRow).Select(Function(r) r("label").ToString()).ToArray())
        Assert.True(summary.Rows.Cast(Of DataRow).All(Function(r) IsDBNull(r("RecordCount"))))

        ' Maps a null RecordCount to -1 so that uncounted views can be compared as plain integer
        ' arrays.
        Dim counts As Func(Of Users.SummaryListViewUpdateModes, Integer()) =
            Function(mode) users.GetSummaryListViews(agent, home, True, mode).Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r("RecordCount")), -1, CInt(r("RecordCount")))).ToArray()
        ' Always counts every view now: 2 pumps, 1 valve, 1 for the centre view that reuses the
        ' valve criteria, and 20 field types.
        Assert.Equal({2, 1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Always))
        ' Each count is the number of records the view's criteria select.
        For Each lvid As Integer In {pumps, valves, centre, all}
            Dim wheres As New List(Of String) : Dim p As New Hashtable
            Dim lv As New ListView(lvid, cs, 1)
            listViews.GetCriteriaConditions(lv, wheres, p)
            ' Joins the view's where clauses with " And ". H has none, so its empty filter selects
            ' all 20 rows. The stored count must equal this row total.
            Dim selected As Integer = New Objects(cs, 1).GetObjectRecords(lv.Object__Name, "*", String.Join(" And ", wheres), p, "", 0, 0, "", "").Rows.Count
            Assert.Equal(selected, CInt(New ListViewRecordCountUsages(cs, 1).GetListViewRecordCountUsages("*", "listviewID=@l And userID=@u", New Hashtable From {{"@l", lvid}, {"@u", agent.ID}}).Rows(0)("recordCount")))
        Next
        Dim usages As New ListViewRecordCountUsages(cs, agent.ID)
        ' Returns a count row of this agent for the home component. A component with no views
        ' gives Nothing.
        Dim last As DataRow = usages.GetLastUpdatedRecord(agent, home, True)
        Assert.NotNull(last) : Assert.Equal(agent.ID, last("userID"))
        Assert.Null(usages.GetLastUpdatedRecord(agent, NewComponent("Empty home"), True))
        Dim pumpUsage As Integer = usages.GetIdByGuID(last("guID").ToString())
        Assert.Equal(last("listviewID"), usages.GetListViewRecordCountUsage(pumpUsage)("listviewID"))

        ' Hourly recounts only when the last count is from before the current hour; Always recounts now.
        NewComponent("CntPump3")
        ' CntPump3 is added, but Hourly still shows 2 because the last count is from this hour.
        ' Always then recounts to 3.
        Assert.Equal({2, 1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Hourly))
        Assert.Equal({3, 1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Always))
        ' Moving every count row of the agent back before the current hour makes Hourly recount,
        ' so adding CntPump4 shows 4.
        TestServer.Execute(cs, "Update [ListViewRecordCountUsage] Set lastModifiedDate='2000-01-01' Where userID=" & agent.ID)
        NewComponent("CntPump4")
        Assert.Equal({4, 1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Hourly))

        ' A view that is no longer visible loses its count row; the others keep theirs.
        Dim before As DataTable = usages.GetListViewRecordCountUsages("*", "userID=@u", New Hashtable From {{"@u", agent.ID}}, "listviewID")
        Dim hidden As New ListView(pumps, cs, 1) : hidden.IsPublic = False : listViews.UpdateListView(hidden)
        Assert.Equal({1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Always))
        Dim after As DataTable = usages.GetListViewRecordCountUsages("*", "userID=@u", New Hashtable From {{"@u", agent.ID}}, "listviewID")
        Assert.Equal(before.Rows.Cast(Of DataRow).Where(Function(r) CInt(r("listviewID")) <> pumps).Select(Function(r) CInt(r("ID"))).ToArray(),
                     after.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray())

        ' Without a call centre the centre's view is hidden.
        agent.CallCenterID = 0
        Assert.Equal(2, users.GetSummaryListViews(agent, home, False, Users.SummaryListViewUpdateModes.None).Rows.Count)
        agent.CallCenterID = centreID

        Assert.True(users.DeleteAllListViewRecordCountUsages(agent.ID).Value)
        ' After the delete, None finds no counts and gives -1 each. Hourly, with no earlier count,
        ' counts at once: 1, 1, 20.
        Assert.Equal({-1, -1, -1}, counts(Users.SummaryListViewUpdateModes.None))
        Assert.Equal({1, 1, 20}, counts(Users.SummaryListViewUpdateModes.Hourly))
    End Sub

    ''' <summary>
    ''' A default detail view of the Button object on its own home component, with ordered sections,
    ''' field placements and read-only list and button assignments.
    ''' </summary>
    <Fact>
    Public Sub Job25_DetailViewsAreDesignedWithSectionsAndAssignments()
        Dim detailViews As New DetailViews(cs, 1)
        Dim home As Integer = NewComponent("Detail home")
        Dim dv As New DetailView(cs, 1)
        dv.Name = "Button detail" : dv.Label = "Button" : dv.ObjectID = ObjectID("Button") : dv.ComponentID = home : dv.IsDefault = True
        Dim id As Integer = detailViews.InsertDetailView(dv).RecordID
        Dim loaded As New DetailView(id, cs, 1)
        Assert.Equal("Button", loaded.Object__Name) : Assert.Equal("Detail home", loaded.Component__Name) : Assert.True(loaded.IsDefault)
        Assert.Equal(id, detailViews.GetIdByGuID(loaded.GuID))
        ' For the Button object, GetIdByObjectRecord returns this view. Object 0 gives 0, and
        ' after the delete at the end it gives 0 as well.
        Assert.Equal(id, detailViews.GetIdByObjectRecord(ObjectID("Button"), 5))
        Assert.Equal(0, detailViews.GetIdByObjectRecord(0, 5))
        Assert.Equal(id, detailViews.GetComponentListViewByObjectName(home, "Button").ID)
        Assert.Equal(0, detailViews.GetComponentListViewByObjectName(home, "Tab").ID)
        ' Duplicate names are checked per object, so the same name under Tab finds nothing.
        Assert.Equal(1, detailViews.GetDuplicateDetailViews(0, ObjectID("Button"), "Button detail").Rows.Count)
        Assert.Equal(0, detailViews.GetDuplicateDetailViews(0, ObjectID("Tab"), "Button detail").Rows.Count)

        ' Sections come back active only, in their order.
        Dim sections As New DetailViewSections(cs, 1)
        Dim sectionIDs As New List(Of Integer)
        For Each n As String In {"Main", "Extra", "Hidden"}
            Dim s As New DetailViewSection(cs, 1)
            ' Orders run 3, 2, 1 for Main, Extra and Hidden. With Hidden made inactive, reading by
            ' order gives Extra (2) before Main (3).
            s.Name = n : s.Label = n : s.DetailViewID = id : s.Order = 3 - sectionIDs.Count : s.NumberOfColumns = 2
            sectionIDs.Add(sections.InsertDetailViewSection(s).RecordID)
        Next
        Dim hidden As New DetailViewSection(sectionIDs(2), cs, 1) : hidden.IsActive = False
        sections.UpdateDetailViewSection(hidden)
        Assert.Equal({"Extra", "Main"}, detailViews.GetDetailViewSections(id).Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString()).ToArray())

        ' Field placements are replaced as a whole.
        Dim placements As New List(Of DetailViews.FieldAssignment) From {
            New DetailViews.FieldAssignment(0, sectionIDs(0), FieldID("Button", "name"), 1, True, True),
            New DetailViews.FieldAssignment(0, sectionIDs(0), FieldID("Button", "url"), 2, False, False)}
        ' The name field is placed with order 1 and flags True, True, and reads back with
        ' IsRequired True. The url field gets order 2 and flags False, False.
        Assert.True(detailViews.InsertFieldAssignments(id, placements).Value)
        Dim dvfa As New DetailViewFieldAssignments(cs, 1)
        Dim rows As DataTable = dvfa.GetDetailViewFieldAssignments("*", "detailViewID=@d", New Hashtable From {{"@d", id}}, "[order]")
        Assert.Equal({"name", "url"}, rows.Rows.Cast(Of DataRow).Select(Function(r) r("field__Name").ToString()).ToArray())
        Dim fa As New DetailViewFieldAssignment(CInt(rows.Rows(0)("ID")), cs, 1)
        Assert.True(fa.IsRequired) : Assert.Equal(sectionIDs(0), fa.DetailViewSectionID) : Assert.Equal("name", fa.Field__Name)
        Assert.Equal(fa.ID, dvfa.GetIdByGuID(fa.GuID))
        Assert.True(detailViews.DeleteAllFieldAssignments(id).Value)
        ' After DeleteAllFieldAssignments, inserting just the first placement leaves one row.
        Assert.True(detailViews.InsertFieldAssignments(id, placements.Take(1).ToList()).Value)
        Assert.Equal(1, dvfa.GetDetailViewFieldAssignments("*", "detailViewID=@d", New Hashtable From {{"@d", id}}).Rows.Count)

        ' List, button and list-button assignments have no writer in the library: they are read only.
        Dim lvid As Integer = NewListView("Related", "Component", home)
        Dim b As New Button(cs, 1) : b.Name = "Go" : b.Label = "Go" : b.Type = Buttons.Types.DetailViewButton : b.URL = "/go"
        Dim buttonID As Integer = New Buttons(cs, 1).InsertButton(b).RecordID
        ' The list assignment's parent field is the objectID field of Button, which reads back as
        ' ParentField__Name "objectID". The list-button row needs the list assignment's ID, so it
        ' is inserted after that ID is read.
        TestServer.Execute(cs, "Insert Into [DetailViewListAssignment] (detailviewID,listviewID,parentFieldID,[order]) Values (" & id & "," & lvid & "," & FieldID("Button", "objectID") & ",1);" &
                               "Insert Into [DetailViewButtonAssignment] (detailViewID,buttonID,[order]) Values (" & id & "," & buttonID & ",1);")
        Dim dvla As New DetailViewListAssignments(cs, 1)
        Dim la As DataTable = dvla.GetDetailViewListAssignments("*", "detailviewID=@d", New Hashtable From {{"@d", id}})
        Dim laID As Integer = CInt(la.Rows(0)("ID"))
        TestServer.Execute(cs, "Insert Into [DetailViewListButtonAssignment] (detailViewListAssignmentID,buttonID,[order]) Values (" & laID & "," & buttonID & ",1);")
        Dim listAssignment As New DetailViewListAssignment(laID, cs, 1)
        Assert.Equal(lvid, listAssignment.ListViewID) : Assert.Equal("Related", listAssignment.ListView__Name) : Assert.Equal("Button detail", listAssignment.DetailView__Name)
        ' ListView__ObjectID is the Component object's ID, because "Related" is a Component view.
        Assert.Equal(ObjectID("Component"), listAssignment.ListView__ObjectID) : Assert.Equal("objectID", listAssignment.ParentField__Name)
        Assert.Equal(laID, dvla.GetIdByGuID(la.Rows(0)("guID").ToString()))
        Dim dvba As New DetailViewButtonAssignments(cs, 1)
        Dim ba As DataTable = dvba.GetDetailViewButtonAssignments("*", "detailViewID=@d", New Hashtable From {{"@d", id}})
        Assert.Equal("/go", ba.Rows(0)("button__URL")) : Assert.Equal("Button detail", ba.Rows(0)("detailView__Name"))
        Assert.Equal(CInt(ba.Rows(0)("ID")), dvba.GetIdByGuID(ba.Rows(0)("guID").ToString()))
        Dim dvlba As New DetailViewListButtonAssignments(cs, 1)
        Dim lba As DataTable = dvlba.GetDetailViewListButtonAssignments("*", "detailViewListAssignmentID=@a", New Hashtable From {{"@a", laID}})
        Assert.Equal("Go", lba.Rows(0)("button__Name"))
        Assert.Equal(CInt(lba.Rows(0)("ID")), dvlba.GetIdByGuID(lba.Rows(0)("guID").ToString()))

        ' Clearing the component and the default flag reads back as 0 and False. The view stays
        ' active, so the selector still lists it.
        loaded.Label = "Button page" : loaded.IsDefault = False : loaded.ComponentID = 0
        Assert.True(detailViews.UpdateDetailView(loaded).Value)
        loaded = New DetailView(id, cs, 1)
        Assert.Equal("Button page", loaded.Label) : Assert.False(loaded.IsDefault) : Assert.Equal(0, loaded.ComponentID)
        Assert.Equal(1, detailViews.GetSelectorDetailViews().Select("ID=" & id).Length)
        Assert.True(detailViews.DeleteDetailView(id).Value)
        Assert.Equal(0, New DetailView(id, cs, 1).ID)
        Assert.Equal(0, detailViews.GetIdByObjectRecord(ObjectID("Button"), 5))
    End Sub

    ''' <summary>
    ''' A section with no detail view: its DetailViewID reads back as 0 and its owner as the
    ''' creating user 1.
    ''' </summary>
    <Fact>
    Public Sub Job26_DetailViewSectionsAreManaged()
        Dim sections As New DetailViewSections(cs, 1)
        Dim s As New DetailViewSection(cs, 1)
        s.Name = "Address" : s.Label = "Address" : s.OrderFlow = "Vertical" : s.NumberOfColumns = 1 : s.HeaderVisible = False
        Dim id As Integer = sections.InsertDetailViewSection(s).RecordID
        Dim loaded As New DetailViewSection(id, cs, 1)
        Assert.Equal("Vertical", loaded.OrderFlow) : Assert.Equal(1, loaded.NumberOfColumns) : Assert.False(loaded.HeaderVisible)
        Assert.Equal(0, loaded.DetailViewID) : Assert.Equal(1, loaded.OwnerID)
        Assert.Equal(id, sections.GetIdByGuID(loaded.GuID))
        Assert.Equal(1, sections.GetSelectorDetailViewSections().Select("ID=" & id).Length)
        ' With 0 excluded, the section counts as its own duplicate; with its ID excluded, it does
        ' not.
        Assert.Equal(1, sections.GetDuplicateDetailViewSections(0, "Address").Rows.Count)
        Assert.Equal(0, sections.GetDuplicateDetailViewSections(id, "Address").Rows.Count)
        ' Zero columns and order are stored as NULL and read back as the defaults.
        loaded.Label = "Postal address" : loaded.NumberOfColumns = 0 : loaded.Order = 0 : loaded.HeaderVisible = True
        Assert.True(sections.UpdateDetailViewSection(loaded).Value)
        loaded = New DetailViewSection(id, cs, 1)
        ' NumberOfColumns set to 0 reads back as 2 on the loaded section, while the raw row from
        ' GetDetailViewSection holds DBNull.
        Assert.Equal("Postal address", loaded.Label) : Assert.Equal(2, loaded.NumberOfColumns) : Assert.True(loaded.HeaderVisible)
        Assert.True(IsDBNull(sections.GetDetailViewSection(id)("numberOfColumns")))
        ' Deletes by a list of IDs; loading the deleted ID gives ID 0.
        Assert.True(sections.DeleteDetailViewSections(New List(Of Integer) From {id}).Value)
        Assert.Equal(0, New DetailViewSection(id, cs, 1).ID)
    End Sub

End Class
