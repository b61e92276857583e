Imports System.Data.SqlClient

''' <summary>
''' Manages user groups in SQL Server. General listing and lookup go through the Objects helper
''' under the object name "Group", while direct queries against vwGroup, vwGroupMember and a
''' hierarchy view handle GUID lookup, duplicate-name checks and membership. Inserts and updates
''' write the [Group] table and then record field history through Objects; an update reads its
''' earlier snapshot before it changes the row. Membership, announcement access and call center
''' access each have a delete-all method and an insert method that skips targets already linked to
''' the group. Every method opens and closes the one SqlConnection held by the instance, so calls on
''' the same instance must not overlap.
''' </summary>
Public Class Groups
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' One connection is shared by every method here. Each method opens it and closes it again, so
    ''' it must be closed when a method starts, because opening an already open SqlConnection
    ''' throws.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so each method can build its own Objects helper against the same database.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Stamped into the owner, created-by and last-modified-by columns, and handed to the Objects
    ''' helper.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Commands read this through its backing field _sqlCommandTimeout. The value is in seconds, so
    ''' the default allows 20 minutes.
    ''' </summary>
    Public Property SQLCommandTimeout As Integer = 1200
    Public Property AdministratorID As Integer = 1
    Public Property GuestuserID As Integer = 1

    Sub New(ByVal connectionString As String, currentuserID As Integer)
        ' Replaces the connection created by the field initializer with one bound to the given
        ' connection string.
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Delegates to Objects.GetObjectRecords under the object name "Group". The select list, WHERE
    ''' text, its parameters, the ORDER BY and the row bounds pass through unchanged, and the last
    ''' two arguments are always empty.
    ''' </summary>
    Public Function GetGroups(Optional selectString As String = "*", Optional whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim bll As New Bals.Objects(_connectionString, _currentuserID)
        Return bll.GetObjectRecords("Group", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when no row matches.
    ''' </summary>
    Public Function GetGroup(ByVal ID As Integer) As DataRow
        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        ' The single condition joins to "ID=@ID". Further conditions added to the list would be
        ' joined with " And ".
        Dim dt As DataTable = GetGroups("*", String.Join(" And ", wheres.ToArray), whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only rows with isActive = 1, sorted by name.
    ''' </summary>
    Public Function GetSelectorGroups() As DataTable
        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")

        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)

        Return GetGroups("*", String.Join(" And ", wheres.ToArray), whereParams, "name")
    End Function

    ''' <summary>
    ''' Returns 0 without touching the database when guID is Nothing, empty or only spaces, because
    ''' VB's Trim turns Nothing into an empty string. It also returns 0 when no row in vwGroup has
    ''' that guID.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer

        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwGroup Where guID=@guID;"
            Dim dt As New DataTable()
            _connection.Open()
            Try
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("@guID", guID)
                Dim da As New SqlDataAdapter
                da.SelectCommand = cmd
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' The id is aliased as myid in the SQL, so the column must be read under that
                ' name.
                Return CInt(dt.Rows(0)("myid"))
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Finds other groups that use the same name, leaving out the row with the given id. For
    ''' example, id 4 and name "Sales" return every "Sales" group except group 4. Passing an id that
    ''' no row has checks the name against all groups.
    ''' </summary>
    Public Function GetDuplicateGroups(id As Integer, name As String) As DataTable
        Dim sql As String = "Select * From vwGroup Where id<>@id And name=@name;"
        Dim dt As New DataTable()
        _connection.Open()
        Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@id", id)
            cmd.Parameters.AddWithValue("@name", name)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try
        Return dt
    End Function

    Public Function GetGroupMembers(ByVal groupID As Integer) As DataTable
        Dim sql As String = "Select * From vwGroupMember Where groupID=@groupID;"
        Dim dt As New DataTable()
        _connection.Open()
        Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@groupID", groupID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Returns the vwGroupMemberHierarchyLink rows whose LinkID equals the given member group ID.
    ''' </summary>
    Public Function GetGroupMemberHierachyParents(ByVal membergroupID As Integer) As DataTable
        Dim sql As String = "Select * From vwGroupMemberHierarchyLink Where LinkID=@membergroupID;"
        Dim dt As New DataTable()
        _connection.Open()
        Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@membergroupID", membergroupID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Inserts a new group whose owner, creator and last modifier are all the current user, then
    ''' records field history for it. The returned item holds the new ID, and success means that ID
    ''' is greater than 0.
    ''' </summary>
    Public Function InsertGroup(ByVal group As Group) As Libraries.ReturnItem
        Dim bll As New Bals.Objects(_connectionString, _currentuserID)
        ' The object ID is looked up first because the history calls after the insert need it.
        Dim objectID As Integer = bll.GetIdByName("Group")

        Dim sql As String = _
            "Insert Into [Group] " & _
            "(name,[description],ownerID,createdByID,lastModifiedByID,[type]) " & _
            "Values " & _
            "(@name,@description,@ownerID,@createdByID,@lastModifiedByID,@type);"
        Dim id As Integer = 0
        _connection.Open()
        Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@name", group.Name)
            cmd.Parameters.AddWithValue("@description", group.Description)
            cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
            cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
            cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            cmd.Parameters.AddWithValue("@type", group.Type)
            ' Appending SCOPE_IDENTITY to the same batch makes ExecuteScalar return the identity value
            ' created by this insert. CInt converts it to an Integer.
            cmd.CommandText += "Select SCOPE_IDENTITY();"
            id = CInt(cmd.ExecuteScalar)
        Finally
            _connection.Close()
        End Try

        ' The new record's values are read back after the insert and passed with Nothing as the
        ' earlier snapshot.
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = bll.GetRecordFieldValue(objectID, id)
        Dim result As Libraries.ReturnItem = bll.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        Return New Libraries.ReturnItem(id > 0, "", id)
    End Function

    ''' <summary>
    ''' Overwrites name, description, type, active flag and the audit columns of the row matching
    ''' group.ID, then records field history by comparing the row before and after the update.
    ''' </summary>
    Public Function UpdateGroup(ByVal group As Group) As Libraries.ReturnItem
        Dim bll As New Bals.Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = bll.GetIdByName("Group")

        ' This snapshot must be read before the UPDATE runs. Read afterwards, it would already
        ' hold the new values.
        Dim objRecords As List(Of Objects.RecordObjectData) = bll.GetRecordObjectData(objectID, group.ID)

        Dim sql As String = _
            "Update [Group] Set " & _
            "name=@name," & _
            "[description]=@description," & _
            "ownerID=COALESCE(@ownerID,ownerID)," & _
            "lastModifiedByID=@lastModifiedByID," & _
            "lastModifiedDate=@lastModifiedDate," & _
            "[type]=@type," & _
            "isActive=@isActive " & _
            "Where ID=@ID;"
        _connection.Open()
        Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", group.ID)
            cmd.Parameters.AddWithValue("@name", group.Name)
            cmd.Parameters.AddWithValue("@description", group.Description)
            If group.OwnerID > 0 Then
                cmd.Parameters.AddWithValue("@ownerID", group.OwnerID)
            Else
                cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
            End If
            cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            ' The modified date is written in UTC.
            cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
            cmd.Parameters.AddWithValue("@type", group.Type)
            ' The Boolean is stored as 1 or 0.
            cmd.Parameters.AddWithValue("@isActive", IIf(group.IsActive, 1, 0))
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        ' The values are read again after the update and passed together with the earlier
        ' snapshot.
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = bll.GetRecordFieldValue(objectID, group.ID)
        Dim result As Libraries.ReturnItem = bll.InsertObjectRecordFieldHistories(recordFieldValues, objRecords)

        ' Success here depends only on group.ID being positive, not on how many rows the UPDATE
        ' changed.
        Return New Libraries.ReturnItem(group.ID > 0, "", group.ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so it goes through the same path as a bulk delete.
    ''' </summary>
    Public Function DeleteGroup(ByVal ID As Integer) As Libraries.ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteGroups(IDs)
    End Function

    ''' <summary>
    ''' Deletes all listed groups in one statement. An empty list returns success without any
    ''' database call. On failure, the full exception text goes into the returned message.
    ''' </summary>
    Public Function DeleteGroups(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim success As Boolean = True
        Dim message As String = ""
        If IDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In IDs
                strIDs.Add(CStr(ID))
            Next

            ' The IDs are Integers, so they are written into the statement as comma-joined
            ' numbers; for example, 3 and 7 give "ID In (3,7)".
            Dim sql As String = "Delete From [Group] Where ID In (" & String.Join(",", strIDs.ToArray) & ");"
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                message = ex.ToString
                ' Closing here keeps the shared connection usable for the next method, which opens
                ' it again.
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New Libraries.ReturnItem(success, message)
    End Function

    ''' <summary>
    ''' Input row for InsertGroupMembers. Only MemberGroupID is read there.
    ''' </summary>
    Public Class GroupMember
        Public Property ID As Integer = 0
        Public Property MemberGroupID As Integer = 0
        Public Property MemberGroup__Name As String = ""
        Sub New()

        End Sub
        Sub New(ByVal ID As Integer, memberGroupID As Integer)
            Me.ID = ID
            Me.MemberGroupID = memberGroupID
        End Sub
    End Class

    ''' <summary>
    ''' Links the listed groups to groupID as members, using one Insert…Select per member, all sent
    ''' in a single batch. The Select reads from vwGroup, so an ID with no group row inserts
    ''' nothing. The Not In clause skips groups already listed as members of groupID. A Nothing list
    ''' returns True with no database call.
    ''' </summary>
    Public Function InsertGroupMembers(ByVal groupID As Integer, ByVal members As List(Of GroupMember)) As Boolean
        Dim success As Boolean = True
        If Not members Is Nothing AndAlso members.Count > 0 Then
            Dim sqls As String = ""
            For Each member As GroupMember In members
                sqls &= "" & _
                    "Insert Into [GroupMember] " & _
                    "(createdByID,lastModifiedByID,groupID,memberGroupID) " & _
                    "Select " & _
                    "@createdByID,@lastModifiedByID,@groupID,ID " & _
                    "From vwGroup Where ID In (" & member.MemberGroupID & ") And ID Not In (Select memberGroupID From vwGroupMember Where groupID=@groupID);"
            Next

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sqls, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@groupID", groupID)
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Removes every membership row where groupID is the container. Returns False on any exception.
    ''' </summary>
    Public Function DeleteAllGroupMembers(groupID As Integer) As Boolean
        Dim success As Boolean = True
        Dim sql As String = "Delete From [GroupMember] Where groupID=@groupID;"
        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@groupID", groupID)
            cmd.ExecuteNonQuery()
            _connection.Close()
            success = True
        Catch ex As Exception
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            success = False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Input row for InsertAnnouncementAccesses. Only AnnouncementID is read there.
    ''' </summary>
    Public Class AnnouncementAccess
        Public Property ID As Integer = 0
        Public Property AnnouncementID As Integer = 0
        Public Property Announcement__Name As String = ""
        Sub New()

        End Sub
        Sub New(ByVal ID As Integer, announcementID As Integer)
            Me.ID = ID
            Me.AnnouncementID = announcementID
        End Sub
    End Class

    ''' <summary>
    ''' Grants groupID access to the listed announcements, one Insert…Select per entry, in a single
    ''' batch. Only IDs found in vwAnnouncement are inserted, and announcements the group can
    ''' already reach are skipped. A Nothing or empty list returns True.
    ''' </summary>
    Public Function InsertAnnouncementAccesses(ByVal groupID As Integer, ByVal announcementaccesses As List(Of AnnouncementAccess)) As Boolean
        Dim success As Boolean = True
        If Not announcementaccesses Is Nothing AndAlso announcementaccesses.Count > 0 Then
            Dim sqls As String = ""
            For Each announcementaccess As AnnouncementAccess In announcementaccesses
                sqls &= "" & _
                    "Insert Into [AnnouncementAccess] " & _
                    "(createdByID,lastModifiedByID,groupID,announcementID) " & _
                    "Select " & _
                    "@createdByID,@lastModifiedByID,@groupID,ID " & _
                    "From vwAnnouncement Where ID In (" & announcementaccess.AnnouncementID & ") And ID Not In (Select announcementID From vwAnnouncementAccess Where groupID=@groupID);"
            Next

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sqls, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@groupID", groupID)
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Removes all announcement access rows for the group. Returns False on any exception.
    ''' </summary>
    Public Function DeleteAllAnnouncementAccesses(groupID As Integer) As Boolean
        Dim success As Boolean = True
        Dim sql As String = "Delete From [AnnouncementAccess] Where groupID=@groupID;"
        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@groupID", groupID)
            cmd.ExecuteNonQuery()
            _connection.Close()
            success = True
        Catch ex As Exception
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            success = False
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Input row for InsertCallCenterAccesses. Only CallCenterID is read there.
    ''' </summary>
    Public Class CallCenterAccess
        Public Property ID As Integer = 0
        Public Property CallCenterID As Integer = 0
        Public Property CallCenter__Name As String = ""
        Public Property CallCenter_Code As String = ""
        Sub New()

        End Sub
        Sub New(ByVal ID As Integer, callcenterID As Integer)
            Me.ID = ID
            Me.CallCenterID = callcenterID
        End Sub
    End Class

    ''' <summary>
    ''' Grants groupID access to the listed call centers, using the same pattern as announcement
    ''' access. Only IDs present in vwCallCenter are inserted, and call centers already linked to
    ''' the group are skipped. A Nothing list returns True.
    ''' </summary>
    Public Function InsertCallCenterAccesses(ByVal groupID As Integer, ByVal callcenteraccesses As List(Of CallCenterAccess)) As Boolean
        Dim success As Boolean = True
        If Not callcenteraccesses Is Nothing AndAlso callcenteraccesses.Count > 0 Then
            Dim sqls As String = ""
            For Each callcenteraccess As CallCenterAccess In callcenteraccesses
                sqls &= "" & _
                    "Insert Into [CallCenterAccess] " & _
                    "(createdByID,lastModifiedByID,groupID,callcenterID) " & _
                    "Select " & _
                    "@createdByID,@lastModifiedByID,@groupID,ID " & _
                    "From vwCallCenter Where ID In (" & callcenteraccess.CallCenterID & ") And ID Not In (Select callcenterID From vwCallCenterAccess Where groupID=@groupID);"
            Next

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sqls, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@groupID", groupID)
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Removes all call center access rows for the group. Returns False on any exception, and the
    ''' exception detail is not kept.
    ''' </summary>
    Public Function DeleteAllCallCenterAccesses(groupID As Integer) As Boolean
        Dim success As Boolean = True
        Dim sql As String = "Delete From [CallCenterAccess] Where groupID=@groupID;"
        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.AddWithValue("@groupID", groupID)
            cmd.ExecuteNonQuery()
            _connection.Close()
            success = True
        Catch ex As Exception
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            success = False
        End Try
        Return success
    End Function


End Class
