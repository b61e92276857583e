Public Class [Error]
	Inherits Libraries.BaseBal

	''' <summary>
	''' Created in the constructor from the connection string. The code here never opens it,
	''' because loading goes through the Errors class.
	''' </summary>
	Private _connection As New SqlClient.SqlConnection()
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
	''' Both dates default to the construction time in UTC and keep that value when the loaded
	''' row has none.
	''' </summary>
	Private _createdDate As DateTime = DateTime.UtcNow
	Private _lastModifiedDate As DateTime = DateTime.UtcNow
	Private _isActive As Boolean = False
	Private _isDeleted As Boolean = False
	Private _innerException As String = ""
	Private _url As String = ""
	Private _hostAddress As String = ""
	''' <summary>
	''' The three __Name fields are filled only from the loaded row and have no setters.
	''' </summary>
	Private _owner__Name As String = ""
	Private _createdBy__Name As String = ""
	Private _lastModifiedBy__Name As String = ""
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
		Set(value As String)
			_name = value
		End Set
	End Property
	Public Property Description() As String
		Get
			Return _description
		End Get
		Set(value As String)
			_description = value
		End Set
	End Property
	Public Property OwnerID() As Integer
		Get
			Return _ownerID
		End Get
		Set(value As Integer)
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
		Set(value As Boolean)
			_isActive = value
		End Set
	End Property
	Public ReadOnly Property IsDeleted() As Boolean
		Get
			Return _isDeleted
		End Get
	End Property
	Public Property InnerException() As String
		Get
			Return _innerException
		End Get
		Set(value As String)
			_innerException = value
		End Set
	End Property
	Public Property URL() As String
		Get
			Return _url
		End Get
		Set(value As String)
			_url = value
		End Set
	End Property
	Public Property HostAddress() As String
		Get
			Return _hostAddress
		End Get
		Set(value As String)
			_hostAddress = value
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


#Region "Constructors"
	' Blank Constructor for record creation
	Public Sub New(connectionString As String, currentuserID As Integer)
		' Builds an empty error with ID 0 and reads nothing from the database.
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	' Parameterized Constructor for existing record
	Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
		' Loads the stored record immediately. If none is found, ID ends up as 0.
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID
		OnLoad()
	End Sub
#End Region

	''' <summary>
	''' Fills the fields from the row that Errors.GetError returns for _ID. When no row comes
	''' back, _ID is reset to 0, so callers can recognise a missing record by ID 0 while the
	''' other fields keep their defaults.
	''' </summary>
	Private Sub OnLoad()
		' Initialize the object values
		Dim dr As DataRow
		Dim objErrors As New Errors(_connectionString, _currentuserID)
		dr = objErrors.GetError(_ID)
		If Not (dr Is Nothing) Then
			' ToString on a DBNull column gives an empty string, so null text columns become
			' "" instead of throwing, and Trim removes surrounding spaces.
			_guID = Trim(dr("guID").ToString)
			_name = Trim(dr("name").ToString)
			_description = Trim(dr("description").ToString)
			' A null or non-numeric ID column fails IsNumeric, so the field keeps its default
			' of 0.
			If IsNumeric(dr("ownerID")) = True Then
				_ownerID = dr("ownerID")
			End If
			If IsNumeric(dr("createdByID")) = True Then
				_createdByID = dr("createdByID")
			End If
			If IsNumeric(dr("lastModifiedByID")) = True Then
				_lastModifiedByID = dr("lastModifiedByID")
			End If
			' Null dates and flags are skipped, which leaves the construction-time UTC dates
			' and False flags in place.
			If Not IsDBNull(dr("createdDate")) Then
				_createdDate = dr("createdDate")
			End If
			If Not IsDBNull(dr("lastModifiedDate")) Then
				_lastModifiedDate = dr("lastModifiedDate")
			End If
			If Not IsDBNull(dr("isActive")) Then
				_isActive = dr("isActive")
			End If
			If Not IsDBNull(dr("isDeleted")) Then
				_isDeleted = dr("isDeleted")
			End If
			_innerException = Trim(dr("innerException").ToString)
			_url = Trim(dr("url").ToString)
			_hostAddress = Trim(dr("hostAddress").ToString)
			_owner__Name = Trim(dr("owner__Name").ToString)
			_createdBy__Name = Trim(dr("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
		Else
			_ID = 0
		End If
	End Sub

End Class
