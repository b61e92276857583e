Imports Core.Libraries

''' <summary>
''' Holds one component record in memory. The constructor that takes an ID fills it from the
''' database through Components.GetComponent. The read-only values are set only from that loaded
''' row, so an instance built without an ID keeps its defaults: 0, "", False, and the UTC time at
''' construction for both dates.
''' </summary>
Public Class Component
	Inherits BaseBal

#Region " Class Member Declarations "
	Private _connection As New SqlClient.SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
	Private _ID As Integer = 0
	Private _guID As String = ""
	Private _name As String = ""
	Private _description As String = ""
	Private _ownerID As Integer = 0
	Private _createdByID As Integer = 0
	Private _lastModifiedByID As Integer = 0
	''' <summary>
	''' Both dates start as the UTC time when the instance was created, and keep that value when no
	''' row is found or the column is DBNull.
	''' </summary>
	Private _createdDate As DateTime = DateTime.UtcNow
	Private _lastModifiedDate As DateTime = DateTime.UtcNow
	Private _isActive As Boolean = False
	Private _isDeleted As Boolean = False
	Private _label As String = ""
	Private _owner__Name As String = ""
	Private _createdBy__Name As String = ""
	Private _lastModifiedBy__Name As String = ""
	''' <summary>
	''' Caches the result of GetTranslatedLabel. It stays empty until that method is first called.
	''' </summary>
	Private _translatedLabel As String = ""
	Private _translatedLanguageID As Integer = 0
#End Region

	Public ReadOnly Property ID() As Integer
		Get
			Return _ID
		End Get
	End Property

	Public ReadOnly Property GuID() As String
		Get
			Return _guID
		End Get
	End Property

	Public Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal value As String)
			_name = value
		End Set
	End Property

	Public Property Description() As String
		Get
			Return _description
		End Get
		Set(ByVal value As String)
			_description = value
		End Set
	End Property

	Public Property OwnerID() As Integer
		Get
			Return _ownerID
		End Get
		Set(ByVal value As Integer)
			_ownerID = value
		End Set
	End Property

	Public ReadOnly Property CreatedByID() As Integer
		Get
			Return _createdByID
		End Get
	End Property

	Public ReadOnly Property LastModifiedByID() As Integer
		Get
			Return _lastModifiedByID
		End Get
	End Property

	Public ReadOnly Property CreatedDate() As DateTime
		Get
			Return _createdDate
		End Get
	End Property

	Public ReadOnly Property LastModifiedDate() As DateTime
		Get
			Return _lastModifiedDate
		End Get
	End Property

	Public Property IsActive() As Boolean
		Get
			Return _isActive
		End Get
		Set(ByVal value As Boolean)
			_isActive = value
		End Set
	End Property

	Public ReadOnly Property IsDeleted() As Boolean
		Get
			Return _isDeleted
		End Get
	End Property

	Public Property Label() As String
		Get
			Return _label
		End Get
		Set(ByVal value As String)
			_label = value
		End Set
	End Property

	Public ReadOnly Property Owner__Name() As String
		Get
			Return _owner__Name
		End Get
	End Property

	Public ReadOnly Property CreatedBy__Name() As String
		Get
			Return _createdBy__Name
		End Get
	End Property

	Public ReadOnly Property LastModifiedBy__Name() As String
		Get
			Return _lastModifiedBy__Name
		End Get
	End Property

	''' <summary>
	''' Builds an empty instance for a new record, so ID stays 0 and GuID stays "".
	''' </summary>
	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' Loads the record at once. Afterwards ID is 0 when no row matched, so callers can test ID
	''' &gt; 0 to learn whether the load found anything.
	''' </summary>
	Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		OnLoad()
	End Sub

	''' <summary>
	''' Reads the row through a fresh Components object that uses the same connection string and
	''' user. String columns go through ToString and Trim, so a DBNull becomes "". Numeric, date and
	''' Boolean fields overwrite their defaults only when the column holds a value.
	''' </summary>
	Private Sub OnLoad()
		Dim oComponents As New Components(_connectionString, _currentuserID)
		Dim dr As DataRow = oComponents.GetComponent(_ID)
		If Not dr Is Nothing Then
			_guID = Trim(dr("guID").ToString)
			_name = Trim(dr("name").ToString)
			_description = Trim(dr("description").ToString)
			' IsNumeric is false for DBNull, so a missing owner leaves _ownerID at 0 instead of
			' throwing in CInt.
			If IsNumeric(dr("ownerID")) Then _ownerID = CInt(dr("ownerID"))
			If IsNumeric(dr("createdByID")) Then _createdByID = CInt(dr("createdByID"))
			If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = CInt(dr("lastModifiedByID"))
			If Not IsDBNull(dr("createdDate")) Then _createdDate = CDate(dr("createdDate"))
			If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CDate(dr("lastModifiedDate"))
			If Not IsDBNull(dr("isActive")) Then _isActive = CBool(dr("isActive"))
			If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CBool(dr("isDeleted"))
			_label = Trim(dr("label").ToString)
			_owner__Name = Trim(dr("owner__Name").ToString)
			_createdBy__Name = Trim(dr("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
		Else
			' Resets the requested ID so that a missing record shows up as ID 0.
			_ID = 0
		End If
	End Sub

	''' <summary>
	''' On the first call it starts from the untranslated label and asks Translations for the
	''' "Component" entry of this ID in the given language. If an entry exists, its label replaces
	''' the plain one. For example, a label "Pump" with no entry returns "Pump". Once the cache
	''' holds text, later calls for the same language ID return it without a query.
	''' </summary>
	Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
		' If _label is itself blank, the cache stays blank, so every call queries again.
		If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
			_translatedLanguageID = translateToLanguageID
			_translatedLabel = _label
			Dim objectIDs As New List(Of Integer)
			' The lookup takes a list of object IDs, so the single ID is wrapped in a one-item
			' list. The result is a dictionary keyed by ID.
			objectIDs.Add(_ID)
			Dim oTranslations As New Translations(_connectionString, _currentuserID)
			Dim dictTranslationLabels As Dictionary(Of Integer, Translations.TranslationLabel) = oTranslations.GetTranslationDictionaryByObjectName(translateToLanguageID, "Component", objectIDs)
			If dictTranslationLabels.ContainsKey(_ID) Then _translatedLabel = dictTranslationLabels.Item(_ID).Label
		End If
		Return _translatedLabel
	End Function

End Class
