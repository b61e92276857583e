Imports Core.Common.Utilities
Imports System.Data.SqlClient
Imports Core.Data

Public Class FieldUpdates
	Inherits Libraries.BaseBal

	'Private Variables
	Private _connection As New SqlConnection
	''' <summary>
	''' Kept alongside the connection so that each Objects helper created by the methods below
	''' can open its own connection to the same database.
	''' </summary>
	Private _connectionString As String = ""
	''' <summary>
	''' Written as owner, creator and last modifier on inserts and as last modifier on updates.
	''' It is also passed to the delete procedure and to every Objects helper.
	''' </summary>
	Private _currentuserID As Integer = 0

	'Public Properties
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

	'Constructor
	Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
		' One connection is shared by every method. Each method opens it, runs one command and
		' closes it, so two calls must not overlap on the same instance; the Objects helpers
		' use connections of their own.
		_connection = New SqlConnection(connectionString)
		_connectionString = connectionString
		_currentuserID = currentuserID
	End Sub

	''' <summary>
	''' Returns the fieldupdates as a datatable
	''' </summary>
	''' <param name="selectString">Optional, Comma separated list of fieldupdate columns to return</param>
	''' <param name="whereString">Optional, The sql to filter on</param>
	''' <param name="whereParams">Optional, For parameterized where strings, the param and value in a hashtable</param>
	''' <param name="orderbystring">Optional, comma separated list of columns to order by</param>
	''' <param name="startRowNumber">Optional, Pass in the start row if using paging, default is 0</param>
	''' <param name="endRowNumber">Optional, Pass in the end row if using paging, default is 0</param>
	''' <remarks>Call this method with no parameters to return all fieldupdates in the database.</remarks>
	Public Function GetFieldUpdates(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
		' Every argument is passed through unchanged to the generic Objects record reader
		' under the object name FieldUpdate, so filtering, ordering and paging follow that
		' reader's rules.
		Dim bal As New Bals.Objects(_connectionString, _currentuserID)
		Return bal.GetObjectRecords("FieldUpdate", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "" _
		)
	End Function

	''' <summary>
	''' Returns the fieldupdate for the given id as a datarow
	''' </summary>
	Public Function GetFieldUpdate(ByVal ID As Integer) As DataRow
		' Conditions are gathered in a list and joined with And. With this single condition
		' the filter is just ID=@ID, and its value is bound from the hashtable rather than
		' written into the SQL.
		Dim c As New List(Of String)
		c.Add("ID=@ID")
		Dim data As DataTable = GetFieldUpdates("*", String.Join(" And ", c.ToArray), New Hashtable From {{"@ID", ID}})
		' No match returns Nothing, so callers must check before reading columns. If several
		' rows matched, only the first would be used.
		If data.Rows.Count > 0 Then
			Return data.Rows(0)
		End If
		Return Nothing
	End Function
	' -----------------
	' GetIdByGuID
	' -----------------
	Public Function GetIdByGuID(ByVal guID As String) As Integer
		' A null, empty or all-space guID skips the query. That case and an unknown guID both
		' return 0.
		If Len(Trim(guID)) > 0 Then
			Dim sql As String = "Select id as myid From vwFieldUpdate Where guID=@guID;"
			Dim data As New DataTable
			_connection.Open()
			Try
			Dim command As New SqlCommand(sql, _connection)
			command.CommandTimeout = _sqlCommandTimeout
			command.Parameters.Clear()
			command.Parameters.AddWithValue("@guID", guID)
			Dim adapter As New SqlDataAdapter
			adapter.SelectCommand = command
			adapter.Fill(data)
			Finally
			_connection.Close()
			End Try
			If data.Rows.Count > 0 Then
				' The id is read through its myid alias and converted to Integer on return.
				Return data.Rows(0)("myid")
			End If
		End If
		Return 0
	End Function

	''' <summary>
	''' Returns a datatable of existing fieldupdates based on unique fields and also the current fieldupdateID
	''' </summary>
	''' <param name="id">The current id of the fieldupdate</param>
	''' <param name="objectID">The object id of the fieldupdate</param>
	''' <param name="name">The name of the fieldupdate</param>
	''' <returns>Datatable of duplicate fieldupdates</returns>
	Public Function GetDuplicateFieldUpdates(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable
		' The id<>@id clause leaves the record itself out, so re-saving a record under its own
		' name finds no duplicate. An id that no row has, for example 0, makes every row with
		' the same objectID and name count.
		Dim sql As String = "Select * From vwFieldUpdate Where id<>@id And objectID=@objectID And name=@name;"
		Dim data As New DataTable
		_connection.Open() : Dim command As New SqlCommand(sql, _connection) : command.CommandTimeout = _sqlCommandTimeout
		Try
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@id", id)
		command.Parameters.AddWithValue("@objectID", objectID)
		command.Parameters.AddWithValue("@name", name)
		Dim adapter As New SqlDataAdapter : adapter.SelectCommand = command : adapter.Fill(data)
		Finally
		_connection.Close()
		End Try
		Return data
	End Function

	''' <summary>
	''' Inserts A New FieldUpdate
	''' </summary>
	''' <param name="fieldupdate">The fieldupdate object containing field values</param>
	Public Function InsertFieldUpdate(ByVal fieldupdate As FieldUpdate) As Libraries.ReturnItem

		'instantiate objects
		Dim objectbal As New Bals.Objects(_connectionString, _currentuserID)

		'get the objectID.
		Dim objectID As Integer = objectbal.GetIdByName("FieldUpdate")

		' The creator, owner and last modifier are all set to the current user, and any
		' OwnerID on the passed object is not used here, unlike in UpdateFieldUpdate.
		Dim sql As String = "Insert Into [FieldUpdate] (name,[description],ownerID,createdByID,lastModifiedByID" & ",label,objectID,fieldID,value,isSystem) Values " & "(@name,@description,@ownerID,@createdByID,@lastModifiedByID" & ",@label,@objectID,@fieldID,@value,@isSystem);"
		Dim newID As Integer = 0
		_connection.Open() : Dim command As New SqlCommand(sql, _connection) : command.CommandTimeout = _sqlCommandTimeout
		Try
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@name", fieldupdate.Name)
		command.Parameters.AddWithValue("@description", fieldupdate.Description)
		command.Parameters.AddWithValue("@ownerID", _currentuserID)
		command.Parameters.AddWithValue("@createdByID", _currentuserID)
		command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		command.Parameters.AddWithValue("@label", fieldupdate.Label)
		' An ObjectID or FieldID of zero or less is stored as NULL, not as 0.
		If fieldupdate.ObjectID > 0 Then
			command.Parameters.AddWithValue("@objectID", fieldupdate.ObjectID)
		Else
			command.Parameters.AddWithValue("@objectID", DBNull.Value)
		End If
		If fieldupdate.FieldID > 0 Then
			command.Parameters.AddWithValue("@fieldID", fieldupdate.FieldID)
		Else
			command.Parameters.AddWithValue("@fieldID", DBNull.Value)
		End If
		command.Parameters.AddWithValue("@value", fieldupdate.Value)
		' IIf returns an Object, so the flag is sent as the boxed integer 1 or 0.
		command.Parameters.AddWithValue("@isSystem", IIf(fieldupdate.IsSystem, 1, 0))
		' SCOPE_IDENTITY runs in the same batch and scope as the insert, so ExecuteScalar
		' returns the new row's identity, which is converted to Integer on assignment.
		command.CommandText += "Select SCOPE_IDENTITY();"
			newID = command.ExecuteScalar
		Finally
			_connection.Close()
		End Try

		'Next Insert the Field Value History for all fields with history turned on.
		Dim fieldvalues As List(Of Objects.RecordFieldValue) = objectbal.GetRecordFieldValue(objectID, newID)
		' Nothing stands for "no earlier values". The objectID used here is the FieldUpdate
		' type's own id from GetIdByName, not fieldupdate.ObjectID.
		Dim ActionResult As Libraries.ReturnItem = objectbal.InsertObjectRecordFieldHistories(fieldvalues, Nothing)

		Return New Libraries.ReturnItem(newID > 0, "", newID)
	End Function

	''' <summary>
	''' Updates a fieldupdate
	''' </summary>
	''' <param name="fieldupdate">The fieldupdate instance containing the updated field values</param>
	Public Function UpdateFieldUpdate(ByVal fieldupdate As FieldUpdate) As Libraries.ReturnItem
		Dim objectbal As New Bals.Objects(_connectionString, _currentuserID)
		Dim objectID As Integer = objectbal.GetIdByName("FieldUpdate")
		'Next Get the current values so we can check them for changes
		Dim currentvalues As List(Of Objects.RecordObjectData) = objectbal.GetRecordObjectData(objectID, fieldupdate.ID)
		' The current values were read above, before this statement runs, so the history step
		' can compare old with new; reading them after the update would find no differences.
		Dim sql As String = "Update [FieldUpdate] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID)" & ",lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate" & ",label=@label,objectID=@objectID,fieldID=@fieldID,value=@value,isSystem=@isSystem" & ",isActive=@isActive Where ID=@ID;"
		_connection.Open() : Dim command As New SqlCommand(sql, _connection) : command.CommandTimeout = _sqlCommandTimeout
		Try
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@ID", fieldupdate.ID)
		command.Parameters.AddWithValue("@name", fieldupdate.Name)
		command.Parameters.AddWithValue("@description", fieldupdate.Description)
		If fieldupdate.OwnerID > 0 Then command.Parameters.AddWithValue("@ownerID", fieldupdate.OwnerID) Else command.Parameters.AddWithValue("@ownerID", DBNull.Value)
		command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
		' The modification time comes from the application's clock in UTC, not from the
		' database server.
		command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
		command.Parameters.AddWithValue("@label", fieldupdate.Label)
		If fieldupdate.ObjectID > 0 Then
			command.Parameters.AddWithValue("@objectID", fieldupdate.ObjectID)
		Else
			command.Parameters.AddWithValue("@objectID", DBNull.Value)
		End If
		If fieldupdate.FieldID > 0 Then
			command.Parameters.AddWithValue("@fieldID", fieldupdate.FieldID)
		Else
			command.Parameters.AddWithValue("@fieldID", DBNull.Value)
		End If
		command.Parameters.AddWithValue("@value", fieldupdate.Value)
		command.Parameters.AddWithValue("@isSystem", IIf(fieldupdate.IsSystem, 1, 0))
		command.Parameters.AddWithValue("@isActive", IIf(fieldupdate.IsActive, 1, 0))
			command.ExecuteNonQuery()
		Finally
			_connection.Close()
		End Try

		'Next Insert the Field Value History for any changed field with history turned on.
		Dim fieldvalues As List(Of Objects.RecordFieldValue) = objectbal.GetRecordFieldValue(objectID, fieldupdate.ID)
		Dim ActionResult As Libraries.ReturnItem = objectbal.InsertObjectRecordFieldHistories(fieldvalues, currentvalues)

		' Success reflects only whether the passed ID is positive, not the outcome of the
		' update or of the history step.
		Return New Libraries.ReturnItem(fieldupdate.ID > 0, "", fieldupdate.ID)
	End Function
	Public Function DeleteFieldUpdate(ByVal fieldupdateID As Integer) As Libraries.ReturnItem
		Dim sql As String = "spDeleteFieldUpdate"
		Dim returnvalue As Integer = 0
		_connection.Open() : Dim command As New SqlCommand(sql, _connection) : command.CommandTimeout = _sqlCommandTimeout
		Try
		command.CommandType = CommandType.StoredProcedure
		command.Parameters.Clear()
		command.Parameters.AddWithValue("@fieldupdateID", fieldupdateID)
		command.Parameters.AddWithValue("@userID", _currentuserID)
		returnvalue = command.ExecuteScalar
		Finally
		_connection.Close()
		End Try
		Return New Libraries.ReturnItem(returnvalue > 0, "", returnvalue)
	End Function

End Class
