Imports System.Data.SqlClient
Imports System.Web.HttpContext

''' <summary>
''' Business object for one transaction record. The ID constructor loads it through
''' Transactions.GetTransaction and exposes its status flags read-only.
''' </summary>
Public Class [Transaction]
    Inherits Libraries.BaseBal
    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Loads an existing record. _ID is set first because OnLoad queries by it, and OnLoad resets
    ''' it to 0 when no row comes back.
    ''' </summary>
    Public Sub New(ID As Integer, connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        _ID = ID
        OnLoad()
    End Sub
    ''' <summary>
    ''' Only _connectionString and _currentuserID are used here, handed to the Transactions instance
    ''' that OnLoad creates; this class never opens the connection itself.
    ''' </summary>
    Private _connection As New SqlConnection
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
    ''' <summary>
    ''' Name has no setter, unlike Description and OwnerID, so it can only come from a loaded row.
    ''' </summary>
    Private _name As String = ""
    Public ReadOnly Property Name() As String
        Get
            Return _name
        End Get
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
    ''' Both dates default to the construction time in UTC. Only non-NULL columns overwrite them.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As DateTime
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
    ''' <summary>
    ''' IsCompleted and IsError are filled only from their columns. Each stays False when its column
    ''' is NULL or no row is found.
    ''' </summary>
    Private _isCompleted As Boolean = False
    Public ReadOnly Property IsCompleted() As Boolean
        Get
            Return _isCompleted
        End Get
    End Property
    Private _isError As Boolean = False
    Public ReadOnly Property IsError() As Boolean
        Get
            Return _isError
        End Get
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
    ''' <summary>
    ''' Text columns are trimmed strings, with DBNull becoming an empty string. Integer columns are
    ''' assigned only when IsNumeric passes, so NULL leaves 0. Date and Boolean columns are assigned
    ''' only when not DBNull.
    ''' </summary>
    Private Sub OnLoad()
        Dim transactions As New Transactions(_connectionString, _currentuserID)
        Dim transactionData As DataRow = transactions.GetTransaction(_ID)
        If transactionData IsNot Nothing Then
            _guID = Trim(transactionData.Item("guID").ToString)
            _name = Trim(transactionData.Item("name").ToString)
            _description = Trim(transactionData.Item("description").ToString)
            If IsNumeric(transactionData.Item("ownerID")) Then _ownerID = transactionData.Item("ownerID")
            If IsNumeric(transactionData.Item("createdByID")) Then _createdByID = transactionData.Item("createdByID")
            If IsNumeric(transactionData.Item("lastModifiedByID")) Then _lastModifiedByID = transactionData.Item("lastModifiedByID")
            If Not IsDBNull(transactionData.Item("createdDate")) Then _createdDate = transactionData.Item("createdDate")
            If Not IsDBNull(transactionData.Item("lastModifiedDate")) Then _lastModifiedDate = transactionData.Item("lastModifiedDate")
            If Not IsDBNull(transactionData.Item("isActive")) Then _isActive = transactionData.Item("isActive")
            If Not IsDBNull(transactionData.Item("isDeleted")) Then _isDeleted = transactionData.Item("isDeleted")
            If Not IsDBNull(transactionData.Item("isCompleted")) Then _isCompleted = transactionData.Item("isCompleted")
            If Not IsDBNull(transactionData.Item("isError")) Then _isError = transactionData.Item("isError")
            _owner__Name = Trim(transactionData.Item("owner__Name").ToString)
            _createdBy__Name = Trim(transactionData.Item("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(transactionData.Item("lastModifiedBy__Name").ToString)
        Else
            ' When no row is found, ID becomes 0 and every other field keeps its default, so
            ' callers check ID > 0.
            _ID = 0
        End If
    End Sub
End Class
