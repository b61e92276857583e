''' <summary>
''' Holds one post's fields in memory. Constructed with an ID, it loads itself through
''' Posts.GetPost; otherwise LoadDataRow fills it from any row with the same columns. Identity,
''' audit and owner-name fields are read-only and are set only from a row, while the editable
''' fields are plain properties. Nothing in this class writes back to the database.
''' </summary>
Public Class Post
    Inherits Libraries.BaseBal

#Region "Properties"

    ''' <summary>
    ''' Created from the connection string but never opened in this class; loading goes through
    ''' the Posts helper instead.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed to the Posts helper together with the connection string when loading.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' A value of 0 means no post: it stays 0 with the first constructor and is reset to 0 when
    ''' loading finds no row.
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
    ''' Starts as the object's creation time in UTC and keeps that value when the row's date
    ''' column holds DBNull.
    ''' </summary>
    Private _createdDate As System.DateTime = System.DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As System.DateTime
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As System.DateTime = System.DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As System.DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property

    ''' <summary>
    ''' The False default remains when the row's column holds DBNull.
    ''' </summary>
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

    Private _message As String = ""
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            _message = value
        End Set
    End Property

    Private _imageURL As String = ""
    Public Property ImageURL() As String
        Get
            Return _imageURL
        End Get
        Set(ByVal value As String)
            _imageURL = value
        End Set
    End Property

    Private _isPublic As Boolean = False
    Public Property IsPublic() As Boolean
        Get
            Return _isPublic
        End Get
        Set(ByVal value As Boolean)
            _isPublic = value
        End Set
    End Property

    ''' <summary>
    ''' Names of the owner, creator and last modifier, taken from the row. They are set only by
    ''' LoadDataRow and are empty when the column holds DBNull, since DBNull.ToString gives an
    ''' empty string.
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

#Region "Constructor Methods"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the post immediately, so check ID afterwards: 0 means no post with that ID was
    ''' found, and every other field keeps its default.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' GetPost returns Nothing when no row matches, and _ID is then cleared so callers can tell
    ''' a missing post from a loaded one.
    ''' </summary>
    Private Sub OnLoad()

        Dim myPosts As New Posts(_connectionString, _currentuserID)

        Dim _dr_Local As DataRow = myPosts.GetPost(_ID)

        If _dr_Local IsNot Nothing Then
            LoadDataRow(_dr_Local)
        Else
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' Every column named here must exist in the row, or the indexer throws; rows from other
    ''' sources also need owner__Name, createdBy__Name and lastModifiedBy__Name. ID columns are
    ''' copied only when IsNumeric passes, and text columns are trimmed, with DBNull becoming an
    ''' empty string.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)

        ' IsNumeric of DBNull is False, so a null id leaves _ID as it was, such as the value
        ' given to the constructor.
        If IsNumeric(dr("id")) Then _ID = CType(dr("id"), Integer)
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        If IsNumeric(dr("ownerID")) Then _ownerID = CType(dr("ownerID"), Integer)
        If IsNumeric(dr("createdByID")) Then _createdByID = CType(dr("createdByID"), Integer)
        If IsNumeric(dr("lastModifiedByID")) Then _lastModifiedByID = CType(dr("lastModifiedByID"), Integer)
        ' DBNull leaves the UtcNow default from construction in place.
        If Not IsDBNull(dr("createdDate")) Then _createdDate = CType(dr("createdDate"), DateTime)
        If Not IsDBNull(dr("lastModifiedDate")) Then _lastModifiedDate = CType(dr("lastModifiedDate"), DateTime)
        If Not IsDBNull(dr("isActive")) Then _isActive = CType(dr("isActive"), Boolean)
        If Not IsDBNull(dr("isDeleted")) Then _isDeleted = CType(dr("isDeleted"), Boolean)
        ' Trimmed like the other text columns, so "  hi " is stored as "hi".
        _message = Trim(dr("message").ToString)
        _imageURL = Trim(dr("imageURL").ToString)
        If Not IsDBNull(dr("isPublic")) Then _isPublic = CType(dr("isPublic"), Boolean)

        _owner__Name = Trim(dr("owner__Name").ToString)
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub

#End Region

End Class
