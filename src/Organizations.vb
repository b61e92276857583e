Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Reads, validates, inserts, updates and deletes organization records. Reads go through
''' Objects.GetObjectRecords. Writes run SQL on this instance's connection, and the validation,
''' transaction process and field history steps are delegated to Objects.
''' </summary>
Public Class Organizations
    Inherits Libraries.BaseBal

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' In seconds, so 1200 allows 20 minutes. It is applied to every command this class builds
    ''' itself.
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' Passes every argument unchanged to Objects.GetObjectRecords for the "Organization"
    ''' records. whereString holds SQL with @ placeholders that whereParams fills.
    ''' </summary>
    Public Function GetOrganizations(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("Organization", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetOrganization(ByVal ID As Integer) As DataRow
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim records As DataTable = GetOrganizations("*", String.Join(" And ", whereString.ToArray()), whereParams)
        If records.Rows.Count > 0 Then
            Return records.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSelectorOrganizations() As DataTable
        Dim whereString As New List(Of String)
        whereString.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetOrganizations("*", String.Join(" And ", whereString.ToArray()), whereParams, "name")
    End Function

    ''' <summary>
    ''' Empty or space-only input returns 0 with no query. Otherwise the view vwOrganization is
    ''' searched with the guID as passed, and a result of 0 also means not found.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim SQL As String = "Select id as myid From vwOrganization Where guID=@guID;"
            _connection.Open()
            Dim command As New SqlCommand(SQL, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)

            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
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

    ' Select Duplicate Organization
    Public Function GetDuplicateOrganizations(ByVal id As Integer, ByVal name As String) As DataTable
        ' Returns other organizations with this name. Excluding id keeps a record from
        ' matching itself when its own name is checked. An empty table means the name is free.
        Dim SQL As String = "Select * From vwOrganization Where id<>@id And name=@name;"
        Dim dt As New DataTable
        'Open sql connection
        _connection.Open()
        Try
        Dim command As New SqlCommand(SQL, _connection)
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
    ''' Builds a SqlCommand only as a carrier for named parameters; it is never executed.
    ''' Objects turns the parameters into field values for the Organization record and validates
    ''' them for the given action event. Callers treat an empty message list as passing.
    ''' </summary>
    Public Function ValidateOrganization(ByVal organization As Organization, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        Dim command As New SqlCommand
        command.Parameters.AddWithValue("@ID", organization.ID)
        command.Parameters.AddWithValue("@name", organization.Name)
        command.Parameters.AddWithValue("@description", organization.Description)
        ' Owner, creator and last modifier are all validated as the current user, not as the
        ' organization's OwnerID.
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@code", organization.Code)
        command.Parameters.AddWithValue("@isActive", IIf(organization.IsActive, 1, 0))

        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.ValidateRecordFieldValues(objectsBal.GetRecordFieldValuesBySQLParameters("Organization", organization.ID, command.Parameters), actionevent)
    End Function

    ''' <summary>
    ''' The order of steps matters. The transaction process is started before the write, with
    ''' record ID 0, since the row does not yet exist. Validation then decides whether the
    ''' insert runs. Afterwards the process is evaluated against the new ID, and field histories
    ''' are written with Nothing as the previous data.
    ''' </summary>
    Public Function InsertOrganization(ByVal transactionID As Integer, ByVal organization As Organization) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("Organization")
        Dim dsProcess As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)

        ' isActive, the dates and guID are not in the column list, so their stored values are
        ' left to the table rather than taken from the organization object.
        Dim SQL As String = "Insert Into [Organization] (name,[description],ownerID,createdByID,lastModifiedByID,code) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@code);"
        _connection.Open()

        Dim command As New SqlCommand(SQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", organization.Name)
        command.Parameters.AddWithValue("@description", organization.Description)
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@code", organization.Code)

        'Add the identity command to sql statement line
        command.CommandText += "Select SCOPE_IDENTITY();"

        Dim ID As Integer = 0
        Dim validateResult As ReturnItem = Nothing
        Try
            validateResult = Me.ValidateOrganization(organization, Objects.ActionEvents.Insert)
            ' Validation runs after the connection is opened. If it returns any message, the
            ' insert is skipped and ID stays 0.
            If validateResult.GetMessages().Count = 0 Then
                ' ExecuteScalar returns the result of the appended SCOPE_IDENTITY select, which is
                ' the identity created by this batch's insert, converted to Integer.
                ID = command.ExecuteScalar
            End If
        Finally
            _connection.Close()
        End Try
        ' Runs even when nothing was inserted, passing ID 0. Its messages are appended to the
        ' validation messages.
        Dim evaluateResult As ReturnItem = objectsBal.EvaluateTransactionProcess(transactionID, objectID, ID, dsProcess)
        validateResult.AddMessages(evaluateResult.GetMessages())

        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, ID)
        ' Nothing is passed here where UpdateOrganization passes the snapshot taken before its
        ' write. The returned item is not checked.
        Dim histories As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, ID, True)

        ' Success is ID > 0. Example: if validation passes and the identity is 42, the result
        ' is (True, messages, 42); any validation message gives (False, messages, 0).
        ' Evaluation messages can appear even when success is True.
        Return New ReturnItem((ID > 0), validateResult.GetMessages(), ID)
    End Function

    Public Function UpdateOrganization(ByVal transactionID As Integer, ByVal organization As Organization) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("Organization")

        ' Takes a snapshot of the stored record before the update so the histories written at
        ' the end can be compared with it. Moving this after the write would capture the new
        ' values instead.
        Dim recordObjectData As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(objectID, organization.ID)
        Dim dsProcess As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, organization.ID, Objects.ActionEvents.Update)

        ' createdByID and createdDate are not in the Set list, so the update leaves them
        ' unchanged. lastModifiedDate is set from the application's UTC clock.
        Dim SQL As String = "Update [Organization] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,code=@code,isActive=@isActive Where ID=@ID;"
        _connection.Open()

        Dim command As New SqlCommand(SQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", organization.ID)
        command.Parameters.AddWithValue("@name", organization.Name)
        command.Parameters.AddWithValue("@description", organization.Description)
        If organization.OwnerID > 0 Then command.Parameters.AddWithValue("@ownerID", organization.OwnerID) Else command.Parameters.Add("@ownerID", SqlDbType.Int).Value = DBNull.Value
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedDate", System.DateTime.UtcNow)
        command.Parameters.AddWithValue("@code", organization.Code)
        command.Parameters.AddWithValue("@isActive", IIf(organization.IsActive, 1, 0))

        ' Stays 0 when validation fails. In that case the write is skipped, the history lookup
        ' uses ID 0 and the result reports failure.
        Dim ID As Integer = 0
        Dim validateResult As ReturnItem = Nothing
        Try
            validateResult = Me.ValidateOrganization(organization, Objects.ActionEvents.Update)
            If validateResult.GetMessages().Count = 0 Then
                ID = organization.ID
                command.ExecuteNonQuery()
            End If
        Finally
            _connection.Close()
        End Try
        ' Evaluated with organization.ID even when the update did not run.
        Dim evaluateResult As ReturnItem = objectsBal.EvaluateTransactionProcess(transactionID, objectID, organization.ID, dsProcess)
        validateResult.AddMessages(evaluateResult.GetMessages())

        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, ID)
        ' The snapshot from before the write goes in alongside the new field values.
        Dim histories As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, recordObjectData)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, ID, False)

        Return New ReturnItem((ID > 0), validateResult.GetMessages(), ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so one delete path handles both cases.
    ''' </summary>
    Public Function DeleteOrganization(ByVal transactionID As Integer, ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteOrganizations(transactionID, IDs)
    End Function

    ''' <summary>
    ''' Deletes the rows in a single statement. Unlike insert and update, it makes no
    ''' validation, transaction process or history calls.
    ''' </summary>
    Public Function DeleteOrganizations(ByVal transactionID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim message As String = ""
        ' An empty list sends no query and returns success with an empty message.
        If IDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In IDs
                strIDs.Add(CStr(ID))
            Next
            ' IDs are Integers, so the IN list holds only numbers. Example: IDs 3 and 8 give
            ' "Delete From [Organization] Where ID In (3,8);". Duplicate IDs are harmless
            ' inside IN.
            Dim SQL As String = "Delete From [Organization] Where ID In (" + String.Join(",", strIDs.ToArray()) + ");"
            Try
                _connection.Open()
                Dim command As New SqlCommand(SQL, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()

                success = True
            Catch e As Exception
                ' The full exception text, including the stack trace, is returned as the
                ' message.
                message = e.ToString()
                ' The failure may come from Open itself, so the state is checked before
                ' closing.
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        ' success stays True when the list is empty or the delete ran, and is False only after
        ' an exception.
        Return New ReturnItem(success, message)
    End Function

End Class
