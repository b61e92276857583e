Imports System.Globalization
Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 9: report views, their columns and charts, the report catalogue, aggregated queries and CSV export.
Public Class ReportTests

    ''' <summary>
    ''' Every test shares this connection string to the "Reports" test database; each BAL below is
    ''' built from it together with a user ID, mostly 1.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Reports")

    ''' <summary>
    ''' Resolves a field ID in two lookups: first the object's ID from its name, then the field on
    ''' that object by name. It is used for view columns and for the order-by field.
    ''' </summary>
    Private Shared Function FieldID(ByVal objectName As String, ByVal fieldName As String) As Integer
        Return New [Object](New Objects(cs, 1).GetIdByName(objectName), cs, 1).GetField(fieldName).ID
    End Function

    ''' <summary>
    ''' Creates a Summary view on Organization in the Sales category, labelled name &amp; " label"
    ''' and built for userID, and returns its record ID. ReportViewLifecycle shows that this insert
    ''' also creates a Report of the same name pointing back to the view.
    ''' </summary>
    Private Shared Function NewView(ByVal name As String, Optional ByVal userID As Integer = 1, Optional ByVal isPublic As Boolean = False) As Integer
        Dim rv As New ReportView(cs, userID)
        rv.Name = name : rv.Label = name & " label" : rv.Category = "Sales"
        rv.ObjectID = New Objects(cs, 1).GetIdByName("Organization")
        rv.ReportTypeID = ReportTypes.Types.Summary
        rv.IsPublic = isPublic
        Return New ReportViews(cs, userID).InsertReportView(rv).RecordID
    End Function

    ' A user of a new user type without permissions, with a group of its own made a member of memberOf.
    Private Shared Function NewRestrictedUser(ByVal username As String, Optional ByVal memberOf As Integer = 0, Optional ByVal localeID As Integer = 0, Optional ByVal timeZoneID As Integer = 0) As Integer
        ' The user type is new and gets no permission grants. ReportViewAccessRules later grants
        ' ManageReport to this type alone.
        Dim ut As New UserType(cs, 1)
        ut.Name = username & "Type" : ut.Label = ut.Name
        Dim typeID As Integer = New UserTypes(cs, 1).InsertUserType(ut).RecordID
        Dim g As New Group(cs, 1)
        g.Name = username & "Group" : g.Type = "User"
        Dim groupID As Integer = New Groups(cs, 1).InsertGroup(g).RecordID
        Dim u As New User(0, cs, 1)
        u.Description = "" : u.Phone = ""
        u.Firstname = username : u.Lastname = "Test" : u.UserName = username : u.Email = username & "@example.com"
        ' A zero locale or time zone means record 1. ExportsToCSV passes its own locale and zone
        ' so that date formatting can be checked.
        u.UserTypeID = typeID : u.LanguageID = 1 : u.LocaleID = If(localeID > 0, localeID, 1) : u.TimeZoneID = If(timeZoneID > 0, timeZoneID, 1)
        Dim users As New Users(cs, 1)
        Dim ins As ReturnItem = users.InsertUser(0, u)
        ' The insert's messages become the assertion text, so a failed insert reports why it
        ' failed.
        Assert.True(ins.Value, String.Join(";", ins.GetMessages()))
        ' The group and the active flag are set through UpdateUser on the record reloaded by its
        ' new ID, after the insert.
        u = New User(ins.RecordID, cs, 1)
        u.AssociatedGroupID = groupID : u.IsActive = True
        Assert.True(users.UpdateUser(0, u).Value)
        If memberOf > 0 Then Call New Groups(cs, 1).InsertGroupMembers(memberOf, New List(Of Groups.GroupMember) From {New Groups.GroupMember(0, groupID)})
        Return u.ID
    End Function

    ''' <summary>
    ''' The steps run in a fixed order and later ones depend on earlier ones. The chart plots a
    ''' column from rvfas, and the clone is expected to copy the columns, the chart and the chart
    ''' column created before it.
    ''' </summary>
    <Fact>
    Public Sub ReportViewLifecycle()
        ' Job 27: insert (with its companion Report), read, update, columns, accesses, charts, clone, delete.
        Dim views As New ReportViews(cs, 1)
        Dim id As Integer = NewView("Revenue")
        Assert.True(id > 0)
        Dim rv As New ReportView(id, cs, 1)
        Assert.Equal("Revenue label", rv.Label)
        Assert.Equal("Organization", rv.Object__Name)
        Assert.Equal("Summary", rv.ReportType__Name)
        Dim reportID As Integer = New Reports(cs, 1).GetIdByName("Revenue")
        Assert.Equal(id, New Report(reportID, cs, 1).ReportViewID)
        Assert.Equal(id, views.GetIdByGuID(rv.GuID))
        ' GetDuplicateReportViews takes an ID to exclude, the object and the name. With 0 the view
        ' counts as its own duplicate; with its own ID it is excluded, giving 0 rows.
        Assert.Equal(1, views.GetSelectorReportViews().Select("name='Revenue'").Length)
        Assert.Equal(1, views.GetDuplicateReportViews(0, rv.ObjectID, "Revenue").Rows.Count)
        Assert.Equal(0, views.GetDuplicateReportViews(id, rv.ObjectID, "Revenue").Rows.Count)

        rv.Label = "Revenue by owner" : rv.OrderByFieldID = FieldID("Organization", "name") : rv.OrderByArrangement = "Desc"
        Assert.True(views.UpdateReportView(rv).Value)
        rv = New ReportView(id, cs, 1)
        Assert.Equal("Revenue by owner", rv.Label)
        Assert.Equal("name", rv.OrderByField__Name)

        Dim fields As New List(Of ReportViews.FieldAssignment) From {
            New ReportViews.FieldAssignment(0, FieldID("Organization", "name")) With {.Order = 1, .Alias = "Org"},
            New ReportViews.FieldAssignment(0, FieldID("Organization", "code")) With {.Order = 2, .AggregateFunctionId = 5}}
        Assert.True(views.InsertFields(id, fields).Value)
        ' The repeated call still succeeds but the count stays 2, so InsertFields skips fields
        ' already assigned to the view.
        Assert.True(views.InsertFields(id, fields).Value) ' already assigned: nothing added
        Dim rvfas As DataTable = New ReportViewFieldAssignments(cs, 1).GetReportViewFieldAssignments("*", "reportviewID=@r", New Hashtable From {{"@r", id}}, "[order]")
        Assert.Equal(2, rvfas.Rows.Count)
        Assert.Equal("Org", rvfas.Rows(0)("alias"))

        ' Group 999 is dropped without failing the call: the result is True and only group 1's row
        ' is stored.
        Assert.True(views.InsertAccesses(id, New List(Of ReportViews.AccessibleTo) From {New ReportViews.AccessibleTo(0, 1), New ReportViews.AccessibleTo(0, 999)}).Value)
        Dim accesses As DataTable = New ReportViewAccesses(cs, 1).GetReportViewAccesses("*", "reportviewID=@r", New Hashtable From {{"@r", id}})
        Assert.Equal(1, accesses.Rows.Count) ' group 999 does not exist
        Assert.Equal(1, New ReportViewAccesses(cs, 1).GetReportViewAccess(CInt(accesses.Rows(0)("ID")))("groupID"))

        Dim chart As New ReportViewChart(cs, 1)
        chart.Name = "ByOwner" : chart.Label = "By owner" : chart.ReportViewID = id : chart.ChartTypeID = ChartTypes.Types.PieChart : chart.Order = 1
        Dim chartID As Integer = New ReportViewCharts(cs, 1).InsertReportViewChart(chart).RecordID
        ' rvfas is ordered by [order], so row 1 is the code column with aggregate 5. A chart
        ' column refers to a view column's ID, not to a field ID.
        Assert.True(New ReportViewCharts(cs, 1).InsertFields(chartID, New List(Of ReportViewCharts.FieldAssignment) From {New ReportViewCharts.FieldAssignment(0, CInt(rvfas.Rows(1)("ID")))}).Value)
        ' GetCharts exposes the chart type's setting name, "pie" for PieChart.
        Assert.Equal("pie", views.GetCharts(id).Rows(0)("chartType__SettingName"))

        ' CloneReportView takes the source ID, the new name, label and description. The assertions
        ' below check that it also copies the order-by field, both columns, the chart and that
        ' chart's single column.
        Dim cloneID As Integer = views.CloneReportView(id, "Revenue copy", "Copy label", "copied").RecordID
        Dim clone As New ReportView(cloneID, cs, 1)
        Assert.Equal("Revenue copy", clone.Name)
        Assert.Equal("Copy label", clone.Label)
        Assert.Equal("copied", clone.Description)
        Assert.Equal("name", clone.OrderByField__Name)
        Assert.Equal(2, New ReportViewFieldAssignments(cs, 1).GetReportViewFieldAssignments("*", "reportviewID=@r", New Hashtable From {{"@r", cloneID}}).Rows.Count)
        Dim cloneCharts As DataTable = views.GetCharts(cloneID)
        Assert.Equal(1, cloneCharts.Rows.Count)
        Assert.Equal(1, New ReportViewChartFieldAssignments(cs, 1).GetReportViewChartFieldAssignments("*", "reportviewchartID=@c", New Hashtable From {{"@c", cloneCharts.Rows(0)("ID")}}).Rows.Count)

        ' Accesses and columns are removed explicitly first. Deleting the view then also removes
        ' its companion Report and its chart, a second delete returns False, and the clone keeps
        ' its own copies.
        Assert.True(views.DeleteAllAccesses(id).Value)
        Assert.True(views.DeleteAllFelds(id).Value)
        Assert.Equal(0, New ReportViewAccesses(cs, 1).GetReportViewAccesses("*", "reportviewID=@r", New Hashtable From {{"@r", id}}).Rows.Count)
        Assert.Equal(0, New ReportViewFieldAssignments(cs, 1).GetReportViewFieldAssignments("*", "reportviewID=@r", New Hashtable From {{"@r", id}}).Rows.Count)
        Assert.True(views.DeleteReportView(id).Value)
        Assert.Equal(0, New ReportView(id, cs, 1).ID)
        Assert.Equal(0, New Reports(cs, 1).GetIdByName("Revenue"))
        Assert.Equal(0, New ReportViewChart(chartID, cs, 1).ID)
        Assert.False(views.DeleteReportView(id).Value)
        Assert.Equal(cloneID, New ReportView(cloneID, cs, 1).ID)
    End Sub

    ''' <summary>
    ''' GetObjectReportViews is called here with the object name, select list, where clause,
    ''' parameters, order by, group by and having, then two paging numbers.
    ''' </summary>
    <Fact>
    Public Sub AggregatedQueriesAreAccessFiltered()
        ' Job 28: select, where, group by, having, order by and paging over vwOrganization.
        Dim objects As New Objects(cs, 1)
        Dim orgObjectID As Integer = objects.GetIdByName("Organization")
        Dim userID As Integer = NewRestrictedUser("agg")
        Dim oids As New List(Of Integer)
        ' Four organizations are created: owner 1 has codes A, A and B, and the restricted user
        ' has one A. Grouping by code therefore gives A=3 and B=1 for user 1, and A=1 for the
        ' restricted user.
        For Each spec As String() In {New String() {"1", "A"}, New String() {"1", "A"}, New String() {"1", "B"}, New String() {CStr(userID), "A"}}
            Dim owner As Integer = CInt(spec(0))
            Dim o As New Organization(cs, owner)
            o.Name = "Org" & spec(1) : o.Code = spec(1)
            Dim oid As Integer = New Organizations(cs, owner).InsertOrganization(0, o).RecordID
            Assert.True(oid > 0)
            oids.Add(oid)
            ' Each organization gets a record-access entry, created under its owner's ID, right
            ' after its insert.
            Call New Objects(cs, owner).InsertSystemJobRecordAccess(orgObjectID, oid, True)
        Next
        Dim admin As New ReportViews(cs, 1)
        ' @min sits in the same parameter table as @n although only the having clause uses it, so
        ' one table serves both clauses. "total Desc" puts A (3) before B (1).
        Dim dt As DataTable = admin.GetObjectReportViews("Organization", "code, Count(ID) As total", "name Like @n", New Hashtable From {{"@n", "Org%"}, {"@min", 0}}, "total Desc", "code", "Count(ID) > @min")
        Assert.Equal(2, dt.Rows.Count)
        Assert.Equal("A", dt.Rows(0)("code"))
        Assert.Equal(3, CInt(dt.Rows(0)("total")))
        ' Nothing is passed for parameters with an empty where clause. Only A's count of 3 passes
        ' Count(ID) > 1; B's count of 1 fails.
        dt = admin.GetObjectReportViews("Organization", "code, Count(ID) As total", "", Nothing, "code", "code", "Count(ID) > 1")
        Assert.Equal(1, dt.Rows.Count)
        ' With grouping and having left empty, the paging arguments 2 and 3 are expected to return
        ' exactly the second and third organizations inserted above, in ID order.
        dt = admin.GetObjectReportViews("Organization", "ID, name", "", Nothing, "ID", "", "", 2, 3)
        Assert.Equal({oids(1), oids(2)}, (From r As DataRow In dt.Rows Select CInt(r("ID"))).ToArray())
        ' The restricted user sees only the organization it owns.
        dt = New ReportViews(cs, userID).GetObjectReportViews("Organization", "code, Count(ID) As total", "", Nothing, "code", "code")
        ' Built for userID, the same grouped query counts only the user's own A organization: one
        ' row, total 1.
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal(1, CInt(dt.Rows(0)("total")))
    End Sub

    <Fact>
    Public Sub ReportColumnsAreKept()
        ' Job 29: insert, update, bulk update, delete and the ReportViewFieldAssignment entity.
        Dim id As Integer = NewView("Columns")
        Dim bal As New ReportViewFieldAssignments(cs, 1)
        Dim a As ReturnItem = bal.InsertReportViewFieldAssignment(id, FieldID("Organization", "name"), 1, "Count", "Names", True)
        ' An empty aggregate name is accepted for a plain column.
        Dim b As ReturnItem = bal.InsertReportViewFieldAssignment(id, FieldID("Organization", "code"), 2, "", "Codes", False)
        Assert.True(a.Value And b.Value)
        Dim fa As New ReportViewFieldAssignment(a.RecordID, cs, 1)
        Assert.Equal(a.RecordID, fa.ID)
        Assert.Equal("Names", fa.Alias)
        Assert.Equal(id, fa.ReportViewID)
        Assert.True(fa.ShowInnerChart)
        ' The stored aggregate ID resolves back to the name "Count" given at insert.
        Assert.Equal("Count", New AggregateFunction(fa.AggregateFunctionID, cs, 1).Name)
        Assert.Equal(b.RecordID, bal.GetIdByGuID(New ReportViewFieldAssignment(b.RecordID, cs, 1).GuID))

        ' The arguments are the record ID, view, field, order 3, aggregate ID 5, alias and
        ' ShowInnerChart False.
        Assert.True(bal.UpdateReportViewFieldAssignment(a.RecordID, id, fa.FieldID, 3, 5, "Org names", False).Value)
        fa = New ReportViewFieldAssignment(a.RecordID, cs, 1)
        Assert.Equal(5, fa.AggregateFunctionID)
        Assert.Equal(3, fa.Order)
        Assert.False(fa.ShowInnerChart)

        Dim fb As New ReportViewFieldAssignment(b.RecordID, cs, 1)
        fa.Alias = "First" : fa.Order = 1 : fb.Alias = "Second" : fb.Order = 2 : fb.AggregateFunctionID = 1
        ' Both entities are saved in one call. Reading back by [order] gives First then Second,
        ' because orders 1 and 2 were set just above.
        Assert.True(bal.UpdateReportViewFieldAssignments(New List(Of ReportViewFieldAssignment) From {fa, fb}).Value)
        Dim rows As DataTable = bal.GetReportViewFieldAssignments("*", "reportviewID=@r", New Hashtable From {{"@r", id}}, "[order]")
        Assert.Equal("First", rows.Rows(0)("alias"))
        Assert.Equal("Second", rows.Rows(1)("alias"))
        ' field__Name is filled from the assigned field, here the Organization name field.
        Assert.Equal("name", rows.Rows(0)("field__Name"))
        Assert.Equal(1, CInt(rows.Rows(1)("aggregateFunctionID")))

        Assert.True(bal.DeleteReportViewFieldAssignment(a.RecordID).Value)
        Assert.Equal(0, New ReportViewFieldAssignment(a.RecordID, cs, 1).ID)
        Assert.True(bal.DeleteReportViewFieldAssignments(New List(Of Integer) From {b.RecordID}).Value)
        ' After the list delete, the single read returns Nothing rather than an empty row.
        Assert.Null(bal.GetReportViewFieldAssignment(b.RecordID))
    End Sub

    <Fact>
    Public Sub ReportChartsAreKept()
        ' Job 30: charts and the columns they plot.
        Dim id As Integer = NewView("Charts")
        ' The view has two columns: the chart first plots rvfa through InsertFields, and rvfa2 is
        ' later added through the assignment BAL directly.
        Dim rvfa As Integer = New ReportViewFieldAssignments(cs, 1).InsertReportViewFieldAssignment(id, FieldID("Organization", "code"), 1, "", "Code", False).RecordID
        Dim rvfa2 As Integer = New ReportViewFieldAssignments(cs, 1).InsertReportViewFieldAssignment(id, FieldID("Organization", "name"), 2, "", "Name", False).RecordID
        Dim charts As New ReportViewCharts(cs, 1)
        Dim c As New ReportViewChart(cs, 1)
        c.Name = "Bars" : c.Label = "Bars" : c.ReportViewID = id : c.ChartTypeID = ChartTypes.Types.BarChart : c.Order = 1
        Dim chartID As Integer = charts.InsertReportViewChart(c).RecordID
        c = New ReportViewChart(chartID, cs, 1)
        Assert.Equal("BarChart", c.ChartType__Name)
        Assert.Equal("Charts", c.ReportView__Name)
        Assert.Equal(chartID, charts.GetIdByGuID(c.GuID))
        ' With the chart's own ID excluded, no other chart on the view is named Bars.
        Assert.Equal(0, charts.GetDuplicateReportViewCharts(chartID, id, "Bars").Rows.Count)
        c.ChartTypeID = ChartTypes.Types.LineChart : c.Label = "Lines" : c.IsActive = False
        Assert.True(charts.UpdateReportViewChart(c).Value)
        c = New ReportViewChart(chartID, cs, 1)
        Assert.Equal("Lines", c.Label)
        Assert.Equal("line", c.ChartType__SettingName)
        ' After deactivation GetCharts omits the chart, while GetReportViewCharts on the next line
        ' still returns it.
        Assert.Equal(0, New ReportViews(cs, 1).GetCharts(id).Rows.Count) ' inactive charts are not listed
        Assert.Equal(1, charts.GetReportViewCharts("*", "reportviewID=@r", New Hashtable From {{"@r", id}}).Rows.Count)

        ' Each ReportViewCharts.FieldAssignment names a view column ID, here rvfa with order 1.
        Assert.True(charts.InsertFields(chartID, New List(Of ReportViewCharts.FieldAssignment) From {New ReportViewCharts.FieldAssignment(0, rvfa) With {.Order = 1}}).Value)
        Dim cfas As New ReportViewChartFieldAssignments(cs, 1)
        Dim where As New Hashtable From {{"@c", chartID}}
        Assert.Equal(rvfa, CInt(cfas.GetReportViewChartFieldAssignments("*", "reportviewchartID=@c", where).Rows(0)("reportviewfieldassignmentID")))
        Dim cfa As ReturnItem = cfas.InsertReportViewChartFieldAssignment(chartID, rvfa2, 2)
        Assert.True(cfa.Value)
        ' The order changes from 2 to 5, as the following read confirms.
        Assert.True(cfas.UpdateReportViewChartFieldAssignment(cfa.RecordID, chartID, rvfa2, 5).Value)
        Assert.Equal(5, CInt(cfas.GetReportViewChartFieldAssignment(cfa.RecordID)("order")))
        Assert.Equal(cfa.RecordID, cfas.GetIdByGuID(cfas.GetReportViewChartFieldAssignment(cfa.RecordID)("guID").ToString))
        ' Deleting the single assignment leaves the rvfa row, a count of 1. DeleteAllFelds then
        ' clears the chart's columns to 0.
        Assert.True(cfas.DeleteReportViewChartFieldAssignment(cfa.RecordID).Value)
        Assert.Equal(1, cfas.GetReportViewChartFieldAssignments("*", "reportviewchartID=@c", where).Rows.Count)
        Assert.True(charts.DeleteAllFelds(chartID).Value)
        Assert.Equal(0, cfas.GetReportViewChartFieldAssignments("*", "reportviewchartID=@c", where).Rows.Count)

        charts.InsertFields(chartID, New List(Of ReportViewCharts.FieldAssignment) From {New ReportViewCharts.FieldAssignment(0, rvfa)})
        Assert.True(charts.DeleteReportViewChart(chartID).Value)
        Assert.Equal(0, New ReportViewChart(chartID, cs, 1).ID)
        Assert.Equal(0, cfas.GetReportViewChartFieldAssignments("*", "reportviewchartID=@c", where).Rows.Count)
        Assert.False(charts.DeleteReportViewChart(chartID).Value)
    End Sub

    <Fact>
    Public Sub ReportCatalogue()
        ' Job 31: Reports CRUD and GetIdByName.
        Dim reports As New Reports(cs, 1)
        ' The report is created on its own, without a view; ReportViewID is only set in the update
        ' further down.
        Dim r As New Report(cs, 1)
        r.Name = "Quarterly" : r.Label = "Quarterly" : r.PluralLabel = "Quarterlies" : r.URL = "/reports/q" : r.Category = "Finance" : r.Order = 2
        Dim id As Integer = reports.InsertReport(r).RecordID
        Assert.Equal(id, reports.GetIdByName("Quarterly"))
        ' An unknown name yields 0 rather than an error.
        Assert.Equal(0, reports.GetIdByName("Nothing such"))
        r = New Report(id, cs, 1)
        Assert.Equal("/reports/q", r.URL)
        Assert.Equal(id, reports.GetIdByGuID(r.GuID))
        Assert.Equal(1, reports.GetDuplicateReports(0, "Quarterly").Rows.Count)
        Dim viewID As Integer = NewView("Quarter view")
        ' The update links the view, changes the category and deactivates the report.
        ' ReportView__Name then reflects the linked view's name.
        r.ReportViewID = viewID : r.Category = "Board" : r.IsActive = False
        Assert.True(reports.UpdateReport(r).Value)
        r = New Report(id, cs, 1)
        Assert.Equal("Board", r.Category)
        Assert.Equal(viewID, r.ReportViewID)
        Assert.Equal("Quarter view", r.ReportView__Name)
        ' The inactive report is left out of GetSelectorReports.
        Assert.Equal(0, reports.GetSelectorReports().Select("name='Quarterly'").Length)
        Assert.True(reports.DeleteReport(id).Value)
        Assert.Equal(0, New Report(id, cs, 1).ID)
    End Sub

    <Fact>
    Public Sub ReportViewAccessRules()
        ' Job 40: ManageReport, owner, public, shared to one of the user's groups, refused otherwise.
        Dim g As New Group(cs, 1)
        g.Name = "Analysts" : g.Type = "Public"
        Dim analysts As Integer = New Groups(cs, 1).InsertGroup(g).RecordID
        ' The viewer's own group is a member of Analysts, so the shared view is reached through
        ' that membership.
        Dim userID As Integer = NewRestrictedUser("viewer", analysts)
        Dim privateView As Integer = NewView("Private")
        ' The view is owned by user 1 and marked public, so it is visible to users other than its
        ' owner.
        Dim publicView As Integer = NewView("Public", 1, True)
        Dim sharedView As Integer = NewView("Shared")
        ' The view is shared only with Analysts, not with the viewer's own group.
        Call New ReportViews(cs, 1).InsertAccesses(sharedView, New List(Of ReportViews.AccessibleTo) From {New ReportViews.AccessibleTo(0, analysts)})
        Dim ownView As Integer = NewView("Own", userID)
        Dim viewer As New ReportViews(cs, userID)
        Assert.False(viewer.HasReportViewAccess(privateView))
        Assert.True(viewer.HasReportViewAccess(publicView))
        Assert.True(viewer.HasReportViewAccess(sharedView))
        Assert.True(viewer.HasReportViewAccess(ownView))
        ' User ID 0 is refused even the public view.
        Assert.False(New ReportViews(cs, 0).HasReportViewAccess(publicView))
        ' ManageReport opens every view.
        Dim u As New User(userID, cs, 1)
        ' The permission is granted to the user type, not the user. A new ReportViews is built
        ' afterwards to check the grant.
        Call New UserTypes(cs, 1).InsertPermissionGrants(u.UserTypeID, New List(Of UserTypes.PermissionGrant) From {New UserTypes.PermissionGrant With {.PermissionID = Core.Enums.Permissions.ManageReport}})
        Assert.True(New ReportViews(cs, userID).HasReportViewAccess(privateView))
    End Sub

    <Fact>
    Public Sub ExportsToCSV()
        ' Job 73: every FormatTypes branch, dates in the user's locale and time zone.
        TestServer.Execute(cs, "Insert Into [Locale] (name,label,dateFormat,timeFormat,cultureName) Values ('en-GB','English (UK)','dd/MM/yyyy','HH:mm','en-GB');" &
                               "Insert Into [TimeZone] (name,label,offset,serverTimezoneID) Values ('UTC+2','UTC+2',2,'Etc/GMT-2');")
        Dim localeID As Integer = CInt(TestServer.Execute(cs, "Select ID From [Locale] Where name='en-GB';"))
        Dim tzID As Integer = CInt(TestServer.Execute(cs, "Select ID From [TimeZone] Where name='UTC+2';"))
        Dim userID As Integer = NewRestrictedUser("exporter", 0, localeID, tzID)
        ' The thread culture is saved, set to en-US for this test, and restored in Finally. The
        ' expected output shows Currency, Percent, Number, ShortDate and Time following the thread
        ' culture, while DateTime and Fulldate use the user's locale formats.
        Dim saved As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            Dim t As New DataTable
            For Each c As String In {"s", "cur", "pct", "sd", "dt", "num", "tm", "full"}
                ' s is a String column; sd, dt and full are Date columns; all others are Double.
                t.Columns.Add(c, If(c = "s", GetType(String), If(c = "sd" Or c = "dt" Or c = "full", GetType(Date), GetType(Double))))
            Next
            Dim d As New Date(2020, 6, 5, 14, 30, 0)
            ' In the tm column, 810 is expected as "1:30 PM" and 0 as "12:00 AM", that is, minutes
            ' past midnight (810 = 13 h 30 min).
            t.Rows.Add("say ""hi""", 1234.5, 12.5, d, d, -3.14159, 810, d)
            t.Rows.Add("-5", DBNull.Value, 0, d, d, 2, 0, d)
            Dim fields As New FieldHelperCollection
            ' The last helper reads the num column again under the header Sign, using
            ' FormatTypes.None and a converter. It yields "neg" for -3.14159, and DBNull for 2,
            ' which gives an empty cell.
            fields.Add(New FieldHelper() {
                New FieldHelper("s", "Text", FieldHelper.FormatTypes.String), New FieldHelper("cur", "Amount", FieldHelper.FormatTypes.Currency),
                New FieldHelper("pct", "Rate", FieldHelper.FormatTypes.Percent), New FieldHelper("sd", "Day", FieldHelper.FormatTypes.ShortDate),
                New FieldHelper("dt", "When", FieldHelper.FormatTypes.DateTime), New FieldHelper("num", "Value", FieldHelper.FormatTypes.Number),
                New FieldHelper("tm", "At", FieldHelper.FormatTypes.Time), New FieldHelper("full", "Stamp", FieldHelper.FormatTypes.Fulldate),
                New FieldHelper("num", "Sign", FieldHelper.FormatTypes.None, New Func(Of Object, Object)(Function(v) If(CDbl(v) < 0, "neg", DBNull.Value)))})
            Dim lines As String() = Tools.GetExportToCSVContent(cs, userID, t.DefaultView, "x.csv", fields).Split({Environment.NewLine}, StringSplitOptions.None)
            Assert.Equal("""Text"",""Amount"",""Rate"",""Day"",""When"",""Value"",""At"",""Stamp"",""Sign""", lines(0))
            ' The embedded quotes are doubled, 12.5 becomes "12.50%" (taken as already a
            ' percentage), and -3.14159 becomes "-3.14". Fulldate shifts 14:30 by the +2 zone to
            ' 16:30, while DateTime keeps 14:30.
            Assert.Equal("""say """"hi"""""",""$1,234.50"",""12.50%"",""6/5/2020"",""05/06/2020 14:30"",""-3.14"",""1:30 PM"",""05/06/2020 16:30"",""neg""", lines(1))
            ' The text "-5" is written with a leading space as " -5". A DBNull currency gives an
            ' empty cell, and a percent of 0 gives "0.00%".
            Assert.Equal(""" -5"","""",""0.00%"",""6/5/2020"",""05/06/2020 14:30"",""2.00"",""12:00 AM"",""05/06/2020 16:30"",""""", lines(2))
            ' With True, decimals are dropped: 1234.5 becomes $1,235, 12.5 becomes 13%, and
            ' -3.14159 becomes -3. The header text comes first, so the first data row moves to
            ' lines(2).
            lines = Tools.GetExportToCSVContent(cs, userID, t.DefaultView, "x.csv", fields, True, "Report" & Environment.NewLine).Split({Environment.NewLine}, StringSplitOptions.None)
            Assert.Equal("Report", lines(0))
            Assert.Equal("""say """"hi"""""",""$1,235"",""13%"",""6/5/2020"",""05/06/2020 14:30"",""-3"",""1:30 PM"",""05/06/2020 16:30"",""neg""", lines(2))

            Dim sp As New DataTable
            sp.Columns.Add("First_Name", GetType(String)) : sp.Columns.Add("Total", GetType(Double))
            sp.Rows.Add(" Ann ""A"" ", 1234.5)
            ' The Hashtable maps "_" to " " in column names, so the header is "First Name". The
            ' value is trimmed and its quotes doubled, and Total is written unformatted as 1234.5.
            Dim csv As String = Tools.GetExportSPToCSVContentString(cs, userID, sp.DefaultView, "x.csv", New Hashtable From {{"_", " "}})
            Assert.Equal("""First Name"",""Total""" & Environment.NewLine & """Ann """"A"""""",""1234.5""" & Environment.NewLine, csv)
            Assert.Equal("Ann """"A""""", sp.Rows(0)(0)) ' the source table was changed
            ' With the extra True argument the same total is formatted as "1,235".
            Assert.Contains("""1,235""", Tools.GetExportSPToCSVContentString(cs, userID, sp.DefaultView, "x.csv", Nothing, True))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub

End Class
