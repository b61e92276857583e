Imports Core.Libraries

''' <summary>
''' Holds one external job type record in memory. The ID constructor asks
''' APIJobTypes.GetAPIJobType for the row and copies its columns into private fields. The other
''' constructor leaves every field at its default, so the object can be filled in and passed to
''' InsertAPIJobType. ID, the audit fields and the __Name display values have no setters, so
''' they change only through a load. Because of this, UpdateAPIJobType needs an object built
''' with an ID. Saving is done by APIJobTypes, not by this class.
''' </summary>
Public Class APIJobType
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
''' Keeps the construction time in UTC when the row is missing or its createdDate is NULL, so a
''' value here does not prove the record was saved.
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

''' <summary>
''' Zero means no source object; APIJobTypes writes NULL to the database for any value that is
''' not above zero.
''' </summary>
Private _sourceObjectID As Integer = 0
Public Property SourceObjectID() As Integer
Get 
	Return _sourceObjectID
End Get
Set(ByVal value As Integer)
	_sourceObjectID = value
End Set
End Property

Private _destinationObjectName As String = ""
Public Property DestinationObjectName() As String
Get 
	Return _destinationObjectName
End Get
Set(ByVal value As String)
	_destinationObjectName = value
End Set
End Property

Private _destinationObjectExternalFieldName As String = ""
Public Property DestinationObjectExternalFieldName() As String
Get 
	Return _destinationObjectExternalFieldName
End Get
Set(ByVal value As String)
	_destinationObjectExternalFieldName = value
End Set
End Property

''' <summary>
''' Filled only from the row's owner__Name column during a load; setting OwnerID afterwards does
''' not change it.
''' </summary>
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
	''' Loads at once; check ID afterwards, because OnLoad sets it back to 0 when no row has
	''' that ID.
	''' </summary>
	Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		OnLoad()
	End Sub

	Private Sub OnLoad()
		Dim apiJobTypes As New APIJobTypes(_connectionString, _currentuserID)
		Dim row As DataRow = apiJobTypes.GetAPIJobType(_ID)
		If row IsNot Nothing Then
			' ToString turns a DBNull column into an empty string, so after a load the text
			' fields are trimmed strings and never Nothing.
			_guID = Trim(row("guID").ToString)
			_name = Trim(row("name").ToString)
			_description = Trim(row("description").ToString)
			' Integer columns are copied only when IsNumeric passes, so a NULL leaves the
			' default; for example, a NULL ownerID keeps OwnerID at 0.
			If IsNumeric(row("ownerID")) = True Then _ownerID = row("ownerID")
			If IsNumeric(row("createdByID")) = True Then _createdByID = row("createdByID")
			If IsNumeric(row("lastModifiedByID")) = True Then _lastModifiedByID = row("lastModifiedByID")
			' Dates and flags are checked with IsDBNull instead, so a NULL keeps the UtcNow or
			' False default.
			If IsDBNull(row("createdDate")) = False Then _createdDate = row("createdDate")
			If IsDBNull(row("lastModifiedDate")) = False Then _lastModifiedDate = row("lastModifiedDate")
			If IsDBNull(row("isActive")) = False Then _isActive = row("isActive")
			If IsDBNull(row("isDeleted")) = False Then _isDeleted = row("isDeleted")
			_label = Trim(row("label").ToString)
			If IsNumeric(row("sourceObjectID")) = True Then _sourceObjectID = row("sourceObjectID")
			_destinationObjectName = Trim(row("destinationObjectName").ToString)
			_destinationObjectExternalFieldName = Trim(row("destinationObjectExternalFieldName").ToString)
			_owner__Name = Trim(row("owner__Name").ToString)
			_createdBy__Name = Trim(row("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(row("lastModifiedBy__Name").ToString)
		Else
			' Setting ID to 0 marks the object as not loaded; every other field keeps its
			' default.
			_ID = 0
		End If
	End Sub

#End Region

End Class
