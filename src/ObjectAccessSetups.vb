Imports System.Data.SqlClient
Imports System.XML
Imports Core.Libraries
Public Class ObjectAccessSetups
	Inherits BaseBal

#Region "Declarations"
	''' <summary>
	''' One connection per instance. Each method opens and closes it rather than holding it open.
	''' Because every method reuses it, calls on the same instance must not run at the same time.
	''' </summary>
	Dim _connection As New SqlConnection
	Dim _connectionString As String = ""
	Dim _currentuserID As Integer = 0
	''' <summary>
	''' Command timeout in seconds, applied to every SqlCommand built here, so the default of 1200
	''' gives each statement up to twenty minutes.
	''' </summary>
	Dim _sqlCommandTimeout As Integer = 1200
	Public Property SQLCommandTimeout() As Integer
		Get
			Return _sqlCommandTimeout
		End Get
		Set(ByVal value As Integer)
			_sqlCommandTimeout = value
		End Set
	End Property
	Dim _administratorID As Integer = 1
	Public Property AdministratorID() As Integer
		Get
			Return _administratorID
		End Get
		Set(ByVal value As Integer)
			_administratorID = value
		End Set
	End Property
	Dim _guestuserID As Integer = 1
	Public Property GuestuserID() As Integer
		Get
			Return _guestuserID
		End Get
		Set(ByVal value As Integer)
			_guestuserID = value
		End Set
	End Property
#End Region

