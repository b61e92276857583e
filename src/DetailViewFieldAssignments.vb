Imports System.Data
Imports System.Data.SqlClient

Imports Core.DataAccess
Imports Core.Libraries

''' <summary>
''' Holds one field-to-section assignment together with the metadata of its field, its parent
''' field, that parent's object and the creating and modifying users. Only the ID constructor
''' and LoadDataRow fill the read-only values, so an object built for a new record keeps the
''' defaults below until a row is loaded into it.
''' </summary>
Public Class DetailViewFieldAssignment
    Inherits Libraries.BaseBal

#Region "Variable Declarations"

    ''' <summary>
    ''' Both constructors replace this default with a connection built from the given connection
    ''' string.
    ''' </summary>
    Private _connection As SqlConnection = New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed to the DetailViewFieldAssignments helper in OnLoad, together with the connection
    ''' string, so the lookup runs for the same user.
    ''' </summary>
    Private _currentuserID As Int32 = 0

    ''' <summary>
    ''' Stays 0 for a new record and is reset to 0 when OnLoad finds no row, so a value of 0
    ''' means no record is loaded.
    ''' </summary>
    Private _ID As Int32 = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""

    Private _createdByID As Int32 = 0
    Private _lastModifiedByID As Int32 = 0
    ''' <summary>
    ''' Both dates start as the UTC time at construction and are replaced only when the row's
    ''' column is not DBNull.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow()
    Private _lastModifiedDate As Date = Date.UtcNow()
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False

    ''' <summary>
    ''' The assignment's own values are the only ones besides Name, Description and IsActive
    ''' that callers can set.
    ''' </summary>
    Private _detailviewID As Int32 = 0
    Private _detailviewsectionID As Int32 = 0
    Private _fieldID As Int32 = 0
    Private _order As Int32 = 0
    Private _isRequired As Boolean = False
    Private _isEditable As Boolean = False

    ''' <summary>
    ''' These copy the joined field's columns and are set only by LoadDataRow.
    ''' </summary>
    Private _field__GuID As String = ""
    Private _field__Name As String = ""
    Private _field__Label As String = ""
    Private _field__DefaultValue As String = ""
    Private _field__HelpInfo As String = ""
    Private _field__FieldSize As Int32 = 0
    Private _field__FieldTypeID As Int32 = 0
    Private _field__IsRequired As Boolean = False
    Private _field__IsEditable As Boolean = False
    Private _field__IsSelectable As Boolean = False
    Private _field__IsFilterable As Boolean = False
    Private _field__IsAggregateable As Boolean = False
    Private _field__IsUniqueEnforced As Boolean = False
    Private _field__ParentID As Int32 = 0

    ''' <summary>
    ''' These copy the parent field's columns. When the columns are DBNull, the strings become
    ''' empty and the ID stays 0.
    ''' </summary>
    Private _field__Parent__GuID As String = ""
    Private _field__Parent__Name As String = ""
    Private _field__Parent__Label As String = ""
    Private _field__Parent__ObjectID As Int32 = 0

    Private _field__Parent__Object__GuID As String = ""
    Private _field__Parent__Object__Name As String = ""
    Private _field__Parent__Object__Label As String = ""

    ''' <summary>
    ''' Display names of the users whose IDs are in _createdByID and _lastModifiedByID, read
    ''' from the same row.
    ''' </summary>
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

#End Region

