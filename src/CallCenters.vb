Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Lists, looks up, validates, inserts, updates and deletes CallCenter records. Reads go either
''' through Objects.GetObjectRecords or through direct queries on views, using the instance's shared
''' connection, which each method opens and closes itself. Insert and update follow a fixed order:
''' resolve the object ID by name, start a transaction process, validate, run the SQL only when
''' validation returns no messages, evaluate the transaction, then write field histories. Deletes
''' skip that pipeline and run one Delete over all the given IDs.
''' </summary>
Public Class CallCenters
    Inherits BaseBal
#Region "Properties"
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' CommandTimeout is measured in seconds, so 1200 lets each direct command run for up to twenty
    ''' minutes.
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
    Private _guestuserID As Integer = 1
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
    ''' Direct SQL methods use the connection built here, while every Objects helper is created from
    ''' the stored string and user ID.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    Public Function GetCallCenters(
        Optional ByVal selectString As String = "*",
        Optional ByVal whereString As String = "",
        Optional ByVal whereParams As Hashtable = Nothing,
        Optional ByVal orderbystring As String = "",
        Optional ByVal startRowNumber As Integer = 0,
        Optional ByVal endRowNumber As Integer = 0
    ) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The two trailing empty strings are passed through unchanged to GetObjectRecords; the row
        ' range defaults to 0 and 0.
        Return objectsBal.GetObjectRecords("CallCenter", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetCallCenter(ByVal ID As Integer) As DataRow
        Dim t As New List(Of String)
        t.Add("ID=@ID")
        Dim w As New Hashtable
        w.Add("@ID", ID)
        ' With a single condition the Join adds no " And ", so the filter is exactly "ID=@ID"; the
        ' first matching row is returned, otherwise Nothing.
        Dim dt = GetCallCenters("*", String.Join(" And ", t.ToArray), w)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only active call centers (isActive = 1), sorted by name, for use as a pick list.
    ''' </summary>
    Public Function GetSelectorCallCenters() As DataTable
        Dim t As New List(Of String)
        t.Add("isActive=@isActive")
        Dim w As New Hashtable
        w.Add("@isActive", 1)
        Return GetCallCenters("*", String.Join(" And ", t.ToArray), w, "name")
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' A blank or whitespace-only guID never reaches the database; it returns 0, just as an
        ' unmatched guID does.
        If Len(Trim(guID)) > 0 Then
            Dim strSQL As String = "Select id as myid From vwCallCenter Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim command As New SqlCommand(strSQL, _connection)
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
                Return CType(dt.Rows(0)("myid"), Integer)
            End If
        End If
        Return 0
    End Function

    Public Function GetDuplicateCallCenters(
        ByVal id As Integer, ByVal name As String
    ) As DataTable
        ' The id<>@id condition keeps a record from matching itself when it is checked during an
        ' update. With id 0 for a new record, every row with that name is returned.
        Dim strSQL As String = "Select * From vwCallCenter Where id<>@id And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim command As New SqlCommand(strSQL, _connection)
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

    Public Function GetProductAssignments(ByVal callcenterID As Integer) As DataTable
        ' Returns every product-assignment row from the view for one call center; an ID with no
        ' assignments yields an empty table, not Nothing.
        Dim strSQL As String = "Select xyz.* From vwCallCenterProductAssignment xyz Where callcenterID=@callcenterID;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim command As New SqlCommand(strSQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@callcenterID", callcenterID)
        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt
    End Function

    Public Function ValidateCallCenter(ByVal callcenter As CallCenter, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        ' This command is never executed; it only collects named parameters so that
        ' GetRecordFieldValuesBySQLParameters can turn them into field values for the validation
        ' rules.
        Dim command As New SqlCommand
        command.Parameters.AddWithValue("@ID", callcenter.ID)
        command.Parameters.AddWithValue("@name", callcenter.Name)
        command.Parameters.AddWithValue("@label", callcenter.Label)
        command.Parameters.AddWithValue("@description", callcenter.Description)
        ' Owner, creator and last modifier are all validated as the current user, whatever OwnerID
        ' the record carries.
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@code", callcenter.Code)
        ' IIf maps the Boolean to 1 or 0 so the value matches the integer form used in the SQL
        ' statements.
        command.Parameters.AddWithValue("@isActive", IIf(callcenter.IsActive, 1, 0))
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.ValidateRecordFieldValues(objectsBal.GetRecordFieldValuesBySQLParameters("CallCenter", callcenter.ID, command.Parameters), actionevent)
    End Function

    Public Function InsertCallCenter(ByVal transactionID As Integer, ByVal callcenter As CallCenter) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object's numeric ID is looked up by the name "CallCenter" and keys both the
        ' transaction process and the field history.
        Dim objectID As Integer = objectsBal.GetIdByName("CallCenter")


        ' The record ID is 0 because the row does not exist yet; the returned DataSet is kept and
        ' passed to EvaluateTransactionProcess after the insert.
        Dim ds As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)

        Dim strSQL As String = "Insert Into [CallCenter] (name,label,[description],ownerID,createdByID,lastModifiedByID,code) Values (@name,@label,@description,@ownerID,@createdByID,@lastModifiedByID,@code);"

        Dim ID As Integer = 0
        Dim ri As ReturnItem = Nothing
        _connection.Open()
        Try
        Dim command As New SqlCommand(strSQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", callcenter.Name)
        command.Parameters.AddWithValue("@label", callcenter.Label)
        command.Parameters.AddWithValue("@description", callcenter.Description)
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@code", callcenter.Code)

        ' Appending the Select to the same batch makes ExecuteScalar return the identity value
        ' created by this Insert. For example, if the new row gets ID 42, ExecuteScalar returns 42
        ' and CInt converts it to an Integer.
        command.CommandText &= "Select SCOPE_IDENTITY();"
        ' Validation runs after the connection is opened but before anything is written. Any
        ' message at all blocks the insert.
        ri = ValidateCallCenter(callcenter, Objects.ActionEvents.Insert)
        If ri.GetMessages.Count = 0 Then
            ' Only here does ID become non-zero. If validation produced one message, ID stays 0
            ' and the final ReturnItem reports failure.
            ID = CInt(command.ExecuteScalar())
        End If
        Finally
        _connection.Close()
        End Try

        Dim ri1 As ReturnItem
        ' The transaction is evaluated whether or not the insert ran, so its messages are merged
        ' with the validation messages in both cases.
        ri1 = objectsBal.EvaluateTransactionProcess(transactionID, objectID, ID, ds)
        ri.AddMessages(ri1.GetMessages)

        Dim rfvs As List(Of Objects.RecordFieldValue)
        rfvs = objectsBal.GetRecordFieldValue(objectID, ID)

        Dim ri2 As ReturnItem
        ' Nothing is passed as the original values because a new record has no earlier state to
        ' compare against.
        ri2 = objectsBal.InsertObjectRecordFieldHistories(rfvs, Nothing)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, ID, True)

        ' Success means a row ID was obtained. The messages from validation and transaction
        ' evaluation travel back together with the new ID.
        Return New ReturnItem(ID > 0, ri.GetMessages, ID)

    End Function

    Public Function UpdateCallCenter(ByVal transactionID As Integer, ByVal callcenter As CallCenter) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("CallCenter")

        Dim rfvsOriginal As List(Of Objects.RecordObjectData)
        ' The stored values are captured before the transaction starts and before the Update runs,
        ' so the history can be written against the pre-change state.
        rfvsOriginal = objectsBal.GetRecordObjectData(objectID, callcenter.ID)

        Dim ds As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, callcenter.ID, Objects.ActionEvents.Update)

        Dim strSQL As String = "Update [CallCenter] Set name=@name,label=@label,[description]=@description,ownerID=IsNull(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,code=@code,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim command As New SqlCommand(strSQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", callcenter.ID)
        command.Parameters.AddWithValue("@name", callcenter.Name)
        command.Parameters.AddWithValue("@label", callcenter.Label)
        command.Parameters.AddWithValue("@description", callcenter.Description)
        If callcenter.OwnerID > 0 Then
            command.Parameters.AddWithValue("@ownerID", callcenter.OwnerID)
        Else
            command.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time is recorded in UTC, which matches the UtcNow defaults that
        ' ChartType uses for its dates.
        command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        command.Parameters.AddWithValue("@code", callcenter.Code)
        command.Parameters.AddWithValue("@isActive", IIf(callcenter.IsActive, 1, 0))

        Dim ID As Integer = 0
        Dim ri As ReturnItem = Nothing
        Try
        ri = ValidateCallCenter(callcenter, Objects.ActionEvents.Update)
        If ri.GetMessages.Count = 0 Then
            ' ID is set only when the Update actually runs. After a failed validation it stays 0,
            ' which makes the result report failure and makes the history read for record 0.
            ID = callcenter.ID
            command.ExecuteNonQuery()
        End If
        Finally
        _connection.Close()
        End Try

        Dim ri1 As ReturnItem
        ' Evaluation uses callcenter.ID rather than ID, so it always refers to the target record
        ' even when validation blocked the write.
        ri1 = objectsBal.EvaluateTransactionProcess(transactionID, objectID, callcenter.ID, ds)
        ri.AddMessages(ri1.GetMessages)

        Dim rfvs As List(Of Objects.RecordFieldValue)
        rfvs = objectsBal.GetRecordFieldValue(objectID, ID)

        Dim ri2 As ReturnItem
        ' The post-update values are paired with the snapshot taken before the transaction began.
        ri2 = objectsBal.InsertObjectRecordFieldHistories(rfvs, rfvsOriginal)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, ID, False)

        Return New ReturnItem(ID > 0, ri.GetMessages, ID)

    End Function

    ''' <summary>
    ''' Wraps the single ID in a one-item list so that single and bulk deletes share one code path.
    ''' </summary>
    Public Function DeleteCallCenter(ByVal transactionID As Integer, ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteCallCenters(transactionID, IDs)
    End Function

    Public Function DeleteCallCenters(ByVal transactionID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem
        Dim success As Boolean = True
        Dim message As String = ""
        ' An empty list runs no SQL and returns success True with an empty message.
        If IDs.Count > 0 Then
            Dim t As New List(Of String)
            For Each ID As Integer In IDs
                t.Add(CStr(ID))
            Next
            ' The integer IDs are joined into one IN list. For example, {3, 7} produces "Delete
            ' From [CallCenter] Where ID In (3,7);".
            Dim strSQL As String = "Delete From [CallCenter] Where ID In (" & String.Join(",", t.ToArray) & ");"
            Try
                _connection.Open()
                Dim command As New SqlCommand(strSQL, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                ' The failure message carries the full exception text, including the stack trace.
                ' The connection is closed only if it was left open.
                message = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                success = False
            End Try
        End If
        Return New ReturnItem(success, message)
    End Function

End Class