#Region "Constructor"
	''' <summary>
	''' The connection string and user ID are both kept so the Objects helper can be rebuilt in each
	''' call with the same context. The user ID is also stamped as owner, creator and last modifier
	''' on writes.
	''' </summary>
	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub
#End Region

#Region "Public Properties"
#End Region

#Region "Methods"
	''' <summary>
	''' Hands the query to Objects.GetObjectRecords for the "ObjectAccessSetup" record type, passing
	''' filter, parameters, ordering and row window through unchanged. whereString must use the
	''' parameter names that whereParams holds.
	''' </summary>
	Public Function GetObjectAccessSetups(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim objectsBal As New Bals.Objects(_connectionString, _currentuserID)
		Return objectsBal.GetObjectRecords("ObjectAccessSetup", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function
	Public Function GetObjectAccessSetup(ByVal ID As Integer) As DataRow
		Dim whereParams As Hashtable
		Dim wheres As New List(Of String)
		wheres.Add("ID=@ID")
		whereParams = New Hashtable
		whereParams.Add("@ID", ID)
		Dim dataTable As DataTable = GetObjectAccessSetups("*", String.Join(" And ", wheres.ToArray), whereParams, "", 0, 0)
		If dataTable.Rows.Count > 0 Then
			Return dataTable.Rows(0)
		Else
			Return Nothing
		End If
	End Function
	''' <summary>
	''' Returns only rows with isActive = 1, sorted by name, for use as a pick list.
	''' </summary>
	Public Function GetSelectorObjectAccessSetups() As DataTable
		Dim whereParams As Hashtable
		Dim wheres As New List(Of String)
		wheres.Add("isActive=@isActive")
		whereParams = New Hashtable
		whereParams.Add("@isActive", 1)
		Return GetObjectAccessSetups("*", String.Join(" And ", wheres.ToArray), whereParams, "name")
	End Function
	''' <summary>
	''' Resolves a guID to its integer id through the vwObjectAccessSetup view.
	''' </summary>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		' An empty or whitespace-only guID skips the query and falls through to return 0, as does
		' a guID with no match.
		If Len(Trim(guID)) > 0 Then
			Dim sSql As String = "Select id as myid From vwObjectAccessSetup Where guID=@guID;"
			Dim dt As New DataTable
			_connection.Open()
			Try
			Dim sqlCommand As New SqlCommand(sSql, _connection)
			sqlCommand.CommandTimeout = _sqlCommandTimeout
			sqlCommand.Parameters.Clear()
			sqlCommand.Parameters.AddWithValue("@guID", guID)
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = sqlCommand
			sda.Fill(dt)
			Finally
				_connection.Close()
			End Try
			' Only the first row is read, so if several rows share a guID, the one the database
			' returns first wins.
			If dt.Rows.Count > 0 Then Return dt.Rows(0).Item("myid")
		End If
		Return 0
	End Function
	''' <summary>
	''' Finds other setups with the same objectID and name. It excludes the row with the given id so
	''' a record being edited does not count as its own duplicate.
	''' </summary>
	Public Function GetDuplicateObjectAccessSetups(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable
		Dim sSql As String = "Select * From vwObjectAccessSetup Where id<>@id And objectID=@objectID And name=@name;"
		Dim dt As New DataTable
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@id", id)
		sqlCommand.Parameters.AddWithValue("@objectID", objectID)
		sqlCommand.Parameters.AddWithValue("@name", name)
		Dim sda As New SqlDataAdapter
		sda.SelectCommand = sqlCommand
		sda.Fill(dt)
		Finally
		_connection.Close()
		End Try
		Return dt
	End Function
	''' <summary>
	''' Inserts the row, then records field history and queues a system job for the target record
	''' type. Both later steps run after the connection is closed and use the new ID from the
	''' insert.
	''' </summary>
	Public Function InsertObjectAccessSetup(ByVal objectAccessSetup As Bals.ObjectAccessSetup) As Libraries.ReturnItem
		Dim objectBal As New Bals.Objects(_connectionString, _currentuserID)
		' The ID of the "ObjectAccessSetup" record type itself, used to read back field values for
		' history. It is distinct from objectAccessSetup.ObjectID, which is the record type the
		' rule applies to.
		Dim ObjectID As Integer = objectBal.GetIdByName("ObjectAccessSetup")
		Dim sSql As String = "Insert Into [ObjectAccessSetup] (name,[description],ownerID,createdByID,lastModifiedByID,isSystem,isActive,Label,objectID,criteriaID,ShareToGroupID,IsWriteAllowed,CriteriaSQLString,CriteriaSQLParams)" _
		& " Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@isSystem,@isActive,@Label,@objectID,@criteriaID,@ShareToGroupID,@IsWriteAllowed,@CriteriaSQLString,@CriteriaSQLParams);"
		Dim myID As Integer = 0
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@name", objectAccessSetup.Name)
		sqlCommand.Parameters.AddWithValue("@description", objectAccessSetup.Description)
		sqlCommand.Parameters.AddWithValue("@ownerID", _currentuserID)
		sqlCommand.Parameters.AddWithValue("@createdByID", _currentuserID)
		sqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' IIf turns each Boolean into 1 or 0 for the bit columns.
		sqlCommand.Parameters.AddWithValue("@isSystem", IIf(objectAccessSetup.IsSystem, 1, 0))
		sqlCommand.Parameters.AddWithValue("@isActive", IIf(objectAccessSetup.IsActive, 1, 0))
		sqlCommand.Parameters.AddWithValue("@label", objectAccessSetup.Label)
		' Zero or negative IDs are stored as NULL rather than as a reference.
		If objectAccessSetup.ObjectID > 0 Then sqlCommand.Parameters.AddWithValue("@objectID", objectAccessSetup.ObjectID) Else sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
		If objectAccessSetup.CriteriaID > 0 Then sqlCommand.Parameters.AddWithValue("@criteriaID", objectAccessSetup.CriteriaID) Else sqlCommand.Parameters.AddWithValue("@criteriaID", DBNull.Value)
		If objectAccessSetup.ShareToGroupID > 0 Then sqlCommand.Parameters.AddWithValue("@ShareToGroupID", objectAccessSetup.ShareToGroupID) Else sqlCommand.Parameters.AddWithValue("@ShareToGroupID", DBNull.Value)
		sqlCommand.Parameters.AddWithValue("@IsWriteAllowed", IIf(objectAccessSetup.IsWriteAllowed, 1, 0))
		sqlCommand.Parameters.AddWithValue("@CriteriaSQLString", objectAccessSetup.CriteriaSQLString)
		sqlCommand.Parameters.AddWithValue("@CriteriaSQLParams", objectAccessSetup.CriteriaSQLParams)
		' Appending SCOPE_IDENTITY to the same batch makes ExecuteScalar return the identity
		' created by this insert, e.g. 57, which is then converted to Integer.
		sqlCommand.CommandText &= "Select SCOPE_IDENTITY();"
		myID = sqlCommand.ExecuteScalar
		Finally
			_connection.Close()
		End Try
		Dim recordID As Integer = myID
		' Reads the stored field values of the new row so the history captures what the database
		' actually holds.
		Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectBal.GetRecordFieldValue(ObjectID, recordID)
		' Nothing stands in for the previous state, since a new record has no earlier values to
		' compare against.
		Dim ResultRecordFieldHistory As ReturnItem = objectBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)
		' Only a setup tied to a record type gets a system job.
		If objectAccessSetup.ObjectID > 0 Then objectBal.InsertSystemJobObjectRecordAccessSetup(objectAccessSetup.ObjectID, recordID)
		' Success means a positive new ID came back.
		Return New ReturnItem(myID > 0, "", myID)
	End Function
	''' <summary>
	''' Updates a setup and logs its changes. Field data is captured before the update so the
	''' history can compare old and new values.
	''' </summary>
	Public Function UpdateObjectAccessSetup(ByVal objectAccessSetup As Bals.ObjectAccessSetup) As Libraries.ReturnItem
		Dim objectBal As New Bals.Objects(_connectionString, _currentuserID)
		Dim ObjectID As Integer = objectBal.GetIdByName("ObjectAccessSetup")
		' Must run before the update, because it is the snapshot of the old values passed to
		' InsertObjectRecordFieldHistories below.
		Dim recordObjectData As List(Of Objects.RecordObjectData) = objectBal.GetRecordObjectData(ObjectID, objectAccessSetup.ID)
		Dim sSql As String = "Update [ObjectAccessSetup] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,isSystem=@isSystem,isActive=@isActive,label=@label,objectID=@objectID,criteriaID=@criteriaID,ShareToGroupID=@ShareToGroupID,IsWriteAllowed=@IsWriteAllowed,CriteriaSQLString=@CriteriaSQLString,CriteriaSQLParams=@CriteriaSQLParams Where ID=@ID;"
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@ID", objectAccessSetup.ID)
		sqlCommand.Parameters.AddWithValue("@name", objectAccessSetup.Name)
		sqlCommand.Parameters.AddWithValue("@description", objectAccessSetup.Description)
		If objectAccessSetup.OwnerID > 0 Then sqlCommand.Parameters.AddWithValue("@ownerID", objectAccessSetup.OwnerID) Else sqlCommand.Parameters.AddWithValue("@ownerID", DBNull.Value)
		sqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' The modification time is stored in UTC.
		sqlCommand.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
		sqlCommand.Parameters.AddWithValue("@isSystem", IIf(objectAccessSetup.IsSystem, 1, 0))
		sqlCommand.Parameters.AddWithValue("@isActive", IIf(objectAccessSetup.IsActive, 1, 0))
		sqlCommand.Parameters.AddWithValue("@label", objectAccessSetup.Label)
		If objectAccessSetup.ObjectID > 0 Then sqlCommand.Parameters.AddWithValue("@objectID", objectAccessSetup.ObjectID) Else sqlCommand.Parameters.AddWithValue("@objectID", DBNull.Value)
		If objectAccessSetup.CriteriaID > 0 Then sqlCommand.Parameters.AddWithValue("@criteriaID", objectAccessSetup.CriteriaID) Else sqlCommand.Parameters.AddWithValue("@criteriaID", DBNull.Value)
		If objectAccessSetup.ShareToGroupID > 0 Then sqlCommand.Parameters.AddWithValue("@ShareToGroupID", objectAccessSetup.ShareToGroupID) Else sqlCommand.Parameters.AddWithValue("@ShareToGroupID", DBNull.Value)
		sqlCommand.Parameters.AddWithValue("@IsWriteAllowed", IIf(objectAccessSetup.IsWriteAllowed, 1, 0))
		sqlCommand.Parameters.AddWithValue("@CriteriaSQLString", objectAccessSetup.CriteriaSQLString)
		sqlCommand.Parameters.AddWithValue("@CriteriaSQLParams", objectAccessSetup.CriteriaSQLParams)
		sqlCommand.ExecuteNonQuery()
		Finally
			_connection.Close()
		End Try
		Dim recordID As Integer = objectAccessSetup.ID
		' Read again after the update so the history holds the new values alongside the earlier
		' snapshot.
		Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectBal.GetRecordFieldValue(ObjectID, recordID)
		Dim ResultRecordFieldHistory As ReturnItem = objectBal.InsertObjectRecordFieldHistories(recordFieldValues, recordObjectData)
		' As on insert, another system job is queued for the record type after each update.
		If objectAccessSetup.ObjectID > 0 Then objectBal.InsertSystemJobObjectRecordAccessSetup(objectAccessSetup.ObjectID, objectAccessSetup.ID)
		' Success reflects only that the passed ID is positive; the number of rows the update
		' changed is not checked.
		Return New ReturnItem(objectAccessSetup.ID > 0, "", objectAccessSetup.ID)
	End Function
	''' <summary>
	''' Deletes through the spDeleteObjectAccessSetup stored procedure and passes the acting user
	''' along with the setup ID.
	''' </summary>
	Public Function DeleteObjectAccessSetup(ByVal objectAccessSetupID As Integer) As Libraries.ReturnItem
		Dim sSql As String = "spDeleteObjectAccessSetup"
		Dim rowCount As Integer = 0
		_connection.Open()
		Try
		Dim sqlCommand As New SqlCommand(sSql, _connection)
		sqlCommand.CommandTimeout = _sqlCommandTimeout
		sqlCommand.CommandType = CommandType.StoredProcedure
		sqlCommand.Parameters.Clear()
		sqlCommand.Parameters.AddWithValue("@objectAccessSetupID", objectAccessSetupID)
		sqlCommand.Parameters.AddWithValue("@userID", _currentuserID)
		' ExecuteScalar takes the first column of the first row the procedure returns. An empty
		' result gives Nothing, which converts to 0 and reports failure.
		rowCount = sqlCommand.ExecuteScalar
		Finally
			_connection.Close()
		End Try
		Return New ReturnItem(rowCount > 0, "", rowCount)
	End Function
#End Region

End Class
