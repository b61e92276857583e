Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Holds one aggregate-function record in memory. The ID constructor fills it from the database;
''' otherwise every property keeps its default. Nothing in this class writes back.
''' </summary>
Public Class AggregateFunction
    Inherits BaseBal
	
	''' <summary>
	''' The connection string and user are passed to AggregateFunctions when loading.
	''' </summary>
	Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
	
	''' <summary>
	''' Set only by the ID constructor and reset to 0 by OnLoad when no row matches, so 0 means
	''' either not loaded or not found.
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
    ''' Holds the UTC time the object was built, replaced only when the loaded createdDate column is
    ''' not null.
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
	''' Filled from the fieldTypeID column when it is numeric; a null leaves 0.
	''' </summary>
	Private _fieldTypeID As Integer = 0
    Public Property FieldTypeID() As Integer
        Get
            Return _fieldTypeID
        End Get
        Set(value As Integer)
            _fieldTypeID = value
        End Set
    End Property
		
	''' <summary>
	''' Filled from the fieldType__Name column of the loaded row; it is read-only because only
	''' loading sets it.
	''' </summary>
	Private _fieldType__Name As String = ""
    Public ReadOnly Property FieldType__Name() As String
        Get
            Return _fieldType__Name
        End Get
    End Property
	Private _fieldType__Label As String = ""
    Public ReadOnly Property FieldType__Label() As String
        Get
            Return _fieldType__Label
        End Get
    End Property
	''' <summary>
	''' The __Name values are copied as trimmed text from their same-named columns, giving "" for
	''' nulls.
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

    ''' <summary>
    ''' Builds an object with default values only; no query runs.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads immediately, so constructing with an ID reads the database before returning.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        Call Me.OnLoad()
    End Sub

    ''' <summary>
    ''' Fetches the row through AggregateFunctions.GetAggregateFunction. Text columns pass through
    ''' ToString and Trim, so a DBNull becomes an empty string.
    ''' </summary>
    Private Sub OnLoad()
		Dim data As DataRow
		
		Dim bo As New AggregateFunctions(_connectionString, _currentuserID)
        data = bo.GetAggregateFunction(_ID)
		If Not data Is Nothing Then
            _guID = Trim(data("guID").ToString)
			_name = Trim(data("name").ToString)
            _description = Trim(data("description").ToString)
			' IsNumeric is False for DBNull, so a null ownerID leaves the field at 0, and likewise
			' for the other ID columns.
			If IsNumeric(data("ownerID")) Then _ownerID = CInt(data("ownerID"))
            If IsNumeric(data("createdByID")) Then _createdByID = CInt(data("createdByID"))
            If IsNumeric(data("lastModifiedByID")) Then _lastModifiedByID = CInt(data("lastModifiedByID"))
            ' Date and Boolean columns are copied only when not null; otherwise the defaults stay.
            If Not IsDBNull(data("createdDate")) Then _createdDate = data("createdDate")
            If Not IsDBNull(data("lastModifiedDate")) Then _lastModifiedDate = data("lastModifiedDate")
            If Not IsDBNull(data("isActive")) Then _isActive = data("isActive")
            If Not IsDBNull(data("isDeleted")) Then _isDeleted = data("isDeleted")
			
			If IsNumeric(data("fieldTypeID")) Then _fieldTypeID = CInt(data("fieldTypeID"))
			_fieldType__Name = Trim(data("fieldType__Name").ToString)
			_fieldType__Label = Trim(data("fieldType__Label").ToString)
			_owner__Name = Trim(data("owner__Name").ToString)
            _createdBy__Name = Trim(data("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(data("lastModifiedBy__Name").ToString)
        Else
            ' Setting _ID to 0 lets callers detect a missing record through ID.
            _ID = 0
        End If
    End Sub
End Class
