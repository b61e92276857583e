Imports System.Data.SqlClient
''' <summary>
''' In-memory copy of one Validation record. The ID constructor fills it from the database through
''' Validations.GetValidation, and an instance can be passed to Validations.InsertValidation or
''' UpdateValidation to write it back. The read-only properties mirror columns that neither write
''' method sends, such as the audit fields and the joined object__, criteria__, owner__, createdBy__
''' and lastModifiedBy__ values.
''' </summary>
Public Class Validation
    Inherits Libraries.BaseBal

#Region "Constructors and Destructors"

    ''' <summary>
    ''' Builds an empty record with ID 0. The connection string and user ID are kept so that
    ''' GetTranslatedLabel can create its own Translations helper.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Loads the record right away. If no row has this ID, OnLoad resets ID to 0, so callers can
    ''' test ID &gt; 0 to see whether the load found a row.
    ''' </summary>
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        ' Must be assigned before OnLoad runs, because OnLoad reads _ID to choose the row.
        Me._ID = ID
        OnLoad()
    End Sub

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to each helper that this class creates.
    ''' </summary>
    Private _currentuserID As Integer = 0
#End Region

#Region "Properties"
    ''' <summary>
    ''' 0 means no row was loaded. UpdateValidation uses this value in its WHERE clause;
    ''' InsertValidation never reads it.
    ''' </summary>
    Private _ID As Integer = 0
    Public ReadOnly Property ID() As Integer
        Get
            Return _ID
        End Get
    End Property

    ''' <summary>
    ''' Filled only by OnLoad; neither write method sends a guID, so the value comes from the stored
    ''' row.
    ''' </summary>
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
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Private _description As String = ""
    Public Property Description() As String
        Get
            Return _description
        End Get
        Set(ByVal Value As String)
            _description = Value
        End Set
    End Property

    ''' <summary>
    ''' Read only by UpdateValidation, where a value of 0 or less leaves the stored owner unchanged;
    ''' InsertValidation always uses the current user as owner instead.
    ''' </summary>
    Private _ownerID As Integer = 0
    Public Property OwnerID() As Integer
        Get
            Return _ownerID
        End Get
        Set(ByVal Value As Integer)
            _ownerID = Value
        End Set
    End Property

    ''' <summary>
    ''' CreatedByID and LastModifiedByID are only read back here; the write methods fill those
    ''' columns from the current user ID.
    ''' </summary>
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
    ''' Starts as the UTC time the object was built, and keeps that value when the row's createdDate
    ''' is DBNull; LastModifiedDate below behaves the same way.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Public ReadOnly Property CreatedDate() As Date
        Get
            Return _createdDate
        End Get
    End Property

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
        Set(ByVal Value As Boolean)
            _isActive = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only from the loaded row; no write method in this class sends isDeleted.
    ''' </summary>
    Private _isDeleted As Boolean = False
    Public ReadOnly Property IsDeleted() As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Private _isSystem As Boolean = False
    Public Property IsSystem() As Boolean
        Get
            Return _isSystem
        End Get
        Set(ByVal Value As Boolean)
            _isSystem = Value
        End Set
    End Property

    Private _label As String = ""
    Public Property Label() As String
        Get
            Return _label
        End Get
        Set(ByVal Value As String)
            _label = Value
        End Set
    End Property

    ''' <summary>
    ''' For both ObjectID and CriteriaID, a value of 0 or less is written as NULL by
    ''' InsertValidation and by UpdateValidation.
    ''' </summary>
    Private _objectID As Integer = 0
    Public Property ObjectID() As Integer
        Get
            Return _objectID
        End Get
        Set(ByVal Value As Integer)
            _objectID = Value
        End Set
    End Property

    Private _criteriaID As Integer = 0
    Public Property CriteriaID() As Integer
        Get
            Return _criteriaID
        End Get
        Set(ByVal Value As Integer)
            _criteriaID = Value
        End Set
    End Property

    ''' <summary>
    ''' Create, Update and Delete are stored by the write methods as 1 or 0.
    ''' </summary>
    Private _create As Boolean = False
    Public Property Create() As Boolean
        Get
            Return _create
        End Get
        Set(ByVal Value As Boolean)
            _create = Value
        End Set
    End Property

    Private _update As Boolean = False
    Public Property Update() As Boolean
        Get
            Return _update
        End Get
        Set(ByVal Value As Boolean)
            _update = Value
        End Set
    End Property

    Private _delete As Boolean = False
    Public Property Delete() As Boolean
        Get
            Return _delete
        End Get
        Set(ByVal Value As Boolean)
            _delete = Value
        End Set
    End Property

    Private _message As String = ""
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal Value As String)
            _message = Value
        End Set
    End Property

    ''' <summary>
    ''' Every field from here down is filled only from the row that OnLoad reads and is never sent
    ''' back to the database.
    ''' </summary>
    Private _object__GuID As String = ""
    Public ReadOnly Property Object__GuID() As String
        Get
            Return _object__GuID
        End Get
    End Property

    Private _object__Name As String = ""
    Public ReadOnly Property Object__Name() As String
        Get
            Return _object__Name
        End Get
    End Property

    Private _object__Label As String = ""
    Public ReadOnly Property Object__Label() As String
        Get
            Return _object__Label
        End Get
    End Property

    Private _object__PluralLabel As String = ""
    Public ReadOnly Property Object__PluralLabel() As String
        Get
            Return _object__PluralLabel
        End Get
    End Property

    Private _criteria__Name As String = ""
    Public ReadOnly Property Criteria__Name() As String
        Get
            Return _criteria__Name
        End Get
    End Property

    Private _criteria__Condition As String = ""
    Public ReadOnly Property Criteria__Condition() As String
        Get
            Return _criteria__Condition
        End Get
    End Property

    Private _owner__GuID As String = ""
    Public ReadOnly Property Owner__GuID() As String
        Get
            Return _owner__GuID
        End Get
    End Property

    Private _owner__Name As String = ""
    Public ReadOnly Property Owner__Name() As String
        Get
            Return _owner__Name
        End Get
    End Property

    Private _createdBy__GuID As String = ""
    Public ReadOnly Property CreatedBy__GuID() As String
        Get
            Return _createdBy__GuID
        End Get
    End Property

    Private _createdBy__Name As String = ""
    Public ReadOnly Property CreatedBy__Name() As String
        Get
            Return _createdBy__Name
        End Get
    End Property

    Private _lastModifiedBy__GuID As String = ""
    Public ReadOnly Property LastModifiedBy__GuID() As String
        Get
            Return _lastModifiedBy__GuID
        End Get
    End Property

    Private _lastModifiedBy__Name As String = ""
    Public ReadOnly Property LastModifiedBy__Name() As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Copies one row into the fields. Text columns go through ToString and Trim, so a DBNull
    ''' becomes an empty string. Integer columns are set only when IsNumeric passes, and date and
    ''' Boolean columns only when the value is not DBNull, so a null keeps the field's initial value
    ''' (0, False or the construction time). Every column named below must exist in the row, or
    ''' DataRow.Item throws.
    ''' </summary>
    Private Sub OnLoad()
        Dim data As DataRow

        ' A fresh Validations helper is built with the same connection string and user, so the
        ' lookup runs through GetValidations like any other query.
        Dim bm As New Validations(_connectionString, _currentuserID)
        data = bm.GetValidation(_ID)

        If Not data Is Nothing Then
            _guID = Trim(data.Item("guID").ToString)
            _name = Trim(data.Item("name").ToString)
            _description = Trim(data.Item("description").ToString)
            If IsNumeric(data.Item("ownerID")) Then _ownerID = CInt(data.Item("ownerID"))
            If IsNumeric(data.Item("createdByID")) Then _createdByID = CInt(data.Item("createdByID"))
            If IsNumeric(data.Item("lastModifiedByID")) Then _lastModifiedByID = CInt(data.Item("lastModifiedByID"))
            If Not IsDBNull(data.Item("createdDate")) Then _createdDate = CDate(data.Item("createdDate"))
            If Not IsDBNull(data.Item("lastModifiedDate")) Then _lastModifiedDate = CDate(data.Item("lastModifiedDate"))
            If Not IsDBNull(data.Item("isActive")) Then _isActive = CBool(data.Item("isActive"))
            If Not IsDBNull(data.Item("isDeleted")) Then _isDeleted = CBool(data.Item("isDeleted"))
            If Not IsDBNull(data.Item("isSystem")) Then _isSystem = CBool(data.Item("isSystem"))
            _label = Trim(data.Item("label").ToString)
            If IsNumeric(data.Item("objectID")) Then _objectID = CInt(data.Item("objectID"))
            If IsNumeric(data.Item("criteriaID")) Then _criteriaID = CInt(data.Item("criteriaID"))
            _message = Trim(data.Item("message").ToString)
            If Not IsDBNull(data.Item("create")) Then _create = CBool(data.Item("create"))
            If Not IsDBNull(data.Item("update")) Then _update = CBool(data.Item("update"))
            If Not IsDBNull(data.Item("delete")) Then _delete = CBool(data.Item("delete"))
            _object__GuID = Trim(data.Item("object__GuID").ToString)
            _object__Name = Trim(data.Item("object__Name").ToString)
            _object__Label = Trim(data.Item("object__Label").ToString)
            _object__PluralLabel = Trim(data.Item("object__PluralLabel").ToString)
            _criteria__Name = Trim(data.Item("criteria__Name").ToString)
            _criteria__Condition = Trim(data.Item("criteria__Condition").ToString)
            _owner__GuID = Trim(data.Item("owner__GuID").ToString)
            _owner__Name = Trim(data.Item("owner__Name").ToString)
            _createdBy__GuID = Trim(data.Item("createdBy__GuID").ToString)
            _createdBy__Name = Trim(data.Item("createdBy__Name").ToString)
            _lastModifiedBy__GuID = Trim(data.Item("lastModifiedBy__GuID").ToString)
            _lastModifiedBy__Name = Trim(data.Item("lastModifiedBy__Name").ToString)
        Else
            ' With no row, only ID changes; every other field keeps its initial value.
            _ID = 0
        End If

    End Sub

    ''' <summary>
    ''' These two fields cache the last lookup made on this instance.
    ''' </summary>
    Private _translatedLabel As String = ""
    Private _translatedLanguageID As Integer = 0
    ''' <summary>
    ''' Returns the label in the given language, and queries only when nothing is cached or the
    ''' language differs. Example: calls with language 2, then 2 again, then 3 will query, reuse the
    ''' cache, then query again. When the dictionary has no entry for _ID, the plain label is
    ''' returned and cached. A blank result never counts as cached, so it is looked up again on
    ''' every call.
    ''' </summary>
    Public Function GetTranslatedLabel(ByVal translateToLanguageID As Integer) As String
        If Len(Trim(_translatedLabel)) = 0 OrElse _translatedLanguageID <> translateToLanguageID Then
            _translatedLanguageID = translateToLanguageID
            ' Fallback value that is used when no translation is found.
            _translatedLabel = _label
            ' The lookup takes a list of IDs; only this record's ID is put in it.
            Dim ids As New List(Of Integer)
            ids.Add(_ID)

            Dim lm As New Translations(_connectionString, _currentuserID)
            Dim dict As Dictionary(Of Integer, Translations.TranslationLabel) = lm.GetTranslationDictionaryByObjectName(translateToLanguageID, "Validation", ids)

            If dict.ContainsKey(_ID) Then
                _translatedLabel = dict(_ID).Label
            End If
        End If
        Return _translatedLabel
    End Function
