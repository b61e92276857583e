Imports System.Data.SqlClient
Imports Core.Enums
Imports System.Collections.Generic
Imports Core.Libraries

''' <summary>
''' Reads and writes rows of the Field table. List queries go through Objects.GetObjectRecords
''' under the record type name "Field". Single lookups, inserts, updates and deletes instead
''' open this instance's own connection, run one command and close it again. Insert and update
''' then read the stored values back through Objects and pass them to its history writer.
''' </summary>
Public Class Fields
    Inherits BaseBal

    ''' <summary>
    ''' One connection is shared by every direct query in this class, and each method opens it
    ''' before its command and closes it afterwards. Opening an already open SqlConnection
    ''' throws, so calls on one instance must not overlap.
    ''' </summary>
    Private _connection As New SqlConnection()
    ''' <summary>
    ''' Kept so that the Objects helpers built inside the methods work against the same database
    ''' as this instance.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Written as owner, creator and last modifier on insert, and as last modifier on update.
    ''' It is also handed to every Objects helper.
    ''' </summary>
    Private _currentuserID As Integer = 0

#Region "Properties"

    'SqlCommand Timeout (in seconds) - default=1200
    Private _sqlCommandTimeout As Integer = 1200
    ''' <summary>
    ''' Applied to each SqlCommand this class builds itself. It is not passed to the Objects
    ''' helper that GetFields uses, so list queries do not get this value.
    ''' </summary>
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Record ID of User with System Administrator rights.
    ''' </summary>
    Private _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    ''' <summary>
    ''' Record ID of User without access to the Admin Console, but can be given access to individual Objects using Object level permissions in a Role.
    ''' </summary>
    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

#End Region 'Properties

