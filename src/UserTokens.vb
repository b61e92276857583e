Imports System.Data.SqlClient
Imports System.Web
Imports Core.Libraries

''' <summary>
''' Reads and writes UserToken records in SQL Server. Listing and single-row reads go through the
''' shared Objects helper for the UserToken object. Lookups by GUID, token or name query the
''' vwUserToken view directly. Insert, update and delete run statements against the UserToken table.
''' Each direct query opens the single SqlConnection held by the instance, runs a SqlCommand with
''' the configured timeout, and closes the connection again, so calls on one instance must run one
''' after another. Insert and update also hand field values to Objects so each write lands in the
''' record history. The current user ID given to the constructor fills the owner and audit columns,
''' with GuestuserID used when that ID is 0 or less.
''' </summary>
Public Class UserTokens

    Inherits BaseBal


#Region "Enums"

    ''' <summary>
    ''' The Type property of a token is a String, so the insert and update statements store any text
    ''' and do not enforce this enum.
    ''' </summary>
    Public Enum Types
        PasswordReset
    End Enum

#End Region

#Region "Private Field Members"

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied to every SqlCommand this class builds itself; 1200 seconds is twenty minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200 'Default of 1200 seconds
    Private _administratorID As Integer = 1
    ''' <summary>
    ''' Becomes the owner, creator and last modifier whenever the current user ID is 0 or less; it
    ''' defaults to 1, so unless it is set, anonymous writes are attributed to user 1.
    ''' </summary>
    Private _guestuserID As Integer = 1

#End Region