#End Region

End Class

''' <summary>
''' Data access for Validation records. Reads go through Objects.GetObjectRecords or through direct
''' queries on vwValidation; writes use SQL against [Validation] or the spDeleteValidation
''' procedure. Each direct command opens the shared _connection and closes it in a Finally, so calls
''' on one instance must not overlap. Insert and update also record field history through Objects.
''' </summary>
Public Class Validations
    Inherits Libraries.BaseBal

#Region "Constructors and Destructors"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Shared by every direct command in this class; each method opens it before use and closes it
    ''' afterwards.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Applied as CommandTimeout, which ADO.NET counts in seconds, to each SqlCommand this class
    ''' builds; 1200 seconds is 20 minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal Value As Integer)
            _sqlCommandTimeout = Value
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
    '''<summary>
    '''Get a table of Validation records
    '''</summary>
    '''<param name="selectString">The requested coulmn names in a comma separated string. Default value is "*".</param>
    '''<param name="whereString">The WHERE clause of the select query in the form of "Id=@Id". Default value is "".</param>
    '''<param name="whereParams">A collection of parameters of the WHERE clause in the form of {new SqlParameter("@Id",5))}. Default value is Nothing/Null.</param>
    '''<param name="orderbystring">The column names used to order the records. Default is "".</param>
    '''<param name="startRowNumber">A value of the start row number. Default value is 0, means starts with the first row.</param>
    '''<param name="endRowNumber">A value of the end row number. Default valie is 0, means ends with the last row of a table.</param>
    Public Function GetValidations(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' Only the object name "Validation" is fixed here; the select, filter, order and row-range
        ' arguments pass through unchanged.
        Dim bm As New Objects(_connectionString, _currentuserID)
        Return bm.GetObjectRecords("Validation", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the row with this ID, or Nothing when no row matches; OnLoad relies on Nothing to
    ''' mark a missing record.
    ''' </summary>
    Public Function GetValidation(ByVal ID As Integer) As DataRow
        Dim sqlc As New List(Of String)
        ' With a single condition, the join adds no " And ", so the WHERE text is just "ID=@ID";
        ' further conditions could be added to the list.
        sqlc.Add("ID=@ID")
        Dim params As New Hashtable
        ' The ID travels as a parameter instead of being spliced into the WHERE text.
        params.Add("@ID", ID)

        Dim dt As DataTable = GetValidations("*", String.Join(" And ", sqlc.ToArray), params, "", 0, 0)

        ' If more than one row comes back, only the first is used.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If


    End Function


    Public Function GetSelectorValidations() As DataTable
        Dim sqlc As New List(Of String)
        sqlc.Add("isActive=@isActive")
        Dim params As New Hashtable
        ' Matched against 1, the same value that the write methods store for True; the result is
        ' ordered by name.
        params.Add("@isActive", 1)

        Dim dt As DataTable = GetValidations("*", String.Join(" And ", sqlc.ToArray), params, "name", 0, 0)

        Return dt
    End Function
    ''' <summary>
    ''' Returns 0 for an empty or blank guID without touching the database, and also returns 0 when
    ''' no row matches; otherwise it returns the id of the first match.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String
            sql = "Select id as myid From vwValidation Where guID=@guID;"
            ' Opened here and closed in the Finally after Fill; because the connection is already
            ' open, the adapter leaves it open instead of managing it.
            _connection.Open()

            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            ' myid is the alias given to id in the SELECT above.
            If dt.Rows.Count > 0 Then Return CInt(dt.Rows(0).Item("myid"))

        End If
        Return 0
    End Function
    ''' <summary>
    ''' Lists the other records that share both objectID and name, excluding the row with this id so
    ''' that an edited record does not match itself; an empty table means there is no clash. A NULL
    ''' objectID never satisfies "=", so records stored without an object are never returned.
    ''' </summary>
    Public Function GetDuplicateValidations(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable
        Dim sql As String
        sql = "Select * From vwValidation Where id<>@id And objectID=@objectID And name=@name;"
        _connection.Open()

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        ' objectID arrives as a string, so it is sent as text and SQL Server converts it for the
        ' comparison.
        cmd.Parameters.AddWithValue("@objectID", objectID)
        cmd.Parameters.AddWithValue("@name", name)
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        Try
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Inserts the record and returns a ReturnItem built from newID &gt; 0, an empty string and the
    ''' new ID. The owner, creator and last modifier are all set to the current user;
    ''' validation.OwnerID and validation.ID are not read. Once the row exists, its stored field
    ''' values are read back and passed to InsertObjectRecordFieldHistories, with Nothing as the
    ''' earlier values.
    ''' </summary>
    Public Function InsertValidation(ByVal validation As Validation) As Libraries.ReturnItem
        Dim bm As New Objects(_connectionString, _currentuserID)
        ' The ID that Objects holds for the name "Validation", used only by the history calls; it
        ' is separate from validation.ObjectID, which is written into the row.
        Dim objectID As Integer = bm.GetIdByName("Validation")

        Dim sql As String
        ' [create], [update] and [delete] are T-SQL reserved words, so they must stay bracketed
        ' here and in UpdateValidation.
        sql = "Insert Into [Validation] " & _
            "(" & _
            "name" & _
            ",[description]" & _
            ",ownerID" & _
            ",createdByID" & _
            ",lastModifiedByID" & _
            ",objectID" & _
            ",criteriaID" & _
            ",[message]" & _
            ",label" & _
            ",[create]" & _
            ",[update]" & _
            ",[delete]" & _
            ",isSystem" & _
            ",isActive" & _
            ") Values (" & _
            "@name" & _
            ",@description" & _
            ",@ownerID" & _
            ",@createdByID" & _
            ",@lastModifiedByID" & _
            ",@objectID" & _
            ",@criteriaID" & _
            ",@message" & _
            ",@label" & _
            ",@create" & _
            ",@update" & _
            ",@delete" & _
            ",@isSystem" & _
            ",@isActive" & _
            ");"

        _connection.Open()

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", validation.Name)
        cmd.Parameters.AddWithValue("@description", validation.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' A value of 0 or less becomes NULL rather than a zero reference.
        If validation.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", validation.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If validation.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", validation.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@message", validation.Message)
        cmd.Parameters.AddWithValue("@label", validation.Label)
        ' Booleans are sent as 1 or 0.
        cmd.Parameters.AddWithValue("@create", IIf(validation.Create, 1, 0))
        cmd.Parameters.AddWithValue("@update", IIf(validation.Update, 1, 0))
        cmd.Parameters.AddWithValue("@delete", IIf(validation.Delete, 1, 0))
        cmd.Parameters.AddWithValue("@isSystem", IIf(validation.IsSystem, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(validation.IsActive, 1, 0))

        ' Appending SCOPE_IDENTITY() to the same batch makes ExecuteScalar return the identity
        ' value generated by this INSERT; a separate command would run in a different scope.
        cmd.CommandText = cmd.CommandText & "Select SCOPE_IDENTITY();"

        Dim newID As Integer
        Try
            ' SCOPE_IDENTITY() yields a numeric value, which arrives as a Decimal; CInt converts
            ' it to the new ID.
            newID = CInt(cmd.ExecuteScalar)
        Finally
            _connection.Close()
        End Try

        ' Runs after the insert, so the history captures what the database now holds for the new
        ' row.
        Dim rfvs As List(Of Objects.RecordFieldValue) = bm.GetRecordFieldValue(objectID, newID)
        Dim rfhreturn As Libraries.ReturnItem = bm.InsertObjectRecordFieldHistories(rfvs, Nothing)

        Return New Libraries.ReturnItem(newID > 0, "", newID)
    End Function

    ''' <summary>
    ''' Overwrites the row with validation.ID using the instance's properties, then records field
    ''' history. The values are captured before the UPDATE and read again after it, and both sets go
    ''' to InsertObjectRecordFieldHistories, so these three steps must keep their order. The
    ''' returned flag comes from validation.ID &gt; 0, not from the number of rows changed.
    ''' </summary>
    Public Function UpdateValidation(ByVal validation As Validation) As Libraries.ReturnItem
        Dim bm As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = bm.GetIdByName("Validation")
        ' Snapshot of the stored values, which must be taken before ExecuteNonQuery changes them.
        Dim old As List(Of Objects.RecordObjectData) = bm.GetRecordObjectData(objectID, validation.ID)

        Dim sql As String
        ' COALESCE keeps the current owner when @ownerID is NULL. For example, OwnerID 0 sends
        ' NULL and the owner is unchanged, while OwnerID 7 sets the owner to 7. objectID and
        ' criteriaID get no such guard and are cleared to NULL instead, and createdByID is left
        ' untouched.
        sql = "Update [Validation] Set " & _
            "name=@name" & _
            ",[description]=@description" & _
            ",ownerID=COALESCE(@ownerID,ownerID)" & _
            ",lastModifiedByID=@lastModifiedByID" & _
            ",lastModifiedDate=@lastModifiedDate" & _
            ",objectID=@objectID" & _
            ",criteriaID=@criteriaID" & _
            ",[message]=@message" & _
            ",label=@label" & _
            ",[create]=@create" & _
            ",[update]=@update" & _
            ",[delete]=@delete" & _
            ",isSystem=@isSystem" & _
            ",isActive=@isActive" & _
            " Where ID=@ID;"

        _connection.Open()

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", validation.ID)
        cmd.Parameters.AddWithValue("@name", validation.Name)
        cmd.Parameters.AddWithValue("@description", validation.Description)
        If validation.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", validation.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The timestamp is taken in UTC on the application side, not from the database clock.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If validation.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", validation.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If validation.CriteriaID > 0 Then
            cmd.Parameters.AddWithValue("@criteriaID", validation.CriteriaID)
        Else
            cmd.Parameters.AddWithValue("@criteriaID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@message", validation.Message)
        cmd.Parameters.AddWithValue("@label", validation.Label)
        cmd.Parameters.AddWithValue("@create", IIf(validation.Create, 1, 0))
        cmd.Parameters.AddWithValue("@update", IIf(validation.Update, 1, 0))
        cmd.Parameters.AddWithValue("@delete", IIf(validation.Delete, 1, 0))
        cmd.Parameters.AddWithValue("@isSystem", IIf(validation.IsSystem, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(validation.IsActive, 1, 0))

        Try
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try


        ' Read again after the update, so that the history pairs the old values with the new ones.
        Dim rfvs As List(Of Objects.RecordFieldValue) = bm.GetRecordFieldValue(objectID, validation.ID)
        Dim rfhreturn As Libraries.ReturnItem = bm.InsertObjectRecordFieldHistories(rfvs, old)

        Return New Libraries.ReturnItem(validation.ID > 0, "", validation.ID)
    End Function


    ''' <summary>
    ''' Leaves the deletion to spDeleteValidation, which receives the validation ID and the acting
    ''' user. ExecuteScalar returns the first column of the first row, and that value is converted
    ''' to Integer implicitly; when there is no result set, Nothing becomes 0. A result above 0
    ''' builds a ReturnItem flagged True.
    ''' </summary>
    Public Function DeleteValidation(ByVal validationID As Integer) As Libraries.ReturnItem
        Dim sql As String = "spDeleteValidation"

        _connection.Open()

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        ' Without this setting, the name would run as plain text and the parameters would not be
        ' passed to the procedure.
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@validationID", validationID)
        cmd.Parameters.AddWithValue("@userID", _currentuserID)

        Dim result As Integer
        Try
            result = cmd.ExecuteScalar
        Finally
            _connection.Close()
        End Try

        Return New Libraries.ReturnItem(result > 0, "", result)
    End Function

#End Region

End Class
