Imports Core.Generals

''' <summary>
''' Holds one saved list view's settings, together with the keys and names of its related records,
''' as read from a single row. The setters only change this in-memory copy. The read-only properties
''' are filled only by OnLoad.
''' </summary>
Public Class ListView
    Inherits Libraries.BaseBal
    Dim _connection As New SqlClient.SqlConnection
    ''' <summary>
    ''' The connection string and user ID are kept so that OnLoad and GetTranslatedLabel can each
    ''' build their own ListViews and Translations helpers with the same values.
    ''' </summary>
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Zero means no loaded row. ID stays 0 with the short constructor, and OnLoad resets it to 0
    ''' when the lookup finds nothing, so callers can test ID &gt; 0 after construction.
    ''' </summary>
    Dim _ID As Integer = 0
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property
    ''' <summary>
    ''' Filled only by OnLoad and trimmed. It is empty when the row was not found or the column is
    ''' null, because DBNull.ToString yields an empty string.
    ''' </summary>
    Dim _guID As String = ""
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property
    Dim _name As String = ""
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Dim _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    ''' <summary>
    ''' Integer keys default to 0. OnLoad keeps that 0 when the stored value is null or not numeric.
    ''' </summary>
    Dim _ownerID As Integer = 0
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Integer)
            _ownerID = value
        End Set
    End Property
    Dim _createdByID As Integer = 0
    Public ReadOnly Property CreatedByID() As Integer
        Get
            Return _createdByID
        End Get
    End Property
    Dim _lastModifiedByID As Integer = 0
    Public ReadOnly Property LastModifiedByID() As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property
    ''' <summary>
    ''' Starts as the UTC time at which this instance was built. It is replaced only when the row's
    ''' createdDate is not null, so an unloaded or null-dated instance reports its own construction
    ''' time.
    ''' </summary>
    Dim _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    ''' <summary>
    ''' Same rule as CreatedDate: it keeps the construction-time UTC value unless the row holds a
    ''' non-null lastModifiedDate.
    ''' </summary>
    Dim _lastModifiedDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property
    ''' <summary>
    ''' Boolean flags default to False and stay False when their column is null.
    ''' </summary>
    Dim _isActive As Boolean = False
    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property
    Dim _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    ''' <summary>
    ''' Base text that GetTranslatedLabel returns when no translation exists for this ID.
    ''' </summary>
    Dim _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property
    ''' <summary>
    ''' ObjectID, CriteriaID, ComponentID and ComponentCallCenterID each have matching read-only
    ''' double-underscore name properties loaded from the same row. Changing a key through its
    ''' setter does not refresh those names.
    ''' </summary>
    Dim _objectID As Integer = 0
    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer)
            _objectID = value
        End Set
    End Property
    Dim _criteriaID As Integer = 0
    Public Property CriteriaID() As Integer
        Get
            Return _criteriaID
        End Get
        Set(ByVal value As Integer)
            _criteriaID = value
        End Set
    End Property
    Dim _componentID As Integer = 0
    Public Property ComponentID() As Integer
        Get
            Return _componentID
        End Get
        Set(ByVal value As Integer)
            _componentID = value
        End Set
    End Property
    Dim _componentCallCenterID As Integer = 0
    Public Property ComponentCallCenterID() As Integer
        Get
            Return _componentCallCenterID
        End Get
        Set(ByVal value As Integer)
            _componentCallCenterID = value
        End Set
    End Property
    Dim _isDefault As Boolean = False
    Public Property IsDefault() As Boolean
        Get
            Return _isDefault
        End Get
        Set(ByVal value As Boolean)
            _isDefault = value
        End Set
    End Property
    Dim _isSystem As Boolean = False
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal value As Boolean)
            _isSystem = value
        End Set
    End Property
    Dim _isPublic As Boolean = False
    Public Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
        Set(ByVal value As Boolean)
            _isPublic = value
        End Set
    End Property
    ''' <summary>
    ''' The default of 50 is kept when the stored recordPerPage is null or non-numeric. For example,
    ''' a null column leaves 50, while a stored 25 gives 25.
    ''' </summary>
    Dim _recordPerPage As Integer = 50
    Public Property RecordPerPage() As Integer
        Get
            Return _recordPerPage
        End Get
        Set(ByVal value As Integer)
            _recordPerPage = value
        End Set
    End Property
    ''' <summary>
    ''' Pairs with OrderByArrangement. OrderByField__Name and OrderByField__Label describe the field
    ''' this key held when the row was loaded.
    ''' </summary>
    Dim _orderByFieldID As Integer = 0
    Public Property OrderByFieldID() As Integer
        Get
            Return _orderByFieldID
        End Get
        Set(ByVal value As Integer)
            _orderByFieldID = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as the trimmed stored text, with no check of its value.
    ''' </summary>
    Dim _orderByArrangement As String = ""
    Public Property OrderByArrangement() As String
        Get
            Return _orderByArrangement
        End Get
        Set(ByVal value As String)
            _orderByArrangement = value
        End Set
    End Property
    ''' <summary>
    ''' The double-underscore properties are read-only copies of columns from the loaded row. There
    ''' is one group for each related record: object, criteria, order-by field, component,
    ''' call-center component, owner, creator and last modifier. Each is an empty string when its
    ''' column is null.
    ''' </summary>
    Dim _object__GuID As String = ""
    Public ReadOnly Property Object__GuID() As String
        Get
            Return _object__GuID
        End Get
    End Property
    Dim _object__Name As String = ""
    Public ReadOnly Property Object__Name() As String
        Get
            Return _object__Name
        End Get
    End Property
    Dim _object__Label As String = ""
    Public ReadOnly Property Object__Label() As String
        Get
            Return _object__Label
        End Get
    End Property
    Dim _object__PluralLabel As String = ""
    Public ReadOnly Property Object__PluralLabel() As String
        Get
            Return _object__PluralLabel
        End Get
    End Property
    Dim _criteria__Name As String = ""
    Public ReadOnly Property Criteria__Name() As String
        Get
            Return _criteria__Name
        End Get
    End Property
    Dim _criteria__Condition As String = ""
    Public ReadOnly Property Criteria__Condition() As String
        Get
            Return _criteria__Condition
        End Get
    End Property
    Dim _orderByField__Name As String = ""
    Public ReadOnly Property OrderByField__Name() As String
        Get
            Return _orderByField__Name
        End Get
    End Property
    Dim _orderByField__Label As String = ""
    Public ReadOnly Property OrderByField__Label() As String
        Get
            Return _orderByField__Label
        End Get
    End Property
    Dim _component__GuID As String = ""
    Public ReadOnly Property Component__GuID() As String
        Get
            Return _component__GuID
        End Get
    End Property
    Dim _component__Name As String = ""
    Public ReadOnly Property Component__Name() As String
        Get
            Return _component__Name
        End Get
    End Property
    Dim _component__Label As String = ""
    Public ReadOnly Property Component__Label() As String
        Get
            Return _component__Label
        End Get
    End Property
    Dim _componentCallCenter__GuID As String = ""
    Public ReadOnly Property ComponentCallCenter__GuID() As String
        Get
            Return _componentCallCenter__GuID
        End Get
    End Property
    Dim _componentCallCenter__Name As String = ""
    Public ReadOnly Property ComponentCallCenter__Name() As String
        Get
            Return _componentCallCenter__Name
        End Get
    End Property
    Dim _componentCallCenter__Label As String = ""
    Public ReadOnly Property ComponentCallCenter__Label() As String
        Get
            Return _componentCallCenter__Label
        End Get
    End Property
    Dim _owner__GuID As String = ""
    Public ReadOnly Property Owner__GuID() As String
        Get
            Return _owner__GuID
        End Get
    End Property
    Dim _owner__Name As String = ""
    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get
    End Property
    Dim _createdBy__GuID As String = ""
    Public ReadOnly Property CreatedBy__GuID() As String
        Get
            Return _createdBy__GuID
        End Get
    End Property
    Dim _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Dim _lastModifiedBy__GuID As String = ""
    Public ReadOnly Property LastModifiedBy__GuID() As String
        Get
            Return _lastModifiedBy__GuID
        End Get
    End Property
    Dim _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

    ''' <summary>
    ''' Builds an unloaded instance: every field keeps its default and ID is 0.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' The connection string, user ID and ID must be assigned before OnLoad runs. OnLoad builds its
    ''' ListViews helper from _connectionString and _currentuserID and looks up _ID.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        '-- onload
        OnLoad()
    End Sub
    ''' <summary>
    ''' Copies one row into the fields. Text columns are trimmed, and null text becomes an empty
    ''' string. Integer columns go through IsNumeric, so null or non-numeric values leave the
    ''' default. Date and Boolean columns are converted only when not DBNull. Every column named
    ''' here must exist in the row, or the DataRow indexer throws.
    ''' </summary>
    Private Sub OnLoad()
        '-- get from view
        Dim objListViews As New ListViews(_connectionString, _currentuserID)
        ' A result of Nothing means no list view has this ID, which sends control to the branch
        ' that resets _ID.
        Dim dr As DataRow = objListViews.GetListView(_ID)
        If dr IsNot Nothing Then
            _guID = Trim(dr("guID").ToString)
            _name = Trim(dr("name").ToString)
            _description = Trim(dr("description").ToString)
            ' IsNumeric returns False for DBNull, so a null key leaves the field at 0 instead of
            ' making CInt throw.
            If IsNumeric(dr("ownerID")) Then
                _ownerID = CInt(dr("ownerID"))
            End If
            If IsNumeric(dr("createdByID")) Then
                _createdByID = CInt(dr("createdByID"))
            End If
            If IsNumeric(dr("lastModifiedByID")) Then
                _lastModifiedByID = CInt(dr("lastModifiedByID"))
            End If
            ' CDate and CBool throw on DBNull, which is why these columns are checked before
            ' conversion.
            If Not IsDBNull(dr("createdDate")) Then
                _createdDate = CDate(dr("createdDate"))
            End If
            If Not IsDBNull(dr("lastModifiedDate")) Then
                _lastModifiedDate = CDate(dr("lastModifiedDate"))
            End If
            If Not IsDBNull(dr("isActive")) Then
                _isActive = CBool(dr("isActive"))
            End If
            If Not IsDBNull(dr("isDeleted")) Then
                _isDeleted = CBool(dr("isDeleted"))
            End If
            _label = Trim(dr("label").ToString)
            If IsNumeric(dr("objectID")) Then
                _objectID = CInt(dr("objectID"))
            End If
            If IsNumeric(dr("criteriaID")) Then
                _criteriaID = CInt(dr("criteriaID"))
            End If
            If IsNumeric(dr("componentID")) Then
                _componentID = CInt(dr("componentID"))
            End If
            If IsNumeric(dr("componentCallCenterID")) Then
                _componentCallCenterID = CInt(dr("componentCallCenterID"))
            End If
            If Not IsDBNull(dr("isDefault")) Then
                _isDefault = CBool(dr("isDefault"))
            End If
            If Not IsDBNull(dr("isSystem")) Then
                _isSystem = CBool(dr("isSystem"))
            End If
            If Not IsDBNull(dr("isPublic")) Then
                _isPublic = CBool(dr("isPublic"))
            End If
            If IsNumeric(dr("recordPerPage")) Then
                _recordPerPage = CInt(dr("recordPerPage"))
            End If
            If IsNumeric(dr("orderByFieldID")) Then
                _orderByFieldID = CInt(dr("orderByFieldID"))
            End If
            _orderByArrangement = Trim(dr("orderByArrangement").ToString)
            _object__GuID = Trim(dr("object__GuID").ToString)
            _object__Name = Trim(dr("object__Name").ToString)
            _object__Label = Trim(dr("object__Label").ToString)
            _object__PluralLabel = Trim(dr("object__PluralLabel").ToString)
            _criteria__Name = Trim(dr("criteria__Name").ToString)
            _criteria__Condition = Trim(dr("criteria__Condition").ToString)
            _orderByField__Name = Trim(dr("orderByField__Name").ToString)
            _orderByField__Label = Trim(dr("orderByField__Label").ToString)
            _component__GuID = Trim(dr("component__GuID").ToString)
            _component__Name = Trim(dr("component__Name").ToString)
            _component__Label = Trim(dr("component__Label").ToString)
            _componentCallCenter__GuID = Trim(dr("componentCallCenter__GuID").ToString)
            _componentCallCenter__Name = Trim(dr("componentCallCenter__Name").ToString)
            _componentCallCenter__Label = Trim(dr("componentCallCenter__Label").ToString)
            _owner__GuID = Trim(dr("owner__GuID").ToString)
            _owner__Name = Trim(dr("owner__Name").ToString)
            _createdBy__GuID = Trim(dr("createdBy__GuID").ToString)
            _createdBy__Name = Trim(dr("createdBy__Name").ToString)
            _lastModifiedBy__GuID = Trim(dr("lastModifiedBy__GuID").ToString)
            _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
        Else
            ' Resetting ID to 0 marks the instance as not found, while every other field keeps its
            ' default.
            _ID = 0
        End If
    End Sub
    ''' <summary>
    ''' Cache for GetTranslatedLabel. It is empty until the first call.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    ''' <summary>
    ''' 取得翻譯標籤
    ''' </summary>
    ''' <param name="translateToLanguageID">翻譯到的語系編號</param>
    ''' <returns>翻譯後的標籤</returns>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' A blank cache or a different language triggers the lookup. If _label is blank and no
        ' translation exists, the cache stays blank and every call queries again.
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            _translatedLabel = _label
            ' The translation lookup takes a list of IDs and returns a dictionary keyed by ID.
            ' Only this instance's ID is sent.
            Dim IDs As New List(Of Integer)
            IDs.Add(_ID)
            Dim objTranslations As New Translations(_connectionString, _currentuserID)
            Dim translationLabels As Dictionary(Of Integer, Translations.TranslationLabel) = objTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "ListView", IDs)
            ' With no entry for _ID, the cache keeps the untranslated _label set just above. For
            ' example, Label "Open cases" with no translation returns "Open cases".
            If translationLabels.ContainsKey(_ID) Then _
                _translatedLabel = translationLabels(_ID).Label
        End If
        Return _translatedLabel
    End Function
End Class