#Region "Public Properties"

    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout

        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Public Property AdministratorID() As Integer
        Get
            Return _administratorID

        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID

        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The connection is created closed; each query method opens it and closes it around its own
    ''' command.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)

        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

#End Region

#Region "Public Get Methods"

    Public Function GetUserTokens(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable

        Dim objects As New Objects(_connectionString, _currentuserID)
        ' Passes through the select list, a where clause whose @-named values come from
        ' whereParams, the ordering and an optional row range. With the defaults it returns every
        ' column of every record. The two trailing empty strings are passed as they stand.
        Return objects.GetObjectRecords("UserToken", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetUserToken(ID As Integer) As DataRow

        Dim sqlWhere As New List(Of String)
        ' The conditions are joined with And, so further conditions added to the list still form
        ' one where clause; with one entry the clause is just ID=@ID.
        sqlWhere.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim otable As DataTable = GetUserTokens("*", String.Join(" And ", sqlWhere.ToArray), whereParams)

        ' Only the first row is used; when nothing matches, Nothing is returned, which
        ' UserToken.OnLoad turns into ID 0.
        If otable.Rows.Count > 0 Then
            Return otable.Rows(0)
        Else
            Return Nothing
        End If

    End Function

    Public Function GetSelectorUserTokens() As DataTable

        'NOTE: Use this function to populate drop downs in the UI/Front end
        Dim sqlWhere As New List(Of String)

        ' Only active tokens are returned, sorted by name, for the selector.
        sqlWhere.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)

        Return GetUserTokens("*", String.Join(" And ", sqlWhere.ToArray), whereParams, "name")

    End Function

    Public Function GetIdByGuID(guID As String) As Integer

        ' A null, empty or all-space GUID skips the query and yields 0.
        If Len(Trim(guID)) > 0 Then

            Dim strSql As String = "Select id as myid From vwUserToken Where guID=@guID;"

            ' The connection is opened before the command is built and closed right after Fill, so
            ' each call queries the view once.
            _connection.Open()
            Dim cmd As New SqlCommand(strSql, _connection)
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

            If dt.Rows.Count > 0 Then
                ' If several rows share the GUID, the first returned row wins; myid is converted
                ' to Integer by the function's return.
                Return dt.Rows(0)("myid")
            End If

        End If

        ' 0 signals both blank input and no match.
        Return 0

    End Function

    Public Function GetIdByToken(token As String) As Integer

        ' Follows the same pattern as GetIdByGuID but matches the token string exactly as stored;
        ' a blank token returns 0 without a query.
        If Len(Trim(token)) > 0 Then

            Dim strSql As String = "Select id as myid From vwUserToken Where token=@token;"

            _connection.Open()
            Dim cmd As New SqlCommand(strSql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()

            cmd.Parameters.AddWithValue("@token", token)

            Dim dt As New DataTable
            Dim da As New SqlDataAdapter

            da.SelectCommand = cmd
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If

        End If

        Return 0

    End Function

    Public Function GetDuplicateUserTokens(id As Integer, name As String) As DataTable

        ' Finds other records with the same name and excludes the record with this id. Pass 0 for
        ' an unsaved record so that every same-named record counts. An empty table means there is
        ' no duplicate.
        Dim strSql As String = "Select * From vwUserToken Where id<>@id And name=@name;"

        _connection.Open()
        Dim cmd As New SqlCommand(strSql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@id", id)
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

#End Region

#Region "Public Insert, Update and Delete Methods"

    ''' <summary>
    ''' Inserts the description, linked user, type, token and expiry, and lets the database supply
    ''' the other columns. It returns the new identity in a ReturnItem whose success flag is ID &gt;
    ''' 0.
    ''' </summary>
    Public Function InsertUserToken(usertoken As UserToken) As ReturnItem

        Dim ID As Integer = 0
        Dim objects As New Objects(_connectionString, _currentuserID)
        ' The UserToken object ID is looked up by name so that the history rows written after the
        ' insert are tied to this object.
        Dim objectID As Integer = objects.GetIdByName("UserToken")
        Dim strSql As String = "Insert Into [UserToken] ([description],ownerID,createdByID,lastModifiedByID,userID,[type],token,numberOfDaysToExpire) Values (@description,@ownerID,@createdByID,@lastModifiedByID,@userID,@type,@token,@numberOfDaysToExpire);"

        _connection.Open()
        Dim cmd As New SqlCommand(strSql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@description", usertoken.Description)
        ' For example, with current user 7 the owner, creator and last modifier all become 7; with
        ' current user 0 they all become GuestuserID.
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", _guestuserID) 'Default the owner to the GuestUser if no user is logged in
        End If
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        Else
            cmd.Parameters.AddWithValue("@createdByID", _guestuserID) 'Default the CreatedBy to the GuestUser if no user is logged in
        End If
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID) 'Default the LastModifiedBy to the GuestUser if no user is logged in
        End If
        ' A UserID of 0 or less is stored as null rather than 0.
        If usertoken.UserID > 0 Then
            cmd.Parameters.AddWithValue("@userID", usertoken.UserID)
        Else
            cmd.Parameters.AddWithValue("@userID", DBNull.Value)
        End If

        cmd.Parameters.AddWithValue("@type", usertoken.Type)
        cmd.Parameters.AddWithValue("@token", usertoken.Token)
        cmd.Parameters.AddWithValue("@numberOfDaysToExpire", usertoken.NumberOfDaysToExpire)
        ' Appending this query puts the insert and SCOPE_IDENTITY in one batch, so the identity
        ' read is the one this insert generated.
        cmd.CommandText &= "Select SCOPE_IDENTITY();" 'So we can return the ID of the newly created record
        Try
            ID = CInt(cmd.ExecuteScalar())
        Finally
            _connection.Close()
        End Try

        'Now record all the field and their relevant values into the RecordFieldValue/H table
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, ID)
        ' Passing Nothing as the before-data records every current field value as history for the
        ' new record; the returned item is not checked, so the method's result depends only on the
        ' insert.
        Dim objectData As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        Return New ReturnItem(ID > 0, "", ID)

    End Function

    ''' <summary>
    ''' The order of steps matters: the old data is read before the update runs, and the new field
    ''' values are read after it. Objects then compares the two sets when writing history. Reading
    ''' the old data after the update would leave nothing to compare against.
    ''' </summary>
    Public Function UpdateUserToken(usertoken As UserToken) As ReturnItem

        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objects.GetIdByName("UserToken")

        'Here we get the recordObjectData BEFORE the Update of the record occurs, because the BEFORE data is needed
        'when the RecordFieldValue/H data is recorded for this record
        Dim objectData As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(objectID, usertoken.ID)

        Dim strSql As String = "Update [UserToken] Set [description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,userID=@userID,[type]=@type,token=@token,numberOfDaysToExpire=@numberOfDaysToExpire,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim cmd As New SqlCommand(strSql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()

        cmd.Parameters.AddWithValue("@ID", usertoken.ID)
        cmd.Parameters.AddWithValue("@description", usertoken.Description)
        ' Unlike insert, a logged-in caller keeps the token's own OwnerID, so ownership changes
        ' only through that property; an anonymous caller resets the owner to GuestuserID.
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", usertoken.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", _guestuserID) 'Default the owner to the GuestUser if no user is logged in
        End If
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID) 'Default the LastModifiedBy to the GuestUser if no user is logged in
        End If
        ' The last-modified time is stamped in UTC here; createdDate and createdByID are absent
        ' from the statement, so an update never changes them.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If usertoken.UserID > 0 Then
            cmd.Parameters.AddWithValue("@userID", usertoken.UserID)
        Else
            cmd.Parameters.AddWithValue("@userID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@type", usertoken.Type)
        cmd.Parameters.AddWithValue("@token", usertoken.Token)
        cmd.Parameters.AddWithValue("@numberOfDaysToExpire", usertoken.NumberOfDaysToExpire)

        ' The Boolean is sent as 1 or 0.
        cmd.Parameters.AddWithValue("@isActive", IIf(usertoken.IsActive, 1, 0))

        Try
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        'Now record all the changed field and their relevant values into the RecordFieldValue/H table
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, usertoken.ID)
        Dim resultItem As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, objectData)

        ' Success comes from ID > 0, not from the number of rows the statement changed.
        Return New ReturnItem(usertoken.ID > 0, "", usertoken.ID)

    End Function

    Public Function DeleteUserToken(ID As Integer) As ReturnItem

        ' The single ID is wrapped in a one-item list so that single and bulk deletes share
        ' DeleteUserTokens.
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)

        Dim returnItem As ReturnItem = DeleteUserTokens(IDs)

        Return returnItem

    End Function

    Public Function DeleteUserTokens(IDs As List(Of Integer)) As ReturnItem

        Dim success As Boolean = True
        Dim message As String = ""
        ' An empty list runs no statement and returns success with an empty message.
        If IDs.Count > 0 Then
            Dim listOfIDs As New List(Of String)
            For Each itemID As Integer In IDs
                listOfIDs.Add(CStr(itemID))
            Next
            ' IDs are Integers converted with CStr, so IDs 3 and 8 produce Delete From [UserToken]
            ' Where ID In (3,8); rows are removed outright, isDeleted is not set, and no history
            ' is written.
            Dim strSql As String = "Delete From [UserToken] Where ID In (" & String.Join(",", listOfIDs.ToArray) & ");"

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(strSql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True

            Catch ex As Exception
                ' A failure is returned as a ReturnItem with success False and the full exception
                ' text as the message, instead of being thrown; the connection is closed if it was
                ' left open.
                message = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If

        Return New ReturnItem(success, message)

    End Function

#End Region


End Class
