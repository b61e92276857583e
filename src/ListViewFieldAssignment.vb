Imports Core.Generals

''' <summary>
''' Holds one field assignment of a list view: which field (FieldID) appears in which list view
''' (ListViewID) at which position (Order), plus creation and modification details. Values come from
''' one row, loaded either by the ID constructor or by LoadDataRow.
''' </summary>
Public Class ListViewFieldAssignment
    Inherits Libraries.BaseBal

    Dim _connection As New SqlClient.SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Zero means not loaded or not found.
    ''' </summary>
    Dim _ID As Integer = 0
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property
    Dim _guID As String = ""
    Public ReadOnly Property GuID() As String
        Get
            Return _guID
        End Get
    End Property
    Dim _name As String = ""
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property
    Dim _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property
    Dim _createdByID As Integer = 0
    Public ReadOnly Property CreatedByID() As Integer
        Get
            Return _createdByID
        End Get
    End Property
    Dim _lastModifiedByID As Integer = 0
    Public ReadOnly Property LastModifiedByID() As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property
    ''' <summary>
    ''' Holds the UTC time of construction until a non-null createdDate is loaded. LastModifiedDate
    ''' follows the same rule.
    ''' </summary>
    Dim _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property
    Dim _lastModifiedDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property LastModifiedDate() As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property
    Dim _isActive As Boolean = False
    Public Property IsActive() As Boolean
        Get
            Return _isActive
        End Get
        Set(ByVal value As Boolean)
            _isActive = value
        End Set
    End Property
    Dim _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property
    ''' <summary>
    ''' ListViewID, FieldID and Order are stored as given, with no range or existence check.
    ''' </summary>
    Dim _listviewID As Integer = 0
    Public Property ListViewID() As Integer
        Get
            Return _listviewID
        End Get
        Set(ByVal value As Integer)
            _listviewID = value
        End Set
    End Property
    Dim _fieldID As Integer = 0
    Public Property FieldID() As Integer
        Get
            Return _fieldID
        End Get
        Set(ByVal value As Integer)
            _fieldID = value
        End Set
    End Property
    Dim _order As Integer = 0
    Public Property Order() As Integer
        Get
            Return _order
        End Get
        Set(ByVal value As Integer)
            _order = value
        End Set
    End Property
    ''' <summary>
    ''' The creator and last-modifier names are read-only and filled only by LoadDataRow, trimmed.
    ''' They are empty when the column is null.
    ''' </summary>
    Dim _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Dim _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
    ''' <summary>
    ''' Builds an unloaded instance with ID 0. A caller can then fill it through LoadDataRow from a
    ''' row fetched elsewhere.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' ID is set before OnLoad because the lookup uses it. LoadDataRow later overwrites it with the
    ''' row's own id.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        '-- onload
        OnLoad()
    End Sub
    ''' <summary>
    ''' Fetches the row through ListViewFieldAssignments and hands it to LoadDataRow, so both
    ''' loading paths share one column mapping.
    ''' </summary>
    Private Sub OnLoad()
        '-- get from view
        Dim objListViewFieldAssignments As New ListViewFieldAssignments(_connectionString, _currentuserID)
        Dim dr As DataRow = objListViewFieldAssignments.GetListViewFieldAssignment(_ID)
        If dr IsNot Nothing Then
            LoadDataRow(dr)
        Else
            ' Resetting ID to 0 marks the instance as not found, while all other fields keep their
            ' defaults.
            _ID = 0
        End If
    End Sub
    ''' <summary>
    ''' Public, so a row already fetched with the same column names can fill an instance without a
    ''' second query. Null columns leave the current value untouched. Reusing one instance for
    ''' several rows can therefore carry values over from an earlier row. Every column named here
    ''' must exist in the row, or the DataRow indexer throws.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)
        ' If id is null or non-numeric, ID keeps its previous value. For example, a new instance
        ' keeps 0.
        If IsNumeric(dr("id")) Then
            _ID = CInt(dr("id"))
        End If
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)
        If IsNumeric(dr("createdByID")) Then
            _createdByID = CInt(dr("createdByID"))
        End If
        If IsNumeric(dr("lastModifiedByID")) Then
            _lastModifiedByID = CInt(dr("lastModifiedByID"))
        End If
        ' CDate and CBool throw on DBNull, so dates and flags are converted only when present.
        If Not IsDBNull(dr("createdDate")) Then
            _createdDate = CDate(dr("createdDate"))
        End If
        If Not IsDBNull(dr("lastModifiedDate")) Then
            _lastModifiedDate = CDate(dr("lastModifiedDate"))
        End If
        If Not IsDBNull(dr("isActive")) Then
            _isActive = CBool(dr("isActive"))
        End If
        If Not IsDBNull(dr("isDeleted")) Then
            _isDeleted = CBool(dr("isDeleted"))
        End If
        If IsNumeric(dr("listviewID")) Then
            _listviewID = CInt(dr("listviewID"))
        End If
        If IsNumeric(dr("fieldID")) Then
            _fieldID = CInt(dr("fieldID"))
        End If
        ' Read from the column "order". A null value leaves the previous position, which is 0 for
        ' a new instance.
        If IsNumeric(dr("order")) Then
            _order = CInt(dr("order"))
        End If
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)
    End Sub

End Class
