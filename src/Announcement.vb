Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Holds one announcement record loaded from its row. Beyond the usual owner and audit fields, it
''' adds an order, a category, start and end dates and a public flag.
''' </summary>
Public Class Announcement
    Inherits BaseBal
	
	''' <summary>
	''' The connection string and user are passed to Announcements when loading.
	''' </summary>
	Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
	
	''' <summary>
	''' OnLoad resets this to 0 when no row is found, so 0 means not found.
	''' </summary>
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
        Set(value As String)
            _name = value
        End Set
    End Property
	
    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property
	
	Private _ownerID As Integer = 0
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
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
    ''' Holds the UTC time the object was built until a non-null createdDate is loaded.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property
    
    ''' <summary>
    ''' Same rule as CreatedDate, applied to the lastModifiedDate column.
    ''' </summary>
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
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property
    
    Private _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
	
	''' <summary>
	''' Filled from the "order" column; IsNumeric is False for DBNull, so a null leaves 0.
	''' </summary>
	Private _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(value As Integer)
            _order = value
        End Set
    End Property
	
	''' <summary>
	''' Taken as trimmed text, so a null category becomes an empty string.
	''' </summary>
	Private _category As String = ""
    Public Property Category() As String
        Get
            Return _category
        End Get
        Set(value As String)
            _category = value
        End Set
    End Property
	
	''' <summary>
	''' Starts as the not-set date 1900-01-01 (stored as NULL), and a null startdate column leaves
	''' it there.
	''' </summary>
	Private _startdate As Date = New DateTime(1900, 1, 1)
    Public Property StartDate() As Date
        Get
            Return _startdate
        End Get
        Set(value As Date)
            _startdate = value
        End Set
    End Property
	
	''' <summary>
	''' Like StartDate, this stays 1900-01-01 when the enddate column is null.
	''' </summary>
	Private _enddate As Date = New DateTime(1900, 1, 1)
    Public Property EndDate() As Date
        Get
            Return _enddate
        End Get
        Set(value As Date)
            _enddate = value
        End Set
    End Property
	
	''' <summary>
	''' Set from the isPublic column only when that value is not null; otherwise it stays False.
	''' </summary>
	Private _isPublic As Boolean = False
    Public Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
        Set(value As Boolean)
            _isPublic = value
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Reads the row for the current _ID through Announcements.GetAnnouncement, so _ID must be set
    ''' before this runs. Text columns become trimmed strings, with DBNull giving an empty string.
    ''' </summary>
    Private Sub OnLoad()
		Dim data As DataRow
		
		Dim bo As New Announcements(_connectionString, _currentuserID)
        data = bo.GetAnnouncement(_ID)
		If Not data Is Nothing Then
            _guID = Trim(data("guID").ToString)
			_name = Trim(data("name").ToString)
            _description = Trim(data("description").ToString)
			' A null ID column fails IsNumeric and leaves the field at 0.
			If IsNumeric(data("ownerID")) Then _ownerID = CInt(data("ownerID"))
            If IsNumeric(data("createdByID")) Then _createdByID = CInt(data("createdByID"))
            If IsNumeric(data("lastModifiedByID")) Then _lastModifiedByID = CInt(data("lastModifiedByID"))
            ' Date and Boolean columns are copied only when not null; otherwise the defaults stay.
            If Not IsDBNull(data("createdDate")) Then _createdDate = data("createdDate")
            If Not IsDBNull(data("lastModifiedDate")) Then _lastModifiedDate = data("lastModifiedDate")
            If Not IsDBNull(data("isActive")) Then _isActive = data("isActive")
            If Not IsDBNull(data("isDeleted")) Then _isDeleted = data("isDeleted")
			
			If IsNumeric(data("order")) Then _order = CInt(data("order"))
			_category = Trim(data("category").ToString)
			' A null start or end date keeps 1900-01-01 rather than raising an error.
			If Not IsDBNull(data("startdate")) Then _startdate = data("startdate")
			If Not IsDBNull(data("enddate")) Then _enddate = data("enddate")
			If Not IsDBNull(data("isPublic")) Then _isPublic = data("isPublic")
			' The three __Name values come from same-named columns of the loaded row, giving ""
			' when a column is null.
			_owner__Name = Trim(data("owner__Name").ToString)
            _createdBy__Name = Trim(data("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(data("lastModifiedBy__Name").ToString)
        Else
            ' Setting _ID to 0 lets callers detect a missing announcement by testing ID.
            _ID = 0
        End If
    End Sub
End Class