#Region "Properties"

    ''' <summary>
    ''' Read-only: only the ID constructor and LoadDataRow set it, and OnLoad sets it back to 0
    ''' when no row is found.
    ''' </summary>
    Public ReadOnly Property ID() As Int32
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

    Public ReadOnly Property CreatedByID() As Int32
        Get
            Return _createdByID
        End Get
    End Property

    Public ReadOnly Property LastModifiedByID() As Int32
        Get
            Return _lastModifiedByID
        End Get
    End Property

    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property

    Public ReadOnly Property LastModifiedDate() As Date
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

    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public Property DetailViewID() As Int32
        Get
            Return _detailviewID
        End Get
        Set(ByVal value As Int32)
            _detailviewID = value
        End Set
    End Property

    Public Property DetailViewSectionID() As Int32
        Get
            Return _detailviewsectionID
        End Get
        Set(ByVal value As Int32)
            _detailviewsectionID = value
        End Set
    End Property

    Public Property FieldID() As Int32
        Get
            Return _fieldID
        End Get
        Set(ByVal value As Int32)
            _fieldID = value
        End Set
    End Property

    Public Property Order() As Int32
        Get
            Return _order
        End Get
        Set(ByVal value As Int32)
            _order = value
        End Set
    End Property

    ''' <summary>
    ''' This is the assignment's own flag. Field__IsRequired below holds the field's flag, and
    ''' the two are loaded from different columns.
    ''' </summary>
    Public Property isRequired() As Boolean
        Get
            Return _isRequired
        End Get
        Set(ByVal value As Boolean)
            _isRequired = value
        End Set
    End Property

    Public Property IsEditable() As Boolean
        Get
            Return _isEditable
        End Get
        Set(ByVal value As Boolean)
            _isEditable = value
        End Set
    End Property

    Public ReadOnly Property Field__GuID() As String
        Get
            Return _field__GuID
        End Get
    End Property

    Public ReadOnly Property Field__Name() As String
        Get
            Return _field__Name
        End Get
    End Property

    Public ReadOnly Property Field__Label() As String
        Get
            Return _field__Label
        End Get
    End Property

    Public ReadOnly Property Field__DefaultValue() As String
        Get
            Return _field__DefaultValue
        End Get
    End Property

    Public ReadOnly Property Field__HelpInfo() As String
        Get
            Return _field__HelpInfo
        End Get
    End Property

    Public ReadOnly Property Field__FieldSize() As Int32
        Get
            Return _field__FieldSize
        End Get
    End Property

    ''' <summary>
    ''' The Int32 value is returned as text, so a stored 7 reads as "7". Field__ParentID and
    ''' Field__Parent__ObjectID work the same way.
    ''' </summary>
    Public ReadOnly Property Field__FieldTypeID() As String
        Get
            Return _field__FieldTypeID
        End Get
    End Property

    Public ReadOnly Property Field__IsRequired() As Boolean
        Get
            Return _field__IsRequired
        End Get
    End Property

    Public ReadOnly Property Field__IsEditable() As Boolean
        Get
            Return _field__IsEditable
        End Get
    End Property

    Public ReadOnly Property Field__IsSelectable() As Boolean
        Get
            Return _field__IsSelectable
        End Get
    End Property

    Public ReadOnly Property Field__IsFilterable() As Boolean
        Get
            Return _field__IsFilterable
        End Get
    End Property

    Public ReadOnly Property Field__IsAggregateable() As Boolean
        Get
            Return _field__IsAggregateable
        End Get
    End Property

    Public ReadOnly Property Field__IsUniqueEnforced() As Boolean
        Get
            Return _field__IsUniqueEnforced
        End Get
    End Property

    Public ReadOnly Property Field__ParentID() As String
        Get
            Return _field__ParentID
        End Get
    End Property

    Public ReadOnly Property Field__Parent__GuID() As String
        Get
            Return _field__Parent__GuID
        End Get
    End Property

    Public ReadOnly Property Field__Parent__Name() As String
        Get
            Return _field__Parent__Name
        End Get
    End Property

    Public ReadOnly Property Field__Parent__Label() As String
        Get
            Return _field__Parent__Label
        End Get
    End Property

    Public ReadOnly Property Field__Parent__ObjectID() As String
        Get
            Return _field__Parent__ObjectID
        End Get
    End Property

    Public ReadOnly Property Field__Parent__Object__GuID() As String
        Get
            Return _field__Parent__Object__GuID
        End Get
    End Property

    Public ReadOnly Property Field__Parent__Object__Name() As String
        Get
            Return _field__Parent__Object__Name
        End Get
    End Property

    Public ReadOnly Property Field__Parent__Object__Label() As String
        Get
            Return _field__Parent__Object__Label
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

#End Region

#Region "Interfaces"

