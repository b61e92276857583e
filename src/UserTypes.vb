Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Data access for user types (roles) and their grants: every method builds its own SQL batch
''' and runs it over the one connection held by this instance, and most write methods report
''' their outcome as a ReturnItem rather than throwing.
''' </summary>
Public Class UserTypes
    Inherits BaseBal
    ''' <summary>
    ''' Shared by every method below; each one opens it, runs one command and closes it again,
    ''' so calls on one instance must run one after another, because SqlConnection.Open throws
    ''' on a connection that is already open.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied as CommandTimeout, in seconds, to every command this class creates.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200

    'Do not delete or modify anything above this line

    Private _administratorID As Integer = 1
    Public Property SQLCommandTimeout As Integer
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
        Get
            Return _sqlCommandTimeout
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 1, the same value as Types.Administrator below.
    ''' </summary>
    Public Property AdministratorID As Integer
        Set(value As Integer)
            _administratorID = value
        End Set
        Get
            Return _administratorID
        End Get
    End Property
    ''' <summary>
    ''' Defaults to 1, the same value as AdministratorID.
    ''' </summary>
    Private _guestuserID As Integer = 1
    Public Property GuestuserID As Integer
        Set(value As Integer)
            _guestuserID = value
        End Set
        Get
            Return _guestuserID
        End Get
    End Property

    ''' <summary>
    ''' The connection string and user ID are kept so that each Objects helper created later
    ''' works against the same database on behalf of the same user, who is also written into the
    ''' createdByID, ownerID and lastModifiedByID columns.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    'usertype Methods

    Public Function GetUserTypes(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' All reads go through the generic object-record query under the object name
        ' "UserType"; whereString must use the same placeholder names as the keys of
        ' whereParams, and the row-number range is passed through unchanged for paging.
        Dim _objectBal As New Bals.Objects(_connectionString, _currentuserID)
        Return _objectBal.GetObjectRecords("UserType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the single row for ID, or Nothing when no row matches.
    ''' </summary>
    Public Function GetUserType(ID As Integer) As DataRow
        Dim wheres As New List(Of String)()
        wheres.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        ' For ID 5 this asks for "*" with the filter "ID=@ID" and @ID = 5, so at most one row
        ' is expected.
        Dim dt As DataTable = GetUserTypes("*", String.Join(" And ", wheres.ToArray), whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only active user types, sorted by name, for filling selection lists.
    ''' </summary>
    Public Function GetSelectorUserTypes() As DataTable
        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")

        Dim whereParams As New HashTable
        whereParams.Add("@isActive", 1)

        Return GetUserTypes("*", String.Join(" And ", wheres.ToArray), whereParams, "name")
    End Function

    ''' <summary>
    ''' Returns the integer ID for a GUID string, or 0 when the string is empty, only spaces,
    ''' Nothing or unknown; the database is only queried for non-blank input.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' VB's Trim and Len treat Nothing as an empty string, so a null guID skips the query
        ' and falls through to 0.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwUserType Where guID=@guID;"

            Dim dt As New DataTable
            _connection.Open()
            Try

            Dim command As New SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)

            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            da.Fill(dt)

            Finally
            _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                ' The query aliases the column as myid, so the row is read by that name.
                Return CInt(dt.Rows(0)("myid"))
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Rows with the same name but a different id; passing the id of the record being edited
    ''' keeps it from counting as its own duplicate, so an empty table means the name is free.
    ''' </summary>
    Public Function GetDuplicateUserTypes(ByVal id As Integer, ByVal name As String) As DataTable

        Dim sql As String = "Select * From vwUserType Where id<>@id And name=@name;"

        Dim dt As New DataTable
        _connection.Open()
        Try

        Dim command As New SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)

        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        da.Fill(dt)

        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Inserts one user type owned and created by the current user and returns a ReturnItem
    ''' carrying the new identity; a field-history entry is written after the insert.
    ''' </summary>
    Public Function InsertUserType(ByVal usertype As UserType) As ReturnItem
        Dim objectBal As New Objects(_connectionString, _currentuserID)
        ' The object ID of "UserType" is looked up first because the history calls below need
        ' it to know which object's fields to read.
        Dim objectID As Integer = objectBal.GetIdByName("UserType")

        Dim sql As String = "Insert Into [UserType] " _
        & "(name,label,[description],ownerID,createdByID,lastModifiedByID,parentID) " _
        & "Values (@name,@label,@description,@ownerID,@createdByID" _
        & ",@lastModifiedByID,@parentID);"

        _connection.Open()

        Dim command As New SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", usertype.Name)
        command.Parameters.AddWithValue("@label", usertype.Label)
        command.Parameters.AddWithValue("@description", usertype.Description)
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' A ParentID of 0 or less is stored as NULL, so a top-level type has no parent row.
        If (usertype.ParentID > 0) Then
            command.Parameters.AddWithValue("@parentID", usertype.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If

        ' SCOPE_IDENTITY is appended to the same batch so that ExecuteScalar returns the ID
        ' generated by this insert on this connection.
        command.CommandText += "Select SCOPE_IDENTITY();"
        ' ExecuteScalar yields the identity as a numeric object that is converted implicitly
        ' to Integer here.
        Dim identity As Integer
        Try
            identity = command.ExecuteScalar
        Finally
            ' The connection is closed before the history calls, which use the Objects helper and
            ' its own connection.
            _connection.Close()
        End Try

        ' The new record's field values are read back and written as history with Nothing as
        ' the previous data, since an inserted record has no earlier state.
        Dim recordFieldValues = objectBal.GetRecordFieldValue(objectID, identity)
        Dim returnItem As ReturnItem = objectBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        ' Success depends only on getting a positive identity; the result of the history write
        ' above does not change it.
        Return New ReturnItem(identity > 0, "", identity)
    End Function

    ''' <summary>
    ''' Overwrites the editable columns of one user type, stamps lastModifiedByID and
    ''' lastModifiedDate, and writes field history comparing the record's state before and
    ''' after.
    ''' </summary>
    Public Function UpdateUserType(ByVal usertype As UserType) As ReturnItem
        Dim objectBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectBal.GetIdByName("UserType")
        ' This snapshot must be taken before the Update runs; the history write at the end
        ' compares it with the saved values, and taking it later would leave nothing to
        ' compare.
        Dim oldRecordObjectData = objectBal.GetRecordObjectData(objectID, usertype.ID)

        Dim sql As String = "Update [UserType] Set name=@name,label=@label" _
        & ",[description]=@description" _
        & ",ownerID=COALESCE(@ownerID,ownerID)" _
        & ",lastModifiedByID=@lastModifiedByID" _
        & ",lastModifiedDate=@lastModifiedDate" _
        & ",parentID=@parentID,isActive=@isActive Where ID=@ID;"

        _connection.Open()

        Dim command As New SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()

        command.Parameters.AddWithValue("@ID", usertype.ID)
        command.Parameters.AddWithValue("@name", usertype.Name)
        command.Parameters.AddWithValue("@label", usertype.Label)
        command.Parameters.AddWithValue("@description", usertype.Description)

        If usertype.OwnerID > 0 Then
            command.Parameters.AddWithValue("@ownerID", usertype.OwnerID)
        Else
            command.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If

        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time is written in UTC, not server local time.
        command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        If usertype.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", usertype.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If

        ' IsActive is sent as 1 or 0 to match the isActive column, the same value
        ' GetSelectorUserTypes filters on.
        command.Parameters.AddWithValue("@isActive", IIf(usertype.IsActive, 1, 0))
        Try
            command.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        ' The values just saved are read back and paired with the earlier snapshot so the
        ' history holds the old and new state of each field.
        Dim recordFieldValues = objectBal.GetRecordFieldValue(objectID, usertype.ID)
        Dim returnItem As ReturnItem = objectBal.InsertObjectRecordFieldHistories(recordFieldValues, oldRecordObjectData)
        ' Success here means only that a positive ID was supplied; the number of rows updated
        ' is not checked.
        Return New ReturnItem(usertype.ID > 0, "", usertype.ID)
    End Function

    ''' <summary>
    ''' Wraps one ID in a list so single and bulk deletes share the same SQL path.
    ''' </summary>
    Public Function DeleteUserType(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteUserTypes(IDs)
    End Function

    ''' <summary>
    ''' Deletes every listed user type in one statement; an empty list runs no SQL and still
    ''' reports success, and a database error is caught and returned with success set to False.
    ''' </summary>
    Public Function DeleteUserTypes(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim success = True
        Dim message As String = ""

        If (IDs.Count > 0) Then
            Dim strIDs As New List(Of String)
            For Each id As Integer In IDs
                ' Each Integer is converted to its decimal string so the IDs can be joined
                ' into the IN list.
                strIDs.Add(id)
            Next
            ' For IDs 3 and 7 the statement becomes "Delete From [UserType] Where ID In
            ' (3,7);".
            Dim sql As String = "Delete From [UserType] Where ID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()
                Dim command As New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                ' The message holds the full exception text, stack trace included, for the
                ' caller to show or log.
                message = ex.ToString
                ' Open is checked first because the failure may have come from Open itself,
                ' leaving nothing to close.
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, message)
    End Function
    'objectGrant methods
    Enum Types
        ''' <summary>
        ''' Shares the value 1 with the default of AdministratorID.
        ''' </summary>
        Administrator = 1
    End Enum

    ''' <summary>
    ''' One row of access to a data object for a user type: the object's ID plus the create,
    ''' read, update and delete flags; Object__Name is only carried along and no method here
    ''' reads it.
    ''' </summary>
    Public Class ObjectGrant
        Property ID As Integer = 0
        Property ObjectID As Integer = 0
        Property Object__Name As String = ""
        Property [Create] As Boolean = False
        Property Read As Boolean = False
        Property [Update] As Boolean = False
        Property [Delete] As Boolean = False
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Object__Name is not set by this constructor and stays empty.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal objectID As String, ByVal [create] As Boolean, ByVal read As Boolean, ByVal [update] As Boolean, ByVal [delete] As Boolean)
            Me.ID = ID
            Me.ObjectID = objectID
            Me.Create = [create]
            Me.Read = read
            Me.Update = [update]
            Me.Delete = [delete]
        End Sub
    End Class

    ''' <summary>
    ''' Adds one ObjectGrant row per list entry for the given user type in a single batch;
    ''' objects that already have a grant for this type are skipped, not changed.
    ''' </summary>
    Public Function InsertObjectGrants(ByVal usertypeID As Integer, ByVal objectrants As List(Of ObjectGrant)) As ReturnItem
        Dim success = True
        Dim message As String = ""

        Dim commandParams As New Hashtable

        If Not objectrants Is Nothing AndAlso objectrants.Count > 0 Then
            ' count numbers each entry's parameters so that several inserts can share one
            ' command without their flag parameters clashing.
            Dim count As Integer = 0

            Dim sql As String = ""
            For Each objectrant As ObjectGrant In objectrants
                count += 1
                ' The Select reads from vwObject, so an ObjectID with no row there inserts
                ' nothing, and the Not In clause skips objects that already have a grant for
                ' this type, keeping each object at most once per type. Calling this twice
                ' therefore never duplicates rows, but it also never updates the flags of an
                ' existing grant.
                sql &= "Insert Into [ObjectGrant] " _
                & "(createdByID,lastModifiedByID,usertypeID,objectID,[create],[read],[update],[delete]) " _
                & "Select @createdByID,@lastModifiedByID,@usertypeID,ID,@create" & count & ",@read" & count & ",@update" & count & ",@delete" & count & " From vwObject Where ID In (" & objectrant.ObjectID & ") And ID Not In (Select objectID From vwObjectGrant Where usertypeID=@usertypeID);"
                ' For two entries the keys are @create1, @read1, @update1, @delete1, @create2
                ' and so on, matching the numbered placeholders written into the SQL above.
                commandParams.Add("@create" & count, objectrant.Create)
                commandParams.Add("@read" & count, objectrant.Read)
                commandParams.Add("@update" & count, objectrant.Update)
                commandParams.Add("@delete" & count, objectrant.Delete)
            Next

            Try
                _connection.Open()

                Dim command As New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout

                command.Parameters.Clear()
                If Not commandParams Is Nothing Then
                    ' Hashtable key order is arbitrary, which does not matter because
                    ' SqlClient binds parameters by name.
                    For Each key As String In commandParams.Keys
                        command.Parameters.AddWithValue(key, commandParams(key))
                    Next
                End If

                ' These three parameters are shared by every statement in the batch, so each
                ' appears once however many entries there are.
                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()

                success = True
            Catch ex As Exception
                message = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New ReturnItem(success, message)
    End Function

    ''' <summary>
    ''' Removes every object grant of the user type at once; with InsertObjectGrants this lets a
    ''' caller replace a type's whole set of grants.
    ''' </summary>
    Public Function DeleteAllObjectGrants(ByVal usertypeID As Integer) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        Dim sql As String = "Delete From [ObjectGrant] Where usertypeID=@usertypeID;"

        Try
            _connection.Open()

            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.AddWithValue("@usertypeID", usertypeID)

            command.ExecuteNonQuery()

            _connection.Close()
            success = True
        Catch ex As Exception
            messages = ex.ToString
            If (_connection.State = ConnectionState.Open) Then
                _connection.Close()
            End If
            success = False
        End Try
        Return New ReturnItem(success, messages)
    End Function

    ''' <summary>
    ''' Removes this type's grants for the listed object IDs only; an empty list runs no SQL and
    ''' returns success.
    ''' </summary>
    Public Function DeleteObjectGrants(ByVal usertypeID As Integer, ByVal objectIDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        If objectIDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In objectIDs
                strIDs.Add(ID)
            Next
            ' The usertypeID filter limits the delete to this type, so the same objects
            ' granted to other types keep their rows.
            Dim sql As String = "Delete From [ObjectGrant] Where usertypeID=@usertypeID And ObjectID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()
                success = True
            Catch ex As Exception
                messages = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, messages)
    End Function
    'permissiongrant methods
    Public Class PermissionGrant
        ''' <summary>
        ''' PermissionGrant links a user type to one permission; the name and code fields are
        ''' only carried along, and InsertPermissionGrants reads only PermissionID.
        ''' </summary>
        Property ID As Integer = 0
        Property PermissionID As Integer = 0
        Property Permission__Name As String = ""
        Property Permission__Code As String = ""
        Public Sub New()

        End Sub
        ''' <summary>
        ''' VB names are not case-sensitive, so the unqualified PermissionID on the right is the
        ''' permissionID parameter, not the property.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal permissionID As Integer)
            Me.ID = ID
            Me.PermissionID = PermissionID
        End Sub
    End Class

    ''' <summary>
    ''' Grants each listed permission to the user type in one batch; a null list reports success
    ''' without touching the database, and permissions already granted to this type are skipped.
    ''' </summary>
    Public Function InsertPermissionGrants(ByVal usertypeID As Integer, ByVal permissiongrants As List(Of PermissionGrant)) As ReturnItem
        Dim success = True
        Dim message As String = ""

        If Not permissiongrants Is Nothing AndAlso permissiongrants.Count > 0 Then
            Dim sql As String = ""
            For Each permissiongrant As PermissionGrant In permissiongrants
                ' Unlike the object, app and tab grants there are no per-entry parameters, so
                ' every statement shares only the three named parameters; an ID with no row in
                ' vwPermission inserts nothing.
                sql &= "Insert Into [PermissionGrant] " _
                & "(createdByID,lastModifiedByID,usertypeID,permissionID) " _
                & "Select @createdByID,@lastModifiedByID,@usertypeID,ID From vwPermission Where ID In (" & permissiongrant.PermissionID & ") And ID Not In (Select permissionID From vwPermissionGrant Where usertypeID=@usertypeID);"
            Next

            Try
                _connection.Open()

                Dim command As New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout

                ' The same three values stamp every inserted row, so all rows from one call
                ' share creator and type.
                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()

                success = True
            Catch ex As Exception
                message = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New ReturnItem(success, message)
    End Function

    ''' <summary>
    ''' Removes every permission grant of the user type in one statement.
    ''' </summary>
    Public Function DeleteAllPermissionGrants(ByVal usertypeID As Integer) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        Dim sql As String = "Delete From [PermissionGrant] Where usertypeID=@usertypeID;"

        Try
            _connection.Open()

            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.AddWithValue("@usertypeID", usertypeID)

            command.ExecuteNonQuery()

            _connection.Close()
            success = True
        Catch ex As Exception
            messages = ex.ToString
            If (_connection.State = ConnectionState.Open) Then
                _connection.Close()
            End If
            success = False
        End Try
        Return New ReturnItem(success, messages)
    End Function

    ''' <summary>
    ''' Removes this type's grants for the listed permission IDs only; an empty list skips the
    ''' database and reports success.
    ''' </summary>
    Public Function DeletePermissionGrants(ByVal usertypeID As Integer, ByVal permissionIDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        If permissionIDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In permissionIDs
                strIDs.Add(ID)
            Next
            ' For IDs 2 and 9 the condition becomes "PermissionID In (2,9)", still limited to
            ' @usertypeID.
            Dim sql As String = "Delete From [PermissionGrant] Where usertypeID=@usertypeID And PermissionID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()
                success = True
            Catch ex As Exception
                messages = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, messages)
    End Function
    'appgrant methods
    Public Class AppGrant
        ''' <summary>
        ''' AppGrant ties an app to a user type with a display position (Order) and a visibility
        ''' flag (IsHidden); the name and label are only carried along.
        ''' </summary>
        Property ID As Integer = 0
        Property AppID As Integer = 0
        Property App__Name As String = ""
        Property App__Label As String = ""
        Property [Order] As Integer = 0
        Property [IsHidden] As Boolean = False
        Public Sub New()

        End Sub
        Public Sub New(ByVal ID As Integer, ByVal appID As Integer)
            Me.ID = ID
            Me.AppID = AppID
        End Sub
    End Class

    ''' <summary>
    ''' Grants each listed app to the user type with its order and hidden flag, one Insert ...
    ''' Select per entry in a single batch; apps already granted to this type keep their
    ''' existing order and visibility.
    ''' </summary>
    Public Function InsertAppGrants(ByVal usertypeID As Integer, ByVal appgrants As List(Of AppGrant)) As ReturnItem
        Dim success = True
        Dim message As String = ""

        Dim commandParams As New Hashtable

        If Not appgrants Is Nothing AndAlso appgrants.Count > 0 Then
            Dim count As Integer = 0
            Dim sql As String = ""
            For Each appgrant As AppGrant In appgrants
                count += 1
                ' Each entry gets its own numbered @order and @isHidden placeholders; an AppID
                ' missing from vwApp inserts nothing.
                sql &= "Insert Into [AppGrant] " _
                & "(createdByID,lastModifiedByID,usertypeID,appID,[order],isHidden) " _
                & "Select @createdByID,@lastModifiedByID,@usertypeID,ID,@order" & count & ",@isHidden" & count & " From vwApp Where ID In (" & appgrant.AppID & ") And ID Not In (Select appID From vwAppGrant Where usertypeID=@usertypeID);"
                ' For entries with Order 1 and 2 the keys are @order1 and @order2, each paired
                ' with the statement that uses the same number.
                commandParams.Add("@order" & count, appgrant.Order)
                commandParams.Add("@isHidden" & count, appgrant.IsHidden)
            Next

            Try
                _connection.Open()

                Dim command As New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout

                command.Parameters.Clear()
                If Not commandParams Is Nothing Then
                    For Each key As String In commandParams.Keys
                        command.Parameters.AddWithValue(key, commandParams(key))
                    Next
                End If

                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()

                success = True
            Catch ex As Exception
                message = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New ReturnItem(success, message)
    End Function

    ''' <summary>
    ''' Removes every app grant of the user type, including the stored order and visibility.
    ''' </summary>
    Public Function DeleteAllAppGrants(ByVal usertypeID As Integer) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        Dim sql As String = "Delete From [AppGrant] Where usertypeID=@usertypeID;"

        Try
            _connection.Open()

            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.AddWithValue("@usertypeID", usertypeID)

            command.ExecuteNonQuery()

            _connection.Close()
            success = True
        Catch ex As Exception
            messages = ex.ToString
            If (_connection.State = ConnectionState.Open) Then
                _connection.Close()
            End If
            success = False
        End Try
        Return New ReturnItem(success, messages)
    End Function

    ''' <summary>
    ''' Removes this type's grants for the listed app IDs only; other types' grants for the same
    ''' apps stay.
    ''' </summary>
    Public Function DeleteAppGrants(ByVal usertypeID As Integer, ByVal appIDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        If appIDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In appIDs
                strIDs.Add(ID)
            Next
            ' For app IDs 4 and 6 this deletes rows where usertypeID matches and AppID In
            ' (4,6).
            Dim sql As String = "Delete From [AppGrant] Where usertypeID=@usertypeID And AppID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()
                success = True
            Catch ex As Exception
                messages = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, messages)
    End Function
    'tabgrant methods
    Public Class TabGrant
        ''' <summary>
        ''' TabGrant is laid out like AppGrant but for tabs: TabID with the tab's position and
        ''' hidden flag for one user type.
        ''' </summary>
        Property ID As Integer = 0
        Property TabID As Integer = 0
        Property Tab__Name As String = ""
        Property Tab__Label As String = ""
        Property [Order] As Integer = 0
        Property [IsHidden] As Boolean = False
        Public Sub New()

        End Sub
        Public Sub New(ByVal ID As Integer, ByVal tabID As Integer)
            Me.ID = ID
            Me.TabID = TabID
        End Sub
    End Class

    ''' <summary>
    ''' Grants each listed tab with its order and hidden flag in one batch, skipping tabs this
    ''' type already has; a null or empty list reports success.
    ''' </summary>
    Public Function InsertTabGrants(ByVal usertypeID As Integer, ByVal tabgrants As List(Of TabGrant)) As ReturnItem
        Dim success = True
        Dim message As String = ""

        Dim commandParams As New Hashtable

        If Not tabgrants Is Nothing AndAlso tabgrants.Count > 0 Then
            Dim count As Integer = 0
            Dim sql As String = ""
            For Each tabgrant As TabGrant In tabgrants
                count += 1
                ' The numbered @order and @isHidden placeholders tie each statement to its own
                ' values; a TabID missing from vwTab inserts nothing.
                sql &= "Insert Into [TabGrant] " _
                & "(createdByID,lastModifiedByID,usertypeID,tabID,[order],isHidden) " _
                & "Select @createdByID,@lastModifiedByID,@usertypeID,ID,@order" & count & ",@isHidden" & count & " From vwTab Where ID In (" & tabgrant.TabID & ") And ID Not In (Select tabID From vwTabGrant Where usertypeID=@usertypeID);"
                commandParams.Add("@order" & count, tabgrant.Order)
                commandParams.Add("@isHidden" & count, tabgrant.IsHidden)
            Next

            Try
                _connection.Open()

                Dim command As New SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout

                command.Parameters.Clear()
                If Not commandParams Is Nothing Then
                    For Each key As String In commandParams.Keys
                        command.Parameters.AddWithValue(key, commandParams(key))
                    Next
                End If

                command.Parameters.AddWithValue("@createdByID", _currentuserID)
                command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()

                success = True
            Catch ex As Exception
                message = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New ReturnItem(success, message)
    End Function

    ''' <summary>
    ''' Removes every tab grant of the user type in one statement.
    ''' </summary>
    Public Function DeleteAllTabGrants(ByVal usertypeID As Integer) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        Dim sql As String = "Delete From [TabGrant] Where usertypeID=@usertypeID;"

        Try
            _connection.Open()

            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.AddWithValue("@usertypeID", usertypeID)

            command.ExecuteNonQuery()

            _connection.Close()
            success = True
        Catch ex As Exception
            messages = ex.ToString
            If (_connection.State = ConnectionState.Open) Then
                _connection.Close()
            End If
            success = False
        End Try
        Return New ReturnItem(success, messages)
    End Function

    ''' <summary>
    ''' Removes this type's grants for the listed tab IDs only; an empty list runs nothing and
    ''' reports success.
    ''' </summary>
    Public Function DeleteTabGrants(ByVal usertypeID As Integer, ByVal tabIDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim messages As String = ""

        If tabIDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In tabIDs
                strIDs.Add(ID)
            Next
            ' For tab IDs 1 and 8 this becomes "TabID In (1,8)" alongside the usertypeID
            ' filter.
            Dim sql As String = "Delete From [TabGrant] Where usertypeID=@usertypeID And TabID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()

                Dim command As New SqlClient.SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.Parameters.AddWithValue("@usertypeID", usertypeID)

                command.ExecuteNonQuery()

                _connection.Close()
                success = True
            Catch ex As Exception
                messages = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, messages)
    End Function

End Class
