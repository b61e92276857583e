#Region "Imports"
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports Core.Libraries
#End Region

''' <summary>
''' Holds one APIJob row in memory. The constructor that takes an ID fills the fields from
''' APIJobs.GetAPIJob; the other constructor leaves the defaults. Read-only values change only
''' during that load.
''' </summary>
Public Class APIJob
	Inherits BaseBal

	#Region "Variables and Properties"
''' <summary>
''' Represents a connection to a SQL Server database.
''' </summary>
	Private _connection As New SqlConnection
	''' <summary>
	''' Passed to the APIJobs bal used during loading.
	''' </summary>
	Private _connectionString As String = ""
''' <summary>
''' This represents the User.ID of the person modifying the records in the bal.
''' </summary>
	Private _currentuserID As Integer = 0

	Private _ID As Integer = 0
	Private _guID As String = ""
	Private _name As String = ""
	Private _description As String = ""
	Private _ownerID As Integer = 0
	Private _createdByID As Integer = 0
	Private _lastModifiedByID As Integer = 0
	''' <summary>
	''' Both dates default to the construction time in UTC and keep that value when the record
	''' is missing or its column is NULL.
	''' </summary>
	Private _createdDate As DateTime = DateTime.UtcNow
	Private _lastModifiedDate As DateTime = DateTime.UtcNow
	Private _isActive As Boolean = False
	Private _isDeleted As Boolean = False
	Private _apiJobTypeID As Integer = 0
	Private _status As String = ""
	''' <summary>
	''' The double-underscore fields are copied from the row's columns of the same names, as
	''' trimmed text.
	''' </summary>
	Private _apiJobType__GuID As String = ""
	Private _apiJobType__Name As String = ""
	Private _apiJobType__Label As String = ""
	Private _owner__Name As String = ""
	Private _createdBy__Name As String = ""
	Private _lastModifiedBy__Name As String = ""

	''' <summary>
	''' Read-only: set by the constructor and OnLoad, and reset to 0 when no record is found.
	''' </summary>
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
	Public Property Name As String
		Get
			Return _name
		End Get
		Set (ByVal value As String)
			_name = value
		End Set
	End Property
	Public Property Description As String
		Get
			Return _description
		End Get
		Set (ByVal value As String)
			_description = value
		End Set
	End Property
	Public Property OwnerID As Integer
		Get
			Return _ownerID
		End Get
		Set (ByVal value As Integer)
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
	Public ReadOnly Property CreatedDate As DateTime
		Get
			Return _createdDate
		End Get
	End Property
	Public ReadOnly Property LastModifiedDate As DateTime
		Get
			Return _lastModifiedDate
		End Get
	End Property
	Public Property IsActive As Boolean
		Get
			Return _isActive
		End Get
		Set (ByVal value As Boolean)
			_isActive = value
		End Set
	End Property
	Public ReadOnly Property IsDeleted As Boolean
		Get
			Return _isDeleted
		End Get
	End Property
	Public Property APIJobTypeID As Integer
		Get
			Return _apiJobTypeID
		End Get
		Set (ByVal value As Integer)
			_apiJobTypeID = value
		End Set
	End Property
	Public Property Status As String
		Get
			Return _status
		End Get
		Set (ByVal value As String)
			_status = value
		End Set
	End Property
	Public Property APIJobType__GuID As String
		Get
			Return _apiJobType__GuID
		End Get
		Set (ByVal value As String)
			_apiJobType__GuID = value
		End Set
	End Property
	Public Property APIJobType__Name As String
		Get
			Return _apiJobType__Name
		End Get
		Set (ByVal value As String)
			_apiJobType__Name = value
		End Set
	End Property
	Public Property APIJobType__Label As String
		Get
			Return _apiJobType__Label
		End Get
		Set (ByVal value As String)
			_apiJobType__Label = value
		End Set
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
	#End Region

	#Region "New, Dispose"
''' <summary>
''' Default constructor for this class.
''' </summary>
''' <param name="connectionString">The SQL Server connection string.</param>
''' <param name="currentuserID">This is the User.ID of the person working with this bal.</param>
	Public Sub New (ByVal connectionString As String, _
					ByVal currentuserID As Integer)

		' Builds an empty instance with ID 0; nothing is read from the database.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub


	''' <summary>
	''' Initializes a new instance of the APIJob class.
	''' </summary>
	''' <param name="ID">The ID of the particular APIJob</param>
	''' <param name="connectionString">The SQL Server connection string.</param>
	''' <param name="currentuserID">This is the User.ID of the person working with this bal.</param>
	Public Sub New(ByVal ID As Integer, _
					ByVal connectionString As String, _
					ByVal currentuserID As Integer)

		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
		_ID = ID

		' Loads immediately, so a finished constructor leaves either the filled fields or ID
		' 0.
		OnLoad()
	End Sub

	#End Region

	#Region "Methods"
''' <summary>
''' Loads the record's values into this instance.
''' </summary>
	Private Sub OnLoad()
		' The row comes from a separate APIJobs bal, which uses the same connection string and
		' user; this instance's own connection is not used here.
		Dim apiJobsBal As New APIJobs(_connectionString, _currentuserID)
		Dim record As DataRow = apiJobsBal.GetAPIJob(_ID)

		If record IsNot Nothing Then
			' ToString turns DBNull into an empty string, so text fields end up "" rather than
			' failing on NULL.
			_guID = Trim(record("guID").ToString)
			_name = Trim(record("name").ToString)
			_description = Trim(record("description").ToString)
			' IsNumeric is False for DBNull, so a NULL ID column leaves the default of 0.
			If IsNumeric(record("ownerID")) Then _ownerID = record("ownerID")
			If IsNumeric(record("createdByID")) Then _createdByID = record("createdByID")
			If IsNumeric(record("lastModifiedByID")) Then _lastModifiedByID = record("lastModifiedByID")
			' DBNull checks keep the defaults: UtcNow for the dates and False for the flags.
			If Not IsDBNull(record("createdDate")) Then _createdDate = record("createdDate")
			If Not IsDBNull(record("lastModifiedDate")) Then _lastModifiedDate = record("lastModifiedDate")
			If Not IsDBNull(record("isActive")) Then _isActive = record("isActive")
			If Not IsDBNull(record("isDeleted")) Then _isDeleted = record("isDeleted")
			If IsNumeric(record("apiJobTypeID")) Then _apiJobTypeID = record("apiJobTypeID")
			_status = Trim(record("status").ToString)
			_apiJobType__GuID = Trim(record("apiJobType__GuID").ToString)
			_apiJobType__Name = Trim(record("apiJobType__Name").ToString)
			_apiJobType__Label = Trim(record("apiJobType__Label").ToString)
			_owner__Name = Trim(record("owner__Name").ToString)
			_createdBy__Name = Trim(record("createdBy__Name").ToString)
			_lastModifiedBy__Name = Trim(record("lastModifiedBy__Name").ToString)
		Else
			' An ID with no record is reset to 0, so callers test ID = 0 to detect a missing
			' job.
			_ID = 0
		End If
	End Sub

	#End Region

End Class
