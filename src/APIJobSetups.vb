''' <summary>
''' Data access for API job setup records. Reads, GUID lookup and duplicate checks mirror
''' APIJobs. Inserts and updates are direct SQL statements, each followed by a field-history
''' write through Objects. Unlike APIJobs, deletes remove rows outright.
''' </summary>
Public Class APIJobSetups
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' Each instance has one connection, which the constructor replaces. Every method opens and
    ''' closes it around its own command, so calls on one instance must not overlap: opening a
    ''' SqlConnection that is already open throws.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' This value is in seconds and is applied only to SqlCommands built here, so 1200 means 20
    ''' minutes. Queries run through Objects do not use it.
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

#Region "Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="connectionString">The connection string to the database</param>
    ''' <param name="currentuserID">The ID of the currently logged in user (use 0 if not logged in)</param>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Read"

    ''' <summary>
    ''' Retrieves a resultset of APIJobSetups
    ''' </summary>
    ''' <param name="selectString">The fields to be returned by the query. Defaults to * (all fields)</param>
    ''' <param name="whereString">The SQL criteria. Defaults to "" (all records)</param>
    ''' <param name="whereParams">The parameters for the WHERE clause</param>
    ''' <param name="orderbystring">The sort field and direction. Defaults to "" (unsorted)</param>
    ''' <param name="startRowNumber">The beginning of the row number range to be returned. Defaults to 0 (all)</param>
    ''' <param name="endRowNumber">The ending of the row number range to be returned. Defaults to 0 (all)</param>
    ''' <returns>A datatable containing the resultset</returns>
    Public Function GetAPIJobSetups(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' A fresh Objects helper is built from the stored connection string and user on every
        ' call, so the query does not use _connection or this timeout.
        Dim objects As New Objects(_connectionString, _currentuserID)
        Return objects.GetObjectRecords("APIJobSetup", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Retrieves an APIJobSetup
    ''' </summary>
    ''' <param name="ID">The ID of the APIJobSetup to retrieve.</param>
    ''' <returns>A DataRow containing the APIJobSetup record (or nothing if it doesn't exist after the security join)</returns>
    Public Function GetAPIJobSetup(ByVal ID As Integer) As DataRow
        Dim whereString As String
        Dim wheres As New List(Of String)
        ' The join yields "ID=@ID" for this single criterion; further criteria would be joined
        ' with " And ".
        wheres.Add("ID=@ID")
        whereString = String.Join(" And ", wheres.ToArray)
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        ' Only the first row is used. An unknown ID gives an empty table and the method
        ' returns Nothing, which APIJobSetup.OnLoad turns into ID 0.
        Dim dt As DataTable = GetAPIJobSetups("*", whereString, whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Retrieves a list of APIJobSetups
    ''' </summary>
    ''' <returns>A dataTable of the APIJobSetups)</returns>
    Public Function GetSelectorAPIJobSetups() As DataTable
        Dim whereString As String
        Dim wheres As New List(Of String)
        ' This keeps only active setups, sorted by Label. @isActive is passed as 1 so it
        ' compares against a bit column.
        wheres.Add("isActive=@isActive")
        whereString = String.Join(" And ", wheres.ToArray)
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetAPIJobSetups("*", whereString, whereParams, "Label")
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Blank or whitespace-only input returns 0 without querying. Because 0 also means no
        ' match, callers treat 0 as not found.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwAPIJobSetup Where guID=@guID;"
            Dim datatable As New DataTable
            _connection.Open()
            Try
            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dataadapter As New SqlClient.SqlDataAdapter
            dataadapter.SelectCommand = command
            dataadapter.Fill(datatable)
            Finally
            _connection.Close()
            End Try
            If datatable.Rows.Count > 0 Then
                ' If the view holds more than one row for the GUID, only the first row's id is
                ' returned.
                Return datatable.Rows(0).Item("myid")
            Else
                Return 0
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Validates ID and Name for the database
    ''' </summary>
    ''' <param name="ID">The ID of the APIJobSetup to validate</param>
    ''' <param name="name">The Name of the APIJobSetup to validate</param>
    ''' <returns>A DataTable containing records with the same Name</returns>
    Public Function GetDuplicateAPIJobSetups(ByVal id As Integer, ByVal name As String) As DataTable
        ' The id<>@id condition excludes the setup being validated, so keeping its current
        ' name finds no duplicate. For an unsaved setup, pass an ID that no stored row has,
        ' such as 0, so every row with that name counts.
        Dim sql As String = "Select * From vwAPIJobSetup Where id<>@id And name=@name;"
        Dim datatable As New DataTable
        _connection.Open()
        Try
        Dim command As New SqlClient.SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim dataadapter As New SqlClient.SqlDataAdapter
        dataadapter.SelectCommand = command
        dataadapter.Fill(datatable)
        Finally
        _connection.Close()
        End Try
        Return datatable
    End Function

#End Region

#Region "Insert"

    ''' <summary>
    ''' Inserts a APIJobSetup
    ''' </summary>
    ''' <param name="apiJobSetup">An instance of a APIJobSetup Bal</param>
    ''' <returns>A returnitem with the new ID</returns>
    Public Function InsertAPIJobSetup(ByVal apiJobSetup As APIJobSetup) As Libraries.ReturnItem
        Dim objects As New Objects(_connectionString, _currentuserID)
        ' The object ID is resolved before the insert because the history step needs it to
        ' read back the new record's values.
        Dim objectID As Integer = objects.GetIdByName("APIJobSetup")
        Dim sql As String
        ' The INSERT leaves guID, createdDate, isActive and isDeleted to the database, so a
        ' new row gets whatever the table supplies for them.
        sql = "Insert Into [APIJobSetup] (name,[description],ownerID,createdByID,lastModifiedByID,[label],apiJobTypeID) " & _
              "Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@apiJobTypeID);"
        Dim ID As Integer = 0
        _connection.Open()
        Try
        Dim command As New SqlClient.SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", apiJobSetup.Name)
        command.Parameters.AddWithValue("@description", apiJobSetup.Description)
        ' The owner, creator and last modifier are all set to the current user; the instance's
        ' OwnerID is not read here.
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@label", apiJobSetup.Label)
        ' An APIJobTypeID of 0 or less is stored as NULL, so an unset type never becomes a
        ' reference to ID 0.
        If apiJobSetup.APIJobTypeID > 0 Then command.Parameters.AddWithValue("@apiJobTypeID", apiJobSetup.APIJobTypeID) Else command.Parameters.AddWithValue("@apiJobTypeID", DBNull.Value)
        ' Appending SELECT SCOPE_IDENTITY() makes the batch return the identity generated by
        ' this INSERT in this scope. ExecuteScalar reads it as a decimal, which is converted
        ' implicitly to Integer.
        command.CommandText &= "Select SCOPE_IDENTITY();"
            ID = command.ExecuteScalar()
        Finally
            _connection.Close()
        End Try
        ' History is built from the new row's values with Nothing as the prior data, because
        ' there were no earlier values. The history result is not checked.
        Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, ID)
        Dim _historyreturnitem As Libraries.ReturnItem = objects.InsertObjectRecordFieldHistories(recordfieldvalues, Nothing)
        ' Success means the new ID is above 0. The ID travels in the ReturnItem with an empty
        ' message.
        Return New Libraries.ReturnItem(ID > 0, "", ID)
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Updates a APIJobSetup
    ''' </summary>
    ''' <param name="apiJobSetup">An instance of a APIJobSetup Bal</param>
    ''' <returns>A returnitem with the ID</returns>
    Public Function UpdateAPIJobSetup(ByVal apiJobSetup As APIJobSetup) As Libraries.ReturnItem
        Dim objects As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objects.GetIdByName("APIJobSetup")
        ' The stored data is read before the UPDATE runs, so it holds the old values. It is
        ' later passed to InsertObjectRecordFieldHistories together with the values read
        ' afterwards.
        Dim recordobjectdatas As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(objectID, apiJobSetup.ID)
        ' guID, ownerless fields such as createdByID and createdDate, and isDeleted are not in
        ' the SET list, so they keep their stored values.
        Dim sql As String = "Update [APIJobSetup] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID," & _
                            "lastModifiedDate=@lastModifiedDate,label=@label,apiJobTypeID=@apiJobTypeID,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
        Dim command As New SqlClient.SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        ' The update targets the instance's ID; an instance that never loaded a record has ID
        ' 0.
        command.Parameters.AddWithValue("@ID", apiJobSetup.ID)
        command.Parameters.AddWithValue("@name", apiJobSetup.Name)
        command.Parameters.AddWithValue("@description", apiJobSetup.Description)
        ' @ownerID carries OwnerID only when it is above 0; otherwise it is NULL and the stored owner is kept.
        If apiJobSetup.OwnerID > 0 Then command.Parameters.AddWithValue("@ownerID", apiJobSetup.OwnerID) Else command.Parameters.AddWithValue("@ownerID", DBNull.Value)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time comes from the application's UTC clock, matching the UTC
        ' defaults in APIJobSetup.
        command.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        command.Parameters.AddWithValue("@label", apiJobSetup.Label)
        If apiJobSetup.APIJobTypeID > 0 Then command.Parameters.AddWithValue("@apiJobTypeID", apiJobSetup.APIJobTypeID) Else command.Parameters.AddWithValue("@apiJobTypeID", DBNull.Value)
        ' IIf maps the Boolean flag to 1 or 0 for the bit column.
        command.Parameters.AddWithValue("@isActive", IIf(apiJobSetup.IsActive = True, 1, 0))
        command.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        ' The field values are read again after the UPDATE, so history pairs the new values
        ' with the old data captured above.
        Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, apiJobSetup.ID)
        Dim _historyreturnitem As Libraries.ReturnItem = objects.InsertObjectRecordFieldHistories(recordfieldvalues, recordobjectdatas)
        ' Success is reported whenever the instance ID is above 0. Neither the affected row
        ' count nor the history result is checked.
        Return New Libraries.ReturnItem(apiJobSetup.ID > 0, "", apiJobSetup.ID)
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Deletes a APIJobSetup
    ''' </summary>
    ''' <param name="ID">The ID of the APIJobSetup to delete</param>
    ''' <returns>A returnitem with whether the delete was successful or not</returns>
    Public Function DeleteAPIJobSetup(ByVal ID As Integer) As Libraries.ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        ' The single ID is wrapped in a list so that single and bulk deletes share one code
        ' path.
        Return DeleteAPIJobSetups(IDs)
    End Function

    ''' <summary>
    ''' Deletes a list of APIJobSetups
    ''' </summary>
    ''' <param name="IDs">An list of APIJobSetup IDs to delete</param>
    ''' <returns>A returnitem with whether the delete was successful or not</returns>
    Public Function DeleteAPIJobSetups(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim _success As Boolean = True
        Dim _exceptionMessage As String = ""
        ' An empty list runs no SQL and still reports success with an empty message.
        If IDs.Count > 0 Then
            Dim idstrings As New List(Of String)
            For Each id As Integer In IDs
                idstrings.Add(id)
            Next
            ' Rows are removed with DELETE rather than flagged as in APIJobs.DeleteAPIJobs:
            ' {4, 9} gives "Delete From [APIJobSetup] Where ID In (4,9);".
            Dim sql As String = "Delete From [APIJobSetup] Where ID In (" & String.Join(",", idstrings.ToArray) & ");"
            Try
                _connection.Open()
                Dim command As New SqlClient.SqlCommand(sql, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                _success = True
            Catch ex As Exception
                ' Failures are returned rather than thrown. The full exception text becomes
                ' the message, and the connection is closed if it was left open.
                _exceptionMessage = ex.ToString()
                If _connection.State = ConnectionState.Open Then _connection.Close()
                _success = False
            End Try
        End If
        Return New Libraries.ReturnItem(_success, _exceptionMessage)
    End Function

#End Region

End Class
