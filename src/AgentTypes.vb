Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Each method builds its own SqlCommand on the shared connection and closes it before returning.
''' The write methods also work through a new Objects instance for validation, transaction
''' processing and field history, always passing the object name "AgentType".
''' </summary>
Public Class AgentTypes
    Inherits BaseBal
	
	''' <summary>
	''' One connection is shared by every method and is opened and closed within each call, so two
	''' calls on the same instance must not overlap, because opening a connection that is already
	''' open throws.
	''' </summary>
	Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
	
	''' <summary>
	''' Applied as CommandTimeout, in seconds, to each command built in this class, so 1200 allows
	''' twenty minutes; GetAgentTypes lists through Objects and does not use it.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
	
	Private _administratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property

    ''' <summary>
    ''' The raw string and a connection are both kept: the connection serves this class's own SQL,
    ''' and the string goes to each new Objects helper. currentuserID is written as owner, creator
    ''' and last modifier by inserts and updates.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' All listing goes through Objects.GetObjectRecords with the object name "AgentType". Any
    ''' parameter named in the where text must appear as a key in whereParams, and both row numbers
    ''' default to 0.
    ''' </summary>
    Public Function GetAgentTypes(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim bo As New Bals.Objects(_connectionString, _currentuserID)
        Return bo.GetObjectRecords("AgentType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when none does, so callers must test for
    ''' Nothing before reading columns.
    ''' </summary>
    Public Function GetAgentType(ByVal ID As Integer) As DataRow
		Dim dt As DataTable
		
		Dim whereStrings As New List(Of String)
        whereStrings.Add("ID=@ID")
		
		Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
		
		' The clauses are joined with " And ", so with one clause the where text is just "ID=@ID".
		dt = Me.GetAgentTypes("*", String.Join(" And ", whereStrings.ToArray), whereParams, "", 0, 0)
		
		If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Lists only rows with isActive=1, sorted by name.
    ''' </summary>
    Public Function GetSelectorAgentTypes() As DataTable
		Dim whereStrings As New List(Of String)
        whereStrings.Add("isActive=@isActive")
		
		Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
		
		Return Me.GetAgentTypes("*", String.Join(" And ", whereStrings.ToArray), whereParams, "name", 0, 0)
    End Function

    ''' <summary>
    ''' A blank or whitespace-only guID skips the query. An Integer function that returns Nothing
    ''' yields 0, so 0 means either blank input or no match.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwAgentType Where guID=@guID;"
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

            If dt.Rows.Count > 0 Then
                ' If several rows share the guID, only the first is used.
                Return CInt(dt.Rows(0)("myid"))
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Finds other rows with the same name while leaving out this id. For example, id 5 and name
    ''' "Broker" return every other Broker row but not row 5, so an empty table means the name is
    ''' free.
    ''' </summary>
    Public Function GetDuplicateAgentTypes(ByVal id As Integer, ByVal name As String) As DataTable
		Dim sql As String
        sql = "Select * From vwAgentType Where id<>@id And name=@name;"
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

    ''' <summary>
    ''' The command is never executed. It only collects name/value pairs that
    ''' GetRecordFieldValuesBySQLParameters turns into field values for ValidateRecordFieldValues.
    ''' Owner, creator and modifier are all the current user, and the Boolean IsActive becomes 1 or
    ''' 0. The returned item has no messages when validation passes.
    ''' </summary>
    Public Function ValidateAgentType(ByVal agenttype As AgentType, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        'field value preparation
	    Dim cmd As New SqlCommand
        cmd.Parameters.AddWithValue("@ID", agenttype.ID)
        cmd.Parameters.AddWithValue("@name", agenttype.Name)
        cmd.Parameters.AddWithValue("@label", agenttype.Label)
        cmd.Parameters.AddWithValue("@description", agenttype.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@isActive", IIf(agenttype.IsActive, 1, 0))

        Dim bo As New Objects(_connectionString, _currentuserID)
        Return bo.ValidateRecordFieldValues(bo.GetRecordFieldValuesBySQLParameters("AgentType", agenttype.ID, cmd.Parameters), actionevent)
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: the transaction process starts before the write, the row is
    ''' inserted only if validation returns no messages, the transaction process is evaluated, and
    ''' then the field values are saved as history with no previous values.
    ''' </summary>
    Public Function InsertAgentType(ByVal transactionID As Integer, ByVal agenttype As AgentType) As ReturnItem
        Dim bo As New Objects(_connectionString, _currentuserID)
        Dim _objectID As Integer = bo.GetIdByName("AgentType")

        ' The record ID is Nothing because the row does not exist yet.
        Dim dsTransactionProcess As DataSet = bo.InitiateTransactionProcess(transactionID, _objectID, Nothing, Objects.ActionEvents.Insert)

        Dim sql As String

        ' isActive is not in the column list, so the new row takes whatever the table supplies for
        ' it.
        sql = "Insert Into [AgentType] (name,label,[description],ownerID,createdByID,lastModifiedByID) Values (@name,@label,@description,@ownerID,@createdByID,@lastModifiedByID);"

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeOut
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", agenttype.Name)
        cmd.Parameters.AddWithValue("@label", agenttype.Label)
		cmd.Parameters.AddWithValue("@description", agenttype.Description)
		cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
		cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

        ' Create command to retrieve the newly created id
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
		
        Dim _ID As Integer = 0

		Dim rtnValidate As ReturnItem = ValidateAgentType(agenttype, Objects.ActionEvents.Insert)
        ' When validation returns any message, _ID stays 0, and the evaluation and history steps
        ' below still run with record ID 0.
        If rtnValidate.GetMessages.Count = 0 Then
            _connection.Open()
            Try
                _ID = CInt(cmd.ExecuteScalar())
            Finally
                _connection.Close()
            End Try
        End If

        Dim rtn As ReturnItem = bo.EvaluateTransactionProcess(transactionID, _objectID, _ID, dsTransactionProcess)
        ' Validation messages and transaction evaluation messages are merged into one list.
        rtnValidate.AddMessages(rtn.GetMessages)

        ' Save changed field values
        Dim _rfvs As List(Of Objects.RecordFieldValue) = bo.GetRecordFieldValue(_objectID, _ID)
        Dim rtnFieldHistories As ReturnItem = bo.InsertObjectRecordFieldHistories(_rfvs, Nothing)

        ' Success is true only when an ID came back, so any validation message gives False with ID
        ' 0.
        Return New ReturnItem(_ID > 0, rtnValidate.GetMessages, _ID)
    End Function

    ''' <summary>
    ''' Works like InsertAgentType, but first captures the old field values, and also writes
    ''' ownerID, lastModifiedDate and isActive.
    ''' </summary>
    Public Function UpdateAgentType(ByVal transactionID As Integer, ByVal agenttype As AgentType) As ReturnItem
        Dim bo As New Objects(_connectionString, _currentuserID)
        Dim _objectID As Integer = bo.GetIdByName("AgentType")

        ' Save previous field values
        Dim previousObjects As List(Of Objects.RecordObjectData) = bo.GetRecordObjectData(_objectID, agenttype.ID)

        Dim dsTransactionProcess As DataSet = bo.InitiateTransactionProcess(transactionID, _objectID, agenttype.ID, Objects.ActionEvents.Update)

        Dim sql As String
        sql = "Update [AgentType] Set name=@name,label=@label,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,isActive=@isActive Where ID=@ID;"

        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeOut = _sqlCommandTimeOut
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", agenttype.ID)
        cmd.Parameters.AddWithValue("@name", agenttype.Name)
        cmd.Parameters.AddWithValue("@label", agenttype.Label)
        cmd.Parameters.AddWithValue("@description", agenttype.Description)
		If agenttype.OwnerID > 0 Then cmd.Parameters.AddWithValue("@ownerID", agenttype.OwnerID) Else cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The time is stored in UTC, matching the UtcNow defaults on the loaded record classes.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow())
        cmd.Parameters.AddWithValue("@isActive", IIf(agenttype.IsActive, 1, 0))

        Dim _ID As Integer = 0
        Dim rtnValidate As ReturnItem = ValidateAgentType(agenttype, Objects.ActionEvents.Update)

        If rtnValidate.GetMessages.Count = 0 Then
            ' _ID is set only when validation passed, so a rejected update returns False with ID
            ' 0.
            _ID = agenttype.ID
            _connection.Open()
            Try
                cmd.ExecuteNonQuery()
            Finally
                _connection.Close()
            End Try
        End If

        ' Evaluation receives the passed ID whatever the validation outcome.
        Dim rtn As ReturnItem = bo.EvaluateTransactionProcess(transactionID, _objectID, agenttype.ID, dsTransactionProcess)
        rtnValidate.AddMessages(rtn.GetMessages)

        ' Save changed field values
        Dim _rfvs As List(Of Objects.RecordFieldValue) = bo.GetRecordFieldValue(_objectID, _ID)
        Dim rtnFieldHistories As ReturnItem = bo.InsertObjectRecordFieldHistories(_rfvs, previousObjects)
        Return New ReturnItem(_ID > 0, rtnValidate.GetMessages, _ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so that single and bulk deletes share one path.
    ''' </summary>
    Public Function DeleteAgentType(ByVal transactionID As Integer, ByVal ID As Integer) As ReturnItem
        Dim _IDs As New List(Of Integer)
        _IDs.Add(ID)

        Return Me.DeleteAgentTypes(transactionID, _IDs)
    End Function

    ''' <summary>
    ''' Deletes skip transaction processing and field history. An empty list runs no SQL and returns
    ''' success with an empty message.
    ''' </summary>
    Public Function DeleteAgentTypes(ByVal transactionID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem
        Dim _success As Boolean = True
        Dim _message As String = ""

        If IDs.Count > 0 Then
            Dim _ids As New List(Of String)
            For Each _ID As Integer In IDs
                _ids.Add(_ID)
            Next

            ' The list holds Integers written out as digits, so IDs 3 and 7 give "Delete From
            ' [AgentType] Where ID In (3,7);".
            Dim sql As String = "Delete From [AgentType] Where ID In (" & String.Join(",", _ids.ToArray) & ");"

            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sql, _connection)
                cmd.CommandTimeOut = _sqlCommandTimeOut
                cmd.ExecuteNonQuery()
                _connection.Close()
                _success = True
            Catch ex As Exception
                _message = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                _success = False
            End Try
        End If

        Return New ReturnItem(_success, _message)
    End Function
End Class
