Imports Core.Libraries

''' <summary>
''' Reads and writes external job type records. Full-row reads go through
''' Objects.GetObjectRecords under the object name APIJobType. The GUID lookup and the duplicate
''' check query the vwAPIJobType view directly, and writes run plain SQL against the APIJobType
''' table over the shared _connection. Each direct command opens that connection, runs, and
''' closes it again, so calls on one instance must not overlap. Insert and update end by reading
''' the saved record's field values back through Objects and writing field history; delete
''' writes none.
''' </summary>
Public Class APIJobTypes
	Inherits BaseBal

	#Region "Properties"
	Private _connection As New SqlClient.SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
	''' <summary>
	''' Timeout in seconds for the commands this class builds itself; calls routed through
	''' Objects do not receive it.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
	Private _administratorID As Integer = 1
	Private _guestuserID As Integer = 1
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


#Region "Methods"

	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' Passes every argument on to Objects; the defaults mean all columns, no filter, no
	''' ordering and row numbers of 0.
	''' </summary>
	Public Function GetAPIJobTypes(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim objects As New Objects(_connectionString, _currentUserID)
		Return objects.GetObjectRecords("APIJobType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function

	Public Function GetAPIJobType(ByVal ID As Integer) As DataRow
		Dim filters As New List(Of String)
		filters.Add("ID=@ID")
		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)
		Dim dt As DataTable = GetAPIJobTypes("*", String.Join(" And ", filters.ToArray), whereParams)
		If dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns only active rows (isActive = 1), ordered by Label.
	''' </summary>
	Public Function GetSelectorAPIJobTypes() As DataTable
		Dim filters As New List(Of String)
		filters.Add("isActive=@isActive")
		Dim whereParams As New Hashtable
		whereParams.Add("@isActive", 1)
		Return GetAPIJobTypes("*", String.Join(" And ", filters.ToArray), whereParams, "Label")
	End Function

	''' <summary>
	''' A blank or whitespace GUID skips the query. The function returns Integer, so Return
	''' Nothing gives the caller 0 both for a blank GUID and for a GUID with no match.
	''' </summary>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		If Len(Trim(guID)) > 0 Then
			Dim sql As String = "Select id as myid From vwAPIJobType Where guID=@guID;"
			Dim dt As New DataTable
			_connection.Open()
			Try
			Dim command As New SqlClient.SqlCommand(sql, _connection)
			command.CommandTimeout = _sqlCommandTimeout
			command.Parameters.Clear()
			command.Parameters.AddWithValue("@guID", guID)
			Dim da As New SqlClient.SqlDataAdapter
			da.SelectCommand = command
			da.Fill(dt)
			Finally
			_connection.Close()
			End Try
			If dt.Rows.Count > 0 Then
				' If several rows share the GUID, only the first one returned is used.
				Return dt.Rows(0)("myid")
			End If
		End If
		Return Nothing
	End Function

''' <summary>
''' Finds other rows with the same name and leaves out the record itself by id. For a record not
''' yet saved, pass 0 so that every row whose id is not 0 is compared. An empty table means the
''' name is not taken.
''' </summary>
Public Function GetDuplicateAPIJobTypes(ByVal id As Integer, ByVal name As String) As DataTable
	Dim sql As String = "Select * From vwAPIJobType Where id<>@id And name=@name;"
	Dim dt As New DataTable
	_connection.Open()
	Try
	Dim command As New SqlClient.SqlCommand(sql, _connection)
	command.CommandTimeout = _sqlCommandTimeout
	command.Parameters.Clear()
	command.Parameters.AddWithValue("@id", id)
	command.Parameters.AddWithValue("@name", name)
	Dim da As New SqlClient.SqlDataAdapter
	da.SelectCommand = command
	da.Fill(dt)
	Finally
	_connection.Close()
	End Try
	Return dt
End Function

	''' <summary>
	''' Owner, creator and last modifier are all set to the current user; the OwnerID on the
	''' passed object is not used here.
	''' </summary>
	Public Function InsertAPIJobType(ByVal apiJobType As APIJobType) As ReturnItem
		Dim objects As New Objects(_connectionString, _currentuserID)
		' The object ID for APIJobType is looked up before the insert because the history step
		' needs it afterwards.
		Dim apiJobTypeObjectID As Integer = objects.GetIdByName("APIJobType")
		Dim sql As String = "Insert Into [APIJobType] (name,[description],ownerID,createdByID,lastModifiedByID,label,sourceObjectID,destinationObjectName,destinationObjectExternalFieldName) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@sourceObjectID,@destinationObjectName,@destinationObjectExternalFieldName);"
		Dim id As Integer = 0
		_connection.Open()
		Try
		Dim command As New SqlClient.SqlCommand(sql, _connection)
		command.CommandTimeout = _sqlCommandTimeout
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@name", apiJobType.Name)
		command.Parameters.AddWithValue("@description", apiJobType.Description)
		command.Parameters.AddWithValue("@ownerID", _currentuserID)
		command.Parameters.AddWithValue("@createdByID", _currentuserID)
		command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		command.Parameters.AddWithValue("@label", apiJobType.Label)
		' A SourceObjectID of 0 or below is stored as NULL.
		If apiJobType.SourceObjectID > 0 Then
			command.Parameters.AddWithValue("@sourceObjectID", apiJobType.SourceObjectID)
		Else
			command.Parameters.AddWithValue("@sourceObjectID", DBNull.Value)
		End If
		command.Parameters.AddWithValue("@destinationObjectName", apiJobType.DestinationObjectName)
		command.Parameters.AddWithValue("@destinationObjectExternalFieldName", apiJobType.DestinationObjectExternalFieldName)
		' Adding SELECT SCOPE_IDENTITY to the same batch returns the identity created by this
		' insert in this scope, which ExecuteScalar reads as the new ID.
		command.CommandText &= "Select SCOPE_IDENTITY();"
		id = command.ExecuteScalar()
		Finally
		_connection.Close()
		End Try
		' Field values are read back after the connection is closed and passed to history with
		' Nothing as the earlier snapshot, because the record did not exist before.
		Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(apiJobTypeObjectID, id)
		Dim returnitem1 As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)
		' Success depends only on the new ID being positive; the history result is not
		' checked.
		Return New ReturnItem(id > 0, "", id)
	End Function

	''' <summary>
	''' apiJobType must carry the ID of an existing row, so it has to come from the ID
	''' constructor. Every writable column is overwritten, including isActive.
	''' </summary>
	Public Function UpdateAPIJobType(ByVal apiJobType As APIJobType) As ReturnItem
		Dim objects As New Objects(_connectionString, _currentuserID)
		Dim apiJobTypeObjectID As Integer = objects.GetIdByName("APIJobType")
		' The snapshot is taken before the UPDATE runs so the history call gets the values
		' from before and after the change. If it were moved below the update, it would hold
		' the already changed values.
		Dim originalObject As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(apiJobTypeObjectID, apiJobType.ID)
		Dim sql As String = "Update [APIJobType] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,sourceObjectID=@sourceObjectID,destinationObjectName=@destinationObjectName,destinationObjectExternalFieldName=@destinationObjectExternalFieldName,isActive=@isActive Where ID=@ID;"
		_connection.Open()
		Try
		Dim command As New SqlClient.SqlCommand(sql, _connection)
		command.CommandTimeout = _sqlCommandTimeout
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@ID", apiJobType.ID)
		command.Parameters.AddWithValue("@name", apiJobType.Name)
		command.Parameters.AddWithValue("@description", apiJobType.Description)
		If apiJobType.OwnerID > 0 Then command.Parameters.AddWithValue("@ownerID", apiJobType.OwnerID) Else command.Parameters.AddWithValue("@ownerID", DBNull.Value)
		command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' lastModifiedDate comes from the application clock in UTC, not from the database.
		command.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
		command.Parameters.AddWithValue("@label", apiJobType.Label)
		If apiJobType.SourceObjectID > 0 Then
			command.Parameters.AddWithValue("@sourceObjectID", apiJobType.SourceObjectID)
		Else
			command.Parameters.AddWithValue("@sourceObjectID", DBNull.Value)
		End If
		command.Parameters.AddWithValue("@destinationObjectName", apiJobType.DestinationObjectName)
		command.Parameters.AddWithValue("@destinationObjectExternalFieldName", apiJobType.DestinationObjectExternalFieldName)
		' The Boolean is turned into 1 or 0 for the column.
		command.Parameters.AddWithValue("@isActive", IIf(apiJobType.IsActive = True, 1, 0))
		command.ExecuteNonQuery()
		Finally
		_connection.Close()
		End Try
		Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(apiJobTypeObjectID, apiJobType.ID)
		Dim returnitem1 As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, originalObject)
		' Reports success whenever ID is above 0, without checking how many rows the update
		' changed.
		Return New ReturnItem(apiJobType.ID > 0, "", apiJobType.ID)
	End Function

	Public Function DeleteAPIJobType(ByVal ID As Integer) As ReturnItem
		Dim iDs As New List(Of Integer)
		iDs.Add(ID)
		Return DeleteAPIJobTypes(iDs)
	End Function

	''' <summary>
	''' An empty list runs no SQL and reports success.
	''' </summary>
	Public Function DeleteAPIJobTypes(ByVal IDs As List(Of Integer)) As ReturnItem
		Dim successful As Boolean = True
		Dim message As String = ""
		If IDs.Count > 0 Then
			Dim iDsString As New List(Of String)
			For Each id As Integer In IDs
				' The IDs are Integers, so each one becomes plain digits; for IDs 3 and 7 the
				' statement is Delete From [APIJobType] Where ID In (3,7);
				iDsString.Add(id)
			Next
			Dim sql As String = "Delete From [APIJobType] Where ID In (" & String.Join(",", iDsString.ToArray) & ");"
			Try
				_connection.Open()
				Dim command As New SqlClient.SqlCommand(sql, _connection)
				command.CommandTimeout = _sqlCommandTimeout
				command.ExecuteNonQuery()
				_connection.Close()
				successful = True
			Catch ex As Exception
				message = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				successful = False
			End Try
		End If
		Return New ReturnItem(successful, message)
	End Function

#End Region

End Class
