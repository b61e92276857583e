Imports System.Data.SqlClient
Imports Core.Libraries

Public Class EmailTemplates
	Inherits BaseBal

	''' <summary>
	''' A single connection shared by every method of the instance. Each method opens it and
	''' closes it before returning, so calls on one instance must not overlap, because opening
	''' an SqlConnection that is already open throws.
	''' </summary>
	Private _connection As New SqlConnection()
	Private _connectionString As String = ""
	''' <summary>
	''' The user passed to the Objects helpers and written as owner, creator and last modifier
	''' on saved rows.
	''' </summary>
	Private _currentuserID As Integer = 0

	''' <summary>
	''' Seconds each command may run before ADO.NET abandons it, so 1200 allows twenty minutes.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
	Private _administratorID As Integer = 1
	Private _guestuserID As Integer = 1

	''' <summary>
	''' Settable per instance. Only the commands built in this class read it; it is not passed
	''' to the Objects helpers.
	''' </summary>
	Public Property SQLCommandTimeout() As Integer
		Get
			Return _sqlCommandTimeout
		End Get
		Set(value As Integer)
			_sqlCommandTimeout = value
		End Set
	End Property
	Public Property AdministratorID() As Integer
		Get
			Return _administratorID
		End Get
		Set(value As Integer)
			_administratorID = value
		End Set
	End Property
	Public Property GuestuserID() As Integer
		Get
			Return _guestuserID
		End Get
		Set(value As Integer)
			_guestuserID = value
		End Set
	End Property

#Region "Constructors"
	' Constructor
	Public Sub New(connectionString As String, currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub
#End Region

	' Get list of EmailTemplates
	Public Function GetEmailTemplates(
						Optional selectString As String = "*",
						Optional whereString As String = "",
						Optional whereParams As Hashtable = Nothing,
						Optional orderbystring As String = "",
						Optional startRowNumber As Integer = 0,
						Optional endRowNumber As Integer = 0
					) As DataTable

		' Builds the query through the generic Objects helper, keyed on the "EmailTemplate"
		' object name. The defaults select every column with no filter, order or row range,
		' and the two trailing blank arguments are passed as they stand.
		Dim objObjects As New Objects(_connectionString, _currentuserID)
		Return objObjects.GetObjectRecords("EmailTemplate", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function
	Public Function GetEmailTemplate(ID As Integer) As DataRow

		' With one condition the join adds no " And ", so the filter is just "ID=@ID". The ID
		' travels as a parameter, not as text in the SQL.
		Dim wheres As New List(Of String)
		wheres.Add("ID=@ID")
		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)
		Dim dt As DataTable = GetEmailTemplates("*", String.Join(" And ", wheres.ToArray), whereParams)
		' Returns the first matching row, or Nothing when no template has this ID, so callers
		' must check for Nothing.
		If dt.Rows.Count > 0 Then Return dt.Rows(0)
		Return Nothing
	End Function
	Public Function GetSelectorEmailTemplates() As DataTable

		Dim wheres As New List(Of String)
		' Limits the list to active templates, passed as 1, and sorts it by name.
		wheres.Add("isActive=@isActive")

		Dim whereParams As New Hashtable
		whereParams.Add("@isActive", 1)
		Return GetEmailTemplates("*", String.Join(" And ", wheres.ToArray), whereParams, "name")
	End Function
	' Get ID by GuID
	Public Function GetIdByGuID(guID As String) As Integer

		' A blank or whitespace-only guID skips the query and falls through to return 0, the
		' same value returned for a guID that matches no row.
		If Len(Trim(guID)) > 0 Then
			Dim cmd As SqlCommand
			Dim adapt As SqlDataAdapter
			Dim dt As DataTable

			Dim strSQL As String = "Select id as myid From vwEmailTemplate Where guID=@guID;"
			_connection.Open()
			Try
			cmd = New SqlCommand(strSQL, _connection)
			cmd.CommandTimeout = _sqlCommandTimeout
			cmd.Parameters.Clear()
			cmd.Parameters.AddWithValue("@guID", guID)
			dt = New DataTable
			adapt = New SqlDataAdapter
			adapt.SelectCommand = cmd
			adapt.Fill(dt)
			Finally
			_connection.Close()
			End Try

			' Reads the id through the "myid" alias set in the query. Only the first row is
			' used if several match.
			If dt.Rows.Count > 0 Then Return dt.Rows(0).Item("myid")
		End If
		Return 0
	End Function
	Public Function GetDuplicateEmailTemplates(id As Int32, name As String) As DataTable
		' Finds other templates that already use this name. The id<>@id term keeps a record
		' from matching itself on update, and passing 0 for a new record lets every same-named
		' row with a nonzero id count.
		Dim strSQL As String = "Select * From vwEmailTemplate Where id<>@id And name=@name;"
		Dim cmd As SqlCommand
		Dim adapt As SqlDataAdapter
		Dim dt As DataTable

		_connection.Open()
		Try
		cmd = New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout
		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@id", id)
		cmd.Parameters.AddWithValue("@name", name)

		dt = New DataTable
		adapt = New SqlDataAdapter
		adapt.SelectCommand = cmd
		adapt.Fill(dt)
		Finally
		_connection.Close()
		End Try

		Return dt
	End Function

	Public Function ValidateEmailTemplate(emailtemplate As EmailTemplate, actionevent As Objects.ActionEvents) As ReturnItem

		' The command is never executed. It only carries the field values as named parameters
		' so the Objects helper can map them to the template's fields. The ownership and audit
		' parameters are all set to the current user, and the flags become 1 or 0.
		Dim cmd As New SqlCommand
		cmd.Parameters.AddWithValue("@ID", emailtemplate.ID)

		cmd.Parameters.AddWithValue("@name", emailtemplate.Name)
		cmd.Parameters.AddWithValue("@description", emailtemplate.Description)


		cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
		cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)


		cmd.Parameters.AddWithValue("@subject", emailtemplate.Subject)
		cmd.Parameters.AddWithValue("@body", emailtemplate.Body)
		cmd.Parameters.AddWithValue("@isHTMLBody", IIf(emailtemplate.IsHTMLBody, 1, 0))
		cmd.Parameters.AddWithValue("@isSystem", IIf(emailtemplate.IsSystem, 1, 0))
		cmd.Parameters.AddWithValue("@isActive", IIf(emailtemplate.IsActive, 1, 0))

		' Perform the validations
		Dim objObjects As New Objects(_connectionString, _currentuserID)
		' The messages on the returned item are the validation failures, and the save methods
		' treat an empty message list as valid.
		Return objObjects.ValidateRecordFieldValues(objObjects.GetRecordFieldValuesBySQLParameters("EmailTemplate", emailtemplate.ID, cmd.Parameters), actionevent)
	End Function
	Public Function InsertEmailTemplate(transactionID As Integer, emailtemplate As EmailTemplate) As ReturnItem

		'Start transaction process
		Dim objObjects As New Objects(_connectionString, _currentuserID)
		Dim objectID As Integer = objObjects.GetIdByName("EmailTemplate")
		' Opens the transaction process before the insert with record ID 0, because the new ID
		' is not known yet. The same dataset is handed back to EvaluateTransactionProcess
		' afterwards.
		Dim processdataset As DataSet = objObjects.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)

		Dim strSQL As String = "Insert Into [EmailTemplate] (name,[description],ownerID,createdByID,lastModifiedByID,subject,body,isHTMLBody,isSystem) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@subject,@body,@isHTMLBody,@isSystem);"
		Dim thisID As Integer

		Dim SaveReturnItem As ReturnItem = Nothing
		_connection.Open()
		Try
		Dim cmd As New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout
		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@name", emailtemplate.Name)
		cmd.Parameters.AddWithValue("@description", emailtemplate.Description)
		cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
		cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

		cmd.Parameters.AddWithValue("@subject", emailtemplate.Subject)
		cmd.Parameters.AddWithValue("@body", emailtemplate.Body)
		cmd.Parameters.AddWithValue("@isHTMLBody", IIf(emailtemplate.IsHTMLBody, 1, 0))
		cmd.Parameters.AddWithValue("@isSystem", IIf(emailtemplate.IsSystem, 1, 0))
		' Appends a second statement so that ExecuteScalar returns the identity created by
		' this insert in this scope, which becomes the new ID.
		cmd.CommandText &= "Select SCOPE_IDENTITY();"
		thisID = 0

		' Validation runs while the connection is open but before any write. If it returns any
		' message, the insert is skipped and thisID stays 0.
		SaveReturnItem = ValidateEmailTemplate(emailtemplate, Objects.ActionEvents.Insert)
		If SaveReturnItem.GetMessages.Count = 0 Then thisID = cmd.ExecuteScalar
		Finally
		_connection.Close()
		End Try

		'Update transaction process
		Dim EvaluateReturnItem As ReturnItem = objObjects.EvaluateTransactionProcess(transactionID, objectID, thisID, processdataset)
		' Transaction evaluation and history still run when nothing was inserted, and then
		' they use ID 0. Their messages are merged into the save result.
		SaveReturnItem.AddMessages(EvaluateReturnItem.GetMessages)

		Dim FieldValues As List(Of Objects.RecordFieldValue) = objObjects.GetRecordFieldValue(objectID, thisID)
		' Passing Nothing as the prior values records the new record's field values with no
		' earlier state to compare.
		Dim historyReturnItem As ReturnItem = objObjects.InsertObjectRecordFieldHistories(FieldValues, Nothing)

		' Success is judged only by a positive new ID. For example, a failed validation leaves
		' thisID at 0 and returns failure together with the validation messages.
		Return New ReturnItem((thisID > 0), SaveReturnItem.GetMessages, thisID)
	End Function
	Public Function UpdateEmailTemplate(transactionID As Integer, emailtemplate As EmailTemplate) As ReturnItem

		' Get current record
		Dim objObjects As New Objects(_connectionString, _currentuserID)
		Dim objectID As Integer = objObjects.GetIdByName("EmailTemplate")
		' Captures the stored field values before the update so the history written at the end
		' can compare old and new values.
		Dim objectCurrent As List(Of Objects.RecordObjectData) = objObjects.GetRecordObjectData(objectID, emailtemplate.ID)
		Dim processdataset As DataSet = objObjects.InitiateTransactionProcess(transactionID, objectID, emailtemplate.ID, Objects.ActionEvents.Update)

		Dim strSQL As String = "Update [EmailTemplate] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,subject=@subject,body=@body,isHTMLBody=@isHTMLBody,isSystem=@isSystem,isActive=@isActive Where ID=@ID;"

		Dim thisID As Integer = 0
		Dim SaveReturnItem As ReturnItem = Nothing
		_connection.Open()
		Try
		Dim cmd As New SqlCommand(strSQL, _connection)
		cmd.CommandTimeout = _sqlCommandTimeout
		cmd.Parameters.Clear()
		cmd.Parameters.AddWithValue("@ID", emailtemplate.ID)
		cmd.Parameters.AddWithValue("@name", emailtemplate.Name)
		cmd.Parameters.AddWithValue("@description", emailtemplate.Description)
		' A positive OwnerID replaces the owner; otherwise NULL is sent and the stored owner is kept.
		If emailtemplate.OwnerID > 0 Then cmd.Parameters.AddWithValue("@ownerID", emailtemplate.OwnerID) Else cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)

		cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)

		' The modification time is stored in UTC and taken when the command is built, before
		' validation.
		cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
		cmd.Parameters.AddWithValue("@subject", emailtemplate.Subject)
		cmd.Parameters.AddWithValue("@body", emailtemplate.Body)
		cmd.Parameters.AddWithValue("@isHTMLBody", IIf(emailtemplate.IsHTMLBody, 1, 0))
		cmd.Parameters.AddWithValue("@isSystem", IIf(emailtemplate.IsSystem, 1, 0))
		cmd.Parameters.AddWithValue("@isActive", IIf(emailtemplate.IsActive, 1, 0))

		SaveReturnItem = ValidateEmailTemplate(emailtemplate, Objects.ActionEvents.Update)
		' The update runs only when validation returned no messages. thisID is set to the
		' template's ID only in that case, so it also serves as the success flag.
		If SaveReturnItem.GetMessages.Count = 0 Then
			thisID = emailtemplate.ID
			cmd.ExecuteNonQuery()
		End If
		Finally
		_connection.Close()
		End Try

		'Update transaction process
		Dim EvaluateReturnItem As ReturnItem = objObjects.EvaluateTransactionProcess(transactionID, objectID, emailtemplate.ID, processdataset)
		SaveReturnItem.AddMessages(EvaluateReturnItem.GetMessages)

		' On a rejected update thisID is 0, so the field values and history are read for ID 0
		' rather than for the template.
		Dim FieldValues As List(Of Objects.RecordFieldValue) = objObjects.GetRecordFieldValue(objectID, thisID)
		Dim historyReturnItem As ReturnItem = objObjects.InsertObjectRecordFieldHistories(FieldValues, objectCurrent)

		Return New ReturnItem((thisID > 0), SaveReturnItem.GetMessages, thisID)
	End Function

	Public Function DeleteEmailTemplate(transactionID As Integer, ID As Integer) As ReturnItem
		' Wraps the single ID in a list so single and bulk deletes share one path.
		Dim IDs As New List(Of Integer)
		IDs.Add(ID)
		Return DeleteEmailTemplates(transactionID, IDs)
	End Function


	' Delete emailtemplates
	Public Function DeleteEmailTemplates(transactionID As Integer, IDs As List(Of Integer)) As ReturnItem

		Dim isDeleted As Boolean = True
		Dim message As String = ""

		' An empty list runs no SQL and still reports success with an empty message.
		If IDs.Count > 0 Then

			Dim strIDs As New List(Of String)
			For Each ID As Integer In IDs
				strIDs.Add(ID)
			Next

			' The IDs are integers converted to text and inlined. For IDs 3 and 7 the
			' statement is "Delete From [EmailTemplate] Where ID In (3,7);".
			Dim str As String = "Delete From [EmailTemplate] Where ID In (" & String.Join(",", strIDs.ToArray) & ");"
			Try
				_connection.Open()
				Dim cmd As New SqlCommand(str, _connection)
				cmd.CommandTimeout = _sqlCommandTimeout
				cmd.ExecuteNonQuery()
				_connection.Close()
				isDeleted = True
			Catch ex As Exception
				' On failure the full exception text becomes the message, and the connection
				' is closed if still open so later calls on this instance can open it again.
				message = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				isDeleted = False
			End Try
		End If
		Return New ReturnItem(isDeleted, message)
	End Function
End Class
