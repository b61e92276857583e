Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Web.Hosting
Imports System.Security.Principal
Imports Core.Enums
Imports Core.Libraries
''' <summary>
''' Holds one CRM user's profile and answers questions about what that user may see and do, and how
''' dates and labels are shown to them. OnLoad fetches the user row through Users.GetUser and copies
''' it into fields with LoadDataRow. It then fills the call-center, app, tab, permission and object
''' grant collections and the translated label dictionary. Each grant loader keeps a list for
''' display plus a hash or ID list, and the Has... methods check those in memory. The later loaders
''' read _ID and _languageID, so LoadDataRow must run first. HasRecordAccess adds per-call database
''' checks on top of the cached grants, and the date and label helpers use the loaded time zone,
''' locale and translations.
''' </summary>
Public Class User
    Inherits BaseBal
#Region "Variables"

    Private _connection As SqlConnection
    ''' <summary>
    ''' Passed, with _currentuserID, to every Users, Translations and Objects helper this class
    ''' creates, so both must be set before OnLoad or HasRecordAccess run.
    ''' </summary>
    Private _connectionString As String
    Private _currentuserID As Integer
    ''' <summary>
    ''' Key of the profile being loaded. OnLoad reads it before the fetch and sets it back to 0 when
    ''' no row is found, so 0 marks a user that could not be loaded.
    ''' </summary>
    Private _ID As Integer
    Private _guID As String
    Private _name As String
    Private _description As String
    Private _ownerID As Integer
    Private _createdByID As Integer
    Private _lastModifiedByID As Integer
    Private _createdDate As Date
    Private _lastModifiedDate As Date
    Private _lastLoginDate As Date
    Private _isActive As Boolean
    Private _isDeleted As Boolean
    Private _isLocked As Boolean
    Private _firstname As String
    Private _lastname As String
    Private _username As String
    Private _password As String
    Private _phone As String
    Private _email As String
    Private _userTypeID As Integer
    Private _userRoleID As Integer
    ''' <summary>
    ''' Home call center taken from the user row. HasCallCenter does not look at it and checks only
    ''' _callcenterIDs, so a home center counts only if it also appears among the access rows.
    ''' </summary>
    Private _callcenterID As Integer
    Private _managerID As Integer
    Private _agentTypeID As Integer
    Private _timeZoneID As Integer
    ''' <summary>
    ''' Chooses which translations LoadAppGrants, LoadTabGrants and LoadTranslatedLabels fetch.
    ''' Changing it after loading does not re-translate labels already held.
    ''' </summary>
    Private _languageID As Integer
    Private _localeID As Integer
    Private _isDeveloper As Boolean
    Private _associatedGroupID As Integer
    Private _userType__Name As String
    Private _userType__Label As String
    Private _userRole__Name As String
    Private _userRole__Label As String
    Private _userRole__AssociatedGroupID As Integer
    Private _callCenter__Name As String
    Private _callCenter__Label As String
    Private _callCenter__Code As String
    Private _callCenter__CurrencyIsoCode As String
    Private _manager__Name As String
    Private _agentType__Name As String
    Private _agentType__Label As String
    Private _agentType__EmailSupportEmailServiceAddressID As Integer
    Private _agentType__EmailSupportEmailServiceAddress__GuID As String
    Private _agentType__EmailSupportEmailServiceAddress__Name As String
    Private _agentType__EmailSupportEmailServiceAddress__RoutingEmailLocal As String
    Private _agentType__EmailSupportEmailServiceAddress__RoutingEmailDomain As String
    Private _timeZone__Name As String
    Private _timeZone__Label As String
    Private _timeZone__Offset As Double
    ''' <summary>
    ''' Id handed to TimeZoneInfo.FindSystemTimeZoneById by GetLocalDateTime and GetUTCDateTime. If
    ''' it is empty or unknown on the server, both return the 1900-01-01 fallback.
    ''' </summary>
    Private _timeZone__ServerTimezoneID As String
    Private _language__Name As String
    Private _language__Label As String
    Private _language__Code As String
    Private _locale__Name As String
    Private _locale__Label As String
    ''' <summary>
    ''' Custom .NET date format applied by the GetLocale... helpers. If it is empty, Date.ToString
    ''' falls back to the general "G" pattern.
    ''' </summary>
    Private _locale__DateFormat As String
    Private _locale__TimeFormat As String
    ''' <summary>
    ''' When non-blank, this is tried as a CultureInfo name for the locale formatting. Names that
    ''' cannot be resolved keep the text formatted with the thread's culture.
    ''' </summary>
    Private _locale__CultureName As String
    Private _owner__Name As String
    Private _createdBy__Name As String
    Private _lastModifiedBy__Name As String
    ''' <summary>
    ''' One entry per access row, duplicates included. _callcenterIDs holds the distinct IDs from
    ''' it.
    ''' </summary>
    Private _callcenterAccesses As List(Of Users.CallCenterAccess)
    ''' <summary>
    ''' Distinct call-center IDs from the access rows, used by HasCallCenter. A row with no numeric
    ''' callcenterID adds 0.
    ''' </summary>
    Private _callcenterIDs As List(Of Integer)
    Private _appGrants As List(Of Users.AppGrant)
    ''' <summary>
    ''' Keyed by AppID and holding the first AppGrant seen for each ID. HasAppGrant reads only this
    ''' table, never _appGrants.
    ''' </summary>
    Private _appGrantHash As Hashtable
    ''' <summary>
    ''' Keyed by app name with default Hashtable string equality, so lookups through HasAppGrantName
    ''' are case-sensitive. The first row wins for each name.
    ''' </summary>
    Private _appGrantNameHash As Hashtable
    Private _tabGrants As List(Of Users.TabGrant)
    ''' <summary>
    ''' Same first-row-wins scheme as the app hashes, keyed by TabID here and by tab name in
    ''' _tabGrantNameHash.
    ''' </summary>
    Private _tabGrantHash As Hashtable
    Private _tabGrantNameHash As Hashtable
    Private _permissionGrants As List(Of Users.PermissionGrant)
    ''' <summary>
    ''' Distinct permission IDs that HasPermission searches. _permissionGrants keeps every row.
    ''' </summary>
    Private _permissionIDs As List(Of Integer)
    Private _objectGrants As List(Of Users.ObjectGrant)
    ''' <summary>
    ''' Keyed by ObjectID with the first grant row per object. HasObjectGrant and HasRecordAccess
    ''' read their create, read, update and delete flags from here.
    ''' </summary>
    Private _objectGrantHash As Hashtable
    ''' <summary>
    ''' Keyed by object name, with case-sensitive matching and the first row winning, for
    ''' HasObjectGrantName.
    ''' </summary>
    Private _objectGrantNameHash As Hashtable
    Private _daylightSavingTimeDates As List(Of TimeZones.DaylightSavingTimeDate)
    ''' <summary>
    ''' Maps label Name to display text. It stays Nothing until LoadTranslatedLabels runs, and
    ''' GetTranslatedLabel needs it to be set.
    ''' </summary>
    Private _translatedLabels As Dictionary(Of String, String)

#End Region

#Region "Properties"

    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return _name
        End Get
    End Property

    Public Property Description As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property

    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property

    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property

    Public ReadOnly Property CreatedDate As Date
        Get
            Return _createdDate
        End Get
    End Property

    Public ReadOnly Property LastModifiedDate As Date
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Public ReadOnly Property LastLoginDate As Date
        Get
            Return _lastLoginDate
        End Get
    End Property

    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public ReadOnly Property IsLocked As Boolean
        Get
            Return _isLocked
        End Get
    End Property

    Public Property IsDeveloper As Boolean
        Get
            Return _isDeveloper
        End Get
        Set(ByVal value As Boolean)
            _isDeveloper = value
        End Set
    End Property

    Public Property Firstname As String
        Get
            Return _firstname
        End Get
        Set(ByVal value As String)
            _firstname = value
        End Set
    End Property

    Public Property Lastname As String
        Get
            Return _lastname
        End Get
        Set(ByVal value As String)
            _lastname = value
        End Set
    End Property

    Public Property UserName As String
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _phone
        End Get
        Set(ByVal value As String)
            _phone = value
        End Set
    End Property

    Public Property Email As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property

    Public Property UserTypeID As Integer
        Get
            Return _userTypeID
        End Get
        Set(ByVal value As Integer)
            _userTypeID = value
        End Set
    End Property

    Public Property UserRoleID As Integer
        Get
            Return _userRoleID
        End Get
        Set(ByVal value As Integer)
            _userRoleID = value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not change HasCallCenter, which depends only on the loaded access rows.
    ''' </summary>
    Public Property CallCenterID As Integer
        Get
            Return _callcenterID
        End Get
        Set(ByVal value As Integer)
            _callcenterID = value
        End Set
    End Property

    Public Property ManagerID As Integer
        Get
            Return _managerID
        End Get
        Set(ByVal value As Integer)
            _managerID = value
        End Set
    End Property

    Public Property AgentTypeID As Integer
        Get
            Return _agentTypeID
        End Get
        Set(ByVal value As Integer)
            _agentTypeID = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the ID does not refresh TimeZone__ServerTimezoneID, and the date conversions use
    ''' only that field.
    ''' </summary>
    Public Property TimeZoneID As Integer
        Get
            Return _timeZoneID
        End Get
        Set(ByVal value As Integer)
            _timeZoneID = value
        End Set
    End Property

    Public Property LanguageID As Integer
        Get
            Return _languageID
        End Get
        Set(ByVal value As Integer)
            _languageID = value
        End Set
    End Property

    Public Property LocaleID As Integer
        Get
            Return _localeID
        End Get
        Set(ByVal value As Integer)
            _localeID = value
        End Set
    End Property

    Public Property AssociatedGroupID As Integer
        Get
            Return _associatedGroupID
        End Get
        Set(ByVal value As Integer)
            _associatedGroupID = value
        End Set
    End Property

    Public ReadOnly Property UserType__Name As String
        Get
            Return _userType__Name
        End Get
    End Property

    Public ReadOnly Property UserType__Label As String
        Get
            Return _userType__Label
        End Get
    End Property

    Public ReadOnly Property UserRole__Name As String
        Get
            Return _userRole__Name
        End Get
    End Property

    Public ReadOnly Property UserRole__Label As String
        Get
            Return _userRole__Label
        End Get
    End Property

    Public ReadOnly Property UserRole__AssociatedGroupID As Integer
        Get
            Return _userRole__AssociatedGroupID
        End Get
    End Property

    Public ReadOnly Property CallCenter__Name As String
        Get
            Return _callCenter__Name
        End Get
    End Property

    Public ReadOnly Property CallCenter__Label As String
        Get
            Return _callCenter__Label
        End Get
    End Property

    Public ReadOnly Property CallCenter__Code As String
        Get
            Return _callCenter__Code
        End Get
    End Property

    Public ReadOnly Property CallCenter__CurrencyIsoCode As String
        Get
            Return _callCenter__CurrencyIsoCode
        End Get
    End Property

    Public ReadOnly Property Manager__Name As String
        Get
            Return _manager__Name
        End Get
    End Property

    Public ReadOnly Property AgentType__Name As String
        Get
            Return _agentType__Name
        End Get
    End Property

    Public ReadOnly Property AgentType__Label As String
        Get
            Return _agentType__Label
        End Get
    End Property

    Public ReadOnly Property AgentType__EmailSupportEmailServiceAddressID As Integer
        Get
            Return _agentType__EmailSupportEmailServiceAddressID
        End Get
    End Property

    Public ReadOnly Property AgentType__EmailSupportEmailServiceAddress__GuID As String
        Get
            Return _agentType__EmailSupportEmailServiceAddress__GuID
        End Get
    End Property

    Public ReadOnly Property AgentType__EmailSupportEmailServiceAddress__Name As String
        Get
            Return _agentType__EmailSupportEmailServiceAddress__Name
        End Get
    End Property

    Public ReadOnly Property AgentType__EmailSupportEmailServiceAddress__RoutingEmailLocal As String
        Get
            Return _agentType__EmailSupportEmailServiceAddress__RoutingEmailLocal
        End Get
    End Property

    Public ReadOnly Property AgentType__EmailSupportEmailServiceAddress__RoutingEmailDomain As String
        Get
            Return _agentType__EmailSupportEmailServiceAddress__RoutingEmailDomain
        End Get
    End Property

    Public ReadOnly Property TimeZone__Name As String
        Get
            Return _timeZone__Name
        End Get
    End Property

    Public ReadOnly Property TimeZone__Label As String
        Get
            Return _timeZone__Label
        End Get
    End Property

    Public ReadOnly Property TimeZone__Offset As Double
        Get
            Return _timeZone__Offset
        End Get
    End Property

    Public ReadOnly Property TimeZone__ServerTimezoneID As String
        Get
            Return _timeZone__ServerTimezoneID
        End Get
    End Property

    Public ReadOnly Property Language__Name As String
        Get
            Return _language__Name
        End Get
    End Property

    Public ReadOnly Property Language__Label As String
        Get
            Return _language__Label
        End Get
    End Property

    Public ReadOnly Property Language__Code As String
        Get
            Return _language__Code
        End Get
    End Property

    Public ReadOnly Property Locale__Name As String
        Get
            Return _locale__Name
        End Get
    End Property

    Public ReadOnly Property Locale__Label As String
        Get
            Return _locale__Label
        End Get
    End Property

    Public ReadOnly Property Locale__DateFormat As String
        Get
            Return _locale__DateFormat
        End Get
    End Property

    Public ReadOnly Property Locale__TimeFormat As String
        Get
            Return _locale__TimeFormat
        End Get
    End Property

    Public ReadOnly Property Locale__CultureName As String
        Get
            Return _locale__CultureName
        End Get
    End Property

    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property

    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

    ''' <summary>
    ''' Returns the list itself rather than a copy. Callers that add or remove items change what is
    ''' displayed but not HasCallCenter, which reads _callcenterIDs.
    ''' </summary>
    Public ReadOnly Property CallCenterAccesses As List(Of Users.CallCenterAccess)
        Get
            Return _callcenterAccesses
        End Get
    End Property

    ''' <summary>
    ''' Editing this returned list leaves HasAppGrant and HasAppGrantName unchanged, because they
    ''' read the hash tables built at load time.
    ''' </summary>
    Public ReadOnly Property AppGrants As List(Of Users.AppGrant)
        Get
            Return _appGrants
        End Get
    End Property

    Public ReadOnly Property TabGrants As List(Of Users.TabGrant)
        Get
            Return _tabGrants
        End Get
    End Property

    Public ReadOnly Property PermissionGrants As List(Of Users.PermissionGrant)
        Get
            Return _permissionGrants
        End Get
    End Property

    Public ReadOnly Property ObjectGrants As List(Of Users.ObjectGrant)
        Get
            Return _objectGrants
        End Get
    End Property

