''' <summary>
''' Data access for API job records. Reads go through Objects.GetObjectRecords for the "APIJob"
''' object. GUID lookups and duplicate checks run their own SQL against vwAPIJob on the shared
''' _connection. Creation runs a stored procedure and then writes field history, and deletion
''' only flags rows.
''' </summary>
Public Class APIJobs
    Inherits Libraries.BaseBal

    ''' <summary>
    ''' Each instance has one connection, which the constructor replaces. Every method opens and
    ''' closes it around its own command, so calls on one instance must not overlap: opening a
    ''' SqlConnection that is already open throws.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Kept so that each Objects helper can be built with its own connection instead of sharing
    ''' _connection.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' This value is in seconds and is applied to every SqlCommand built in this class, so 1200
    ''' means 20 minutes. It does not reach queries run through Objects.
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
        ' The connection is created closed and is opened only when a query runs.
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Read"

    ''' <summary>
    ''' Retrieves a resultset of APIJobs
    ''' </summary>
    ''' <param name="selectString">The fields to be returned by the query. Defaults to * (all fields)</param>
    ''' <param name="whereString">The SQL criteria. Defaults to "" (all records)</param>
    ''' <param name="whereParams">The parameters for the WHERE clause</param>
    ''' <param name="orderbystring">The sort field and direction. Defaults to "" (unsorted)</param>
    ''' <param name="startRowNumber">The beginning of the row number range to be returned. Defaults to 0 (all)</param>
    ''' <param name="endRowNumber">The ending of the row number range to be returned. Defaults to 0 (all)</param>
    ''' <returns>A datatable containing the resultset</returns>
    Public Function GetAPIJobs(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' A fresh Objects helper is built from the stored connection string and user on every
        ' call, so the query does not touch this class's _connection or timeout.
        Dim objects As New Objects(_connectionString, _currentuserID)
        Return objects.GetObjectRecords("APIJob", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Retrieves an APIJob
    ''' </summary>
    ''' <param name="ID">The ID of the APIJob to retrieve.</param>
    ''' <returns>A DataRow containing the APIJob record (or nothing if it doesn't exist after the security join)</returns>
    Public Function GetAPIJob(ByVal ID As Integer) As DataRow
        Dim whereString As String
        Dim wheres As New List(Of String)
        ' The list-and-join pattern yields "ID=@ID" for this single criterion. Further
        ' criteria added to the list would be joined with " And ", for example "ID=@ID And
        ' isActive=@isActive".
        wheres.Add("ID=@ID")
        whereString = String.Join(" And ", wheres.ToArray)
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        ' Only the first row is used. A missing ID gives an empty table and the method returns
        ' Nothing, so callers must test for Nothing before reading columns.
        Dim dt As DataTable = GetAPIJobs("*", whereString, whereParams)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Retrieves a list of APIJobs
    ''' </summary>
    ''' <returns>A dataTable of the APIJobs)</returns>
    Public Function GetSelectorAPIJobs() As DataTable
        Dim whereString As String
        Dim wheres As New List(Of String)
        ' This keeps only active jobs, sorted by Label. @isActive is passed as 1 so it
        ' compares against a bit column.
        wheres.Add("isActive=@isActive")
        whereString = String.Join(" And ", wheres.ToArray)
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetAPIJobs("*", whereString, whereParams, "Label")
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Blank or whitespace-only input such as "  " skips the query and returns 0. Because 0
        ' also means no match, callers treat 0 as not found.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwAPIJob Where guID=@guID;"
            _connection.Open()
            Dim command As New SqlClient.SqlCommand(sql, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim datatable As New DataTable
            Dim dataadapter As New SqlClient.SqlDataAdapter
            dataadapter.SelectCommand = command
            Try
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
    ''' <param name="ID">The ID of the APIJob to validate</param>
    ''' <param name="name">The Name of the APIJob to validate</param>
    ''' <returns>A DataTable containing records with the same Name</returns>
    Public Function GetDuplicateAPIJobs(ByVal id As Integer, ByVal name As String) As DataTable
        ' The id<>@id condition leaves the job being validated out of the results, so keeping
        ' a job's current name finds no duplicate. For an unsaved job, pass an ID that no
        ' stored row has, such as 0, so every row with that name counts. Any row in the result
        ' means the name is taken.
        Dim sql As String = "Select * From vwAPIJob Where id<>@id And name=@name;"
        _connection.Open()
        Dim command As New SqlClient.SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim datatable As New DataTable
        Dim dataadapter As New SqlClient.SqlDataAdapter
        dataadapter.SelectCommand = command
        Try
            dataadapter.Fill(datatable)
        Finally
            _connection.Close()
        End Try
        Return datatable
    End Function

#End Region

#Region "Methods"

    ''' <summary>
    ''' Inserts a APIJob based upon an APIJobType
    ''' </summary>
    ''' <param name="apiJobTypeID">The type of job</param>
    ''' <param name="recordID">The ID of the Record</param>
    ''' <returns>A returnitem with the new ID of the APIJob</returns>
    Public Function InsertAPIJob(ByVal apiJobTypeID As Integer, ByVal recordID As Integer) As Libraries.ReturnItem
        Dim objects As New Objects(_connectionString, _currentuserID)
        ' The object ID is resolved before the insert because the history step below needs it
        ' to read back the new job's field values.
        Dim objectID As Integer = objects.GetIdByName("APIJob")
        Dim sql As String
        sql = "spProcessAPIJobSetup"
        _connection.Open()
        Dim command As New SqlClient.SqlCommand(sql, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        ' spProcessAPIJobSetup receives the job type, the current user and the record ID. The
        ' first column of its first result row is taken as the new job's ID.
        command.CommandType = CommandType.StoredProcedure
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@APIJobTypeID", apiJobTypeID)
        command.Parameters.AddWithValue("@UserID", _currentuserID)
        command.Parameters.AddWithValue("@RecordID", recordID)
        ' ExecuteScalar returns the first column of the first row, which is converted
        ' implicitly to Integer.
        Dim ID As Integer
        Try
            ID = command.ExecuteScalar()
        Finally
            _connection.Close()
        End Try
        Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, ID)
        ' History is written from the new job's values with Nothing as the prior data, because
        ' the record did not exist before. The history ReturnItem is not checked, so the
        ' outcome depends only on the ID.
        Dim _historyreturnitem As Libraries.ReturnItem = objects.InsertObjectRecordFieldHistories(recordfieldvalues, Nothing)
        ' Success means ID > 0. The new ID travels in the ReturnItem with an empty message.
        Return New Libraries.ReturnItem(ID > 0, "", ID)
    End Function

    ''' <summary>
    ''' Deletes a APIJob
    ''' </summary>
    ''' <param name="ID">The ID of the APIJob to delete</param>
    ''' <returns>A returnitem with whether the delete was successful or not</returns>
    Public Function DeleteAPIJob(ByVal ID As Integer) As Libraries.ReturnItem
        Dim IDs As New List(Of Integer)
        ' The single ID is wrapped in a list so that single and bulk deletes share one code
        ' path.
        IDs.Add(ID)
        Return DeleteAPIJobs(IDs)
    End Function

    ''' <summary>
    ''' Deletes a list of APIJob
    ''' </summary>
    ''' <param name="IDs">An list of APIJob IDs to delete</param>
    ''' <returns>A returnitem with whether the delete was successful or not</returns>
    Public Function DeleteAPIJobs(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim _success As Boolean = True
        Dim _exceptionMessage As String = ""
        ' An empty list runs no SQL and still reports success with an empty message.
        If IDs.Count > 0 Then
            Dim idstrings As New List(Of String)
            For Each id As Integer In IDs
                idstrings.Add(id)
            Next
            ' IDs are integers, so they are joined straight into the IN list: {3, 7} gives
            ' "Update [APIJob] Set IsDeleted=1 Where ID In (3,7);". Rows are only flagged as
            ' deleted, not removed.
            Dim sql As String = "Update [APIJob] Set IsDeleted=1 Where ID In (" & String.Join(",", idstrings.ToArray) & ");"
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