#Region "Construction"

    ''' <summary>
    ''' To create a new record
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)

        ' No load happens here, so every value keeps its declared default and ID stays 0 until
        ' LoadDataRow is called.
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        'Not Loading Because we are creating a new record.

    End Sub

    ''' <summary>
    ''' To load an existing record
    ''' </summary>
    Public Sub New(ByVal ID As Int32, ByVal connectionString As String, ByVal currentuserID As Int32)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        ' _ID must be set before OnLoad, because OnLoad looks the row up by _ID.
        _ID = ID

        'Load the record
        OnLoad()

    End Sub

    ''' <summary>
    ''' Creates a DetailViewFieldAssignments helper with this object's connection string and
    ''' user, then fetches the row with that helper's GetDetailViewFieldAssignment. A found row
    ''' is copied in by LoadDataRow. If no row is found, _ID returns to 0 and every other value
    ''' keeps its default.
    ''' </summary>
    Private Sub OnLoad()

        Dim daArchiveDetailViewFieldAssignment As DetailViewFieldAssignments = _
            New DetailViewFieldAssignments(_connectionString, _currentuserID)

        Dim drArchiveDetailViewFieldAssignment As DataRow = daArchiveDetailViewFieldAssignment.GetDetailViewFieldAssignment(_ID)

        If Not drArchiveDetailViewFieldAssignment Is Nothing Then
            LoadDataRow(drArchiveDetailViewFieldAssignment)
        Else
            _ID = 0
        End If

    End Sub

#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Public so that callers holding rows from GetDetailViewFieldAssignments can fill objects
    ''' without another query. The row must have every column named here, or the DataRow indexer
    ''' throws. Numeric columns are copied only when IsNumeric holds, and dates and flags only
    ''' when they are not DBNull. Otherwise the current value stays: the default on a fresh
    ''' object, or the earlier row's value when an object is reloaded.
    ''' </summary>
    Public Sub LoadDataRow(ByVal dr As DataRow)

        Dim _result As Boolean = False

        ' IsNumeric is False for DBNull, so a null id leaves _ID as it was. A value of 12
        ' passes the check and is cast to 12.
        _result = IsNumeric(dr("id"))
        If _result = True Then _ID = CType(dr("id"), Int32)

        ' ToString on a DBNull gives an empty string, so null text columns become "". Trim
        ' then removes outer spaces, so " Status " becomes "Status".
        _guID = Trim(dr("guID").ToString)
        _name = Trim(dr("name").ToString)
        _description = Trim(dr("description").ToString)

        _result = IsNumeric(dr("createdByID"))
        If _result = True Then _createdByID = CType(dr("createdByID"), Int32)
        _result = IsNumeric(dr("lastModifiedByID"))
        If _result = True Then _lastModifiedByID = CType(dr("lastModifiedByID"), Int32)
        ' The CType to Date runs only after the DBNull check, because casting DBNull to Date
        ' would throw.
        _result = Not IsDBNull(dr("createdDate"))
        If _result = True Then _createdDate = CType(dr("createdDate"), Date)
        _result = Not IsDBNull(dr("lastModifiedDate"))
        If _result = True Then _lastModifiedDate = CType(dr("lastModifiedDate"), Date)
        _result = Not IsDBNull(dr("isActive"))
        If _result = True Then _isActive = CType(dr("isActive"), Boolean)
        _result = Not IsDBNull(dr("isDeleted"))
        If _result = True Then _isDeleted = CType(dr("isDeleted"), Boolean)

        ' These four IDs decide where the field appears: which detail view, which section and,
        ' through _order, its position. Each stays 0 when its column is not numeric.
        _result = IsNumeric(dr("detailviewID"))
        If _result = True Then _detailviewID = CType(dr("detailviewID"), Int32)
        _result = IsNumeric(dr("detailviewsectionID"))
        If _result = True Then _detailviewsectionID = CType(dr("detailviewsectionID"), Int32)
        _result = IsNumeric(dr("fieldID"))
        If _result = True Then _fieldID = CType(dr("fieldID"), Int32)
        _result = IsNumeric(dr("order"))
        If _result = True Then _order = CType(dr("order"), Int32)
        _result = Not IsDBNull(dr("isRequired"))
        If _result = True Then _isRequired = CType(dr("isRequired"), Boolean)
        _result = Not IsDBNull(dr("isEditable"))
        If _result = True Then _isEditable = CType(dr("isEditable"), Boolean)

        ' The text columns of the joined field follow the same empty-string rule for DBNull as
        ' name and description.
        _field__GuID = Trim(dr("field__GuID").ToString)
        _field__Name = Trim(dr("field__Name").ToString)
        _field__Label = Trim(dr("field__Label").ToString)
        _field__DefaultValue = Trim(dr("field__DefaultValue").ToString)
        _field__HelpInfo = Trim(dr("field__HelpInfo").ToString)
        _result = IsNumeric(dr("field__FieldSize"))
        If _result = True Then _field__FieldSize = CType(dr("field__FieldSize"), Int32)

        ' The flags use the DBNull test, not IsNumeric, so a present False value is copied and
        ' a null one leaves the default False.
        _result = IsNumeric(dr("field__FieldTypeID"))
        If _result = True Then _field__FieldTypeID = CType(dr("field__FieldTypeID"), Int32)
        _result = Not IsDBNull(dr("field__IsRequired"))
        If _result = True Then _field__IsRequired = CType(dr("field__IsRequired"), Boolean)
        _result = Not IsDBNull(dr("field__IsEditable"))
        If _result = True Then _field__IsEditable = CType(dr("field__IsEditable"), Boolean)
        _result = Not IsDBNull(dr("field__IsSelectable"))
        If _result = True Then _field__IsSelectable = CType(dr("field__IsSelectable"), Boolean)
        _result = Not IsDBNull(dr("field__IsFilterable"))
        If _result = True Then _field__IsFilterable = CType(dr("field__IsFilterable"), Boolean)
        _result = Not IsDBNull(dr("field__IsAggregateable"))
        If _result = True Then _field__IsAggregateable = CType(dr("field__IsAggregateable"), Boolean)
        _result = Not IsDBNull(dr("field__IsUniqueEnforced"))
        If _result = True Then _field__IsUniqueEnforced = CType(dr("field__IsUniqueEnforced"), Boolean)
        ' A non-numeric or null field__ParentID leaves 0. The parent columns below are read
        ' either way.
        _result = IsNumeric(dr("field__ParentID"))
        If _result = True Then _field__ParentID = CType(dr("field__ParentID"), Int32)


        _field__Parent__GuID = Trim(dr("field__Parent__GuID").ToString)
        _field__Parent__Name = Trim(dr("field__Parent__Name").ToString)
        _field__Parent__Label = Trim(dr("field__Parent__Label").ToString)
        _result = IsNumeric(dr("field__Parent__ObjectID"))
        If _result = True Then _field__Parent__ObjectID = CType(dr("field__Parent__ObjectID"), Int32)

        ' The object columns are reached through the parent field, so they are empty whenever
        ' the parent field's columns are.
        _field__Parent__Object__GuID = Trim(dr("field__Parent__Object__GuID").ToString)
        _field__Parent__Object__Name = Trim(dr("field__Parent__Object__Name").ToString)
        _field__Parent__Object__Label = Trim(dr("field__Parent__Object__Label").ToString)

        ' The user names come from the same row, so no separate user lookup is needed.
        _createdBy__Name = Trim(dr("createdBy__Name").ToString)
        _lastModifiedBy__Name = Trim(dr("lastModifiedBy__Name").ToString)

    End Sub

