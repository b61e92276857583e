Imports Core.Libraries

''' <summary>
''' Holds one application record. It loads the record through Apps.GetApp when built with an ID
''' and keeps the defaults otherwise. Columns are copied into private fields: NULL text becomes
''' an empty string, and NULL numbers, dates and flags keep their defaults. A missing row resets
''' ID to 0. ID, the audit fields and the __Name values are read-only and change only through a
''' load. GetTranslatedLabel adds a cached label in a requested language, falling back to the
''' stored label.
''' </summary>
Public Class App
	Inherits BaseBal

	#Region "Properties"
	Private _connection As New SqlClient.SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0

Private _ID As Integer = 0
Public ReadOnly Property ID() As Integer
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

Private _ownerID As Integer = 0
Public Property OwnerID() As Integer
Get 
	Return _ownerID
End Get
Set(ByVal value As Integer)
	_ownerID = value
End Set
End Property

Private _createdByID As Integer = 0
Public ReadOnly Property CreatedByID() As Integer
Get 
	Return _createdByID
End Get
End Property

Private _lastModifiedByID As Integer = 0
Public ReadOnly Property LastModifiedByID() As Integer
Get 
	Return _lastModifiedByID
End Get
End Property

''' <summary>
''' Keeps the construction time in UTC if the row is missing or its createdDate is NULL.
''' </summary>
Private _createdDate As Date = Date.UtcNow
Public ReadOnly Property CreatedDate() As Date
Get 
	Return _createdDate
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

Private _label As String = ""
Public Property Label() As String
Get 
	Return _label
End Get
Set(ByVal value As String)
	_label = value
End Set
End Property

Private _target As String = ""
Public Property Target() As String
Get 
	Return _target
End Get
Set(ByVal value As String)
	_target = value
End Set
End Property

Private _url As String = ""
Public Property URL() As String
Get 
	Return _url
End Get
Set(ByVal value As String)
	_url = value
End Set
End Property

Private _owner__Name As String = ""
Public ReadOnly Property Owner__Name() As String
Get 
	Return _owner__Name
End Get
End Property

Private _createdBy__Name As String = ""
Public ReadOnly Property CreatedBy__Name() As String
Get 
	Return _createdBy__Name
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

	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' Loads at once; ID becomes 0 when no row matches, which is how a caller can tell the
	''' record is missing.
	''' </summary>
	Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		OnLoad()
	End Sub

	Private Sub OnLoad()
		Dim apps As New Apps(_connectionString, _currentuserID)
		Dim row As DataRow = apps.GetApp(_ID)
		If row IsNot Nothing Then
			' ToString gives an empty string for DBNull, so text fields are never Nothing
			' after a load.
			_guID = Trim(row("guID").ToString)
			_name = Trim(row("name").ToString)
			_description = Trim(row("description").ToString)
			' IsNumeric guards the integer columns so a NULL keeps 0; dates and flags use
			' IsDBNull and keep their defaults.
			If IsNumeric(row("ownerID")) = True Then _ownerID = row("ownerID")
			If IsNumeric(row("createdByID")) = True Then _createdByID = row("createdByID")
			If IsNumeric(row("lastModifiedByID")) = True Then _lastModifiedByID = row("lastModifiedByID")
			If IsDBNull(row("createdDate")) = False Then _createdDate = row("createdDate")
			If IsDBNull(row("lastModifiedDate")) = False Then _lastModifiedDate = row("lastModifiedDate")
			If IsDBNull(row("isActive")) = False Then _isActive = row("isActive")
			If IsDBNull(row("isDeleted")) = False Then _isDeleted = row("isDeleted")
			_label = Trim(row("label").ToString)
			' Target and url are copied as stored text, only trimmed.
			_target = Trim(row("target").ToString)
			_url = Trim(row("url").ToString)
			_owner__Name = Trim(row("owner__Name").ToString)
			_createdBy__Name = Trim(row("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
		Else
			_ID = 0
		End If
	End Sub

#End Region

#Region "Custom Code"

	''' <summary>
	''' Cache for GetTranslatedLabel; an empty value means it has not been filled yet.
	''' </summary>
	Private _translatedLabel As String = ""
	Private _translatedLanguageID As Integer = 0
	''' <summary>
	''' The first call that produces a non-empty result stores the value, and later calls for the
	''' same language ID return it. For example, if a call with language 2 finds a translation, a
	''' later call with language 5 looks up the language 5 text.
	''' </summary>
	Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
		' If the stored label is empty and no translation is found, the cache stays empty and
		' the lookup runs again on every call.
		If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
			_translatedLanguageID = translateToLanguageID
			' The stored label is the fallback when the dictionary has no entry for this
			' record.
			_translatedLabel = _label
			Dim objectIDs As New List(Of Integer)
			objectIDs.Add(_ID)
			Dim translations As New Translations(_connectionString, _currentuserID)
			' The lookup uses the object name App and asks only for this record's ID.
			Dim translationDictionary As Dictionary(Of Integer, Translations.TranslationLabel) = translations.GetTranslationDictionaryByObjectName(translateToLanguageID, "App", objectIDs)
			If translationDictionary.ContainsKey(_ID) Then _translatedLabel = translationDictionary(_ID).Label
		End If
		Return _translatedLabel
	End Function

#End Region

End Class
