Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' UserRole holds one role record in memory. When built with an ID it loads itself through
''' UserRoles.GetUserRole. When built without one it starts blank with ID 0, and callers fill its
''' settable properties before passing it to UserRoles.InsertUserRole or UpdateUserRole. GuID,
''' CreatedByID, the dates, IsDeleted and the __Name values have no setters and change only in
''' OnLoad.
''' </summary>
Public Class UserRole
    Inherits BaseBal

    ''' <summary>
    ''' Both constructors replace this connection. This class never opens it, because every query it
    ''' makes goes through UserRoles or Translations, which are built from _connectionString.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to the UserRoles and Translations instances it creates, so their lookups run for
    ''' the same user.
    ''' </summary>
    Private _currentuserID As Integer = 0

    Private _ID As Integer = 0
    Public ReadOnly Property ID As Integer
        Get
            Return _ID
        End Get
    End Property

    Private _guID As String = ""
    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property

    Private _name As String = ""
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Private _label As String = ""
    Public Property Label As String
        Get
            Return _label
        End Get
        Set(value As String)
            _label = value
        End Set
    End Property

    Private _description As String = ""
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            _description = value
        End Set
    End Property

    Private _ownerID As Integer = 0
    Public Property OwnerID As Integer
        Get
            Return _ownerID
        End Get
        Set(value As Integer)
            _ownerID = value
        End Set
    End Property

    Private _createdByID As Integer = 0
    Public ReadOnly Property CreatedByID As Integer
        Get
            Return _createdByID
        End Get
    End Property

    Private _lastModifiedByID As Integer = 0
    Public ReadOnly Property LastModifiedByID As Integer
        Get
            Return _lastModifiedByID
        End Get
    End Property

    ''' <summary>
    ''' Starts as the UTC time the object was built. OnLoad overwrites it only when the column is
    ''' not DBNull, so an unloaded role reports its construction time.
    ''' </summary>
    Private _createdDate As DateTime = Date.UtcNow
    Public ReadOnly Property CreatedDate As DateTime
        Get
            Return _createdDate
        End Get
    End Property

    Private _lastModifiedDate As DateTime = Date.UtcNow
    Public ReadOnly Property LastModifiedDate As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Private _isActive As Boolean = False
    Public Property IsActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    Private _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Private _parentID As Integer = 0
    Public Property ParentID As Integer
        Get
            Return _parentID
        End Get
        Set(value As Integer)
            _parentID = value
        End Set
    End Property

    Private _associatedGroupID As Integer = 0
    Public Property AssociatedGroupID As Integer
        Get
            Return _associatedGroupID
        End Get
        Set(value As Integer)
            _associatedGroupID = value
        End Set
    End Property

    ''' <summary>
    ''' This field and the four __Name/__Label fields after it are filled only from the loaded row's
    ''' columns of the same names. InsertUserRole and UpdateUserRole never write them.
    ''' </summary>
    Private _parent__Name As String = ""
    Public ReadOnly Property Parent__Name As String
        Get
            Return _parent__Name
        End Get
    End Property

    Private _parent__Label As String = ""
    Public ReadOnly Property Parent__Label As String
        Get
            Return _parent__Label
        End Get
    End Property

    Private _owner__Name As String = ""
    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property

    Private _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Private _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

    ''' <summary>
    ''' Builds an empty role with ID 0 and does no database work.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads right away. If no row matches, OnLoad sets ID back to 0, so ID &gt; 0 after
    ''' construction means the role was found.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID

        OnLoad()
    End Sub

    ''' <summary>
    ''' Copies the row from GetUserRole into the fields. Text columns go through ToString and Trim,
    ''' so DBNull becomes an empty string. The numeric ID columns are copied only when IsNumeric
    ''' accepts them, so a NULL leaves the default 0.
    ''' </summary>
    Private Sub OnLoad()
        Dim userRolesBal As New UserRoles(_connectionString, _currentuserID)
        Dim userroledr As DataRow = userRolesBal.GetUserRole(_ID)

        If (Not userroledr Is Nothing) Then
            _guID = Trim(userroledr("guID").ToString)
            _name = Trim(userroledr("name").ToString)
            _label = Trim(userroledr("label").ToString)
            _description = Trim(userroledr("description").ToString)
            ' For example, a NULL ownerID fails IsNumeric and _ownerID stays 0. This matches the
            ' writers, which store 0 or less as NULL for parentID and associatedGroupID.
            If (IsNumeric(userroledr("ownerID"))) Then _ownerID = userroledr("ownerID")
            If (IsNumeric(userroledr("createdByID"))) Then _createdByID = userroledr("createdByID")
            If (IsNumeric(userroledr("lastModifiedByID"))) Then _lastModifiedByID = userroledr("lastModifiedByID")
            ' Dates and booleans are checked with IsDBNull instead. A NULL keeps the field
            ' default: UtcNow for the dates, False for the flags.
            If (Not IsDBNull(userroledr("createdDate"))) Then _createdDate = userroledr("createdDate")
            If (Not IsDBNull(userroledr("lastModifiedDate"))) Then _lastModifiedDate = userroledr("lastModifiedDate")
            If (Not IsDBNull(userroledr("isActive"))) Then _isActive = userroledr("isActive")
            If (Not IsDBNull(userroledr("isDeleted"))) Then _isDeleted = userroledr("isDeleted")
            If (IsNumeric(userroledr("parentID"))) Then _parentID = userroledr("parentID")
            If (IsNumeric(userroledr("associatedGroupID"))) Then _associatedGroupID = userroledr("associatedGroupID")
            _parent__Name = Trim(userroledr("parent__Name").ToString)
            _parent__Label = Trim(userroledr("parent__Label").ToString)
            _owner__Name = Trim(userroledr("owner__Name").ToString)
            _createdBy__Name = Trim(userroledr("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(userroledr("lastModifiedBy__Name").ToString)
        Else
            ' Marks the role as not found, which also tells callers that the load failed.
            _ID = 0
        End If
    End Sub
    ''' <summary>
    ''' Caches the translated label. After the first non-empty result, later calls return the cached
    ''' value even when they pass a different translateToLanguageID.
    ''' </summary>
    Private _translatedLabel As String = ""
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        ' The cache test uses the trimmed length. If both the label and its translation are blank,
        ' the lookup runs again on every call.
        If (Len(Trim(_translatedLabel)) = 0) Then
            ' Starts from the untranslated label so that it is returned when no translation entry
            ' exists for this ID.
            _translatedLabel = _label
            'translate
            Dim objectRecordIDs As New List(Of Integer)
            objectRecordIDs.Add(_ID)

            Dim translator As New Translations(_connectionString, _currentuserID)
            ' Asks for translations under the object name "UserRole" for this single record ID.
            ' The result is keyed by record ID, which is why the next line checks for _ID.
            Dim translationlabels As Dictionary(Of Integer, Translations.TranslationLabel) = translator.GetTranslationDictionaryByObjectName(translateToLanguageID, "UserRole", objectRecordIDs)
            If (translationlabels.ContainsKey(_ID)) Then
                _translatedLabel = translationlabels(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function


End Class

''' <summary>
''' UserRoles is the data access for roles. General reads go through GetUserRoles, which uses
''' Objects.GetObjectRecords for "UserRole". Key lookups and the duplicate check query vwUserRole
''' directly, and writes target the [UserRole] table. Each direct command opens the shared
''' _connection and closes it before a normal return.
''' </summary>
Public Class UserRoles
    Inherits BaseBal

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Timeout in seconds, so 1200 is 20 minutes. It applies only to the commands built in this
    ''' class, not to reads routed through Objects.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Integer = 1 'sysadmin
    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1 'guest
    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Function GetUserRoles(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("UserRole", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetUserRole(ByVal ID As Integer) As DataRow
        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        Dim whereps As New Hashtable
        whereps.Add("@ID", ID)
        Dim userroleTable As DataTable = GetUserRoles("*", String.Join(" And ", wheres.ToArray), whereps, "", 0, 0)
        If (userroleTable.Rows.Count > 0) Then
            Return userroleTable.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns only rows with isActive = 1, ordered by name, using the same GetUserRoles path as
    ''' GetUserRole.
    ''' </summary>
    Public Function GetSelectorUserRoles() As DataTable
        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")
        Dim whereps As New Hashtable
        whereps.Add("@isActive", 1)
        Return GetUserRoles("*", String.Join(" And ", wheres.ToArray), whereps, "name", 0, 0)
    End Function

    ''' <summary>
    ''' Returns 0 without querying when guID is empty or only whitespace. The trim is used only for
    ''' that test; the parameter gets the value exactly as passed.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If (Len(Trim(guID)) > 0) Then
            Dim sql As String = "Select id as myid From vwUserRole Where guID=@guID;"
            _connection.Open()
            Dim sqlComm As New SqlCommand(sql, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.AddWithValue("@guID", guID)

            Dim dt As New DataTable
            Try
                Dim da As New SqlDataAdapter(sqlComm)
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If (dt.Rows.Count > 0) Then
                ' The first row's myid is converted implicitly from Object to Integer. No match
                ' falls through to 0.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Works like GetIdByGuID. A value of 0 or less returns 0 without a query. If several roles
    ''' share the group, the first returned row wins, and the query has no ORDER BY to fix which one
    ''' that is.
    ''' </summary>
    Public Function GetIdByAssciatedGroupID(ByVal associatedGroupID As Integer) As Integer
        If (associatedGroupID > 0) Then
            Dim sql As String = "Select id as myid From vwUserRole Where associatedGroupID=@associatedGroupID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim sqlComm As New SqlCommand(sql, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.AddWithValue("@associatedGroupID", associatedGroupID)

            Dim da As New SqlDataAdapter(sqlComm)
            da.Fill(dt)

            Finally
            _connection.Close()
            End Try
            If (dt.Rows.Count > 0) Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function

    Public Function GetDuplicateUserRoles(ByVal id As Integer, ByVal name As String) As DataTable
        Dim sql As String = "Select * From vwUserRole Where id<>@id And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@id", id)
        sqlComm.Parameters.AddWithValue("@name", name)

        Dim da As New SqlDataAdapter(sqlComm)
        da.Fill(dt)

        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Owner, creator and last modifier are all set to the current user, whatever userrole.OwnerID
    ''' holds. ParentID and AssociatedGroupID values of 0 or less are stored as NULL. Columns not
    ''' listed are left to the table.
    ''' </summary>
    Public Function InsertUserRole(ByVal userrole As UserRole) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object ID is looked up before the insert so it is ready for the history step that
        ' follows.
        Dim objectID As Integer = objectsBal.GetIdByName("UserRole")
        'get params
        Dim sql As String = "Insert Into [UserRole] (name,label,[description],ownerID,createdByID,lastModifiedByID,parentID,associatedGroupID)" & _
                " Values (@name,@label,@description,@ownerID,@createdByID,@lastModifiedByID,@parentID,@associatedGroupID);"
        _connection.Open()
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@name", userrole.Name)
        sqlComm.Parameters.AddWithValue("@label", userrole.Label)
        sqlComm.Parameters.AddWithValue("@description", userrole.Description)
        sqlComm.Parameters.AddWithValue("@ownerID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        If (userrole.ParentID > 0) Then
            sqlComm.Parameters.AddWithValue("@parentID", userrole.ParentID)
        Else
            sqlComm.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        If (userrole.AssociatedGroupID > 0) Then
            sqlComm.Parameters.AddWithValue("@associatedGroupID", userrole.AssociatedGroupID)
        Else
            sqlComm.Parameters.AddWithValue("@associatedGroupID", DBNull.Value)
        End If
        ' Appended to the same batch so that ExecuteScalar returns the identity created by this
        ' insert in this scope. The result is converted implicitly to Integer.
        sqlComm.CommandText += "Select SCOPE_IDENTITY();"
        Dim userroleid As Integer = 0
        Try
            userroleid = sqlComm.ExecuteScalar
        Finally
            _connection.Close()
        End Try

        'Record History
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, userroleid)

        ' History is recorded after the connection closes, from the stored values read back by
        ' GetRecordFieldValue. Old data is Nothing because a new row has no earlier state.
        Dim objRet As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        ' Success is userroleid > 0, with an empty message and the new ID. The history result in
        ' objRet does not affect it.
        Return New ReturnItem((userroleid > 0), "", userroleid)
    End Function

    ''' <summary>
    ''' Takes a snapshot of the old field data before the UPDATE so history can compare old and new.
    ''' Taking it afterwards would make both sides equal.
    ''' </summary>
    Public Function UpdateUserRole(ByVal userrole As UserRole) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("UserRole")
        Dim oldRecordObjectData As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(objectID, userrole.ID)

        ' createdByID and the creation date are never touched. lastModifiedDate comes from the
        ' application clock in UTC, not from the database.
        Dim sql As String = "Update [UserRole] Set name=@name,label=@label,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,parentID=@parentID,associatedGroupID=@associatedGroupID,isActive=@isActive" & _
                " Where ID=@ID;"
        _connection.Open()
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@ID", userrole.ID)
        sqlComm.Parameters.AddWithValue("@name", userrole.Name)
        sqlComm.Parameters.AddWithValue("@label", userrole.Label)
        sqlComm.Parameters.AddWithValue("@description", userrole.Description)
        If (userrole.OwnerID > 0) Then sqlComm.Parameters.AddWithValue("@ownerID", userrole.OwnerID) Else sqlComm.Parameters.AddWithValue("@ownerID", DBNull.Value)
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        ' Same rule as the insert: a non-positive parent or group clears the column to NULL
        ' instead of keeping the old value.
        If (userrole.ParentID > 0) Then
            sqlComm.Parameters.AddWithValue("@parentID", userrole.ParentID)
        Else
            sqlComm.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        If (userrole.AssociatedGroupID > 0) Then
            sqlComm.Parameters.AddWithValue("@associatedGroupID", userrole.AssociatedGroupID)
        Else
            sqlComm.Parameters.AddWithValue("@associatedGroupID", DBNull.Value)
        End If
        ' IIf turns the Boolean into 1 or 0 for the bit column.
        sqlComm.Parameters.AddWithValue("@isActive", IIf(userrole.IsActive, 1, 0))
        Try
            sqlComm.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        'Record History
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, userrole.ID)

        ' Pairs the values read back after the update with the snapshot taken before it, so only
        ' the pair as a whole is handed to the history writer.
        Dim objRet As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, oldRecordObjectData)

        ' Success depends only on userrole.ID > 0, not on how many rows the UPDATE changed. An
        ' unmatched positive ID still reports success.
        Return New ReturnItem((userrole.ID > 0), "", userrole.ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so one-off and bulk deletes share the same code path.
    ''' </summary>
    Public Function DeleteUserRole(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteUserRoles(IDs)
    End Function

    ''' <summary>
    ''' Deletes every listed ID in one statement. The IN list is built from Integer values with
    ''' CStr, so {3, 7} gives "ID In (3,7)". An empty list runs nothing and returns success with an
    ''' empty message. No history is recorded for deletes.
    ''' </summary>
    Public Function DeleteUserRoles(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim isvalid As Boolean = True
        Dim errmessage As String = ""
        If (IDs.Count > 0) Then
            Dim myids As New List(Of String)
            For Each recordID As Integer In IDs
                myids.Add(CStr(recordID))
            Next
            Dim sql As String = "Delete From [UserRole] Where ID In (" & String.Join(",", myids.ToArray) & ");"
            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(sql, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.ExecuteNonQuery()
                _connection.Close()
                isvalid = True
            Catch ex As Exception
                ' The full exception text, stack trace included, becomes the returned message.
                errmessage = ex.ToString
                ' Closes the shared connection if the failure left it open, so later calls on this
                ' instance can open it again.
                If (_connection.State = ConnectionState.Open) Then _connection.Close()
                isvalid = False
            End Try
        End If
        Return New ReturnItem(isvalid, errmessage)
    End Function

End Class