#End Region

#End Region

End Class

''' <summary>
''' Query helper for assignments. Lists go through Objects.GetObjectRecords under the record
''' type name "DetailViewFieldAssignment". Single rows are found by ID through that list method,
''' and IDs are found by GuID with its own parameterised command on _connection.
''' </summary>
Public Class DetailViewFieldAssignments
    Inherits Libraries.BaseBal

#Region "Variable Declarations"

    ''' <summary>
    ''' The constructor replaces this default with a connection on the given connection string.
    ''' Only GetIdByGuID opens it.
    ''' </summary>
    Private _connection As SqlConnection = New SqlConnection
    Private _connectionString As String = ""

    Private _currentuserID As Int32 = 0
    ''' <summary>
    ''' The timeout is in seconds (1200 is 20 minutes). It is applied only to the command in
    ''' GetIdByGuID, since the list query goes through Objects and is not given this value.
    ''' </summary>
    Private _sqlCommandTimeout As Int32 = 1200
    Private _administratorID As Int32 = 1
    Private _guestuserID As Int32 = 1

#End Region

#Region "Properties"

    Public Property SQLCommandTimeout() As Int32
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Int32)
            _sqlCommandTimeout = value
        End Set
    End Property

    Public Property AdministratorID() As Int32
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Int32)
            _administratorID = value
        End Set
    End Property

    Public Property GuestuserID() As Int32
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Int32)
            _guestuserID = value
        End Set
    End Property

#End Region

#Region "Interfaces"

#Region "Constructors"

    ''' <summary>
    ''' Keeps the connection string and user ID. GetDetailViewFieldAssignments passes both on to
    ''' Objects, and GetIdByGuID uses the connection built here.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

