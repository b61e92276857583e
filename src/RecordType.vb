Imports Core.Libraries

''' <summary>
''' Plain data holder: nothing in this class reads or writes the database, so every property
''' keeps its default (0, an empty string or False) until a caller sets it.
''' </summary>
Public Class Record
    Inherits BaseBal


#Region "Base Schema"

    Private _ID As Integer = 0
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    Private _guID As String = ""
    Public Property GuID() As String
        Get
            Return _guID
        End Get
        Set(ByVal value As String)
            _guID = value
        End Set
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

    Private _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal value As String)
            _label = value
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
    Public Property CreatedByID() As Integer
        Get
            Return _createdByID
        End Get
        Set(ByVal value As Integer)
            _createdByID = value
        End Set
    End Property

    Private _lastModifiedByID As Integer = 0
    Public Property LastModifiedByID() As Integer
        Get
            Return _lastModifiedByID
        End Get
        Set(ByVal value As Integer)
            _lastModifiedByID = value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' The Object__ properties are independent of ObjectID and of each other: setting ObjectID
    ''' does not fill, check or clear Object__GuID, Object__Name, Object__Label, Object__IsSetup
    ''' or Object__IsPublic.
    ''' </summary>
    Private _objectID As Integer = 0
    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal value As Integer)
            _objectID = value
        End Set
    End Property

    Private _object__GuID As String = ""
    Public Property Object__GuID() As String
        Get
            Return _object__GuID
        End Get
        Set(ByVal value As String)
            _object__GuID = value
        End Set
    End Property

    Private _object__Name As String = ""
    Public Property Object__Name() As String
        Get
            Return _object__Name
        End Get
        Set(ByVal value As String)
            _object__Name = value
        End Set
    End Property

    Private _object__Label As String = ""
    Public Property Object__Label() As String
        Get
            Return _object__Label
        End Get
        Set(ByVal value As String)
            _object__Label = value
        End Set
    End Property

    Private _object__IsSetup As Boolean = False
    Public Property Object__IsSetup() As Boolean
        Get
            Return _object__IsSetup
        End Get
        Set(ByVal value As Boolean)
            _object__IsSetup = value
        End Set
    End Property

    Private _object__IsPublic As Boolean = False
    Public Property Object__IsPublic() As Boolean
        Get
            Return _object__IsPublic
        End Get
        Set(ByVal value As Boolean)
            _object__IsPublic = value
        End Set
    End Property
End Class

''' <summary>
''' Loads one record type by its ID through RecordTypes.GetRecordType and exposes its columns.
''' ID, GuID, the audit fields, IsDeleted and the joined user names are read-only, so only the
''' constructors and OnLoad set them. Callers can change Name, Description, OwnerID and
''' IsActive.
''' </summary>
Public Class RecordType
    Inherits BaseBal

    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to every RecordTypes instance that OnLoad creates; nothing in this class
    ''' checks or compares it.
    ''' </summary>
    Private _currentuserID As Integer = 0

#Region "Base Schema"

    ''' <summary>
    ''' Only the ID constructor sets this. OnLoad puts it back to 0 when no row comes back, so
    ''' ID = 0 after construction means no record type matched.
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
    ''' Starts as the UTC time at which the instance is built. It is kept when the row's
    ''' createdDate is DBNull or no row is found, so an instance built at 10:00 UTC with a null
    ''' createdDate reports 10:00 as its creation date.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Public ReadOnly Property CreatedDate() As DateTime
        Get
            Return _createdDate
        End Get
    End Property

    ''' <summary>
    ''' Same rule as _createdDate: the construction-time UTC value stays unless the loaded row
    ''' has a non-null lastModifiedDate.
    ''' </summary>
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

#End Region

#Region "Related Columns"

    ''' <summary>
    ''' Owner, creator and last modifier names are filled only from the joined owner__Name,
    ''' createdBy__Name and lastModifiedBy__Name columns of the loaded row. They are empty when
    ''' that column is DBNull or nothing was loaded.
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

    ''' <summary>
    ''' Builds an instance without touching the database: every field keeps its default and ID
    ''' stays 0.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' The connection string and user ID must be stored before OnLoad runs, because OnLoad
    ''' builds its RecordTypes query object from them.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Copies one row from RecordTypes.GetRecordType into the fields. The row must contain
    ''' every column named below, since the DataRow indexer throws ArgumentException for an
    ''' unknown column name.
    ''' </summary>
    Private Sub OnLoad()

        Dim oRecordType As Data.DataRow
        Dim oRecordTypes As New RecordTypes(_connectionString, _currentuserID)
        oRecordType = oRecordTypes.GetRecordType(_ID)

        If Not oRecordType Is Nothing Then
            ' ToString turns DBNull into an empty string, so null text columns end up as ""
            ' instead of failing. Trim then drops leading and trailing spaces, such as the
            ' padding of fixed-width columns.
            _guID = Trim(oRecordType("guID").ToString)
            _name = Trim(oRecordType("name").ToString)
            _description = Trim(oRecordType("description").ToString)
            ' IsNumeric returns False for DBNull, so a null ID column leaves the default 0.
            ' For example, ownerID = 42 sets _ownerID to 42, while NULL keeps 0.
            If IsNumeric(oRecordType("ownerID")) Then _ownerID = oRecordType("ownerID")
            If IsNumeric(oRecordType("createdByID")) Then _createdByID = oRecordType("createdByID")
            If IsNumeric(oRecordType("lastModifiedByID")) Then _lastModifiedByID = oRecordType("lastModifiedByID")
            ' Null dates are skipped so the construction-time UTC default from the field
            ' initializer survives.
            If Not IsDBNull(oRecordType("createdDate")) Then _createdDate = oRecordType("createdDate")
            If Not IsDBNull(oRecordType("lastModifiedDate")) Then _lastModifiedDate = oRecordType("lastModifiedDate")
            ' A null isActive or isDeleted leaves the flag False.
            If Not IsDBNull(oRecordType("isActive")) Then _isActive = oRecordType("isActive")
            If Not IsDBNull(oRecordType("isDeleted")) Then _isDeleted = oRecordType("isDeleted")
            _owner__Name = Trim(oRecordType("owner__Name").ToString)
            _createdBy__Name = Trim(oRecordType("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(oRecordType("lastModifiedBy__Name").ToString)
        Else
            ' Marks the lookup as failed; every other field keeps its default value.
            _ID = 0
        End If
    End Sub


End Class

''' <summary>
''' Query helper for record types. List, single-row and selector queries all go through
''' GetRecordTypes, while GetIdByGuID runs its own SQL against vwRecordType on this instance's
''' connection.
''' </summary>
Public Class RecordTypes
    Inherits BaseBal

    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

#Region "Properties"

    ''' <summary>
    ''' Measured in seconds, as SqlCommand.CommandTimeout counts them, so 1200 is twenty
    ''' minutes. Among the methods shown, only GetIdByGuID applies it.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property


#End Region

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Function GetRecordTypes(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim oObjects As New Objects(_connectionString, _currentuserID)
        Return oObjects.GetObjectRecords("RecordType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Returns the first row of the filtered result, or Nothing when the table is empty.
    ''' RecordType.OnLoad relies on that Nothing to recognise a missing record type.
    ''' </summary>
    Function GetRecordType(ByVal ID As Integer) As DataRow
        Dim otb As Data.DataTable
        Dim owhereParams As Hashtable
        Dim owhereList As New List(Of String)

        ' Conditions are collected in a list and joined with " And ". One entry gives
        ' "ID=@ID"; adding "isActive=@isActive" would give "ID=@ID And isActive=@isActive".
        owhereList.Add("ID=@ID")
        owhereParams = New Hashtable
        ' The ID is bound as a parameter rather than pasted into the filter text.
        owhereParams.Add("@ID", ID)

        otb = GetRecordTypes("*", String.Join(" And ", owhereList.ToArray), owhereParams)
        If otb.Rows.Count > 0 Then
            Return otb.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns only active record types, ordered by name, for use as a selection list.
    ''' </summary>
    Public Function GetSelectorRecordTypes() As DataTable

        Dim owhereList As New List(Of String)
        owhereList.Add("isActive=@isActive")

        Dim owhereParams As New Hashtable
        ' The flag is bound as the integer 1 rather than the Boolean True.
        owhereParams.Add("@isActive", 1)

        ' Row bounds of 0 and 0 are the same values GetRecordTypes uses by default.
        Return GetRecordTypes("*", String.Join(" And ", owhereList.ToArray), owhereParams, "name", 0, 0)

    End Function
    ''' <summary>
    ''' Returns the id of the first vwRecordType row whose guID matches. It returns 0 when
    ''' nothing matches, or when the key is blank, whitespace or Nothing (Trim of Nothing gives
    ''' an empty string), and in those three cases it never opens the connection.
    ''' </summary>
    Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim dt As Data.DataTable
            Dim SelectSQL As String = "Select id as myid From vwRecordType Where guID=@guID;"

            ' The same _connection object is opened and closed on every call, so calls on one
            ' instance must not overlap. Fill leaves a connection it did not open still open,
            ' which is why Close follows it explicitly.
            _connection.Open()
            Try
            Dim cm As New SqlClient.SqlCommand(SelectSQL, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@guID", guID)

            dt = New Data.DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cm
            da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                ' The id column is aliased to myid in the SELECT, so this name must match the
                ' alias. The value is converted to Integer on return.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function


End Class
