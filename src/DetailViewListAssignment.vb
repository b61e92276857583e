Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web
Imports Core.Enums

''' <summary>
''' Holds one detail-view/list-view assignment record together with names and flags copied from
''' its related detail view, list view, parent field and creating and modifying users. It is
''' filled in one of two ways: the ID constructor loads it through OnLoad, or a caller passes a
''' row straight to LoadDataRow.
''' </summary>
Public Class DetailViewListAssignment : Inherits Libraries.BaseBal
    'connection & management properties
    Dim _connection As New SqlConnection
    ''' <summary>
    ''' Passed to the DetailViewListAssignments instance that OnLoad creates, so the record is
    ''' read from the same database this object was built for.
    ''' </summary>
    Dim _connectionString As String = ""
    ''' <summary>
    ''' Forwarded together with the connection string to the list class when OnLoad runs.
    ''' </summary>
    Dim _currentuserID As Integer = 0
    'storage variables
    Dim _ID As Integer = 0
    ''' <summary>
    ''' Stays empty until LoadDataRow runs; every string read from the row is trimmed, so
    ''' leading and trailing spaces never reach the properties.
    ''' </summary>
    Dim _guID As String = ""
    Dim _name As String = ""
    Dim _description As String = ""
    Dim _createdByID As Integer = 0
    Dim _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Defaults to the UTC time of construction, so a row with a null createdDate leaves that
    ''' construction time in CreatedDate rather than a database value.
    ''' </summary>
    Dim _createdDate As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Follows the same rule as _createdDate: a null lastModifiedDate keeps the UTC time at
    ''' which this object was built.
    ''' </summary>
    Dim _lastModifiedDate As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Stays False unless the row carries a non-null isActive value.
    ''' </summary>
    Dim _isActive As Boolean = False
    Dim _isDeleted As Boolean = False
    ''' <summary>
    ''' This and the next three keys keep 0 when their column is null or not numeric, so 0
    ''' stands for an absent value.
    ''' </summary>
    Dim _detailviewID As Integer = 0
    Dim _listviewID As Integer = 0
    Dim _parentFieldID As Integer = 0
    Dim _order As Integer = 0
    ''' <summary>
    ''' Fields with a double underscore hold columns that the row supplies for a related record.
    ''' Only LoadDataRow sets them, and their properties are read-only.
    ''' </summary>
    Dim _detailView__GuID As String = ""
    Dim _detailView__ID As Integer = 0
    Dim _detailView__Name As String = ""
    Dim _detailView__Label As String = ""
    Dim _detailView__IsDefault As Boolean = False
    Dim _detailView__ComponentID As Integer = 0
    Dim _listView__IsSystem As Boolean = False
    Dim _listView__GuID As String = ""
    Dim _listView__Name As String = ""
    Dim _listView__Label As String = ""
    ''' <summary>
    ''' Read from the column spelled listview__ObjectID, while the text columns for the list
    ''' view use the listVIew__ spelling.
    ''' </summary>
    Dim _listview__ObjectID As Integer = 0
    Dim _parentField__GuID As String = ""
    Dim _parentField__Name As String = ""
    Dim _parentField__Label As String = ""
    Dim _parentField__FieldTypeID As Integer = 0
    Dim _parentField__IsRequired As Boolean = False
    ''' <summary>
    ''' Display names of the users behind _createdByID and _lastModifiedByID, taken from the
    ''' same row.
    ''' </summary>
    Dim _createdBy__Name As String = ""
    Dim _lastModifiedBy__Name As String = ""

    'public properties
    Public ReadOnly Property ID() As Integer
        Get
            ' Is 0 after a failed load, because OnLoad resets it when no row comes back; it is
            ' also 0 after the plain constructor until a row is loaded.
            Return _ID
        End Get
    End Property
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property
    ''' <summary>
    ''' Name, Description, IsActive and the four link keys are writable, but changes stay in
    ''' this object's fields.
    ''' </summary>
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
    ''' <summary>
    ''' Read-only; it mirrors the row's isDeleted column, and loading does not reject rows
    ''' flagged as deleted.
    ''' </summary>
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    Public Property DetailViewID() As Integer
        Get
            Return _detailviewID
        End Get
        Set(ByVal value As Integer)
            _detailviewID = value
        End Set
    End Property
    Public Property ListViewID() As Integer
        Get
            Return _listviewID
        End Get
        Set(ByVal value As Integer)
            _listviewID = value
        End Set
    End Property
    Public Property ParentFieldID() As Integer
        Get
            Return _parentFieldID
        End Get
        Set(ByVal value As Integer)
            _parentFieldID = value
        End Set
    End Property
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property
    ''' <summary>
    ''' Values come only from the row given to LoadDataRow.
    ''' </summary>
    Public ReadOnly Property DetailView__GuID() As String
        Get
            Return _detailView__GuID
        End Get
    End Property
    Public ReadOnly Property DetailView__ID() As Integer
        Get
            Return _detailView__ID
        End Get
    End Property
    Public ReadOnly Property DetailView__Name() As String
        Get
            Return _detailView__Name
        End Get
    End Property
    Public ReadOnly Property DetailView__Label() As String
        Get
            Return _detailView__Label
        End Get
    End Property
    Public ReadOnly Property DetailView__IsDefault() As Boolean
        Get
            Return _detailView__IsDefault
        End Get
    End Property
    Public ReadOnly Property DetailView__ComponentID() As Integer
        Get
            Return _detailView__ComponentID
        End Get
    End Property
    Public ReadOnly Property ListView__IsSystem() As Boolean
        Get
            Return _listView__IsSystem
        End Get
    End Property
    Public ReadOnly Property ListVIew__GuID() As String
        Get
            Return _listView__GuID
        End Get
    End Property
    Public ReadOnly Property ListVIew__Name() As String
        Get
            Return _listView__Name
        End Get
    End Property
    Public ReadOnly Property ListVIew__Label() As String
        Get
            Return _listView__Label
        End Get
    End Property
    Public ReadOnly Property ListView__ObjectID() As Integer
        Get
            Return _listview__ObjectID
        End Get
    End Property
    Public ReadOnly Property ParentField__GuID() As String
        Get
            Return _parentField__GuID
        End Get
    End Property
    Public ReadOnly Property ParentField__Name() As String
        Get
            Return _parentField__Name
        End Get
    End Property
    Public ReadOnly Property ParentField__Label() As String
        Get
            Return _parentField__Label
        End Get
    End Property
    Public ReadOnly Property ParentField__FieldTypeID() As Integer
        Get
            Return _parentField__FieldTypeID
        End Get
    End Property
    Public ReadOnly Property ParentField__IsRequired() As Boolean
        Get
            Return _parentField__IsRequired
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

    'Constructors
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        'initialize main properties
        _connection = New SqlConnection(connectionString)
        ' Stored so OnLoad can build a separate list object for the same database.
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads immediately by setting _ID and then calling OnLoad. If no row matches, ID reads 0
    ''' and every other field keeps its default; for example, New(57, cs, uid) with no record 57
    ''' gives ID = 0 and Name = "".
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        'initialize main properties
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        'set main properties
        _ID = ID

        'Load record
        OnLoad()
    End Sub

    ''' <summary>
    ''' Delegates the query to DetailViewListAssignments.GetDetailViewListAssignment, which
    ''' filters on a parameterised ID and returns the first row or Nothing. It relies on _ID,
    ''' _connectionString and _currentuserID being set first, which the ID constructor does
    ''' before calling it.
    ''' </summary>
    Private Sub OnLoad()
        Dim dv As Data.DataRow

        'create a new instance of the DetailViewListAssignments bal class
        Dim oDetailViewListAssignments As New DetailViewListAssignments(_connectionString, _currentuserID)

        'Retrieve the record data
        dv = oDetailViewListAssignments.GetDetailViewListAssignment(_ID)

        'object with provided id not found
        If Not dv Is Nothing Then
            ' Copies the row's columns into the fields; the row's id also overwrites _ID here.
            LoadDataRow(dv)
        Else
            ' Reset so that ID signals a missing record instead of echoing the requested
            ' number.
            _ID = 0
        End If
    End Sub

    ''' <summary>
    ''' Needs a row that contains every column named below, because DataRow raises an error for
    ''' an unknown column name. String fields are always replaced, and DBNull becomes "" through
    ''' ToString. Numeric fields change only when IsNumeric passes, and date and flag fields
    ''' only when the value is not DBNull; otherwise they keep their previous values.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As Data.DataRow)
        ' IsNumeric is False for DBNull, so a null id leaves _ID as it was: the ID given to
        ' the constructor, or 0.
        If IsNumeric(dr("id")) Then _ID = CInt(dr("id"))
        ' A null guID becomes "" through ToString, and Trim strips any padding spaces.
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        If IsNumeric(dr("createdByID")) Then
            _createdByID = CInt(dr("createdByID"))
        End If
        If IsNumeric(dr("lastModifiedByID")) Then
            _lastModifiedByID = CInt(dr("lastModifiedByID"))
        End If
        ' Checked with IsDBNull rather than IsNumeric because CDate needs a date value; a null
        ' keeps the construction-time default.
        If Not IsDBNull(dr("createdDate")) Then
            _createdDate = CDate(dr("createdDate"))
        End If
        If Not IsDBNull(dr("lastModifiedDate")) Then
            _lastModifiedDate = CDate(dr("lastModifiedDate"))
        End If
        If Not IsDBNull(dr("isActive")) Then
            ' CBool turns a bit value, or any nonzero number, into True.
            _isActive = CBool(dr("isActive"))
        End If
        If Not IsDBNull(dr("isDeleted")) Then
            _isDeleted = CBool(dr("isDeleted"))
        End If
        If IsNumeric(dr("detailviewID")) Then
            _detailviewID = CInt(dr("detailviewID"))
        End If
        If IsNumeric(dr("listviewID")) Then
            _listviewID = CInt(dr("listviewID"))
        End If
        If IsNumeric(dr("parentFieldID")) Then
            _parentFieldID = CInt(dr("parentFieldID"))
        End If
        ' Fills the Order property from the column named order.
        If IsNumeric(dr("order")) Then
            _order = CInt(dr("order"))
        End If
        ' The detailView__ columns are read from the same row as the base columns, so whatever
        ' produced the row must supply them all.
        _detailView__GuID = Trim(dr("detailView__GuID").ToString)
        If IsNumeric(dr("detailView__ID")) Then
            _detailView__ID = CInt(dr("detailView__ID"))
        End If
        _detailView__Name = Trim(dr("detailView__Name").ToString)
        _detailView__Label = Trim(dr("detailView__Label").ToString)
        ' A null detailView__IsDefault leaves the flag False, or at its earlier value if a row
        ' was already loaded.
        If Not IsDBNull(dr("detailView__IsDefault")) Then
            _detailView__IsDefault = CBool(dr("detailView__IsDefault"))
        End If
        If IsNumeric(dr("detailView__ComponentID")) Then
            _detailView__ComponentID = CInt(dr("detailView__ComponentID"))
        End If
        If Not IsDBNull(dr("listView__IsSystem")) Then
            _listView__IsSystem = CBool(dr("listView__IsSystem"))
        End If
        ' Looked up with the listVIew__ spelling; DataRow name lookup ignores case as long as
        ' no two columns differ only by case.
        _listView__GuID = Trim(dr("listVIew__GuID").ToString)
        _listView__Name = Trim(dr("listVIew__Name").ToString)
        _listView__Label = Trim(dr("listVIew__Label").ToString)
        If IsNumeric(dr("listview__ObjectID")) Then
            _listview__ObjectID = CInt(dr("listview__ObjectID"))
        End If
        _parentField__GuID = Trim(dr("parentField__GuID").ToString)
        _parentField__Name = Trim(dr("parentField__Name").ToString)
        _parentField__Label = Trim(dr("parentField__Label").ToString)
        ' Stays 0 when the parent field column is null, as it is for rows with no parent field
        ' value.
        If IsNumeric(dr("parentField__FieldTypeID")) Then
            _parentField__FieldTypeID = CInt(dr("parentField__FieldTypeID"))
        End If
        If Not IsDBNull(dr("parentField__IsRequired")) Then
            _parentField__IsRequired = CBool(dr("parentField__IsRequired"))
        End If
        ' Becomes "" when the row has no name for the user.
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
    End Sub
End Class