#Region "Constructors"

    ''' <summary>
    ''' Each instance builds its own connection from the given string, and the user ID stays
    ''' fixed for the instance's lifetime.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub

#End Region 'Constructors

#Region "Select Methods"

    ''' <summary>
    ''' Get a list of Field 
    ''' </summary>
    ''' <param name="selectString">Choose which fields to return. ID and Name fields are always returned by default</param>
    ''' <param name="whereString">A sql where condition. You can use the built in parameters</param>
    ''' <param name="whereParams">Optional: Passing the parameters as a hashtable helps to avoid sql injection</param>
    ''' <param name="orderbystring">Choose a field to sort by, and optionally add DESC for sort descending. (ie. "LastName DESC")</param>
    ''' <param name="startRowNumber">Used to specify the start of a range of rows to return</param>
    ''' <param name="endRowNumber">Used to specify the end of a range of rows to return</param>
    ''' <returns>DataTable of Fields</returns>
    ''' <remarks>Call this method to return a datatable of records of Field</remarks>
    Public Function GetFields(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' Delegates the whole query to the generic Objects record reader for the record type
        ' named "Field". Every argument passes through unchanged, and the two trailing empty
        ' strings are passed as they are.
        Dim bal As New Objects(Me._connectionString, Me._currentuserID)
        Return bal.GetObjectRecords("Field", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Gets a single record of Field DataRow
    ''' </summary>
    ''' <param name="ID">The Field record's ID</param>
    ''' <returns>DataRow of Field</returns>
    Public Function GetField(ByVal ID As Integer) As DataRow
        ' The condition is built as a list joined with " And ", the same pattern the filtered
        ' getters use; here it yields just "ID=@ID".
        Dim whereList As New List(Of String)
        whereList.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim dt As DataTable = Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams)
        ' Only the first row is used, and an ID with no row returns Nothing rather than
        ' throwing, so callers must check for Nothing.
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    Public Function GetSelectableFields(ByVal objectID As Integer, Optional ByVal exludeIDList As List(Of String) = Nothing) As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        whereList.Add("objectID=@objectID")
        whereList.Add("isSelectable=@isSelectable")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        whereParams.Add("@objectID", objectID)
        whereParams.Add("@isSelectable", 1)

        ' Nothing and an empty list both skip the exclusion clause. This check is needed
        ' because "ID Not In ()" with nothing inside is a SQL syntax error.
        If Not exludeIDList Is Nothing Then If exludeIDList.Count > 0 Then whereList.Add("ID Not In (" & Me.AddExcludeIDParams(exludeIDList, whereParams) & ")")
        ' order is bracketed because it is a reserved word in SQL. Fields with the same order
        ' value fall back to label.
        Return Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams, "[order],label")
    End Function

    ''' <summary>
    ''' Same query shape and sorting as GetSelectableFields, but it keeps only fields with
    ''' isEditable set to 1.
    ''' </summary>
    Public Function GetEditableFields(ByVal objectID As Integer, Optional ByVal exludeIDList As List(Of String) = Nothing) As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        whereList.Add("objectID=@objectID")
        whereList.Add("isEditable=@isEditable")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        whereParams.Add("@objectID", objectID)
        whereParams.Add("@isEditable", 1)

        ' The same exclusion rule applies: an exclusion list that is Nothing or empty adds no
        ' clause.
        If Not exludeIDList Is Nothing Then If exludeIDList.Count > 0 Then whereList.Add("ID Not In (" & Me.AddExcludeIDParams(exludeIDList, whereParams) & ")")
        Return Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams, "[order],label")
    End Function

    ''' <summary>
    ''' Same query shape and sorting as GetSelectableFields, but it keeps only fields with
    ''' isFilterable set to 1.
    ''' </summary>
    Public Function GetFilterableFields(ByVal objectID As Integer, Optional ByVal exludeIDList As List(Of String) = Nothing) As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        whereList.Add("objectID=@objectID")
        whereList.Add("isFilterable=@isFilterable")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        whereParams.Add("@objectID", objectID)
        whereParams.Add("@isFilterable", 1)

        If Not exludeIDList Is Nothing Then If exludeIDList.Count > 0 Then whereList.Add("ID Not In (" & Me.AddExcludeIDParams(exludeIDList, whereParams) & ")")
        Return Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams, "[order],label")
    End Function

    ''' <summary>
    ''' Same query shape and sorting as GetSelectableFields, but it keeps only fields with
    ''' isAggregateable set to 1.
    ''' </summary>
    Public Function GetAggregateableFields(ByVal objectID As Integer, Optional ByVal exludeIDList As List(Of String) = Nothing) As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        whereList.Add("objectID=@objectID")
        whereList.Add("isAggregateable=@isAggregateable")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        whereParams.Add("@objectID", objectID)
        whereParams.Add("@isAggregateable", 1)

        If Not exludeIDList Is Nothing Then If exludeIDList.Count > 0 Then whereList.Add("ID Not In (" & Me.AddExcludeIDParams(exludeIDList, whereParams) & ")")
        Return Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams, "[order],label")
    End Function

    ''' <summary>
    ''' Instead of a flag column, this matches fieldTypeID against the Selectlist member of
    ''' FieldTypes, so only the select-list fields of the active record type come back.
    ''' </summary>
    Public Function GetPicklistFields(ByVal objectID As Integer, Optional ByVal exludeIDList As List(Of String) = Nothing) As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        whereList.Add("objectID=@objectID")
        whereList.Add("fieldTypeID=@fieldTypeID")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        whereParams.Add("@objectID", objectID)
        whereParams.Add("@fieldTypeID", Enums.FieldTypes.Selectlist)

        If Not exludeIDList Is Nothing Then If exludeIDList.Count > 0 Then whereList.Add("ID Not In (" & Me.AddExcludeIDParams(exludeIDList, whereParams) & ")")
        Return Me.GetFields("*", String.Join(" And ", whereList.ToArray), whereParams, "[order],label")
    End Function

    ''' <summary>
    ''' Adds one parameter per excluded ID and returns the list of parameter names
    ''' </summary>
    Private Function AddExcludeIDParams(ByVal exludeIDList As List(Of String), ByVal whereParams As Hashtable) As String
        ' Parameter names are numbered from 0 by list position, so {"7","9"} gives
        ' "@exludeID0,@exludeID1" with the values "7" and "9". The IDs become parameters and
        ' never enter the SQL text. Because the names are fixed and Hashtable.Add throws on a
        ' duplicate key, this must be called at most once per whereParams table.
        Dim paramNames As New List(Of String)
        For i As Integer = 0 To exludeIDList.Count - 1
            paramNames.Add("@exludeID" & i)
            whereParams.Add("@exludeID" & i, exludeIDList(i))
        Next
        Return String.Join(",", paramNames.ToArray)
    End Function

    ''' <summary>
    ''' Looks up a field's ID by its guID in the vwField view. When the guID is blank or no row
    ''' matches, the final Return Nothing converts to 0 for an Integer, so callers get 0 rather
    ''' than Nothing.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Trimming before measuring means a whitespace-only guID counts as blank and never
        ' reaches the database.
        If Len(Trim(guID)) > 0 Then
            ' Create the command and set its properties.
            Dim sql As String = "Select id as myid From vwField Where guID=@guID;"
            Me._connection.Open()
            Dim command As New SqlCommand(sql, Me._connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)

            ' Execute the query.
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            ' Fill leaves an already open connection open, so the explicit Close on the next
            ' line is what releases it.
            Try
                da.Fill(dt)
            Finally
                Me._connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                ' Only the first matching row is used, read through the myid alias given in
                ' the query.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every field in vwField with the given name except the row whose id matches. An
    ''' update can therefore check for a name clash without matching itself, and an empty table
    ''' means no other field uses the name.
    ''' </summary>
    Public Function GetDuplicateFields(ByVal id As Integer, ByVal name As String) As DataTable
        ' Create the command and set its properties.
        Dim sql As String = "Select * From vwField Where id<>@id And name=@name;"
        Me._connection.Open()
        Dim command As New SqlCommand(sql, Me._connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)

        ' Execute the query.
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(dt)
        Finally
            Me._connection.Close()
        End Try

        Return dt
    End Function

#End Region 'Select Methods

#Region "Insert Method"

    ''' <summary>
    ''' Insert a new record that adheres to the definition of the following schema: Field
    ''' </summary>
    ''' <param name="field">An instance of the Field object</param>
    ''' <returns>ReturnItem with the new record's ID</returns>
    Public Function InsertField(ByVal field As Field) As ReturnItem
        'Save object
        Dim objectBal As New Objects(Me._connectionString, Me._currentuserID)
        ' Resolves the metadata ID of the Field record type itself. It is needed after the
        ' insert to read the new row's values back for history.
        Dim objectID As Integer = objectBal.GetIdByName("Field")

        'Insert into the database
        Dim sql As String = "Insert Into [Field] (name,[description],ownerID,createdByID,lastModifiedByID,[order],label,objectID,fieldTypeID,parentID,defaultValue,helpInfo,isRequired,isEditable,isSelectable,isFilterable,isAggregateable,IsExternalID) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@order,@label,@objectID,@fieldTypeID,@parentID,@defaultValue,@helpInfo,@isRequired,@isEditable,@isSelectable,@isFilterable,@isAggregateable,@IsExternalID);"
        ' ownerID, createdByID and lastModifiedByID all take the current user, so on insert
        ' the Field instance's own OwnerID is not used.
        Me._connection.Open()
        Dim command As New SqlCommand(sql, Me._connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", field.Name)
        command.Parameters.AddWithValue("@description", field.Description)
        command.Parameters.AddWithValue("@ownerID", Me._currentuserID)
        command.Parameters.AddWithValue("@createdByID", Me._currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", Me._currentuserID)
        command.Parameters.AddWithValue("@order", field.Order)
        command.Parameters.AddWithValue("@label", field.Label)
        ' IDs of zero or below count as unset and are stored as NULL. The same rule applies to
        ' objectID, fieldTypeID and parentID.
        If field.ObjectID > 0 Then
            command.Parameters.AddWithValue("@objectID", field.ObjectID)
        Else
            command.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If

        If field.FieldTypeID > 0 Then
            command.Parameters.AddWithValue("@fieldTypeID", field.FieldTypeID)
        Else
            command.Parameters.AddWithValue("@fieldTypeID", DBNull.Value)
        End If

        If field.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", field.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@defaultValue", field.DefaultValue)
        command.Parameters.AddWithValue("@helpInfo", field.HelpInfo)
        ' Boolean flags are written as 1 or 0 through IIf, and the same pattern follows for
        ' each flag column.
        command.Parameters.AddWithValue("@isRequired", IIf(field.IsRequired = True, 1, 0))
        command.Parameters.AddWithValue("@isEditable", IIf(field.IsEditable = True, 1, 0))
        command.Parameters.AddWithValue("@isSelectable", IIf(field.IsSelectable = True, 1, 0))
        command.Parameters.AddWithValue("@isFilterable", IIf(field.IsFilterable = True, 1, 0))
        command.Parameters.AddWithValue("@isAggregateable", IIf(field.IsAggregateable = True, 1, 0))
        command.Parameters.AddWithValue("@IsExternalID", IIf(field.IsExternalID = True, 1, 0))
        ' Appending SCOPE_IDENTITY to the same batch returns the identity this insert
        ' generated in this scope. ExecuteScalar then yields the new ID.
        command.CommandText &= "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY comes back as a decimal, and the assignment relies on implicit
        ' conversion to Integer.
        Dim id As Integer = 0
        Try
            id = command.ExecuteScalar()
        Finally
            Me._connection.Close()
        End Try

        'Insert the history records
        Dim fieldHistoryVals As List(Of Objects.RecordFieldValue) = objectBal.GetRecordFieldValue(objectID, id)
        ' The values are read back only after the insert is committed and the connection
        ' closed. Nothing is passed for the previous values because the record did not exist
        ' before.
        Dim returnObject As ReturnItem = objectBal.InsertObjectRecordFieldHistories(fieldHistoryVals, Nothing)

        ' Success is judged only by a positive new ID, and the message is always empty.
        Return New ReturnItem(id > 0, "", id)
    End Function

#End Region 'Insert Method

#Region "Update Methods"

    ''' <summary>
    ''' Updates an existing record that exists in the following schema: Field, and inserts its history records
    ''' </summary>
    ''' <param name="field">An instance of the Field object</param>
    ''' <returns>ReturnItem with the record's ID</returns>
    Public Function UpdateField(ByVal field As Field) As ReturnItem
        ' Resolves the metadata ID of the Field record type, which both reads of this record's
        ' values need.
        Dim bal As New Objects(Me._connectionString, Me._currentuserID)
        Dim objectID As Integer = bal.GetIdByName("Field")

        ' The order matters here: snapshot the stored values first, then write the update,
        ' then read them again. If the snapshot were taken after the update, the history
        ' writer would receive the new values as the old ones.
        Dim oldfieldValues As List(Of Objects.RecordObjectData) = bal.GetRecordObjectData(objectID, field.ID)

        ' Every listed column is overwritten from the Field instance (ownerID only when set), including isActive,
        ' which the insert does not set. A caller should therefore start from the loaded
        ' record to leave the other values as they were.
        Dim sql As String = "Update [Field] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,[order]=@order,label=@label,objectID=@objectID,fieldTypeID=@fieldTypeID,parentID=@parentID,defaultValue=@defaultValue,helpInfo=@helpInfo,isRequired=@isRequired,isEditable=@isEditable,isSelectable=@isSelectable,isFilterable=@isFilterable,isAggregateable=@isAggregateable,IsExternalID=@IsExternalID,isActive=@isActive Where ID=@ID;"
        Me._connection.Open()
        Dim command As New SqlCommand(sql, Me._connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", field.ID)
        command.Parameters.AddWithValue("@name", field.Name)
        command.Parameters.AddWithValue("@description", field.Description)
        If field.OwnerID > 0 Then
            command.Parameters.AddWithValue("@ownerID", field.OwnerID)
        Else
            command.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@lastModifiedByID", Me._currentuserID)
        ' Written in UTC, so the stored date does not depend on the server's time zone.
        command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        command.Parameters.AddWithValue("@order", field.Order)
        command.Parameters.AddWithValue("@label", field.Label)
        If field.ObjectID > 0 Then
            command.Parameters.AddWithValue("@objectID", field.ObjectID)
        Else
            command.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If

        If field.FieldTypeID > 0 Then
            command.Parameters.AddWithValue("@fieldTypeID", field.FieldTypeID)
        Else
            command.Parameters.AddWithValue("@fieldTypeID", DBNull.Value)
        End If
        If field.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", field.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@defaultValue", field.DefaultValue)
        command.Parameters.AddWithValue("@helpInfo", field.HelpInfo)
        command.Parameters.AddWithValue("@isRequired", IIf(field.IsRequired = True, 1, 0))
        command.Parameters.AddWithValue("@isEditable", IIf(field.IsEditable = True, 1, 0))
        command.Parameters.AddWithValue("@isSelectable", IIf(field.IsSelectable = True, 1, 0))
        command.Parameters.AddWithValue("@isFilterable", IIf(field.IsFilterable = True, 1, 0))
        command.Parameters.AddWithValue("@isAggregateable", IIf(field.IsAggregateable = True, 1, 0))
        command.Parameters.AddWithValue("@IsExternalID", IIf(field.IsExternalID = True, 1, 0))
        command.Parameters.AddWithValue("@isActive", IIf(field.IsActive = True, 1, 0))
        Try
            command.ExecuteNonQuery()
        Finally
            Me._connection.Close()
        End Try

        'Insert the history records
        Dim fieldHistoryVals As List(Of Objects.RecordFieldValue) = bal.GetRecordFieldValue(objectID, field.ID)
        ' The history writer receives both the values read after the update and the snapshot
        ' taken before it.
        Dim returnObject As ReturnItem = bal.InsertObjectRecordFieldHistories(fieldHistoryVals, oldfieldValues)

        ' Success reflects only that the given ID is positive; it does not reflect how many
        ' rows the update changed.
        Return New ReturnItem(field.ID > 0, "", field.ID)
    End Function

#End Region 'Update Methods

#Region "Delete Methods"

    ''' <summary>
    ''' Delete an existing record that adheres to the definition of the following schema: Field
    ''' </summary>
    ''' <param name="ID">The Field record's ID</param>
    ''' <returns>Success if successfully deleted, false otherwise.</returns>
    ''' <remarks>You may want to manually delete all the related objects such as Criteria, AssignedTo, Favorite, etc before deleting this object.</remarks>
    Public Function DeleteField(ByVal ID As Integer) As ReturnItem
        ' Wraps the single ID in a list so both delete paths share one statement and one error
        ' handling path.
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteFields(IDs)
    End Function

    ''' <summary>
    ''' Delete a list of existing records that adheres to the definition of the following schema: Field
    ''' </summary>
    ''' <param name="IDs">List of Field record ID</param>
    ''' <returns>Success is successfully deleted, false otherwise.</returns>
    ''' <remarks>You may want to manually delete all the related objects such as Criteria, AssignedTo, Favorite, etc before deleting this object.</remarks>
    Public Function DeleteFields(ByVal IDs As List(Of Integer)) As ReturnItem
        ' Starts as success, so an empty list returns success with an empty message and never
        ' touches the database.
        Dim success As Boolean = True
        Dim errorMessage As String = ""

        If IDs.Count > 0 Then
            ' Each Integer is converted to text and joined into the IN list, so only digits
            ' and signs reach the SQL. Example: {3,8} gives "Delete From [Field] Where ID In
            ' (3,8);".
            Dim newIDs As New List(Of String)
            For Each ID As Integer In IDs
                newIDs.Add(ID)
            Next
            Dim sql As String
            sql = "Delete From [Field] Where ID In (" & String.Join(",", newIDs.ToArray) & ");"

            ' Unlike the other methods, errors here are caught and returned as the full
            ' exception text. The connection is closed if the failure left it open.
            Try
                Me._connection.Open()
                Dim command As New SqlCommand(sql, Me._connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                Me._connection.Close()
                success = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If Me._connection.State = ConnectionState.Open Then Me._connection.Close()
                success = False
            End Try
        End If
        Return New ReturnItem(success, errorMessage)
    End Function

#End Region 'Delete Methods

#Region "CriteriaAssignedTo"
    ''' <summary>
    ''' Plain data holder pairing a record ID with a criteria ID, plus display name and label
    ''' strings that start empty.
    ''' </summary>
    Public Class CriteriaAssignedTo
        Private _ID As Integer = 0
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Private _criteriaID As Integer = 0
        Public Property CriteriaID() As Integer
            Get
                Return _criteriaID
            End Get
            Set(ByVal value As Integer)
                _criteriaID = value
            End Set
        End Property

        Private _criteria__Name As String = ""
        Public Property Criteria__Name() As String
            Get
                Return _criteria__Name
            End Get
            Set(ByVal value As String)
                _criteria__Name = value
            End Set
        End Property

        Private _criteria__Label As String = ""
        Public Property Criteria_Label() As String
            Get
                Return _criteria__Label
            End Get
            Set(ByVal value As String)
                _criteria__Label = value
            End Set
        End Property

        Sub New()

        End Sub

        ''' <summary>
        ''' Sets only the two IDs, so the name and label stay empty until assigned.
        ''' </summary>
        Sub New(ByVal ID As Integer, ByVal criteriaID As Integer)
            Me._ID = ID
            Me._criteriaID = criteriaID
        End Sub
    End Class
#End Region
End Class
