Imports Core.Bals
Imports Core.Libraries
Imports Xunit

' Issue 7: configuration and localisation (jobs 1-5 and 41). Each test makes a language of its own,
' so the tests of this class share one database without meeting.
Public Class ConfigurationTests

    ''' <summary>
    ''' Connection string for the Configuration database that every test in this class shares.
    ''' </summary>
    Private Shared ReadOnly cs As String = TestServer.ConnectionString("Configuration")
    ''' <summary>
    ''' Replacement map for label templates, e.g. "{#PARAM01#} is required." becomes "Name is
    ''' required.".
    ''' </summary>
    Private Shared ReadOnly isRequired As New Dictionary(Of String, String) From {{"{#PARAM01#}", "Name"}}

    ''' <summary>
    ''' Inserts a language as user 1, using the given text as both Name and Label, and returns its
    ''' new ID; each test passes a distinct name.
    ''' </summary>
    Private Shared Function NewLanguage(name As String) As Integer
        Dim lang As New Language(cs, 1)
        lang.Name = name
        lang.Label = name
        Return New Languages(cs, 1).InsertLanguage(lang).RecordID
    End Function

    ''' <summary>
    ''' Finds a label's ID by Name through a parameterised filter; it throws when no label has that
    ''' name, because Rows(0) does not exist.
    ''' </summary>
    Private Shared Function LabelID(name As String) As Integer
        Return CInt(New Labels(cs, 1).GetLabels("ID", "Name=@Name", New Hashtable From {{"@Name", name}}).Rows(0)("ID"))
    End Function

    ' The library has no writer for Translation rows.
    Private Shared Sub Translate(objectName As String, recordID As Integer, languageID As Integer, label As String, Optional plural As String = "")
        ' The object is resolved by name to its ID, and together with recordID and languageID that
        ' says which record the text translates; single quotes in label are doubled so the N''
        ' literal stays intact.
        TestServer.Execute(cs, String.Format("Insert Into [Translation] (objectID,recordID,languageID,label,pluralLabel) Values ({0},{1},{2},N'{3}',N'{4}');",
            New Objects(cs, 1).GetIdByName(objectName), recordID, languageID, label.Replace("'", "''"), plural))
    End Sub

    ''' <summary>
    ''' Sets Name and Label on any entity type through late binding, with Name being the label
    ''' without spaces, so "Task Tab" gives Name "TaskTab" and Label "Task Tab".
    ''' </summary>
    Private Shared Function Named(Of T)(item As T, label As String) As T
        CallByName(item, "Name", CallType.Let, label.Replace(" ", ""))
        CallByName(item, "Label", CallType.Let, label)
        Return item
    End Function

    ''' <summary>
    ''' Loads the seeded Core configuration as user 1 and checks its settings, its language list,
    ''' label lookup and translation.
    ''' </summary>
    <Fact>
    Public Sub CoreLoadsTheConfigurationWithItsLanguagesAndTranslatedLabels()
        Dim lang As Integer = NewLanguage("Core Deutsch")
        ' Adds German text for the is-required label in the new language, keeping the same
        ' placeholder token.
        Translate("Label", LabelID("Core__Message__IsRequired"), lang, "{#PARAM01#} ist erforderlich.")
        Translate("Core", 1, lang, "Kern")

        ' Core record 1 is the seeded configuration; related names come through relation columns
        ' such as Timezone__Name.
        Dim config As New Core.Bals.Core(1, cs, 1)
        Assert.Equal("localhost", config.SMTPServer)
        Assert.Equal(3, config.LoginMaximumRetry)
        Assert.Equal("UTC", config.Timezone__Name)
        Assert.Equal("English", config.Language__Name)
        Assert.Equal("admin@localhost", config.Administrator__Email)
        Assert.Equal("dLci13DQXFUmw+RWDlwJTYPumJzF5krk+WdCwoYYRuk=", config.GetItem("secureKey"))
        ' An unknown column makes GetItem return Nothing instead of throwing.
        Assert.Null(config.GetItem("noSuchColumn"))
        ' Languages is indexed by language ID and yields the language's name.
        Assert.Equal("Core Deutsch", config.Languages(lang))
        ' Language 1 has no translation for this label, so the default text is used with the
        ' placeholder filled in, and the lowercase name still finds the label.
        Assert.Equal("Name is required.", config.GetLabel(1, "core__message__isrequired", isRequired))
        Assert.Equal("Name ist erforderlich.", config.GetLabel(lang, "Core__Message__IsRequired", isRequired))
        ' This label has no translation in the new language, so its default text is returned.
        Assert.Equal("The value is not a valid number.", config.GetLabel(lang, "Core__Message__InvalidNumericInput"))
        ' An unknown label name is returned unchanged.
        Assert.Equal("No_Such_Label", config.GetLabel(lang, "No_Such_Label"))
        ' The new language has a translation for Core record 1, so that text is returned, while
        ' language 1 gets the plain label.
        Assert.Equal("Kern", config.GetTranslatedLabel(lang))
        Assert.Equal("Core", config.GetTranslatedLabel(1))
        ' No Core record 99 exists, so the entity's ID is 0.
        Assert.Equal(0, New Core.Bals.Core(99, cs, 1).ID)

        Dim cores As New Cores(cs, 1)
        Assert.Equal("Core", cores.GetSelectorCores().Rows(0)("Name"))
        Assert.Equal(1, cores.GetIdByGuID(config.GuID))
        ' Excluding ID 1 leaves no other Core named Core, while the lowercase probe without
        ' exclusion finds one, so name matching ignores case.
        Assert.Equal(0, cores.GetDuplicateCores(1, "Core").Rows.Count)
        Assert.Equal(1, cores.GetDuplicateCores(0, "core").Rows.Count)
    End Sub

    ''' <summary>
    ''' Covers a language's lifecycle and the clean-up of its translations.
    ''' </summary>
    <Fact>
    Public Sub LanguagesAreKeptAndTheirEmptyTranslationsCleanedUp()
        Dim languages As New Languages(cs, 1)
        Dim id As Integer = NewLanguage("Français")
        Dim lang As New Language(id, cs, 1)
        ' NewLanguage never sets IsActive, yet the language reads back as active.
        Assert.True(lang.IsActive)
        Assert.Equal(id, languages.GetIdByGuID(lang.GuID))
        Assert.Equal(1, languages.GetDuplicateLanguages(0, "Français").Rows.Count)
        Assert.Equal(0, languages.GetDuplicateLanguages(id, "Français").Rows.Count)
        lang.Label = "French"
        lang.IsActive = False
        ' The label change and the deactivation are written together, and the selector then leaves
        ' the language out.
        Assert.True(languages.UpdateLanguage(lang).Value)
        Assert.Equal("French", New Language(id, cs, 1).Label)
        Assert.DoesNotContain(languages.GetSelectorLanguages().Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = id)

        Translate("Label", LabelID("Core__Message__IsRequired"), id, "Le nom est obligatoire.")
        Translate("Label", LabelID("Core__Message__MustBeUnique"), id, "")
        ' The language now has three translations: one with text, one empty, and one for object ID
        ' 9999.
        TestServer.Execute(cs, "Insert Into [Translation] (objectID,recordID,languageID,label) Values (9999,1," & id & ",N'orphan');")
        Assert.True(languages.CleanUpTranslation(id).Value)
        ' Only one of the three rows remains after clean-up, so both the empty translation and the
        ' object 9999 row were removed.
        Assert.Equal(1, CInt(TestServer.Execute(cs, "Select Count(*) From [Translation] Where languageID=" & id)))
        ' Clean-up for a language ID that does not exist returns False.
        Assert.False(languages.CleanUpTranslation(99999).Value)

        Assert.True(languages.DeleteLanguage(id).Value)
        Assert.Null(languages.GetLanguage(id))
        Assert.Equal(0, New Language(id, cs, 1).ID)

        ' The seeded language is owned by the administrator like the rows the library writes.
        Dim english As New Language(1, cs, 1)
        ' The seeded language 1 can be updated as user 1, and the change reads back.
        english.Description = "Seeded"
        Assert.True(languages.UpdateLanguage(english).Value)
        Assert.Equal("Seeded", New Language(1, cs, 1).Description)
    End Sub

    ''' <summary>
    ''' Reads one language's translations through Translations and Labels, including an empty
    ''' translation and a label translated twice.
    ''' </summary>
    <Fact>
    Public Sub TranslationsAndLabelsAreReadByObjectAndLanguage()
        Dim lang As Integer = NewLanguage("Nederlands")
        Dim required As Integer = LabelID("Core__Message__IsRequired")
        Dim unique As Integer = LabelID("Core__Message__MustBeUnique")
        Dim email As Integer = LabelID("Core__Message__IsNotAValidEmail")
        ' The text contains a line break and bold tags; the reads below return the break as <br/>
        ' and drop the tags.
        Translate("Label", required, lang, "{#PARAM01#} is" & Environment.NewLine & "<b>verplicht</b>.")
        Translate("Label", unique, lang, "")
        Translate("Label", email, lang, "Eerste")
        ' This is a second translation for the same label, and the dictionary below keeps the
        ' first one, Eerste.
        Translate("Label", email, lang, "Tweede")
        Translate("Error", 1, lang, "Fout")

        Dim t As New Translations(cs, 1)
        ' Three label IDs are requested but only two entries come back, because the unique label's
        ' empty translation is left out.
        Dim dict As Dictionary(Of Integer, Translations.TranslationLabel) = t.GetTranslationDictionaryByObjectName(lang, "Label", New List(Of Integer) From {required, unique, email})
        Assert.Equal(2, dict.Count)
        Assert.Equal("{#PARAM01#} is<br/>verplicht.", dict(required).Label)
        Assert.Equal("Eerste", dict(email).Label)
        ' An empty ID list gives an empty dictionary, not every label.
        Assert.Empty(t.GetTranslationDictionaryByObjectName(lang, "Label", New List(Of Integer)))
        ' Called without an ID list, the Error dictionary is empty even though an Error
        ' translation was inserted.
        Assert.Empty(t.GetTranslationDictionaryByObjectName(lang, "Error"))
        ' Ordered by ID, so the row positions follow the order of insertion for this language.
        Dim rows As DataTable = t.GetTranslations("*", "LanguageID=@LanguageID", New Hashtable From {{"@LanguageID", lang}}, "ID")
        Assert.Equal(4, rows.Rows.Count)
        ' The test expects the fourth row to be the second email translation, and reads it back by
        ' ID through GetTranslation.
        Assert.Equal("Tweede", t.GetTranslation(CInt(rows.Rows(3)("ID")))("Label"))

        ' The Label object's ID is passed as a string.
        Dim labelObject As String = New Objects(cs, 1).GetIdByName("Label").ToString
        ' With the third argument raised from 2 to 100, the row count rises from 2 to 8.
        Assert.Equal(8, t.GetObjectTranslatableLabels(lang, labelObject, 100, "", "").Rows.Count)
        Assert.Equal(2, t.GetObjectTranslatableLabels(lang, labelObject, 2, "", "").Rows.Count)
        Assert.Equal(4, t.GetObjectTranslatableLabels(lang, labelObject, 100, "Translated", "").Rows.Count)
        ' The Untranslated filter combined with the search text leaves exactly one label, the
        ' invalid-numeric-input message.
        Dim untranslated As DataTable = t.GetObjectTranslatableLabels(lang, labelObject, 100, "Untranslated", "valid number")
        Assert.Equal(LabelID("Core__Message__InvalidNumericInput"), CInt(untranslated.Rows.Cast(Of DataRow).Single()("RecordID")))
        Dim all As DataTable = t.GetTranslatableLabels(lang)
        ' GetTranslatableLabels covers every object, and for the required label its
        ' TranslatedLabel column holds the Dutch text.
        Assert.Contains("verplicht", all.Rows.Cast(Of DataRow).Single(Function(r) r("Object__Name").ToString = "Label" AndAlso CInt(r("RecordID")) = required)("TranslatedLabel").ToString)
        Assert.DoesNotContain(all.Rows.Cast(Of DataRow), Function(r) r("Object__Name").ToString = "Error")

        Dim labels As New Labels(cs, 1)
        ' Maps each label name to its text: the translation where one has text, otherwise the
        ' default, as the unique label with its empty translation shows.
        Dim translated As Dictionary(Of String, String) = labels.GetTranslatedLabels(lang)
        Assert.Equal("{#PARAM01#} is<br/>verplicht.", translated("Core__Message__IsRequired"))
        Assert.Equal("{#PARAM01#} must be unique.", translated("Core__Message__MustBeUnique"))
        Assert.Equal("Core__Message__IsRequired", labels.GetLabel(required)("Name"))
        Assert.Equal(7, labels.GetLabels().Rows.Count)
    End Sub

    ''' <summary>
    ''' Writes one record of each metadata type, adds a Spanish translation for each, and checks
    ''' that GetTranslatedLabel uses it only for that language.
    ''' </summary>
    <Fact>
    Public Sub MetadataLabelsAreTranslatedWhereATranslationIsPresent()
        Dim lang As Integer = NewLanguage("Español")
        Dim taskObject As Integer = New Objects(cs, 1).GetIdByName("Task")
        ' The app is inserted with raw SQL, and its ID is read from SCOPE_IDENTITY.
        Dim appID As Integer = CInt(TestServer.Execute(cs, "Insert Into [App] (name,label) Values ('Sales','Sales App'); Select SCOPE_IDENTITY();"))
        Dim tab As Tab = Named(New Tab(cs, 1), "Task Tab")
        tab.ObjectID = taskObject
        Dim button As Button = Named(New Button(cs, 1), "Save Button")
        button.ObjectID = taskObject
        Dim callcenter As CallCenter = Named(New CallCenter(cs, 1), "Help Desk")
        callcenter.Code = "HD"
        Dim listview As ListView = Named(New ListView(cs, 1), "All Tasks")
        listview.ObjectID = taskObject
        Dim detailview As DetailView = Named(New DetailView(cs, 1), "Task Detail")
        detailview.ObjectID = taskObject
        Dim reportview As ReportView = Named(New ReportView(cs, 1), "Task Report")
        reportview.ObjectID = taskObject
        reportview.ReportTypeID = 1
        ' The report view is inserted ahead of the case list because the chart below needs its ID.
        Dim reportID As Integer = New ReportViews(cs, 1).InsertReportView(reportview).RecordID
        Dim chart As ReportViewChart = Named(New ReportViewChart(cs, 1), "Task Chart")
        chart.ReportViewID = reportID
        chart.ChartTypeID = 1
        Dim process As Process = Named(New Process(cs, 1), "Task Process")
        process.ObjectID = taskObject
        Dim validation As Validation = Named(New Validation(cs, 1), "Task Validation")
        validation.ObjectID = taskObject
        ' Components' insert and update write no label.
        Dim componentID As Integer = New Components(cs, 1).InsertComponent(Named(New Component(cs, 1), "Side Panel")).RecordID
        ' The label is set with SQL so the component carries the Side Panel label that the case
        ' list expects.
        TestServer.Execute(cs, "Update [Component] Set label='Side Panel' Where ID=" & componentID)
        ' The subject field of the Task object is found by name, and its default label is expected
        ' to be subject.
        Dim fieldID As Integer = CInt(New Fields(cs, 1).GetFields("ID", "ObjectID=@ObjectID And Name='subject'", New Hashtable From {{"@ObjectID", taskObject}}).Rows(0)("ID"))

        ' Each case holds the object name used for Translation rows, the record ID, the expected
        ' default label, and a function that loads the record as user 1 and returns its label for
        ' a given language; the inserts run while the list is built.
        Dim cases As New List(Of Tuple(Of String, Integer, String, Func(Of Integer, Integer, String))) From {
            Tuple.Create("App", appID, "Sales App", CType(Function(id, l) New App(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Tab", New Tabs(cs, 1).InsertTab(tab).RecordID, "Task Tab", CType(Function(id, l) New Tab(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Component", componentID, "Side Panel", CType(Function(id, l) New Component(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Button", New Buttons(cs, 1).InsertButton(button).RecordID, "Save Button", CType(Function(id, l) New Button(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("CallCenter", New CallCenters(cs, 1).InsertCallCenter(0, callcenter).RecordID, "Help Desk", CType(Function(id, l) New CallCenter(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("AgentType", New AgentTypes(cs, 1).InsertAgentType(0, Named(New AgentType(cs, 1), "First Line")).RecordID, "First Line", CType(Function(id, l) New AgentType(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("ListView", New ListViews(cs, 1).InsertListView(listview).RecordID, "All Tasks", CType(Function(id, l) New ListView(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("DetailView", New DetailViews(cs, 1).InsertDetailView(detailview).RecordID, "Task Detail", CType(Function(id, l) New DetailView(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("ReportView", reportID, "Task Report", CType(Function(id, l) New ReportView(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("ReportViewChart", New ReportViewCharts(cs, 1).InsertReportViewChart(chart).RecordID, "Task Chart", CType(Function(id, l) New ReportViewChart(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Process", New Processes(cs, 1).InsertProcess(process).RecordID, "Task Process", CType(Function(id, l) New Process(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Validation", New Validations(cs, 1).InsertValidation(validation).RecordID, "Task Validation", CType(Function(id, l) New Validation(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("UserRole", New UserRoles(cs, 1).InsertUserRole(Named(New UserRole(cs, 1), "Team Lead")).RecordID, "Team Lead", CType(Function(id, l) New UserRole(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("UserType", New UserTypes(cs, 1).InsertUserType(Named(New UserType(cs, 1), "Agent")).RecordID, "Agent", CType(Function(id, l) New UserType(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Object", taskObject, "Task", CType(Function(id, l) New [Object](id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String))),
            Tuple.Create("Field", fieldID, "subject", CType(Function(id, l) New Field(id, cs, 1).GetTranslatedLabel(l), Func(Of Integer, Integer, String)))}

        For Each c As Tuple(Of String, Integer, String, Func(Of Integer, Integer, String)) In cases
            ' A record ID of 0 means the insert failed, and the message names the type.
            Assert.True(c.Item2 > 0, c.Item1 & " was not written")
            ' Every record gets its label with " (es)" appended, and a plural text that is checked
            ' only for the Task object below.
            Translate(c.Item1, c.Item2, lang, c.Item3 & " (es)", "Tareas (es)")
            ' The type name is prefixed on both sides so a failure shows which case it came from;
            ' language 1 has no translation and gets the default.
            Assert.Equal(c.Item1 & ": " & c.Item3, c.Item1 & ": " & c.Item4(c.Item2, 1))
            Assert.Equal(c.Item1 & ": " & c.Item3 & " (es)", c.Item1 & ": " & c.Item4(c.Item2, lang))
        Next
        ' One instance answers each language it is asked for.
        Dim field As New Field(fieldID, cs, 1)
        ' Asking one Field instance for language 1, then the new language, then 1 again gives
        ' default, translated, default, so no earlier answer sticks.
        Assert.Equal({"subject", "subject (es)", "subject"}, {field.GetTranslatedLabel(1), field.GetTranslatedLabel(lang), field.GetTranslatedLabel(1)})
        Assert.Equal("Tareas (es)", New [Object](taskObject, cs, 1).GetTranslatedPluralLabel(lang))
        ' Language 1 has no plural translation, so the default plural Tasks is returned.
        Assert.Equal("Tasks", New [Object](taskObject, cs, 1).GetTranslatedPluralLabel(1))
    End Sub

    ''' <summary>
    ''' Covers time zones tied to an organization, lookup by organization code and area code,
    ''' daylight-saving periods, and updates.
    ''' </summary>
    <Fact>
    Public Sub TimeZonesAreKeptWithTheirDaylightSavingPeriodsAndAreas()
        Dim zones As New TimeZones(cs, 1)
        Dim org As New Organization(cs, 1)
        org.Name = "Acme"
        org.Code = "ACME"
        Dim orgID As Integer = New Organizations(cs, 1).InsertOrganization(0, org).RecordID
        Dim tz As New Core.Bals.TimeZone(cs, 1)
        tz.Name = "Eastern"
        ' The offset is in hours, and -5 reads back as the Double -5.0.
        tz.Offset = -5
        tz.OrganizationID = orgID
        Dim id As Integer = zones.InsertTimeZone(tz).RecordID
        Dim loaded As New Core.Bals.TimeZone(id, cs, 1)
        Assert.Equal(-5.0, loaded.Offset)
        Assert.Equal("Acme", loaded.Organization__Name)
        Assert.Equal(id, zones.GetIdByGuID(loaded.GuID))
        Assert.Equal(1, zones.GetDuplicateTimeZones(0, "Eastern").Rows.Count)

        TestServer.Execute(cs, "Insert Into [Area] (name,organizationID,codeNumber,timezoneoffset) Values ('Toronto'," & orgID & ",416,-5);")
        ' The area row holds an offset of -5 and no zone ID, so the zone found is the
        ' organization's zone with that offset; an unknown area or an empty code gives 0.
        Assert.Equal(id, zones.GetOrganizationTimeZoneIDByArea("ACME", 416))
        Assert.Equal(0, zones.GetOrganizationTimeZoneIDByArea("ACME", 905))
        Assert.Equal(0, zones.GetOrganizationTimeZoneIDByArea("", 416))
        Dim london As New Core.Bals.TimeZone(cs, 1)
        london.Name = "London"
        london.OrganizationID = orgID
        ' London is given no offset, and its area below has offset 0, which is the zone the lookup
        ' finds.
        Dim londonID As Integer = zones.InsertTimeZone(london).RecordID
        TestServer.Execute(cs, "Insert Into [Area] (name,organizationID,codeNumber,timezoneoffset) Values ('London'," & orgID & ",20,0);")
        Assert.Equal(londonID, zones.GetOrganizationTimeZoneIDByArea("ACME", 20))

        ' Two daylight-saving rows are added, one active and one inactive.
        TestServer.Execute(cs, "Insert Into [DaylightSavingTime] (name,timezoneID,startDate,endDate,isActive) Values ('2024'," & id & ",'2024-03-10','2024-11-03',1),('2023'," & id & ",'2023-03-12','2023-11-05',0);")
        ' Only the active period is returned, so Single finds exactly one row.
        Dim dst As DataTable = zones.GetDaylightSavingTimes(id)
        Assert.Equal(New Date(2024, 3, 10), CDate(dst.Rows.Cast(Of DataRow).Single()("StartDate")))

        loaded.Name = "Eastern Time"
        loaded.IsActive = False
        Assert.True(zones.UpdateTimeZone(loaded).Value)
        Assert.Equal("Eastern Time", New Core.Bals.TimeZone(id, cs, 1).Name)
        ' The update leaves the offset as it was.
        Assert.Equal(-5.0, New Core.Bals.TimeZone(id, cs, 1).Offset)
        Assert.DoesNotContain(zones.GetSelectorTimeZones().Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = id)
        Assert.True(zones.DeleteTimeZone(id).Value)
        Assert.Null(zones.GetTimeZone(id))

        ' The seeded zone 1 is updated and then checked with SQL: its offset stays 0 and the
        ' description is stored.
        Dim utc As New Core.Bals.TimeZone(1, cs, 1)
        utc.Description = "Seeded"
        Assert.True(zones.UpdateTimeZone(utc).Value)
        Assert.Equal(1, CInt(TestServer.Execute(cs, "Select Count(*) From [TimeZone] Where ID=1 And offset=0 And [description]='Seeded'")))
    End Sub

    ''' <summary>
    ''' Checks that an error is stored with its owner and mailed to the administrator by default,
    ''' and that a second error can be stored without mail.
    ''' </summary>
    <Fact>
    Public Sub AnErrorIsLoggedAndMailedToTheAdministrator()
        ' Runs with no HTTP context, so InsertError has to work outside a web request.
        Assert.Null(Web.HttpContext.Current)
        Dim errors As New Errors(cs, 1)
        Dim e As New [Error](cs, 1)
        e.Name = "NullReferenceException"
        ' The token in the description lets the test pick out its own message among the delivered
        ' mail.
        e.Description = "Object reference not set 7f3a"
        e.InnerException = "at Orders.Save"
        e.URL = "http://localhost/orders"
        e.HostAddress = "127.0.0.1"
        ' The one-argument call sends mail, while the call below passes False to skip it.
        Dim result As ReturnItem = errors.InsertError(e)
        Assert.True(result.Value)
        Dim stored As New [Error](result.RecordID, cs, 1)
        Assert.Equal("at Orders.Save", stored.InnerException)
        Assert.Equal("http://localhost/orders", stored.URL)
        Assert.Equal("System Administrator", stored.Owner__Name)
        ' Single throws unless exactly one delivered message contains the token.
        Dim mail As String = TestServer.DeliveredMessages().Single(Function(m) m.Contains("7f3a"))
        Assert.Contains("admin@localhost", mail)
        Assert.Contains("Application error: Object reference not set 7f3a", mail)
        Assert.Contains("at Orders.Save", mail)

        ' Without e-mail; logged by no signed-in user, the guest owns the row.
        e.Description = "Quiet 9c1d"
        Dim quiet As ReturnItem = New Errors(cs, 0).InsertError(e, False)
        Assert.True(quiet.Value)
        Assert.Equal(1, New [Error](quiet.RecordID, cs, 1).OwnerID)
        Assert.DoesNotContain(TestServer.DeliveredMessages(), Function(m) m.Contains("9c1d"))

        Assert.Equal(result.RecordID, errors.GetIdByGuID(stored.GuID))
        ' Both errors share the name NullReferenceException, so the duplicate check with ID 0
        ' finds two.
        Assert.Equal(2, errors.GetDuplicateErrors(0, "NullReferenceException").Rows.Count)
        Assert.Contains(errors.GetSelectorErrors().Rows.Cast(Of DataRow), Function(r) CInt(r("ID")) = quiet.RecordID)
        stored.Description = "Handled"
        Assert.True(errors.UpdateError(stored).Value)
        Assert.Equal("Handled", errors.GetError(result.RecordID)("Description"))
        Assert.True(errors.DeleteErrors(New List(Of Integer) From {result.RecordID, quiet.RecordID}).Value)
        Assert.Null(errors.GetError(quiet.RecordID))
    End Sub

    ''' <summary>
    ''' Creates a user with their own time zone, locale and language, then compares their date, time
    ''' and label handling with the administrator's.
    ''' </summary>
    <Fact>
    Public Sub DatesAndLabelsAreLocalisedForTheUser()
        Dim tz As New Core.Bals.TimeZone(cs, 1)
        tz.Name = "New York"
        tz.Offset = -5
        Dim tzID As Integer = New TimeZones(cs, 1).InsertTimeZone(tz).RecordID
        ' The time zone id that TimeZoneInfo knows is set by no job of the library; nor are locales.
        TestServer.Execute(cs, "Update [TimeZone] Set serverTimezoneID='America/New_York' Where ID=" & tzID)
        ' A German locale with a day, full month name and year date pattern and a 24-hour time
        ' pattern.
        Dim localeID As Integer = CInt(TestServer.Execute(cs, "Insert Into [Locale] (name,label,dateFormat,timeFormat,cultureName) Values ('de-DE','Deutsch','dd MMMM yyyy','HH:mm','de-DE'); Select SCOPE_IDENTITY();"))
        Dim lang As Integer = NewLanguage("Deutsch")
        Translate("Label", LabelID("Core__Message__IsRequired"), lang, "{#PARAM01#} ist erforderlich.")
        Dim u As New User(0, cs, 1)
        u.Description = "" : u.Phone = ""
        u.Firstname = "Anna"
        u.Lastname = "Schmidt"
        u.UserName = "anna"
        u.Email = "anna@example.com"
        u.UserTypeID = 1
        u.TimeZoneID = tzID
        u.LanguageID = lang
        u.LocaleID = localeID
        ' Inserted by user 1 with no transaction, and an empty message list is expected.
        Dim ri As ReturnItem = New Users(cs, 1).InsertUser(0, u)
        Assert.Equal("", String.Join(";", ri.GetMessages()))
        Dim anna As New User(ri.RecordID, cs, 1)
        Dim admin As New User(1, cs, 1)

        ' The administrator's zone returns the input time unchanged.
        Assert.Equal(New Date(2020, 6, 1, 10, 0, 0), admin.GetLocalDateTime("2020-06-01 10:00"))
        ' In summer New York is four hours behind UTC, so 10:00 UTC becomes 6:00 local, which
        ' shows the row's zone ID is used rather than its Offset of -5.
        Assert.Equal(New Date(2020, 6, 1, 6, 0, 0), anna.GetLocalDateTime("2020-06-01 10:00"))
        ' In winter the difference is five hours, so 10:00 local becomes 15:00 UTC.
        Assert.Equal(New Date(2020, 1, 15, 15, 0, 0), anna.GetUTCDateTime("2020-01-15 10:00"))
        ' Text that is not a date gives the placeholder date instead of an exception.
        Assert.Equal(New Date(1900, 1, 1), anna.GetLocalDateTime("not a date"))
        ' This local time falls in the hour skipped when New York's daylight saving begins, so it
        ' has no UTC value and the placeholder date is returned.
        Assert.Equal(New Date(1900, 1, 1), anna.GetUTCDateTime("2020-03-08 02:30"))

        Dim d As New Date(2020, 6, 1, 14, 5, 0)
        ' Formatted with the locale's date pattern and German culture, so the month name is
        ' German.
        Assert.Equal("01 Juni 2020", anna.GetLocaleDateString(d))
        Assert.Equal("14:05", anna.GetLocaleTimeString(d))
        Assert.Equal("01 Juni 2020 14:05", anna.GetLocaleDateTimeString(d))
        ' The administrator's output uses month/day/year with a 12-hour clock.
        Assert.Equal("6/1/2020 2:05 PM", admin.GetLocaleDateTimeString(d))

        ' The user's language is the German one, and the lowercase label name still finds the
        ' translation.
        Assert.Equal("Name ist erforderlich.", anna.GetTranslatedLabel("core__message__isrequired", isRequired))
        Assert.Equal("Name is required.", admin.GetTranslatedLabel("Core__Message__IsRequired", isRequired))
        Assert.Equal("No_Such_Label", anna.GetTranslatedLabel("No_Such_Label"))
    End Sub

End Class
