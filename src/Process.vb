Imports Core.Libraries

''' <summary>
''' Holds one process definition. The constructor that takes an ID fills every field from
''' Processes.GetProcess at once; the other constructor leaves every field at its default.
''' Properties whose names contain a double underscore are read-only and change only when a row is
''' loaded.
''' </summary>
Public Class Process
    Inherits BaseBal

#Region "Properties"
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed to the Processes and Translations instances this class creates, together with the
    ''' connection string.
    ''' </summary>
    Private _currentuserID As Int32 = 0

    ''' <summary>
    ''' Keeps the ID given to the constructor after a load that finds a row, and is reset to 0 when
    ''' none is found. A value of 0 therefore means no record was loaded.
    ''' </summary>
    Private _ID As Int32 = 0
    Public ReadOnly Property ID() As Int32
        Get
            Return _ID
        End Get
    End Property
    Private _guID As String = ""
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property
    Private _name As String = ""
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Private _ownerID As Int32 = 0
    Public Property OwnerID() As Int32
        Get
            Return _ownerID
        End Get
        Set(ByVal value As Int32)
            _ownerID = value
        End Set
    End Property
    Private _createdByID As Int32 = 0
    Public ReadOnly Property CreatedByID() As Int32
        Get
            Return _createdByID
        End Get
    End Property
    Private _lastModifiedByID As Int32 = 0
    Public ReadOnly Property LastModifiedByID() As Int32
        Get
            Return _lastModifiedByID
        End Get
    End Property
    ''' <summary>
    ''' Holds the UTC time at which the object was built, unless a loaded row has a non-null
    ''' createdDate. _lastModifiedDate below follows the same rule.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createddate
        End Get
    End Property
    Private _lastModifiedDate As Date = Date.UtcNow
    Public ReadOnly Property LastModifiedDate() As Date
        Get
            Return _lastModifiedDate
        End Get
    End Property
    Private _isActive As Boolean = False
    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property
    Private _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    Private _isSystem As Boolean = False
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal value As Boolean)
            _isSystem = value
        End Set
    End Property
    ''' <summary>
    ''' The untranslated label from the loaded row. GetTranslatedLabel returns it when no
    ''' translation is found.
    ''' </summary>
    Private _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
        End Set
    End Property
    Private _objectID As Int32 = 0
    Public Property ObjectID() As Int32
        Get
            Return _objectID
        End Get
        Set(ByVal value As Int32)
            _objectID = value
        End Set
    End Property
    Private _criteriaID As Int32 = 0
    Public Property CriteriaID() As Int32
        Get
            Return _criteriaID
        End Get
        Set(ByVal value As Int32)
            _criteriaID = value
        End Set
    End Property
    Private _create As Boolean = False
    Public Property Create() As Boolean
        Get
            Return _create
        End Get
        Set(ByVal value As Boolean)
            _create = value
        End Set
    End Property
    Private _update As Boolean = False
    Public Property Update() As Boolean
        Get
            Return _update
        End Get
        Set(ByVal value As Boolean)
            _update = value
        End Set
    End Property
    Private _updateConditional As Boolean = False
    Public Property UpdateConditional() As Boolean
        Get
            Return _updateConditional
        End Get
        Set(ByVal value As Boolean)
            _updateConditional = value
        End Set
    End Property
    Private _object__GuID As String = ""
    Public ReadOnly Property Object__GuID() As String
        Get
            Return _object__GuID
        End Get
    End Property
    Private _object__Name As String = ""
    Public ReadOnly Property Object__Name() As String
        Get
            Return _object__Name
        End Get
    End Property
    Private _object__Label As String = ""
    Public ReadOnly Property Object__Label() As String
        Get
            Return _object__Label
        End Get
    End Property
    Private _object__PluralLabel As String = ""
    Public ReadOnly Property Object__PluralLabel() As String
        Get
            Return _object__PluralLabel
        End Get
    End Property
    Private _criteria__Name As String = ""
    Public ReadOnly Property Criteria__Name() As String
        Get
            Return _criteria__Name
        End Get
    End Property
    Private _criteria__Condition As String = ""
    Public ReadOnly Property Criteria__Condition() As String
        Get
            Return _criteria__Condition
        End Get
    End Property
    Private _owner__GuID As String = ""
    Public ReadOnly Property Owner__GuID() As String
        Get
            Return _owner__GuID
        End Get
    End Property
    Private _owner__Name As String = ""
    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get
    End Property
    Private _createdBy__GuID As String = ""
    Public ReadOnly Property CreatedBy__GuID() As String
        Get
            Return _createdBy__GuID
        End Get
    End Property
    Private _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Private _lastModifiedBy__GuID As String = ""
    Public ReadOnly Property LastModifiedBy__GuID() As String
        Get
            Return _lastModifiedBy__GuID
        End Get
    End Property
    Private _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
#End Region

#Region "Methods"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        'set the connection
        _connection = New SqlClient.SqlConnection(connectionString)
        'set connectionstring
        _connectionString = connectionString

        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loading happens inside the constructor, so building with an ID always costs one database
    ''' lookup. Check ID afterwards, because a missing row leaves it at 0.
    ''' </summary>
    Public Sub New(ByVal ID As Int32, ByVal connectionString As String, ByVal currentuserID As Int32)
        'set the connection
        _connection = New SqlClient.SqlConnection(connectionString)
        'set connectionstring
        _connectionString = connectionString

        _currentuserID = currentuserID

        ' _ID must be set before OnLoad, since it is the key OnLoad passes to GetProcess.
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Text columns pass through ToString and Trim, so DBNull becomes an empty string and padding
    ''' is removed. Numeric columns are copied only when IsNumeric accepts them, and flags and dates
    ''' only when they are not DBNull. Null columns therefore keep the field defaults: 0, False, an
    ''' empty string or the construction time.
    ''' </summary>
    Private Sub OnLoad()
        Dim processesBal As New Processes(_connectionString, _currentuserID)
        Dim row As DataRow = processesBal.GetProcess(_ID)
        If Not row Is Nothing Then
            _guID = Trim(row("guID").ToString)
            _name = Trim(row("name").ToString)
            _description = Trim(row("description").ToString)
            ' The row value is an Object and is converted to Int32 on assignment; IsNumeric
            ' returns False for DBNull, which keeps such columns at 0.
            If IsNumeric(row("ownerID")) Then _ownerID = row("ownerID")
            If IsNumeric(row("createdByID")) Then _createdByID = row("createdByID")
            If IsNumeric(row("lastModifiedByID")) Then _lastModifiedByID = row("lastModifiedByID")
            If Not IsDBNull(row("createdDate")) Then _createdDate = row("createdDate")
            If Not IsDBNull(row("lastModifiedDate")) Then _lastModifiedDate = row("lastModifiedDate")
            If Not IsDBNull(row("isActive")) Then _isActive = row("isActive")
            If Not IsDBNull(row("isDeleted")) Then _isDeleted = row("isDeleted")
            If Not IsDBNull(row("isSystem")) Then _isSystem = row("isSystem")
            _label = Trim(row("label").ToString)
            If IsNumeric(row("objectID")) Then _objectID = row("objectID")
            If IsNumeric(row("criteriaID")) Then _criteriaID = row("criteriaID")
            If Not IsDBNull(row("create")) Then _create = row("create")
            If Not IsDBNull(row("update")) Then _update = row("update")
            If Not IsDBNull(row("updateConditional")) Then _updateConditional = row("updateConditional")
            ' These columns are read from the same row as the process's own columns; ToString
            ' turns a missing value into an empty string rather than Nothing.
            _object__GuID = Trim(row("object__GuID").ToString)
            _object__Name = Trim(row("object__Name").ToString)
            _object__Label = Trim(row("object__Label").ToString)
            _object__PluralLabel = Trim(row("object__PluralLabel").ToString)
            _criteria__Name = Trim(row("criteria__Name").ToString)
            _criteria__Condition = Trim(row("criteria__Condition").ToString)
            _owner__GuID = Trim(row("owner__GuID").ToString)
            _owner__Name = Trim(row("owner__Name").ToString)
            _createdBy__GuID = Trim(row("createdBy__GuID").ToString)
            _createdBy__Name = Trim(row("createdBy__Name").ToString)
            _lastModifiedBy__GuID = Trim(row("lastModifiedBy__GuID").ToString)
            _lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
        Else
            ' All other fields keep their defaults here, so an object that did not load reads as
            ' an empty, inactive process.
            _ID = 0
        End If
    End Sub

    ''' <summary>
    ''' Caches the result of GetTranslatedLabel. A blank value means it has not been resolved yet.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    ''' <summary>
    ''' The first call that yields a non-blank label caches it with its language. Later calls for
    ''' the same translateToLanguageID return the cache; another language is looked up. For example,
    ''' if process 12 has a dictionary entry for 12, that entry's Label replaces the plain label and
    ''' is kept for later calls. When both the label and the translation are blank, the cache stays
    ''' empty and every call repeats the lookup.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Int32) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            _translatedLabel = _label
            Dim ids As New List(Of Int32)
            ids.Add(_ID)
            Dim translationsBal As New Translations(_connectionString, _currentuserID)
            ' The dictionary is keyed by record ID. Asking with a one-item list holding _ID means
            ' at most this process can be found.
            Dim translationDictionary As Dictionary(Of Int32, Translations.TranslationLabel) = translationsBal.GetTranslationDictionaryByObjectName(translateToLanguageID, "Process", ids)
            ' With no entry for this ID, the untranslated label copied above remains the result.
            If translationDictionary.ContainsKey(_ID) Then
                _translatedLabel = translationDictionary(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function

#End Region

End Class
