Imports Core.Libraries

''' <summary>
''' Reads and writes component records. Lookups go through Objects.GetObjectRecords for "Component",
''' or straight to the view vwComponent. Inserts, updates and deletes target the table [Component].
''' After an insert or update, the field values are read back and handed to Objects to store field
''' history.
''' </summary>
Public Class Components
	Inherits BaseBal

#Region " Class Member Declarations "
	''' <summary>
	''' One connection serves every method on this instance. Each method opens and closes it, so one
	''' call must end before the next begins. Opening a connection that is already open throws.
	''' </summary>
	Private _connection As New SqlClient.SqlConnection
	Private _connectionString As String = ""
	Private _currentuserID As Integer = 0
	''' <summary>
	''' Timeout in seconds, so 1200 is 20 minutes. It applies to the commands built in this class,
	''' not to the GetObjectRecords call.
	''' </summary>
	Private _sqlCommandTimeout As Integer = 1200
	Private _administratorID As Integer = 1
	Private _guestuserID As Integer = 1
#End Region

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

	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		_connection = New SqlClient.SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' By default this selects all columns with no filter and no ordering. The @ names in
	''' whereString must match the keys in whereParams. Row numbers are passed through unchanged.
	''' </summary>
	Public Function GetComponents(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		Dim oObjects As New Objects(_connectionString, _currentuserID)
		Return oObjects.GetObjectRecords("Component", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function

	''' <summary>
	''' Returns the first matching row, or Nothing when no row matches.
	''' </summary>
	Public Function GetComponent(ByVal ID As Integer) As DataRow
		Dim wheres As New List(Of String)
		wheres.Add("ID=@ID")
		Dim whereParams As New Hashtable()
		whereParams.Add("@ID", ID)
		' The conditions are joined with " And ", so further conditions added to wheres combine
		' with the ID test.
		Dim dt As DataTable = GetComponents("*", String.Join(" And ", wheres.ToArray), whereParams)
		If dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns only rows with isActive = 1, sorted by name.
	''' </summary>
	Public Function GetSelectorComponents() As DataTable
		Dim wheres As New List(Of String)
		wheres.Add("isActive=@isActive")
		Dim whereParams As New Hashtable()
		whereParams.Add("@isActive", 1)
		Return GetComponents("*", String.Join(" And ", wheres.ToArray), whereParams, "name")
	End Function

	''' <summary>
	''' A blank or whitespace-only guID returns 0 without a query. No match also returns 0, and if
	''' several rows match, the first row wins.
	''' </summary>
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		If Len(Trim(guID)) > 0 Then
			Dim sql As String = "Select id as myid From vwComponent Where guID=@guID;"
			Dim dt As New DataTable
			_connection.Open()
			Try
			Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
			oSqlCommand.CommandTimeout = _sqlCommandTimeout
			oSqlCommand.Parameters.Clear()
			oSqlCommand.Parameters.AddWithValue("@guID", guID)
			Dim da As New SqlClient.SqlDataAdapter
			da.SelectCommand = oSqlCommand
			da.Fill(dt)
			Finally
			_connection.Close()
			End Try
			If dt.Rows.Count > 0 Then
				Return CType(dt.Rows(0).Item("myid"), Integer)
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' Only the blank check trims. The name is compared exactly as passed, so " Pump" will not
	''' match "Pump" unless the database collation ignores trailing spaces.
	''' </summary>
	Public Function GetIdByName(ByVal name As String) As Integer
		If Len(Trim(name)) > 0 Then
			Dim sql As String = "Select id as myid From vwComponent Where name=@name;"
			Dim dt As New DataTable
			_connection.Open()
			Try
			Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
			oSqlCommand.CommandTimeout = _sqlCommandTimeout
			oSqlCommand.Parameters.Clear()
			oSqlCommand.Parameters.AddWithValue("@name", name)
			Dim da As New SqlClient.SqlDataAdapter
			da.SelectCommand = oSqlCommand
			da.Fill(dt)
			Finally
			_connection.Close()
			End Try
			If dt.Rows.Count > 0 Then
				Return CType(dt.Rows(0).Item("myid"), Integer)
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' Returns the other rows that share this name, and an empty table means there is no duplicate.
	''' For a record not yet saved, pass id 0, and every row with that name comes back.
	''' </summary>
	Public Function GetDuplicateComponents(ByVal id As Integer, ByVal name As String) As DataTable
		Dim sql As String = "Select * From vwComponent Where id<>@id And name=@name;"
		Dim dt As New DataTable
		_connection.Open()
		Try
		Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
		oSqlCommand.CommandTimeout = _sqlCommandTimeout
		oSqlCommand.Parameters.Clear()
		oSqlCommand.Parameters.AddWithValue("@id", id)
		oSqlCommand.Parameters.AddWithValue("@name", name)
		Dim da As New SqlClient.SqlDataAdapter
		da.SelectCommand = oSqlCommand
		da.Fill(dt)
		Finally
		_connection.Close()
		End Try
		Return dt
	End Function

	''' <summary>
	''' Owner, creator and last modifier are all set to the current user, whatever component.OwnerID
	''' holds. The other columns get their values from the database.
	''' </summary>
	Public Function InsertComponent(ByVal component As Component) As ReturnItem
		Dim oObjects As New Objects(_connectionString, _currentuserID)
		Dim objectID As Integer = oObjects.GetIdByName("Component")

		Dim sql As String = "Insert Into [Component] (name,[description],ownerID,createdByID,lastModifiedByID,label)" & _
			" Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label);"
		Dim iID As Integer = 0
		_connection.Open()
		Try
		Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
		oSqlCommand.CommandTimeout = _sqlCommandTimeout
		oSqlCommand.Parameters.Clear()
		oSqlCommand.Parameters.AddWithValue("@name", component.Name)
		oSqlCommand.Parameters.AddWithValue("@description", component.Description)
		oSqlCommand.Parameters.AddWithValue("@ownerID", _currentuserID)
		oSqlCommand.Parameters.AddWithValue("@createdByID", _currentuserID)
		oSqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		oSqlCommand.Parameters.AddWithValue("@label", component.Label)
		' SCOPE_IDENTITY in the same batch returns the identity created by this insert, not one
		' created by a trigger.
		oSqlCommand.CommandText &= "Select SCOPE_IDENTITY();"
		iID = CInt(oSqlCommand.ExecuteScalar())
		Finally
		_connection.Close()
		End Try

		' The stored values are read back after the insert. Nothing is passed as the previous
		' values because the record had none.
		Dim fieldHistories As List(Of Objects.RecordFieldValue) = oObjects.GetRecordFieldValue(objectID, iID)
		Dim riRecordFieldHistories As ReturnItem = oObjects.InsertObjectRecordFieldHistories(fieldHistories, Nothing)

		' Success means the new ID is greater than 0.
		Return New ReturnItem((iID > 0), "", iID)
	End Function

	Public Function UpdateComponent(ByVal component As Component) As ReturnItem
		Dim oObjects As New Objects(_connectionString, _currentuserID)
		Dim objectID As Integer = oObjects.GetIdByName("Component")
		' The old values must be captured before the UPDATE runs so that the history call can
		' compare old against new.
		Dim oldRecordFieldValues As List(Of Objects.RecordObjectData) = oObjects.GetRecordObjectData(objectID, component.ID)

		Dim sql As String = "Update [Component] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,isActive=@isActive Where ID=@ID;"
		_connection.Open()
		Try
		Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
		oSqlCommand.CommandTimeout = _sqlCommandTimeout
		oSqlCommand.Parameters.Clear()
		oSqlCommand.Parameters.AddWithValue("@ID", component.ID)
		oSqlCommand.Parameters.AddWithValue("@name", component.Name)
		oSqlCommand.Parameters.AddWithValue("@description", component.Description)
		If component.OwnerID > 0 Then oSqlCommand.Parameters.AddWithValue("@ownerID", component.OwnerID) Else oSqlCommand.Parameters.AddWithValue("@ownerID", DBNull.Value)
		oSqlCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' The modified date is always the current UTC time, not a value from the component.
		oSqlCommand.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
		oSqlCommand.Parameters.AddWithValue("@label", component.Label)
		' IIf returns an Object holding 1 or 0 for the isActive column.
		oSqlCommand.Parameters.AddWithValue("@isActive", IIf(component.IsActive, 1, 0))
		oSqlCommand.ExecuteNonQuery()
		Finally
		_connection.Close()
		End Try

		Dim fieldHistories As List(Of Objects.RecordFieldValue) = oObjects.GetRecordFieldValue(objectID, component.ID)
		Dim riRecordFieldHistories As ReturnItem = oObjects.InsertObjectRecordFieldHistories(fieldHistories, oldRecordFieldValues)

		' Success depends on the ID passed in, not on how many rows the UPDATE changed. For
		' example, ID 5 with no matching row still reports success.
		Return New ReturnItem((component.ID > 0), "", component.ID)
	End Function

	Public Function DeleteComponent(ByVal ID As Integer) As ReturnItem
		Dim arrIDs As New List(Of Integer)
		arrIDs.Add(ID)
		Return DeleteComponents(arrIDs)
	End Function

	''' <summary>
	''' This removes rows from the table rather than setting isDeleted. An empty list runs no query
	''' and returns success with an empty message.
	''' </summary>
	Public Function DeleteComponents(ByVal IDs As List(Of Integer)) As ReturnItem
		Dim bFlag As Boolean = True
		Dim sErrorMessage As String = ""
		If IDs.Count > 0 Then
			Dim sIDs As New List(Of String)
			For Each iID As Integer In IDs
				sIDs.Add(CStr(iID))
			Next
			' The IDs come from Integers, so the list holds only digits and minus signs. For
			' example, {3, 7} gives "Delete From [Component] Where ID In (3,7);".
			Dim sql As String = "Delete From [Component] Where ID In (" & String.Join(",", sIDs.ToArray) & ");"
			Try
				_connection.Open()
				Dim oSqlCommand As New SqlClient.SqlCommand(sql, _connection)
				oSqlCommand.CommandTimeout = _sqlCommandTimeout
				oSqlCommand.ExecuteNonQuery()
				_connection.Close()
				bFlag = True
			Catch ex As Exception
				' ex.ToString includes the stack trace in the returned message. Closing the
				' connection lets later calls on this instance open it again.
				sErrorMessage = ex.ToString
				If _connection.State = ConnectionState.Open Then _connection.Close()
				bFlag = False
			End Try
		End If
		Return New ReturnItem(bFlag, sErrorMessage)
	End Function

End Class