#End Region

#Region "Methods"

    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID

        _callcenterAccesses = New List(Of Users.CallCenterAccess)
        _callcenterIDs = New List(Of Integer)
        _appGrants = New List(Of Users.AppGrant)
        _appGrantHash = New Hashtable
        _appGrantNameHash = New Hashtable
        _tabGrants = New List(Of Users.TabGrant)
        _tabGrantHash = New Hashtable
        _tabGrantNameHash = New Hashtable
        _permissionGrants = New List(Of Users.PermissionGrant)
        _permissionIDs = New List(Of Integer)
        _objectGrants = New List(Of Users.ObjectGrant)
        _objectGrantHash = New Hashtable
        _objectGrantNameHash = New Hashtable

        OnLoad()
    End Sub

    ''' <summary>
    ''' Loads the full profile in a fixed order. LoadDataRow first sets _ID and _languageID, and the
    ''' grant and label loaders then query by that ID and language. _connectionString,
    ''' _currentuserID, _ID and every grant collection must already be set up, or the Add calls
    ''' fail. Calling it twice appends duplicate rows to the lists, while the hashes keep their
    ''' first entries.
    ''' </summary>
    Private Sub OnLoad()

        Dim userbal As New Users(_connectionString, _currentuserID)
        Dim currentdr As DataRow = userbal.GetUser(_ID)

        ' No matching row skips every child load, leaving the collections empty and
        ' _translatedLabels Nothing.
        If currentdr IsNot Nothing Then

            'Record Load
            LoadDataRow(currentdr)

            'Child Records
            LoadCallCenterAccesses()

            'Record Grants
            LoadAppGrants()
            LoadTabGrants()
            LoadPermissionGrants()
            LoadObjectGrants()

            'Translated Labels
            LoadTranslatedLabels()

        Else
            _ID = 0
        End If


    End Sub


    ''' <summary>
    ''' Copies one user row into the fields. Text columns go through ToString and Trim, so a DBNull
    ''' becomes an empty string. Numeric, date and boolean columns are assigned only when IsNumeric
    ''' succeeds or the value is not DBNull; otherwise the field keeps its prior value, which is 0,
    ''' Date.MinValue or False on a fresh object. Every column named here must exist in the row, or
    ''' indexing throws.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)

        If IsNumeric(dr("id")) Then _ID = CType(dr("id"), Integer)
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        If IsNumeric(dr("ownerID")) Then _ownerID = CType(dr("ownerID"), Integer)
        If IsNumeric(dr("createdByID")) Then _createdByID = CType(dr("createdByID"), Integer)
        If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = CType(dr("lastModifiedByID"), Integer)
        If Not IsDBNull(dr("createdDate")) Then _createdDate = CType(dr("createdDate"), Date)
        If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CType(dr("lastModifiedDate"), Date)
        If Not IsDBNull(dr("lastLoginDate")) Then _lastLoginDate = CType(dr("lastLoginDate"), Date)
        If Not IsDBNull(dr("isActive")) Then _isActive = CType(dr("isActive"), Boolean)
        If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CType(dr("isDeleted"), Boolean)
        If Not IsDBNull(dr("isLocked")) Then _isLocked = CType(dr("isLocked"), Boolean)
        If Not IsDBNull(dr("isDeveloper")) Then _isDeveloper = CType(dr("isDeveloper"), Boolean)
        _firstname = Trim(dr("firstname").ToString)
        _lastname = Trim(dr("lastname").ToString)
        _username = Trim(dr("username").ToString)
        _password = Trim(dr("password").ToString)
        _phone = Trim(dr("phone").ToString)
        _email = Trim(dr("email").ToString)
        If IsNumeric(dr("userTypeID")) Then _userTypeID = CType(dr("userTypeID"), Integer)
        If IsNumeric(dr("userRoleID")) Then _userRoleID = CType(dr("userRoleID"), Integer)
        If IsNumeric(dr("callcenterID")) Then _callcenterID = CType(dr("callcenterID"), Integer)
        If IsNumeric(dr("managerID")) Then _managerID = CType(dr("managerID"), Integer)
        If IsNumeric(dr("agentTypeID")) Then _agentTypeID = CType(dr("agentTypeID"), Integer)
        If IsNumeric(dr("timeZoneID")) Then _timeZoneID = CType(dr("timeZoneID"), Integer)
        If IsNumeric(dr("languageID")) Then _languageID = CType(dr("languageID"), Integer)
        If IsNumeric(dr("localeID")) Then _localeID = CType(dr("localeID"), Integer)
        If IsNumeric(dr("associatedGroupID")) Then _associatedGroupID = CType(dr("associatedGroupID"), Integer)


        _userType__Name = Trim(dr("userType__Name").ToString)
        _userType__Label = Trim(dr("userType__Label").ToString)
        _userRole__Name = Trim(dr("userRole__Name").ToString)
        _userRole__Label = Trim(dr("userRole__Label").ToString)
        ' Read from a lowercase "userrole__" column name. DataRow lookup falls back to
        ' case-insensitive matching, so this resolves as long as no other column differs only by
        ' case.
        If IsNumeric(dr("userrole__associatedGroupID")) Then _userRole__AssociatedGroupID = CType(dr("userrole__associatedGroupID"), Integer)
        _callCenter__Name = Trim(dr("callCenter__Name").ToString)
        _callCenter__Label = Trim(dr("callCenter__Label").ToString)
        _callCenter__Code = Trim(dr("callCenter__Code").ToString)
        _callCenter__CurrencyIsoCode = Trim(dr("callCenter__CurrencyIsoCode").ToString)
        _manager__Name = Trim(dr("manager__Name").ToString)
        _agentType__Name = Trim(dr("agentType__Name").ToString)
        _agentType__Label = Trim(dr("agentType__Label").ToString)

        If IsNumeric(dr("agentType__EmailSupportEmailServiceAddressID")) Then _agentType__EmailSupportEmailServiceAddressID = CType(dr("agentType__EmailSupportEmailServiceAddressID"), Integer)
        _agentType__EmailSupportEmailServiceAddress__GuID = Trim(dr("agentType__EmailSupportEmailServiceAddress__GuID").ToString)
        _agentType__EmailSupportEmailServiceAddress__Name = Trim(dr("agentType__EmailSupportEmailServiceAddress__Name").ToString)
        _agentType__EmailSupportEmailServiceAddress__RoutingEmailLocal = Trim(dr("agentType__EmailSupportEmailServiceAddress__RoutingEmailLocal").ToString)
        _agentType__EmailSupportEmailServiceAddress__RoutingEmailDomain = Trim(dr("agentType__EmailSupportEmailServiceAddress__RoutingEmailDomain").ToString)
        _timeZone__Name = Trim(dr("timeZone__Name").ToString)
        _timeZone__Label = Trim(dr("timeZone__Label").ToString)
        ' Kept as a Double so fractional offsets survive. For example, "-5.5" loads as -5.5. The
        ' date conversions below use the server zone id, not this value.
        If IsNumeric(dr("timeZone__Offset")) Then _timeZone__Offset = CType(dr("timeZone__Offset"), Double)
        _timeZone__ServerTimezoneID = Trim(dr("timeZone__ServerTimezoneID").ToString)
        _language__Name = Trim(dr("language__Name").ToString)
        _language__Label = Trim(dr("language__Label").ToString)
        _language__Code = Trim(dr("language__Code").ToString)
        _locale__Name = Trim(dr("locale__Name").ToString)
        _locale__Label = Trim(dr("locale__Label").ToString)
        _locale__DateFormat = Trim(dr("locale__DateFormat").ToString)
        _locale__TimeFormat = Trim(dr("locale__TimeFormat").ToString)
        _locale__CultureName = Trim(dr("locale__CultureName").ToString)
        _owner__Name = Trim(dr("owner__Name").ToString)
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
    End Sub


    ''' <summary>
    ''' Builds _permissionGrants from every row and _permissionIDs as a distinct set. For example,
    ''' rows with permissionID 4, 4 and 9 give three grants but IDs {4, 9}. A missing permissionID
    ''' is stored as 0.
    ''' </summary>
    Private Sub LoadPermissionGrants()

        Dim userbal As New Users(_connectionString, _currentuserID)
        Dim table As DataTable = userbal.GetPermissionGrants(_ID)
        For Each dr As DataRow In table.Rows
            Dim permissiongrant As New Users.PermissionGrant
            permissiongrant.ID = If(IsNumeric(dr("ID")), CType(dr("ID"), Integer), 0)
            permissiongrant.PermissionID = If(IsNumeric(dr("permissionID")), CType(dr("permissionID"), Integer), 0)
            permissiongrant.Permission__Name = dr("permission__Name").ToString
            _permissionGrants.Add(permissiongrant)
            If Not _permissionIDs.Contains(permissiongrant.PermissionID) Then
                _permissionIDs.Add(permissiongrant.PermissionID)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the object grant list and both lookup hashes. When create, read, update or delete is
    ''' DBNull, that flag keeps whatever a new ObjectGrant starts with. If two rows share an
    ''' ObjectID, only the first row's flags are used by HasObjectGrant.
    ''' </summary>
    Private Sub LoadObjectGrants()

        Dim userbal As New Users(_connectionString, _currentuserID)
        Dim table As DataTable = userbal.GetObjectGrants(_ID)
        For Each dr As DataRow In table.Rows
            Dim objectgrant As New Users.ObjectGrant
            objectgrant.ID = If(IsNumeric(dr("ID")), CType(dr("ID"), Integer), 0)
            objectgrant.ObjectID = If(IsNumeric(dr("objectID")), CType(dr("objectID"), Integer), 0)
            objectgrant.Object__Name = dr("object__Name").ToString
            If Not IsDBNull(dr("create")) Then objectgrant.Create = CType(dr("create"), Boolean)
            If Not IsDBNull(dr("read")) Then objectgrant.Read = CType(dr("read"), Boolean)
            If Not IsDBNull(dr("update")) Then objectgrant.Update = CType(dr("update"), Boolean)
            If Not IsDBNull(dr("delete")) Then objectgrant.Delete = CType(dr("delete"), Boolean)
            _objectGrants.Add(objectgrant)
            If Not _objectGrantHash.ContainsKey(objectgrant.ObjectID) Then
                _objectGrantHash.Add(objectgrant.ObjectID, objectgrant)
            End If
            If Not _objectGrantNameHash.ContainsKey(objectgrant.Object__Name) Then
                _objectGrantNameHash.Add(objectgrant.Object__Name, objectgrant)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Translates app labels in place in the DataTable before converting rows, so App__Label
    ''' already holds the user's language text when copied into each AppGrant. Apps with no
    ''' translation keep the label the query returned.
    ''' </summary>
    Private Sub LoadAppGrants()

        Dim userbal As New Users(_connectionString, _currentuserID)
        Dim table As DataTable = userbal.GetAppGrants(_ID)
        'Load App Labels
        Dim translationbal As New Translations(_connectionString, _currentuserID)
        Dim applabels As Dictionary(Of Integer, Translations.TranslationLabel) = translationbal.GetTranslationDictionaryByObjectName(_languageID, "App")
        For Each dr As DataRow In table.Rows
            ' This pass casts AppID directly, so every row must carry a numeric AppID, even though
            ' the later pass tolerates non-numeric values.
            If applabels.ContainsKey(CType(dr("AppID"), Integer)) Then
                dr("App__Label") = applabels.Item(CType(dr("AppID"), Integer)).Label()
            End If
        Next
        'End app labels
        For Each dr As DataRow In table.Rows
            Dim appgrant As New Users.AppGrant
            appgrant.ID = If(IsNumeric(dr("ID")), CType(dr("ID"), Integer), 0)
            appgrant.AppID = If(IsNumeric(dr("AppID")), CType(dr("AppID"), Integer), 0)
            appgrant.App__Name = dr("App__Name").ToString
            appgrant.App__Label = dr("App__Label").ToString
            appgrant.App__Target = dr("App__Target").ToString
            appgrant.App__URL = dr("App__URL").ToString
            ' Order and IsHidden fall back to 0 and False when the column is empty, so unordered
            ' apps sort together at 0 for callers that sort.
            appgrant.Order = If(IsNumeric(dr("Order")), CType(dr("Order"), Integer), 0)
            appgrant.IsHidden = If(Not IsDBNull(dr("IsHidden")), CType(dr("IsHidden"), Boolean), False)
            _appGrants.Add(appgrant)
            If Not _appGrantHash.Contains(appgrant.AppID) Then
                _appGrantHash.Add(appgrant.AppID, appgrant)
            End If
            If Not _appGrantNameHash.Contains(appgrant.App__Name) Then
                _appGrantNameHash.Add(appgrant.App__Name, appgrant)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Mirrors LoadAppGrants for tabs. TabID-keyed translations overwrite Tab__Label in the table
    ''' first, then each row becomes a TabGrant and is indexed by ID and name with the first row
    ''' winning.
    ''' </summary>
    Private Sub LoadTabGrants()

        'Load Tab Labels
        Dim objectbal As New Objects(_connectionString, _currentuserID)
        Dim tabcore As New Users(_connectionString, _currentuserID)
        Dim tabtable As DataTable = tabcore.GetTabGrants(_ID)
        Dim translationbal As New Translations(_connectionString, _currentuserID)
        Dim tablabels As Dictionary(Of Integer, Translations.TranslationLabel) = translationbal.GetTranslationDictionaryByObjectName(_languageID, "Tab")
        For Each dr As DataRow In tabtable.Rows
            ' As in the app loader, TabID is cast without a numeric check here.
            If tablabels.ContainsKey(CType(dr("TabID"), Integer)) Then
                dr("Tab__Label") = tablabels.Item(CType(dr("TabID"), Integer)).Label()
            End If
        Next
        'End tab labels

        For Each dr As DataRow In tabtable.Rows
            Dim tabgrant As New Users.TabGrant
            tabgrant.ID = If(IsNumeric(dr("ID")), CType(dr("ID"), Integer), 0)
            tabgrant.TabID = If(IsNumeric(dr("TabID")), CType(dr("TabID"), Integer), 0)
            tabgrant.Tab__Name = dr("Tab__Name").ToString
            tabgrant.Tab__Label = dr("Tab__Label").ToString
            tabgrant.Tab__Target = dr("Tab__Target").ToString
            tabgrant.Tab__URL = dr("Tab__URL").ToString
            tabgrant.Order = If(IsNumeric(dr("Order")), CType(dr("Order"), Integer), 0)
            tabgrant.IsHidden = If(Not IsDBNull(dr("IsHidden")), CType(dr("IsHidden"), Boolean), False)
            _tabGrants.Add(tabgrant)
            If Not _tabGrantHash.Contains(tabgrant.TabID) Then
                _tabGrantHash.Add(tabgrant.TabID, tabgrant)
            End If
            If Not _tabGrantNameHash.Contains(tabgrant.Tab__Name) Then
                _tabGrantNameHash.Add(tabgrant.Tab__Name, tabgrant)
            End If
        Next

    End Sub

    Private Sub LoadCallCenterAccesses()

        Dim userbal As New Users(_connectionString, _currentuserID)
        Dim table As DataTable = userbal.GetCallCenterAccesses(_ID)
        For Each dr As DataRow In table.Rows
            Dim cca As New Users.CallCenterAccess
            cca.ID = If(IsNumeric(dr("ID")), CType(dr("ID"), Integer), 0)
            cca.CallCenterID = If(IsNumeric(dr("callcenterID")), CType(dr("callcenterID"), Integer), 0)
            cca.CallCenter__Name = dr("callcenter__Name").ToString
            cca.CallCenter__Code = dr("callcenter__Code").ToString
            _callcenterAccesses.Add(cca)
            If Not _callcenterIDs.Contains(cca.CallCenterID) Then
                _callcenterIDs.Add(cca.CallCenterID)
            End If
        Next

    End Sub


    ''' <summary>
    ''' Builds the Name-to-text map behind GetTranslatedLabel. It loads active system Label records,
    ''' converts their HTML to plain text with newlines turned into &lt;br/&gt;, and then overwrites
    ''' each label with its translation in the user's language where one exists. Translated text
    ''' replaces the converted text, so it is not passed through ParseHTMLString.
    ''' </summary>
    Private Sub LoadTranslatedLabels()
        Dim labels As New Dictionary(Of String, String)
        Dim objectbal As New Objects(_connectionString, _currentuserID)

        'Compile Filters
        Dim filters As New List(Of String)
        Dim filterhash As New Hashtable
        filters.Add("IsActive=1")
        filters.Add("IsSystem=1")

        'Get Object Records
        Dim table As DataTable = objectbal.GetObjectRecords("Label", "*", String.Join(" And ", filters.ToArray()), filterhash)
        For Each row As DataRow In table.Rows
            row("Label") = Replace(Tools.ParseHTMLString(row("Label").ToString, Tools.StringType.Text), Environment.NewLine, "<br/>")
        Next
        Dim labelidlist As New List(Of Integer)
        For Each row As DataRow In table.Rows
            ' Collects the IDs so the translation lookup is limited to these labels. This cast
            ' requires each ID to be non-null.
            labelidlist.Add(CType(row("ID"), Integer))
        Next

        'Translations
        Dim translationbal As New Translations(_connectionString, _currentuserID)
        Dim labeltranslations As Dictionary(Of Integer, Translations.TranslationLabel) = translationbal.GetTranslationDictionaryByObjectName(LanguageID, "Label", labelidlist)
        For Each labelrow As DataRow In table.Rows
            If labeltranslations.ContainsKey(CType(labelrow("ID"), Integer)) Then
                labelrow("Label") = labeltranslations.Item(CType(labelrow("ID"), Integer)).Label
            End If
        Next

        'Append Translations
        For Each dr As DataRow In table.Rows
            ' Dictionary.Add throws ArgumentException if two labels share the same Name, which
            ' aborts the whole load. Names differing only by case are accepted as separate keys.
            labels.Add(dr("Name").ToString(), dr("Label").ToString())
        Next

        _translatedLabels = labels
    End Sub


    ''' <summary>
    ''' Converts the enum to its Integer value and checks it against the loaded permission ID set.
    ''' </summary>
    Public Function HasPermission(ByVal permissionName As Enums.Permissions) As Boolean
        Return HasPermission(CInt(permissionName))
    End Function

    Public Function HasPermission(ByVal permissionID As Integer) As Boolean
        ' A List scan over the distinct IDs. It is false for every ID before LoadPermissionGrants
        ' has run.
        Return _permissionIDs.Contains(permissionID)
    End Function

    Public Function HasAppGrant(ByVal appID As Integer) As Boolean
        Return _appGrantHash.ContainsKey(appID)
    End Function

    Public Function HasAppGrantName(ByVal appName As String) As Boolean
        Return _appGrantNameHash.ContainsKey(appName)
    End Function

    Public Function HasTabGrant(ByVal tabID As Integer) As Boolean
        Return _tabGrantHash.ContainsKey(tabID)
    End Function

    Public Function HasTabGrantName(ByVal tabName As String) As Boolean
        Return _tabGrantNameHash.ContainsKey(tabName)
    End Function

    Public Function HasCallCenter(ByVal callcenterID As Integer) As Boolean
        Return _callcenterIDs.Contains(callcenterID)
    End Function

    ''' <summary>
    ''' Looks up the first grant row for the object and returns the flag that matches the operation.
    ''' An object with no grant, or an operation outside the four handled, returns False.
    ''' </summary>
    Public Function HasObjectGrant(ByVal objectID As Integer, ByVal operation As ObjectGrants.Operations) As Boolean
        If _objectGrantHash.ContainsKey(objectID) Then
            Dim objectgrant As Users.ObjectGrant = CType(_objectGrantHash.Item(objectID), Users.ObjectGrant)
            If operation = Global.Core.Bals.ObjectGrants.Operations.Create Then
                Return objectgrant.Create
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Read Then
                Return objectgrant.Read
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Update Then
                Return objectgrant.Update
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Delete Then
                Return objectgrant.Delete
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Same as HasObjectGrant but keyed by object name, so the match is exact and case-sensitive.
    ''' </summary>
    Public Function HasObjectGrantName(ByVal objectName As String, ByVal operation As ObjectGrants.Operations) As Boolean
        If _objectGrantNameHash.ContainsKey(objectName) Then
            Dim objectgrant As Users.ObjectGrant = CType(_objectGrantNameHash.Item(objectName), Users.ObjectGrant)
            If operation = Global.Core.Bals.ObjectGrants.Operations.Create Then
                Return objectgrant.Create
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Read Then
                Return objectgrant.Read
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Update Then
                Return objectgrant.Update
            ElseIf operation = Global.Core.Bals.ObjectGrants.Operations.Delete Then
                Return objectgrant.Delete
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' FullControl grants everything. Otherwise the object's IsAccessEnforced setting picks the
    ''' rule. When access is not enforced, only the object grant counts and ownership is ignored.
    ''' When it is enforced, Read still needs the object grant. Update and Delete are allowed for
    ''' the owner, or for a user who holds the matching object grant and whose first
    ''' GetUserRecordAccesses row names this user with IsWriteAllowed true. Example: user 7 edits a
    ''' record owned by user 9 on enforced object 3, with Update granted. The first access row is
    ''' (UserID 7, IsWriteAllowed False), so the result is False. Any other mode returns False.
    ''' </summary>
    Public Function HasRecordAccess(ByVal rec As Record, ByVal mode As Users.RecordAccessModes) As Boolean
        Dim access As Boolean = False
        If HasPermission(Enums.Permissions.FullControl) Then
            'Everything
            access = True

        Else
            'Check Is Access Enforced
            Dim objectbal As New Objects(_connectionString, _currentuserID)
            ' This is a database call on every check that lacks FullControl. The answer is not
            ' cached.
            Dim isenforced As Boolean = objectbal.GetIsAccessEnforcedByName(rec.Object__Name, Me.ID)
            If isenforced Then
                'Access Enforced
                If mode = Users.RecordAccessModes.Read Then
                    'Read Access
                    access = HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Read)

                ElseIf mode = Users.RecordAccessModes.Update Then
                    'Update Access
                    If rec.OwnerID = Me.ID Then
                        'Allowed
                        access = True
                    ElseIf HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Update) Then
                        'May be an edit record
                        Dim usercore As New Users(_connectionString, _currentuserID)
                        ' Only the first returned row is inspected. Further rows cannot grant
                        ' access.
                        Dim table As DataTable = usercore.GetUserRecordAccesses(Me.ID, rec.ObjectID, rec.ID)
                        If table.Rows.Count > 0 Then
                            If (IsNumeric(table.Rows(0)("UserID")) And Not IsDBNull(table.Rows(0)("IsWriteAllowed"))) Then
                                If CType(table.Rows(0)("UserID"), Integer) = Me.ID Then
                                    ' Under enforcement, this per-record flag decides the result
                                    ' even though the object grant already allows Update.
                                    access = CType(table.Rows(0)("IsWriteAllowed"), Boolean)
                                End If
                            End If
                        End If
                    End If

                ElseIf mode = Users.RecordAccessModes.Delete Then
                    'Delete Access
                    If rec.OwnerID = Me.ID Then
                        'Allowed
                        access = True
                    ElseIf HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Delete) Then
                        'May be an active record
                        Dim usercore As New Users(_connectionString, _currentuserID)
                        ' Delete checks the same IsWriteAllowed column as Update. No separate
                        ' delete flag is read from this row.
                        Dim table As DataTable = usercore.GetUserRecordAccesses(Me.ID, rec.ObjectID, rec.ID)
                        If table.Rows.Count > 0 Then
                            If (IsNumeric(table.Rows(0)("UserID")) And Not IsDBNull(table.Rows(0)("IsWriteAllowed"))) Then
                                If CType(table.Rows(0)("UserID"), Integer) = Me.ID Then
                                    access = CType(table.Rows(0)("IsWriteAllowed"), Boolean)
                                End If
                            End If
                        End If

                    End If

                End If

            Else
                'Access Not Enforced

                If mode = Users.RecordAccessModes.Read Then
                    access = HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Read)
                ElseIf mode = Users.RecordAccessModes.Update Then
                    access = HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Update)
                ElseIf mode = Users.RecordAccessModes.Delete Then
                    access = HasObjectGrant(rec.ObjectID, Global.Core.Bals.ObjectGrants.Operations.Delete)
                End If


            End If


        End If

        Return access
    End Function

    ''' <summary>
    ''' Parses the text, treats it as UTC and converts it into the user's zone. For example,
    ''' "2020-06-01 10:00" in a zone at UTC+2 with no daylight shift gives 12:00. A parse failure,
    ''' an unknown zone id, or a string whose offset makes Date.Parse return a Local-kind value all
    ''' end in the catch and return 1900-01-01.
    ''' </summary>
    Public Function GetLocalDateTime(ByVal datetimestring As String) As Date
        'Function returns the local datetime of the user
        Try
            ' Parsing uses the thread's current culture, so day/month order in the input follows
            ' that culture.
            Dim datetimeobj As Date = Date.Parse(datetimestring)
            Dim ustz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(_timeZone__ServerTimezoneID)
            Return TimeZoneInfo.ConvertTimeFromUtc(datetimeobj, ustz)
        Catch ex As Exception
            Dim nulldate As New Date(1900, 1, 1)
            Return nulldate
        End Try
    End Function

    ''' <summary>
    ''' The reverse of GetLocalDateTime: it reads the text as wall-clock time in the user's zone and
    ''' returns UTC. Times that fall in a daylight-saving gap, or text that parses as UTC-kind when
    ''' the zone is not UTC, make ConvertTimeToUtc throw, so the call returns 1900-01-01.
    ''' </summary>
    Public Function GetUTCDateTime(ByVal datetimestring As String) As Date
        'Function returns the utc datetime from the local datetime of the user
        Try
            Dim ustz As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(_timeZone__ServerTimezoneID)
            Dim datetimeobj As Date = Date.Parse(datetimestring)
            Dim utcdate As Date = TimeZoneInfo.ConvertTimeToUtc(datetimeobj, ustz)
            Return utcdate
        Catch ex As Exception
            Dim nulldate As New Date(1900, 1, 1)
            Return nulldate
        End Try
    End Function

    ''' <summary>
    ''' Joins the locale date and time patterns with a single space. It first formats under the
    ''' thread culture, then retries with the user's culture name when one is set. A culture that
    ''' cannot be created leaves the first result unchanged.
    ''' </summary>
    Public Function GetLocaleDateTimeString(ByVal mydate As Date) As String
        Dim datestring As String
        datestring = mydate.ToString(_locale__DateFormat) & " " & mydate.ToString(_locale__TimeFormat)
        If Len(Trim(_locale__CultureName)) > 0 Then
            Try
                datestring = mydate.ToString(_locale__DateFormat, CultureInfo.CreateSpecificCulture(_locale__CultureName)) & " " & mydate.ToString(_locale__TimeFormat, CultureInfo.CreateSpecificCulture(_locale__CultureName))
            Catch ex As Exception

            End Try
        End If
        Return datestring
    End Function

    ''' <summary>
    ''' Formats with the locale date pattern. A non-blank culture name is tried so month and day
    ''' names follow the user's language, for example "dd MMMM" under "fr-FR" giving "05 juin". An
    ''' invalid name keeps the thread-culture text.
    ''' </summary>
    Public Function GetLocaleDateString(ByVal mydate As Date) As String
        Dim datestring As String
        datestring = mydate.ToString(_locale__DateFormat)
        If Len(Trim(_locale__CultureName)) > 0 Then
            Try
                datestring = mydate.ToString(_locale__DateFormat, CultureInfo.CreateSpecificCulture(_locale__CultureName))
            Catch ex As Exception

            End Try
        End If
        Return datestring
    End Function

    ''' <summary>
    ''' Same fallback scheme as GetLocaleDateString, applied to the locale time pattern.
    ''' </summary>
    Public Function GetLocaleTimeString(ByVal mydate As Date) As String
        Dim datestring As String
        datestring = mydate.ToString(_locale__TimeFormat)
        If Len(Trim(_locale__CultureName)) > 0 Then
            Try
                datestring = mydate.ToString(_locale__TimeFormat, CultureInfo.CreateSpecificCulture(_locale__CultureName))
            Catch ex As Exception

            End Try
        End If
        Return datestring
    End Function

    ''' <summary>
    ''' Looks up the label by name without regard to case and returns the name itself when there is
    ''' no match. It then hands each params key and value to Tools.ReplaceString in turn. Requires
    ''' LoadTranslatedLabels to have run, since it enumerates _translatedLabels.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal labelName As String, Optional ByVal params As Dictionary(Of String, String) = Nothing) As String
        Dim newvalue As String = labelName
        ' A full scan rather than a keyed lookup, to get case-insensitive matching. If keys
        ' differing only by case both exist, the last one enumerated wins.
        For Each s As String In _translatedLabels.Keys
            If String.Compare(s, labelName, True) = 0 Then
                newvalue = _translatedLabels.Item(s)
            End If
        Next
        If params IsNot Nothing Then
            For Each paramkey As String In params.Keys
                ' Replacements are applied one after another, so a value inserted by an earlier
                ' key can be changed by a later key.
                newvalue = Tools.ReplaceString(newvalue, paramkey, params.Item(paramkey))
            Next
        End If
        Return newvalue
    End Function

#End Region

End Class