#End Region

#Region "Get"

    ''' <summary>
    ''' Return a datatable of DetailViewFieldAssignments.
    ''' </summary>
    Public Function GetDetailViewFieldAssignments(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Int32 = 0, Optional ByVal endRowNumber As Int32 = 0) As DataTable

        ' Each argument is passed on unchanged. Any placeholder in whereString needs a
        ' matching key in whereParams, as with "@ID" in GetDetailViewFieldAssignment. The two
        ' trailing empty strings are fixed here.
        Dim daObjects As Objects = New Objects(_connectionString, _currentuserID)
        Return daObjects.GetObjectRecords("DetailViewFieldAssignment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Return a DetailViewFieldAssignment datarow.
    ''' </summary>
    Public Function GetDetailViewFieldAssignment(ByVal ID As Int32) As DataRow

        ' Clauses are joined with " And ", so this single clause gives "ID=@ID". The ID goes
        ' in as a parameter and is not written into the SQL text.
        Dim whereClauses As New List(Of String)
        whereClauses.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        ' Only the where text and its parameters are given, so ordering and row range keep the
        ' list method's defaults of "" and 0.
        Dim dt As DataTable = GetDetailViewFieldAssignments("*", String.Join(" And ", whereClauses.ToArray()), whereParams)

        ' Only the first row is returned, and Nothing means no match. OnLoad turns that
        ' Nothing into an ID of 0.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If

    End Function

#Region "Get By"

    ''' <summary>
    ''' Returns the id of the first view row whose guID equals the argument. Because the
    ''' function returns Int32, the final Return Nothing yields 0, so 0 means either blank input
    ''' or no match.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Int32

        ' Trim turns Nothing into "", so null, empty and all-space input skip the query and
        ' return 0. Input that passes is compared untrimmed.
        If Len(Trim(guID)) > 0 Then

            Dim sqlQuery As String = "Select id as myid From vwDetailViewFieldAssignment Where guID=@guID;"
            ' The shared connection is opened here and closed right after Fill. Fill leaves an
            ' already open connection open, so the explicit Close is needed before the next
            ' call can Open it again.
            _connection.Open()

            Dim dt As New DataTable
            Try
                Using sqlCommand As New SqlCommand(sqlQuery, _connection)
                    sqlCommand.CommandTimeout = _sqlCommandTimeout
                    sqlCommand.Parameters.Clear()
                    ' The guID is bound as a parameter, so its text is never part of the SQL string.
                    sqlCommand.Parameters.AddWithValue("@guID", guID)

                    Using da As New SqlDataAdapter
                        da.SelectCommand = sqlCommand
                        da.Fill(dt)
                    End Using
                End Using
            Finally
                _connection.Close()
            End Try

            ' When no row matches, control falls through to Return Nothing, which gives 0.
            If dt.Rows.Count > 0 Then
                Return CType(dt.Rows(0)("myid"), Int32)
            End If

        End If

        'Returning Nothing
        Return Nothing


    End Function

#End Region

#End Region

#End Region

End Class
