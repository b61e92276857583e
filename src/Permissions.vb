Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Data-access class for permission rows. Lists and single rows are read through
''' Objects.GetObjectRecords. Lookups by guID and duplicate-name checks query vwPermission
''' directly. Inserts and updates write the [Permission] table, then pass the record's field
''' values to Objects for the history log.
''' </summary>
Public Class Permissions
    Inherits BaseBal

#Region "Properties"

    ''' <summary>
    ''' One connection is shared by every direct query in this instance, and each method opens
    ''' it and closes it again. Calls must not overlap on the same instance, because Open on a
    ''' connection that is already open throws.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so each method can build its own Objects helper against the same database and user.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Recorded as owner, creator and last modifier on writes, and passed to every Objects
    ''' helper.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Timeout in seconds applied to each SqlCommand built here; 1200 allows twenty minutes.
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

#Region "Constructor Methods"

    ''' <summary>
    ''' The connection is created from the string but not opened here; each direct query opens
    ''' it on demand.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Retrieval Methods"

    Public Function GetPermissions(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim oObjects As New Objects(_connectionString, _currentuserID)
        Return oObjects.GetObjectRecords("Permission", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetPermission(ByVal ID As Integer) As DataRow

        Dim _dt_Local As DataTable
        Dim _whereParams As Hashtable

        ' Joining a one-item list with " And " yields just "ID=@ID"; more conditions added to
        ' the list would be joined into one filter.
        Dim _wC As New List(Of String)
        _wC.Add("ID=@ID")
        _whereParams = New Hashtable
        _whereParams.Add("@ID", ID)
        _dt_Local = GetPermissions("*", String.Join(" And ", _wC.ToArray), _whereParams)

        If _dt_Local.Rows.Count > 0 Then Return _dt_Local.Rows(0)
        Return Nothing

    End Function

    ''' <summary>
    ''' Feeds selection lists with only rows where isActive=1, sorted by name.
    ''' </summary>
    Public Function GetSelectorPermissions() As DataTable

        Dim _whereParams As Hashtable

        Dim _wC As New List(Of String)
        _wC.Add("isActive=@isActive")
        _whereParams = New Hashtable
        _whereParams.Add("@isActive", 1)
        Return GetPermissions("*", String.Join(" And ", _wC.ToArray), _whereParams, "name")

    End Function

    ''' <summary>
    ''' A blank or whitespace-only guID returns 0 without touching the database, and a guID with
    ''' no match in vwPermission also returns 0. Otherwise the id of the first matching row is
    ''' returned, read through its alias myid.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer

        If Len(Trim(guID)) > 0 Then

            Dim _sqlStr As String = "Select id as myid From vwPermission Where guID=@guID;"

            ' Opened explicitly, and SqlDataAdapter.Fill leaves an already open connection
            ' open, so the Close after Fill is what releases it.
            _connection.Open()
            Dim _sqlDataTable As New DataTable
            Try
                Dim _sqlCmd As New SqlCommand(_sqlStr, _connection)
                _sqlCmd.CommandTimeout = _sqlCommandTimeout
                _sqlCmd.Parameters.Clear()
                _sqlCmd.Parameters.AddWithValue("@guID", guID)
                Dim _sqlDataAdapter As New SqlDataAdapter
                _sqlDataAdapter.SelectCommand = _sqlCmd
                _sqlDataAdapter.Fill(_sqlDataTable)
            Finally
                _connection.Close()
            End Try
            If _sqlDataTable.Rows.Count > 0 Then
                Return CInt(_sqlDataTable.Rows(0)("myid"))
            End If

        End If

        Return 0

    End Function

    ''' <summary>
    ''' Returns rows with the same name but a different id, so an edit can test whether its name
    ''' clashes with another permission; an empty table means the name is free. With id 0, every
    ''' row whose id is not 0 and whose name matches is returned.
    ''' </summary>
    Public Function GetDuplicatePermissions(ByVal id As Integer, ByVal name As String) As DataTable

        Dim _sqlStr As String = "Select * From vwPermission Where id<>@id And name=@name;"

        _connection.Open()
        Dim _sqlDataTable As New DataTable
        Try
            Dim _sqlCmd As New SqlCommand(_sqlStr, _connection)
            _sqlCmd.CommandTimeout = _sqlCommandTimeout
            _sqlCmd.Parameters.Clear()
            _sqlCmd.Parameters.AddWithValue("@id", id)
            _sqlCmd.Parameters.AddWithValue("@name", name)
            Dim _sqlDataAdapter As New SqlDataAdapter
            _sqlDataAdapter.SelectCommand = _sqlCmd
            _sqlDataAdapter.Fill(_sqlDataTable)
        Finally
            _connection.Close()
        End Try
        Return _sqlDataTable

    End Function

#End Region

#Region "Insert, Update, Delete Methods"

    ''' <summary>
    ''' Inserts the row with the current user as owner, creator and last modifier, and reads the
    ''' new key back in the same batch. It then reads the new record's field values through
    ''' Objects and writes them as history, with Nothing as the prior values. Success is judged
    ''' from the new ID alone, and that ID is carried in the result.
    ''' </summary>
    Public Function InsertPermission(ByVal permission As Permission) As ReturnItem

        Dim returnItem As ReturnItem

        Dim oObjects As New Objects(_connectionString, _currentuserID)

        ' Object ID of the "Permission" type, needed after the insert to read the record's
        ' field values for the history log.
        Dim permissionObjectID As Integer = oObjects.GetIdByName("Permission")

        Dim _sqlstr As String = "Insert Into [Permission] (name,[description],ownerID,createdByID,lastModifiedByID)" &
            " Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID);"

        _connection.Open()

        Dim ID As Integer
        Try
            Dim _sqlcmd As New SqlCommand(_sqlstr, _connection)
            _sqlcmd.CommandTimeout = _sqlCommandTimeout
            _sqlcmd.Parameters.Clear()
            _sqlcmd.Parameters.AddWithValue("@name", permission.Name)
            _sqlcmd.Parameters.AddWithValue("@description", permission.Description)

            _sqlcmd.Parameters.AddWithValue("@ownerID", _currentuserID)
            _sqlcmd.Parameters.AddWithValue("@createdByID", _currentuserID)
            _sqlcmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

            ' Appended so the insert and SCOPE_IDENTITY run as one batch on one command.
            ' SCOPE_IDENTITY returns the identity made in this scope, so identities created by
            ' triggers do not change the ID read here.
            _sqlcmd.CommandText += "Select SCOPE_IDENTITY();"
            ' ExecuteScalar returns the first column of the first result row, here the new
            ' identity as a decimal, which CInt converts; a key of 42 comes back as 42D and
            ' becomes 42.
            ID = CInt(_sqlcmd.ExecuteScalar())
        Finally
            _connection.Close()
        End Try

        ' Read after the insert commits, so the history holds the values as stored in the
        ' database.
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = oObjects.GetRecordFieldValue(permissionObjectID, ID)

        returnItem = oObjects.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        Return New ReturnItem(ID > 0, "", ID)

    End Function

    ''' <summary>
    ''' Captures the record's current data, runs the update, then reads the new field values so
    ''' Objects can log old values against new. Success is judged from permission.ID being above
    ''' 0, not from the number of rows affected.
    ''' </summary>
    Public Function UpdatePermission(ByVal permission As Permission) As ReturnItem

        Dim returnItem As ReturnItem

        Dim oObjects As New Objects(_connectionString, _currentuserID)

        Dim permissionObjectID As Integer = oObjects.GetIdByName("Permission")

        ' Must run before the Update statement, because afterwards only the new values remain
        ' to be read.
        Dim recordObjectValues As List(Of Objects.RecordObjectData) = oObjects.GetRecordObjectData(permissionObjectID, permission.ID)

        Dim _sqlstr As String = "Update [Permission] Set name=@name,[description]=@description,ownerID=ISNULL(@ownerID,ownerID)," &
            "lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,isActive=@isActive " &
            "Where ID=@ID;"

        _connection.Open()

        Try
            Dim _sqlcmd As New SqlCommand(_sqlstr, _connection)
            _sqlcmd.CommandTimeout = _sqlCommandTimeout
            _sqlcmd.Parameters.Clear()
            _sqlcmd.Parameters.AddWithValue("@ID", permission.ID)
            _sqlcmd.Parameters.AddWithValue("@name", permission.Name)
            _sqlcmd.Parameters.AddWithValue("@description", permission.Description)

            If permission.OwnerID > 0 Then
                _sqlcmd.Parameters.AddWithValue("@ownerID", permission.OwnerID)
            Else
                _sqlcmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
            End If
            _sqlcmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            ' The modification time is stored in UTC, consistent with the UtcNow defaults used for
            ' posts.
            _sqlcmd.Parameters.AddWithValue("@lastModifiedDate", System.DateTime.UtcNow)
            ' The Boolean is stored as 1 or 0.
            _sqlcmd.Parameters.AddWithValue("@isActive", IIf(permission.IsActive, 1, 0))
            _sqlcmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = oObjects.GetRecordFieldValue(permissionObjectID, permission.ID)

        returnItem = oObjects.InsertObjectRecordFieldHistories(recordFieldValues, recordObjectValues)

        Return New ReturnItem(permission.ID > 0, "", permission.ID)

    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so one delete path serves both cases.
    ''' </summary>
    Public Function DeletePermission(ByVal ID As Integer) As ReturnItem

        Dim IDs As New List(Of Integer)

        IDs.Add(ID)

        Return DeletePermissions(IDs)

    End Function

    ''' <summary>
    ''' An empty list deletes nothing and reports success with an empty message. Any database
    ''' error is caught: the full exception text becomes the message, and the connection is
    ''' closed if still open before failure is returned.
    ''' </summary>
    Public Function DeletePermissions(ByVal IDs As List(Of Integer)) As ReturnItem

        Dim _success As Boolean = True, _message As String = ""

        If IDs.Count > 0 Then

            Dim _idsList As New List(Of String)
            For Each _id As Integer In IDs
                _idsList.Add(CStr(_id))
            Next _id

            ' The IN list holds only integers converted with CStr; for example, {3, 8} gives
            ' "Delete From [Permission] Where ID In (3,8);".
            Dim _sqlStr As String = "Delete From [Permission] Where ID In (" & String.Join(",", _idsList.ToArray) & ");"

            Try
                _connection.Open()

                Dim _sqlCmd As New SqlCommand(_sqlStr, _connection)
                _sqlCmd.CommandTimeout = _sqlCommandTimeout
                _sqlCmd.ExecuteNonQuery()

                _connection.Close()

                _success = True

            Catch ex As System.Exception

                _message = ex.ToString()

                If _connection.State = ConnectionState.Open Then _connection.Close()

                _success = False

            End Try

        End If

        Return New ReturnItem(_success, _message)

    End Function

#End Region

End Class
