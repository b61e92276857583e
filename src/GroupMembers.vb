Imports System.Data
Imports Core.Libraries
Imports System.Data.SqlClient
''' <summary>
''' Business-layer access to the GroupMember table, where each row links a group (groupID) to a
''' group that belongs to it (memberGroupID). Reads go through Objects.GetObjectRecords, and
''' everything else runs its own SQL.
''' </summary>
Public Class GroupMembers
    Inherits BaseBal


    ''' <summary>
    ''' Each instance has one connection, which is opened and closed inside each method, so calls on
    ''' the same instance must run one at a time.
    ''' </summary>
    Dim _connection As SqlConnection = New SqlConnection()
    Dim _connectionString As String = ""
    Dim _currentuserID As Int32 = 0
    ''' <summary>
    ''' CommandTimeout is in seconds, so 1200 allows each command 20 minutes.
    ''' </summary>
    Dim _sqlCommandTimeout As Integer = 1200

    Dim _administratorID As Integer = 1
    Dim _guestuserID As Integer = 1

#Region "Properties"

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



    ''' <summary>
    ''' The connection string is also kept so the Objects helper can make its own connection.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Reads GroupMember records through Objects.GetObjectRecords; whereString names parameters
    ''' with @ and whereParams supplies their values.
    ''' </summary>
    Public Function GetGroupMembers(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, _
                                   Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Int32 = 0, Optional ByVal endRowNumber As Int32 = 0) As DataTable
        Dim objectsBal As Bals.Objects = New Bals.Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("GroupMember", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Returns the first matching row, or Nothing when the ID matches none.
    ''' </summary>
    Public Function GetGroupMember(ByVal ID As Int32) As DataRow
        Dim wheres As List(Of String) = New List(Of String)
        wheres.Add("ID=@ID")
        Dim params As Hashtable = New Hashtable()
        params.Add("@ID", ID)
        Dim dt As DataTable = GetGroupMembers(, String.Join(" And ", wheres.ToArray()), params)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Looks up the row ID for a guID in vwGroupMember. A blank guID skips the query, and the Int32
    ''' return type turns the final Nothing into 0 when nothing matches.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Int32
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwGroupMember Where guID=@guID;"
            Dim dt As DataTable = New DataTable()
            _connection.Open()
            Try
                Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@guID", guID)
                Dim da As SqlDataAdapter = New SqlDataAdapter()
                da.SelectCommand = cmd
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like GetIdByGuID, but returns the MemberGroupID column of the matching row; a blank or
    ''' unmatched guID gives 0.
    ''' </summary>
    Public Function GetMemberGroupIdByGuID(ByVal guID As String) As Int32
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select MemberGroupID as myid From vwGroupMember Where guID=@guID;"
            Dim dt As DataTable = New DataTable()
            _connection.Open()
            Try
            Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As SqlDataAdapter = New SqlDataAdapter()
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Adds one link with the current user as creator and last modifier. Unlike InsertFieldValue,
    ''' it writes no field history.
    ''' </summary>
    Public Function InsertGroupMember(ByVal groupId As Int32, ByVal memberGroupID As Int32) As ReturnItem
        'Insert record
        Dim sql As String = "Insert Into [GroupMember] (createdByID,lastModifiedByID,groupID,memberGroupID) " _
        & "Values (@createdByID,@lastModifiedByID,@groupID,@memberGroupID);"
        Dim newID As Integer = 0
        _connection.Open()
        Try
        Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

        ' A group ID or member group ID of 0 or less is stored as NULL.
        If groupId > 0 Then
            cmd.Parameters.AddWithValue("@groupID", groupId)
        Else
            cmd.Parameters.AddWithValue("@groupID", DBNull.Value)
        End If
        If memberGroupID > 0 Then
            cmd.Parameters.AddWithValue("@memberGroupID", memberGroupID)
        Else
            cmd.Parameters.AddWithValue("@memberGroupID", DBNull.Value)
        End If

        ' SCOPE_IDENTITY() in the same batch returns the identity this insert created, so newID is
        ' the new link's ID, and success requires it to be positive.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
        newID = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try

        Return New ReturnItem(newID > 0, "", newID)
    End Function
    ''' <summary>
    ''' Rewrites both sides of an existing link and stamps the current user and UTC time as last
    ''' modifier.
    ''' </summary>
    Public Function UpdateGroupMember(ByVal ID As Int32, ByVal groupId As Int32, ByVal memberGroupID As Int32) As ReturnItem

        Dim sql As String = "Update [GroupMember] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,groupId=@groupId,memberGroupID=@memberGroupID Where ID=@ID;"
        _connection.Open()
        Try
        Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", ID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)

        ' IDs of 0 or less become NULL, as they do on insert.
        If groupId > 0 Then
            cmd.Parameters.AddWithValue("@groupID", groupId)
        Else
            cmd.Parameters.AddWithValue("@groupID", DBNull.Value)
        End If
        If memberGroupID > 0 Then
            cmd.Parameters.AddWithValue("@memberGroupID", memberGroupID)
        Else
            cmd.Parameters.AddWithValue("@memberGroupID", DBNull.Value)
        End If

        cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try


        ' Success reflects only whether the ID is positive, not whether a row was updated.
        Return New ReturnItem(ID > 0, "", ID)
    End Function

    ''' <summary>
    ''' Wraps one ID in a list so that both delete paths share the same query.
    ''' </summary>
    Public Function DeleteGroupMember(ByVal ID As Int32) As ReturnItem
        Dim IDs As List(Of Int32) = New List(Of Int32)
        IDs.Add(ID)
        Return DeleteGroupMembers(IDs)
    End Function
    ''' <summary>
    ''' Deletes all listed links in one statement. An empty list runs nothing and reports success.
    ''' </summary>
    Public Function DeleteGroupMembers(ByVal IDs As List(Of Int32)) As ReturnItem
        Dim success As Boolean = True
        Dim errorMessage As String = ""
        If IDs.Count > 0 Then
            Dim idlist As List(Of String) = New List(Of String)
            ' Each Int32 becomes its decimal text, so IDs 12 and 15 build "Delete From
            ' [GroupMember] Where ID In (12,15);".
            For Each ID As Integer In IDs
                idlist.Add(ID)
            Next
            Dim sql As String = "Delete From [GroupMember] Where ID In (" & String.Join(",", idlist.ToArray()) & ");"
            Try
                _connection.Open()
                Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                success = False
            End Try
        End If
        Return New ReturnItem(success, errorMessage)
    End Function

End Class
