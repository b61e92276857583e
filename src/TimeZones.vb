Imports System.Data.SqlClient
Imports System.Web.HttpContext

''' <summary>
''' Data access for the TimeZone table and the vwTimeZone view. Each direct query opens the shared
''' _connection, runs one command, fills a DataTable and closes the connection again. Calls on one
''' instance therefore must not overlap.
''' </summary>
Public Class [TimeZones]
    Inherits Libraries.BaseBal
    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Seconds, applied as CommandTimeout to every SqlCommand this class builds itself. The default
    ''' of 1200 allows twenty minutes. It is not passed to the queries routed through Objects.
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
    ''' <summary>
    ''' Generic reader. It passes the object name "TimeZone" and the caller's select list, where
    ''' string, parameters, ordering and row range to Objects.GetObjectRecords, with empty
    ''' object-level ordering and grouping. Any parameter named in whereString must also be a key in
    ''' whereParams.
    ''' </summary>
    Public Function GetTimeZones(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectName As String = "TimeZone"
        Dim orderbystringObject As String = ""
        Dim groupbystringObject As String = ""
        Return objects.GetObjectRecords(objectName, selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, orderbystringObject, groupbystringObject)
    End Function
    Public Function GetTimeZone(ID As Integer) As DataRow
        Dim whereClauses As New List(Of String)
        ' Clauses are collected in a list and joined with " And " so further conditions can be
        ' added. With one clause the result is just "ID=@ID".
        whereClauses.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim objects As DataTable = GetTimeZones("*", String.Join(" And ", whereClauses.ToArray), whereParams)
        ' Returns only the first row. It returns Nothing when no record matches, which
        ' TimeZone.OnLoad turns into ID 0.
        If objects.Rows.Count > 0 Then
            Return objects.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Lists the rows whose isActive equals 1, ordered by name.
    ''' </summary>
    Public Function GetSelectorTimeZones() As DataTable
        Dim whereClauses As New List(Of String)
        whereClauses.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetTimeZones("*", String.Join(" And ", whereClauses.ToArray), whereParams, "name")
    End Function
    ''' <summary>
    ''' Resolves a GUID string to the integer ID. Blank or whitespace-only input returns 0 without
    ''' touching the database, and 0 is also returned when no row matches.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwTimeZone Where guID=@guID;"
            Dim dt As New DataTable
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
            ' If several rows share a GUID, the first one returned wins.
            If dt.Rows.Count > 0 Then Return dt.Rows(0).Item("myid")
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Finds the organization's time zone whose offset equals the area's timezoneoffset. It needs a
    ''' non-blank organization code and a positive area number, otherwise it returns 0. Example:
    ''' area 12 with timezoneoffset -5 in organization "X" returns the ID of X's time zone whose
    ''' offset is -5. If several match, the first row wins; if none match, the result is 0.
    ''' </summary>
    Public Function GetOrganizationTimeZoneIDByArea(organizationCode As String, areaCodeNumber As Integer) As Integer
        If Len(Trim(organizationCode)) > 0 And areaCodeNumber > 0 Then
            Dim sql As String = "SELECT tz.ID as myid "
            sql += " From vwArea a Inner Join vwOrganization o On o.ID=a.organizationID Inner Join vwTimeZone tz On (tz.offset=a.timezoneoffset And tz.organizationID=a.organizationID)"
            sql += " Where a.codeNumber=@areacodeNumber And o.code=@organizationCode"
            sql += ";"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@areacodeNumber", areaCodeNumber)
            cmd.Parameters.AddWithValue("@organizationCode", organizationCode)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then Return dt.Rows(0).Item("myid")
        End If
        Return 0
    End Function
    Public Function GetDuplicateTimeZones(id As Integer, name As String) As DataTable
        ' Returns rows with the same name but a different ID. Pass the record's own ID so it does
        ' not count as its own duplicate, or 0 for a new record. An empty table means the name is
        ' not taken.
        Dim sql As String = "Select * From vwTimeZone Where id<>@id And name=@name;"
        Dim dt As New DataTable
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
    Public Function GetDaylightSavingTimes(timezoneID As Integer) As DataTable
        ' The IN list holds a single parameter, so it acts as an equality test against
        ' Enums.Statuses.Active.
        Dim sql As String = "Select xyz.* From vwDaylightSavingTime xyz Where xyz.TimezoneID=@timezoneID And xyz.isActive In (@isActive);"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@timezoneID", timezoneID)
        cmd.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Inserts a new row from the object's Name, Description, OrganizationID and Offset. Owner,
    ''' creator and last modifier are all set to the current user, whatever the object's OwnerID
    ''' holds. IsActive is not written, so a new row's isActive comes from the table rather than the
    ''' object.
    ''' </summary>
    Public Function InsertTimeZone(timezone As [TimeZone]) As Libraries.ReturnItem
        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objects.GetIdByName("TimeZone")
        Dim sql As String = "Insert Into [TimeZone] (name,[description],ownerID,createdByID,lastModifiedByID,organizationID,offset) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@organizationID,@offset);"
        Dim ID As Integer = 0
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", timezone.Name)
        cmd.Parameters.AddWithValue("@description", timezone.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' An OrganizationID of 0 is stored as NULL rather than as 0.
        If timezone.OrganizationID > 0 Then cmd.Parameters.AddWithValue("@organizationID", timezone.OrganizationID) Else cmd.Parameters.AddWithValue("@organizationID", DBNull.Value)
        cmd.Parameters.AddWithValue("@offset", timezone.Offset)
        ' Appending SCOPE_IDENTITY to the same batch makes ExecuteScalar return the identity
        ' generated by this insert in this scope.
        cmd.CommandText = cmd.CommandText & "Select SCOPE_IDENTITY();"
        ID = cmd.ExecuteScalar()
        Finally
        _connection.Close()
        End Try
        ' After the connection closes, the new record's field values are read back. They are
        ' passed with Nothing as the previous snapshot to InsertObjectRecordFieldHistories.
        Dim objectRecordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, ID)
        Dim returnItem As Libraries.ReturnItem = objects.InsertObjectRecordFieldHistories(objectRecordFieldValues, Nothing)
        ' Success means a positive new ID, and the same ID is carried in the returned item.
        Return New Libraries.ReturnItem(ID > 0, "", ID)
    End Function
    ''' <summary>
    ''' Saves the editable fields of an existing record, matched by timezone.ID. The old snapshot
    ''' must be read before ExecuteNonQuery runs; reading it afterwards would capture the new values
    ''' instead.
    ''' </summary>
    Public Function UpdateTimeZone(timezone As [TimeZone]) As Libraries.ReturnItem
        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objects.GetIdByName("TimeZone")
        Dim oldObjectRecordObjectDatas As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(objectID, timezone.ID)
        Dim sql As String = "Update [TimeZone] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,organizationID=@organizationID,offset=@offset,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", timezone.ID)
        cmd.Parameters.AddWithValue("@name", timezone.Name)
        cmd.Parameters.AddWithValue("@description", timezone.Description)
        If timezone.OwnerID > 0 Then cmd.Parameters.AddWithValue("@ownerID", timezone.OwnerID) Else cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time comes from the application clock in UTC, matching the UTC defaults
        ' on TimeZone.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If timezone.OrganizationID > 0 Then cmd.Parameters.AddWithValue("@organizationID", timezone.OrganizationID) Else cmd.Parameters.AddWithValue("@organizationID", DBNull.Value)
        cmd.Parameters.AddWithValue("@offset", timezone.Offset)
        cmd.Parameters.AddWithValue("@isActive", timezone.IsActive)
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        ' The current values and the snapshot taken before the update are both passed to
        ' InsertObjectRecordFieldHistories.
        Dim objectRecordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, timezone.ID)
        Dim returnItem As Libraries.ReturnItem = objects.InsertObjectRecordFieldHistories(objectRecordFieldValues, oldObjectRecordObjectDatas)
        ' Success here depends only on the object carrying a positive ID.
        Return New Libraries.ReturnItem(timezone.ID > 0, "", timezone.ID)
    End Function
    ''' <summary>
    ''' Wraps the single ID in a list so that every deletion takes the same path.
    ''' </summary>
    Public Function DeleteTimeZone(ID As Integer) As Libraries.ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteTimeZones(IDs)
    End Function
    ''' <summary>
    ''' Deletes all the given IDs in one statement. An empty list runs nothing and reports success.
    ''' Any exception is caught, its full text becomes the message, and the connection is closed if
    ''' it is still open.
    ''' </summary>
    Public Function DeleteTimeZones(IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim success As Boolean = True
        Dim message As String = ""
        If IDs.Count > 0 Then
            Dim params As New List(Of String)
            For Each id As Integer In IDs
                ' Each Integer becomes its numeral text through implicit conversion. For example,
                ' IDs 3 and 7 give "Delete From [TimeZone] Where ID In (3,7);".
                params.Add(id)
            Next
            Dim sql As String = "Delete From [TimeZone] Where ID In (" + String.Join(",", params.ToArray) + ");"
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                message = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                success = False
            End Try
        End If
        Return New Libraries.ReturnItem(success, message)
    End Function
    ''' <summary>
    ''' Simple holder for a daylight-saving period: an ID plus its start and end dates.
    ''' </summary>
    Public Class DaylightSavingTimeDate
        Public Property ID() As Integer
        Public Property StartDate() As DateTime
        Public Property EndDate() As DateTime
    End Class
End Class
