Imports System.Data.SqlClient

''' <summary>
''' Holds one configuration record read from the database, together with the available languages
''' and every active system label translated into each of those languages. Nothing is loaded
''' unless the constructor that takes an ID is used. The settable properties change only the
''' in-memory values, and nothing in this class writes them back to the database.
''' </summary>
Public Class Core
	Inherits Libraries.BaseBal

	Private _connection As New SqlConnection
	''' <summary>
	''' The connection string and current user ID are passed to every manager object this class
	''' creates: Cores, Languages, Objects and Translations.
	''' </summary>
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
       
       'db query property
	Private _ID As Integer = 0

	''' <summary>
	''' Stays zero when the class is built without an ID. OnLoad also resets it to zero when no
	''' row is found, so callers can test it against zero to see whether a record was loaded.
	''' </summary>
	Public ReadOnly Property ID As Integer
		Get
			Return _ID
		End Get
	End Property


	Private _guID As String = ""

	Public ReadOnly Property GuID As String
		Get
			Return _guID
		End Get
	End Property


	Private _name As String = ""

	Public Property Name As String
		Get
			Return _name
		End Get
		Set(value As String)
			_name = value
		End Set
	End Property


	Private _description As String = ""

	Public Property Description As String
		Get
			Return _description
		End Get
		Set(value As String)
			_description = value
		End Set
	End Property


	Private _ownerID As Integer = 0

	Public Property OwnerID As Integer
		Get
			Return _ownerID
		End Get
		Set(value As Integer)
			_ownerID = value
		End Set
	End Property


	Private _createdByID As Integer = 0

	Public ReadOnly Property CreatedByID As Integer
		Get
			Return _createdByID
		End Get
	End Property


	Private _lastModifiedByID As Integer = 0

	Public ReadOnly Property LastModifiedByID As Integer
		Get
			Return _lastModifiedByID
		End Get
	End Property


	''' <summary>
	''' Holds the moment the object was built, in UTC, until OnLoad finds a non-null createdDate
	''' column. A null column therefore leaves this construction time in place.
	''' </summary>
	Private _createdDate As DateTime = Date.UtcNow

	Public ReadOnly Property CreatedDate As DateTime
		Get
			Return _createdDate
		End Get
	End Property


	Private _lastModifiedDate As DateTime = Date.UtcNow

	Public ReadOnly Property LastModifiedDate As DateTime
		Get
			Return _lastModifiedDate
		End Get
	End Property


	Private _isActive As Boolean = False

	Public Property IsActive As Boolean
		Get
			Return _isActive
		End Get
		Set(value As Boolean)
			_isActive = value
		End Set
	End Property


	Private _isDeleted As Boolean = False

	Public ReadOnly Property IsDeleted As Boolean
		Get
			Return _isDeleted
		End Get
	End Property


	Private _secureKey As String = ""

	''' <summary>
	''' Read-only from outside: it is filled only from the trimmed secureKey column in OnLoad.
	''' </summary>
	Public ReadOnly Property SecureKey As String
		Get
			Return _secureKey
		End Get
	End Property


	Private _isEmailNotificationEnabled As Boolean = False

	Public Property IsEmailNotificationEnabled As Boolean
		Get
			Return _isEmailNotificationEnabled
		End Get
		Set(value As Boolean)
			_isEmailNotificationEnabled = value
		End Set
	End Property


	Private _label As String = ""

	Public Property Label As String
		Get
			Return _label
		End Get
		Set(value As String)
			_label = value
		End Set
	End Property


	Private _version As String = ""

	Public Property Version As String
		Get
			Return _version
		End Get
		Set(value As String)
			_version = value
		End Set
	End Property

	Private _coreVersion As String = ""

	Public Property CoreVersion As String
		Get
			Return _coreVersion
		End Get
		Set(value As String)
			_coreVersion = value
		End Set
	End Property


	''' <summary>
	''' The default survives only when no record is loaded. OnLoad assigns the trimmed text of
	''' the column, and a null column becomes an empty string rather than this default.
	''' </summary>
	Private _currencyIsoCode As String = "USD"

	Public Property CurrencyIsoCode As String
		Get
			Return _currencyIsoCode
		End Get
		Set(value As String)
			_currencyIsoCode = value
		End Set
	End Property


	Private _guestUserID As Integer = 0

	Public Property GuestUserID As Integer
		Get
			Return _guestUserID
		End Get
		Set(value As Integer)
			_guestUserID = value
		End Set
	End Property


	Private _administratorID As Integer = 0

	Public Property AdministratorID As Integer
		Get
			Return _administratorID
		End Get
		Set(value As Integer)
			_administratorID = value
		End Set
	End Property


	''' <summary>
	''' The three timeout defaults of 1200 survive a load only when their column is null or not
	''' numeric, because OnLoad guards each with IsNumeric.
	''' </summary>
	Private _sqlTimeOut As Integer = 1200

	Public Property SQLTimeOut As Integer
		Get
			Return _sqlTimeOut
		End Get
		Set(value As Integer)
			_sqlTimeOut = value
		End Set
	End Property


	Private _listviewTimeOut As Integer = 1200

	Public Property ListViewTimeOut As Integer
		Get
			Return _listviewTimeOut
		End Get
		Set(value As Integer)
			_listviewTimeOut = value
		End Set
	End Property


	Private _reportviewTimeOut As Integer = 1200

	Public Property ReportViewTimeOut As Integer
		Get
			Return _reportviewTimeOut
		End Get
		Set(value As Integer)
			_reportviewTimeOut = value
		End Set
	End Property


	''' <summary>
	''' Like the other string defaults, this is replaced with an empty string when the loaded
	''' row has a null startURL column.
	''' </summary>
	Private _startURL As String = "http://localhost/"

	Public Property StartURL As String
		Get
			Return _startURL
		End Get
		Set(value As String)
			_startURL = value
		End Set
	End Property


	Private _startPage As String = "home.aspx"

	Public Property StartPage As String
		Get
			Return _startPage
		End Get
		Set(value As String)
			_startPage = value
		End Set
	End Property


	Private _productImagePath As String = ""

	Public Property ProductImagePath As String
		Get
			Return _productImagePath
		End Get
		Set(value As String)
			_productImagePath = value
		End Set
	End Property


	Private _smtpServer As String = ""

	Public Property SMTPServer As String
		Get
			Return _smtpServer
		End Get
		Set(value As String)
			_smtpServer = value
		End Set
	End Property


	''' <summary>
	''' Kept as text, not a number. A null column after loading gives an empty string, not the
	''' default of 25.
	''' </summary>
	Private _smtpServerPort As String = "25"

	Public Property SMTPServerPort As String
		Get
			Return _smtpServerPort
		End Get
		Set(value As String)
			_smtpServerPort = value
		End Set
	End Property


	Private _smtpServerUseSSL As Boolean = False

	Public Property SMTPServerUseSSL As Boolean
		Get
			Return _smtpServerUseSSL
		End Get
		Set(value As Boolean)
			_smtpServerUseSSL = value
		End Set
	End Property


	Private _smtpClientUsername As String = ""

	Public Property SMTPClientUsername As String
		Get
			Return _smtpClientUsername
		End Get
		Set(value As String)
			_smtpClientUsername = value
		End Set
	End Property


	Private _smtpClientPassword As String = ""

	Public Property SMTPClientPassword As String
		Get
			Return _smtpClientPassword
		End Get
		Set(value As String)
			_smtpClientPassword = value
		End Set
	End Property


	Private _smtpEmailServiceName As String = ""

	Public Property SMTPEmailServiceName As String
		Get
			Return _smtpEmailServiceName
		End Get
		Set(value As String)
			_smtpEmailServiceName = value
		End Set
	End Property


	Private _smtpEmailServiceRoutingEmailLocal As String = ""

	Public Property SMTPEmailServiceRoutingEmailLocal As String
		Get
			Return _smtpEmailServiceRoutingEmailLocal
		End Get
		Set(value As String)
			_smtpEmailServiceRoutingEmailLocal = value
		End Set
	End Property


	Private _smtpEmailServiceRoutingEmailDomain As String = ""

	Public Property SMTPEmailServiceRoutingEmailDomain As String
		Get
			Return _smtpEmailServiceRoutingEmailDomain
		End Get
		Set(value As String)
			_smtpEmailServiceRoutingEmailDomain = value
		End Set
	End Property


	Private _salesforceURL As String = ""

	Public Property SalesforceURL As String
		Get
			Return _salesforceURL
		End Get
		Set(value As String)
			_salesforceURL = value
		End Set
	End Property


	Private _salesforceAttachmentURL As String = ""

	Public Property SalesforceAttachmentURL As String
		Get
			Return _salesforceAttachmentURL
		End Get
		Set(value As String)
			_salesforceAttachmentURL = value
		End Set
	End Property


	Private _criteriaFilterMaximumGroup As Integer = 10

	Public Property CriteriaFilterMaximumGroup As Integer
		Get
			Return _criteriaFilterMaximumGroup
		End Get
		Set(value As Integer)
			_criteriaFilterMaximumGroup = value
		End Set
	End Property


	Private _filterMaximumItem As Integer = 30

	Public Property FilterMaximumItem As Integer
		Get
			Return _filterMaximumItem
		End Get
		Set(value As Integer)
			_filterMaximumItem = value
		End Set
	End Property


	Private _reportViewMaximumCell As Integer = 10000

	Public Property ReportViewMaximumCell As Integer
		Get
			Return _reportViewMaximumCell
		End Get
		Set(value As Integer)
			_reportViewMaximumCell = value
		End Set
	End Property


	Private _reportViewMaximumExportRecord As Integer = 100000

	Public Property ReportViewMaximumExportRecord As Integer
		Get
			Return _reportViewMaximumExportRecord
		End Get
		Set(value As Integer)
			_reportViewMaximumExportRecord = value
		End Set
	End Property


	Private _reportViewInnerChartWidth As Integer = 200

	Public Property ReportViewInnerChartWidth As Integer
		Get
			Return _reportViewInnerChartWidth
		End Get
		Set(value As Integer)
			_reportViewInnerChartWidth = value
		End Set
	End Property


	Private _translationMaximumImportRecord As Integer = 10000

	Public Property TranslationMaximumImportRecord As Integer
		Get
			Return _translationMaximumImportRecord
		End Get
		Set(value As Integer)
			_translationMaximumImportRecord = value
		End Set
	End Property


	Private _ignoreExceptionStartsWith As String = ""

	Public Property IgnoreExceptionStartsWith As String
		Get
			Return _ignoreExceptionStartsWith
		End Get
		Set(value As String)
			_ignoreExceptionStartsWith = value
		End Set
	End Property


	Private _ignoreExceptionEndsWith As String = ""

	Public Property IgnoreExceptionEndsWith As String
		Get
			Return _ignoreExceptionEndsWith
		End Get
		Set(value As String)
			_ignoreExceptionEndsWith = value
		End Set
	End Property


	Private _ignoreExceptionContains As String = ""

	Public Property IgnoreExceptionContains As String
		Get
			Return _ignoreExceptionContains
		End Get
		Set(value As String)
			_ignoreExceptionContains = value
		End Set
	End Property


	Private _loginMaximumRetry As Integer = 0

	Public Property LoginMaximumRetry As Integer
		Get
			Return _loginMaximumRetry
		End Get
		Set(value As Integer)
			_loginMaximumRetry = value
		End Set
	End Property


	Private _sendEmailMaxIdleTime As Integer = 1

	Public Property SendEmailMaxIdleTime As Integer
		Get
			Return _sendEmailMaxIdleTime
		End Get
		Set(value As Integer)
			_sendEmailMaxIdleTime = value
		End Set
	End Property


	Private _sendEmailConnectionLimit As Integer = 1

	Public Property SendEmailConnectionLimit As Integer
		Get
			Return _sendEmailConnectionLimit
		End Get
		Set(value As Integer)
			_sendEmailConnectionLimit = value
		End Set
	End Property


	Private _sendEmailMaximumRetry As Integer = 1

	Public Property SendEmailMaximumRetry As Integer
		Get
			Return _sendEmailMaximumRetry
		End Get
		Set(value As Integer)
			_sendEmailMaximumRetry = value
		End Set
	End Property


	''' <summary>
	''' Read-only, and set only by OnLoad when the displayTime column is not null. Otherwise it
	''' stays False.
	''' </summary>
	Private _displayTime As Boolean = False

	Public ReadOnly Property DisplayTime As Boolean
		Get
			Return _displayTime
		End Get
	End Property


	Private _timezoneID As Integer = 0

	Public Property TimezoneID As Integer
		Get
			Return _timezoneID
		End Get
		Set(value As Integer)
			_timezoneID = value
		End Set
	End Property


	Private _languageID As Integer = 0

	Public Property LanguageID As Integer
		Get
			Return _languageID
		End Get
		Set(value As Integer)
			_languageID = value
		End Set
	End Property


	Private _localeID As Integer = 0

	Public Property LocaleID As Integer
		Get
			Return _localeID
		End Get
		Set(value As Integer)
			_localeID = value
		End Set
	End Property

	'original db query
	Private _guestUser__Name As String = ""

	''' <summary>
	''' These joined fields come from extra columns of the row returned by GetCore. They are
	''' read-only and change only in OnLoad.
	''' </summary>
	Public ReadOnly Property GuestUser__Name As String
		Get
			Return _guestUser__Name
		End Get
	End Property


	Private _guestUser__Email As String = ""

	Public ReadOnly Property GuestUser__Email As String
		Get
			Return _guestUser__Email
		End Get
	End Property


	Private _administrator__Name As String = ""

	Public ReadOnly Property Administrator__Name As String
		Get
			Return _administrator__Name
		End Get
	End Property


	Private _administrator__Email As String = ""

	Public ReadOnly Property Administrator__Email As String
		Get
			Return _administrator__Email
		End Get
	End Property


	''' <summary>
	''' Joins the local part and domain with "@" only when both contain non-blank text, and
	''' otherwise returns an empty string. The emptiness test trims, but the joined result does
	''' not. Values set through the two setters with surrounding spaces therefore keep those
	''' spaces, while values from OnLoad are already trimmed.
	''' </summary>
	Public ReadOnly Property SMTPEmailServiceRoutingEmail__Name As String
		Get
               If Len(Trim(_smtpEmailServiceRoutingEmailLocal)) > 0 And Len(Trim(_smtpEmailServiceRoutingEmailDomain)) > 0 Then
                   Return _smtpEmailServiceRoutingEmailLocal & "@" & _smtpEmailServiceRoutingEmailDomain
               Else
                   Return ""
               End If
		End Get
	End Property


	Private _timezone__GuID As String = ""

	Public ReadOnly Property Timezone__GuID As String
		Get
			Return _timezone__GuID
		End Get
	End Property


	Private _timezone__Name As String = ""

	Public ReadOnly Property Timezone__Name As String
		Get
			Return _timezone__Name
		End Get
	End Property


	Private _timezone__Label As String = ""

	Public ReadOnly Property Timezone__Label As String
		Get
			Return _timezone__Label
		End Get
	End Property


	Private _timezone__Offset As Double = 0

	Public ReadOnly Property Timezone__Offset As Double
		Get
			Return _timezone__Offset
		End Get
	End Property


	Private _language__GuID As String = ""

	Public ReadOnly Property Language__GuID As String
		Get
			Return _language__GuID
		End Get
	End Property


	Private _language__Name As String = ""

	Public ReadOnly Property Language__Name As String
		Get
			Return _language__Name
		End Get
	End Property


	Private _language__Label As String = ""

	Public ReadOnly Property Language__Label As String
		Get
			Return _language__Label
		End Get
	End Property


	Private _locale__GuID As String = ""

	Public ReadOnly Property Locale__GuID As String
		Get
			Return _locale__GuID
		End Get
	End Property


	Private _locale__Name As String = ""

	Public ReadOnly Property Locale__Name As String
		Get
			Return _locale__Name
		End Get
	End Property

	Private _locale__Label As String = ""

	Public ReadOnly Property Locale__Label As String
		Get
			Return _locale__Label
		End Get
	End Property


	Private _owner__Name As String = ""

	Public ReadOnly Property Owner__Name As String
		Get
			Return _owner__Name
		End Get
	End Property


	Private _createdBy__Name As String = ""

	Public ReadOnly Property CreatedBy__Name As String
		Get
			Return _createdBy__Name
		End Get
	End Property


	Private _lastModifiedBy__Name As String = ""

	Public ReadOnly Property LastModifiedBy__Name As String
		Get
			Return _lastModifiedBy__Name
		End Get
	End Property

	'original variables
       Private _drdata As DataRow = Nothing
	''' <summary>
	''' Maps language ID to display label. LoadLanguages fills it, and LoadLabels walks its keys
	''' to decide which languages to translate into.
	''' </summary>
	Private _languages As New Dictionary(Of Integer, String)
	''' <summary>
	''' Maps label name to an inner map of language ID to text. Keys use the default
	''' case-sensitive comparison, so names that differ only by case are separate entries.
	''' </summary>
	Private _labelsWithTranslation As New Dictionary(Of String, Dictionary(Of Integer, String))


       ''' <summary>
       ''' Returns the live dictionary rather than a copy, so a caller that changes it changes what
       ''' this object holds.
       ''' </summary>
       Public ReadOnly Property Languages As Dictionary(Of Integer, String)
		Get
			Return _languages 
		End Get
	End Property

       ''' <summary>
       ''' Also the live dictionary. Once OnLoad has finished, every label name has one entry for
       ''' each language key in Languages.
       ''' </summary>
       Public ReadOnly Property LabelsWithTranslation As Dictionary(Of String, Dictionary(Of Integer, String))
           Get
               Return _labelsWithTranslation
           End Get
       End Property

       'original function
	Public Sub New(connectionString As String, currentuserID As Integer)
		' This constructor performs no database work. All properties keep their defaults, both
		' dictionaries stay empty, and GetLabel returns the requested name unchanged.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub


	Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		
		' Loading runs synchronously inside the constructor. Database errors from the managers
		' therefore surface as exceptions from New.
		OnLoad()
	End Sub


       ''' <summary>
       ''' Fetches the row through Cores.GetCore and copies each column into its field. Numeric
       ''' columns are guarded by IsNumeric, flag and date columns by IsDBNull, and text columns
       ''' are trimmed, with null becoming an empty string. Languages and labels are then loaded.
       ''' If no row comes back, only the ID is reset to zero, and the dictionaries stay empty.
       ''' </summary>
       Private Sub OnLoad()
           Dim coresManager As Cores = New Cores(_connectionString, _currentuserID)
		Dim dr As DataRow = coresManager.GetCore(_ID)
           
		If dr Is Nothing = False Then
			' The raw row is kept so that GetItem can return any column, including ones that
			' have no property.
			_drdata = dr
			
			_guID = Trim(dr("guID").ToString())
			_name = Trim(dr("name").ToString())
			_description = Trim(dr("description").ToString())
                               
               ' A null or non-numeric column leaves the field at its default. The assignment
               ' relies on implicit conversion from the column's Object value to Integer.
               If IsNumeric(dr("ownerID")) Then _ownerID = dr("ownerID")
               If IsNumeric(dr("createdByID")) Then _createdByID = dr("createdByID")
               If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = dr("lastModifiedByID")
               
               ' The IsDBNull test protects the date assignments, because a DBNull value cannot
               ' convert to DateTime.
               If IsDBNull(dr("createdDate")) = False Then _createdDate = dr("createdDate")
               If IsDBNull(dr("lastModifiedDate")) = False Then _lastModifiedDate = dr("lastModifiedDate")

               ' The flag columns are guarded the same way and keep False when null.
               If IsDBNull(dr("isActive")) = False Then _isActive = dr("isActive")
               If IsDBNull(dr("isDeleted")) = False Then _isDeleted = dr("isDeleted")

               _secureKey = Trim(dr("secureKey").ToString)
               
               If IsDBNull(dr("isEmailNotificationEnabled")) = False Then _isEmailNotificationEnabled = dr("isEmailNotificationEnabled")
               _label = Trim(dr("label").ToString)
               _version = Trim(dr("version").ToString)
               _coreVersion = Trim(dr("coreVersion").ToString)
               ' A null currency column leaves an empty string here, not "USD".
               _currencyIsoCode = Trim(dr("currencyIsoCode").ToString)
               
               If IsNumeric(dr("guestUserID")) Then _guestUserID = dr("guestUserID")
               If IsNumeric(dr("administratorID")) Then _administratorID = dr("administratorID")
               If IsNumeric(dr("sqlTimeOut")) Then _sqlTimeOut = dr("sqlTimeOut")
               If IsNumeric(dr("listviewTimeOut")) Then _listviewTimeOut = dr("listviewTimeOut")
               If IsNumeric(dr("reportviewTimeOut")) Then _reportviewTimeOut = dr("reportviewTimeOut")
               _startURL = Trim(dr("startURL").ToString)
               _startPage = Trim(dr("startPage").ToString)
               _productImagePath = Trim(dr("productImagePath").ToString)
               _smtpServer = Trim(dr("smtpServer").ToString)
               _smtpServerPort = Trim(dr("smtpServerPort").ToString)

               If IsDBNull(dr("smtpServerUseSSL")) = False Then _smtpServerUseSSL = dr("smtpServerUseSSL")
               _smtpClientUsername = Trim(dr("smtpClientUsername").ToString)
               ' The password is stored exactly as the trimmed column text.
               _smtpClientPassword = Trim(dr("smtpClientPassword").ToString)
               _smtpEmailServiceName = Trim(dr("smtpEmailServiceName").ToString)
               _smtpEmailServiceRoutingEmailLocal = Trim(dr("smtpEmailServiceRoutingEmailLocal").ToString)
               _smtpEmailServiceRoutingEmailDomain = Trim(dr("smtpEmailServiceRoutingEmailDomain").ToString)
               _salesforceURL = Trim(dr("salesforceURL").ToString)
               _salesforceAttachmentURL = Trim(dr("salesforceAttachmentURL").ToString)

               If IsNumeric(dr("criteriaFilterMaximumGroup")) Then _criteriaFilterMaximumGroup = dr("criteriaFilterMaximumGroup")
               If IsNumeric(dr("filterMaximumItem")) Then _filterMaximumItem = dr("filterMaximumItem")
               If IsNumeric(dr("reportViewMaximumCell")) Then _reportViewMaximumCell = dr("reportViewMaximumCell")
               If IsNumeric(dr("reportViewMaximumExportRecord")) Then _reportViewMaximumExportRecord = dr("reportViewMaximumExportRecord")
               If IsNumeric(dr("reportViewInnerChartWidth")) Then _reportViewInnerChartWidth = dr("reportViewInnerChartWidth")
               If IsNumeric(dr("translationMaximumImportRecord")) Then _translationMaximumImportRecord = dr("translationMaximumImportRecord")

               If IsNumeric(dr("loginMaximumRetry")) Then _loginMaximumRetry = dr("loginMaximumRetry")
               If IsNumeric(dr("sendEmailMaxIdleTime")) Then _sendEmailMaxIdleTime = dr("sendEmailMaxIdleTime")
               If IsNumeric(dr("sendEmailConnectionLimit")) Then _sendEmailConnectionLimit = dr("sendEmailConnectionLimit")
               If IsNumeric(dr("sendEmailMaximumRetry")) Then _sendEmailMaximumRetry = dr("sendEmailMaximumRetry")
               If IsDBNull(dr("displayTime")) = False Then _displayTime = dr("displayTime")
               ' These three IDs drive the rest of the load: LoadLanguages adds the languageID
               ' key when the selector list lacks it.
               If IsNumeric(dr("timezoneID")) Then _timezoneID = dr("timezoneID")
               If IsNumeric(dr("languageID")) Then _languageID = dr("languageID")
               If IsNumeric(dr("localeID")) Then _localeID = dr("localeID")
               
               _guestUser__Name = Trim(dr("guestUser__Name").ToString)
               _guestUser__Email = Trim(dr("guestUser__Email").ToString)
               _administrator__Name = Trim(dr("administrator__Name").ToString)
               _administrator__Email = Trim(dr("administrator__Email").ToString)
               _timezone__GuID = Trim(dr("timezone__GuID").ToString)
               _timezone__Name = Trim(dr("timezone__Name").ToString)
               _timezone__Label = Trim(dr("timezone__Label").ToString)
               
               ' Unlike the other numeric columns, the offset goes into a Double, so fractional
               ' values such as 5.5 keep their fraction.
               If IsNumeric(dr("timezone__Offset")) Then _timezone__Offset = dr("timezone__Offset")
               
               _language__GuID = Trim(dr("language__GuID").ToString)
               _language__Name = Trim(dr("language__Name").ToString)
               _language__Label = Trim(dr("language__Label").ToString)
               _locale__GuID = Trim(dr("locale__GuID").ToString)
               _locale__Name = Trim(dr("locale__Name").ToString)
               _locale__Label = Trim(dr("locale__Label").ToString)
               _owner__Name = Trim(dr("owner__Name").ToString)
               _createdBy__Name = Trim(dr("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
			
               ' The order matters. LoadLanguages reads _languageID and _language__Label, which
               ' are set above. LoadLabels iterates the keys that LoadLanguages fills, so
               ' swapping these two calls would produce label maps with no languages.
               LoadLanguages()
               LoadLabels()
		Else
			' All other fields keep their defaults, so a missing record looks the same as one
			' built with the constructor that takes no ID.
			_ID = 0
		End If
	End Sub

       ''' <summary>
       ''' Adds every language from GetSelectorLanguages, then makes sure the record's own language
       ''' is present. Example: the selector returns IDs 1 and 2 and languageID is 3, so the keys
       ''' become 1, 2 and 3, with 3 labelled by language__Label. If the languageID column was not
       ''' numeric, key 0 is added instead.
       ''' </summary>
       Private Sub LoadLanguages()
           Dim objLanguages As New Languages(_connectionString, _currentuserID)
		Dim dt As DataTable = objLanguages.GetSelectorLanguages()
		
		For Each dr As DataRow In dt.Rows
			' Dictionary.Add throws when the selector returns the same ID twice, and that
			' aborts the whole load from the constructor.
			_languages.Add(dr("ID"), dr("Label").ToString())
		Next
		
		' Without this step, the record's own language could have no label entries when the
		' selector list omits it.
		If _languages.ContainsKey(_languageID) = False Then
			_languages.Add(_languageID, _language__Label)
		End If
	End Sub

       ''' <summary>
       ''' Builds the name, then language, then text map for all active system Label records. Each
       ''' language gets one translation lookup covering every label ID. Where a translation is
       ''' missing, the label's own text is used instead. The finished map replaces
       ''' _labelsWithTranslation only at the end.
       ''' </summary>
       Private Sub LoadLabels()
           Dim labelDictionary As New Dictionary(Of String, Dictionary(Of Integer, String))
           Dim objectsManager As New Objects(_connectionString, _currentuserID)
           Dim translationsManager As New Translations(_connectionString, _currentuserID)

           Dim arrObjectIDs As New List(Of Integer)

           Dim params As New Hashtable
           Dim arrCriteria As New List(Of String)
           ' The criteria are joined below into "IsActive=1 And IsSystem=1" and passed as the
           ' filter text. The Hashtable stays empty.
           arrCriteria.Add("IsActive=1")
           arrCriteria.Add("IsSystem=1")

           Dim dt As DataTable = objectsManager.GetObjectRecords("Label", "*", String.Join(" And ", arrCriteria.ToArray), params, "", 0, 0, "", "")
           For Each dr As DataRow In dt.Rows
               ' The IDs are gathered first so that each language below needs only one
               ' translation call covering every label.
               arrObjectIDs.Add(dr("ID"))

               ' Rows that share a name share one inner dictionary, so at most one text per
               ' language is kept for that name.
               If labelDictionary.ContainsKey(dr("Name").ToString) = False Then
                   labelDictionary.Add(dr("Name").ToString, New Dictionary(Of Integer, String))
               End If
           Next

           ' One translation query runs per language, so the number of database calls grows with
           ' the number of languages.
           For Each langID As Integer In _languages.Keys
               Dim dict As Dictionary(Of Integer, Translations.TranslationLabel) = translationsManager.GetTranslationDictionaryByObjectName(langID, "Label", arrObjectIDs)
               For Each dr As DataRow In dt.Rows
                   ' The first row in table order wins for each name and language. Example: rows
                   ' A and B both named "Save", where A has no Spanish translation and B has one.
                   ' A is processed first and adds its fallback text, and B is then skipped
                   ' because the key already exists. VB's And evaluates both sides here.
                   If dict.ContainsKey(dr("ID")) And labelDictionary(dr("Name")).ContainsKey(langID) = False Then
                       labelDictionary(dr("Name")).Add(langID, dict(dr("ID")).Label)
                   ElseIf labelDictionary(dr("Name")).ContainsKey(langID) = False Then
                       ' The fallback text is passed through Libraries.Tools.ParseHTMLString with
                       ' StringType.Text, and then each Environment.NewLine sequence becomes
                       ' "<br/>". Example: "Line1" followed by a newline and "Line2" becomes
                       ' "Line1<br/>Line2". A lone line feed that does not match
                       ' Environment.NewLine is left as it is.
                       labelDictionary(dr("Name")).Add(langID, Replace(Libraries.Tools.ParseHTMLString(dr("Label").ToString, Libraries.Tools.StringType.Text), Environment.NewLine, "<br/>"))
                   End If
               Next
           Next

           ' Because the map is assigned only after it is fully built, an exception partway
           ' through leaves the previous dictionary in place.
           _labelsWithTranslation = labelDictionary
       End Sub

       ''' <summary>
       ''' Returns the raw column value from the loaded row, so a null column comes back as
       ''' DBNull.Value rather than Nothing. Any exception, such as an unknown column name or no
       ''' row loaded, yields Nothing.
       ''' </summary>
       Public Function GetItem(name As String) As Object
           Dim o As Object

           Try
               o = _drdata(name)
           Catch e As Exception
               o = Nothing
           End Try

           Return o
       End Function

       ''' <summary>
       ''' Looks up the label name without regard to case by scanning every key, so the cost grows
       ''' with the number of labels. If several keys match only by case, the last match in
       ''' enumeration order that has the language wins. Without a match, the name itself is
       ''' returned. Example: "missing_label" with no entry returns "missing_label", after any
       ''' replacements.
       ''' </summary>
       Public Function GetLabel(languageID As Integer, labelName As String, Optional params As Dictionary(Of String, String) = Nothing) As String
           Dim labelText As String = labelName

           For Each keyName As String In _labelsWithTranslation.Keys
               If String.Compare(keyName, labelName, True) = 0 Then
                   ' A matching name that lacks this language leaves the previous text in place,
                   ' which may be the name itself.
                   If _labelsWithTranslation(keyName).ContainsKey(languageID) Then
                       labelText = _labelsWithTranslation(keyName)(languageID)
                   End If
               End If
           Next

           ' Each pair is applied through Libraries.Tools.ReplaceString in the dictionary's
           ' enumeration order. A replacement that produces text matching a later key is
           ' therefore replaced again.
           If params Is Nothing = False Then
               For Each paramKey As String In params.Keys
                   labelText = Libraries.Tools.ReplaceString(labelText, paramKey, params(paramKey))
               Next
           End If

           Return labelText
       End Function

       ''' <summary>
       ''' Queries the translations for this record's own label on every call, with no caching, and
       ''' returns the stored label when the requested language has no entry. For a record that was
       ''' never loaded, the lookup runs with ID 0.
       ''' </summary>
       Public Function GetTranslatedLabel(translateToLanguageID As Integer) As String
           Dim strLabel As String = _label

           Dim arrObjectIDs As New List(Of Integer)
           arrObjectIDs.Add(_ID)

           Dim translationsManager As New Translations(_connectionString, _currentuserID)
           Dim dict As Dictionary(Of Integer, Translations.TranslationLabel) = translationsManager.GetTranslationDictionaryByObjectName(translateToLanguageID, "Core", arrObjectIDs)

           ' Only an entry keyed by this record's ID counts. Any other entries in the returned
           ' dictionary are ignored.
           If dict.ContainsKey(_ID) Then
               strLabel = dict(_ID).Label
           End If

           Return strLabel
       End Function

End Class
