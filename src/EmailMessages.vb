Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Collections
Imports System.Security.Cryptography
Imports System.Web
Imports System.Data.OleDb
Imports Core.Libraries

''' <summary>
''' Data access for EmailMessage records. Reads go through Objects.GetObjectRecords or through
''' direct queries on the vwEmailMessage view. Writes go to the EmailMessage table, and each
''' insert or update is followed by field-history records written through Objects.
''' </summary>
Public Class EmailMessages
	Inherits BaseBal
	
	''' <summary>
	''' Every method here shares this one connection, opening it and closing it again, so two
	''' calls on the same instance must not run at once: opening an already open SqlConnection
	''' throws.
	''' </summary>
	Private _connection As New SqlConnection
	Private _connectionString As String = ""
	''' <summary>
	''' Written as createdByID and lastModifiedByID, and as ownerID on insert, and passed to
	''' every Objects helper; a value of 0 or less writes NULL for those user columns.
	''' </summary>
	Private _currentuserID As Integer = 0
		''' <summary>
		''' Measured in seconds, as CommandTimeout is, so 1200 allows 20 minutes per command; it
		''' applies only to the commands built in this class.
		''' </summary>
		Private _sqlCommandTimeout As Integer = 1200
		Private _administratorID As Integer = 1
		Private _guestuserID As Integer = 1
		Public Property SQLCommandTimeout As Integer
			Get
				Return _sqlCommandTimeout
			End Get
			Set(value As Integer)
				_sqlCommandTimeout = value
			End Set
		End Property
		Public Property AdministratorID As Integer
			Get
				Return _administratorID
			End Get
			Set(value As Integer)
				_administratorID = value
			End Set
		End Property
		Public Property GuestuserID As Integer
			Get
				Return _guestuserID
			End Get
			Set(value As Integer)
				_guestuserID = value
			End Set
		End Property
		
		''' <summary>
		''' The raw string is kept as well because the Objects helpers are built from the
		''' string, not from this connection.
		''' </summary>
		Public Sub New(connectionString As String, currentuserID As Integer)
			_connection = New SqlConnection(connectionString)
			_connectionString = connectionString
			_currentuserID = currentuserID
	End Sub
	
	''' <summary>
	''' Passes every argument unchanged to Objects.GetObjectRecords under the object name
	''' "EmailMessage", so every parameter named in whereString needs a matching key in
	''' whereParams; the last two arguments are always empty strings.
	''' </summary>
	Public Function GetEmailMessages(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As Data.DataTable
		Dim objects As New Objects(_connectionString, _currentuserID)
			Return objects.GetObjectRecords("EmailMessage", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
	End Function
	
	Public Function GetEmailMessage(ID As Integer) As DataRow
		Dim whereString As New List(Of String)
		whereString.Add("ID=@ID")
		
		Dim whereParams As New Hashtable
		whereParams.Add("@ID", ID)
		
		Dim dt As Data.DataTable = GetEmailMessages("*", String.Join(" And ", whereString.ToArray), whereParams)
		If dt.Rows.Count > 0 Then
			Return dt.Rows(0)
		Else
			Return Nothing
		End If
	End Function
	
       ''' <summary>
       ''' Only rows with isActive=1, sorted by name.
       ''' </summary>
       Public Function GetSelectorEmailMessages() As DataTable
           Dim whereString As New List(Of String)
           whereString.Add("isActive=@isActive")

           Dim whereParams As New Hashtable
           whereParams.Add("@isActive", 1)

           Return GetEmailMessages("*", String.Join(" And ", whereString.ToArray), whereParams, "name")
       End Function
	
		''' <summary>
		''' Status is saved as the member's name text, not its number, so renaming a member
		''' changes the text written for new rows while stored rows keep the old name.
		''' </summary>
		Public Enum Statuses
			Undelivered
			[New]
			Sent
			Replied
		End Enum
		
		''' <summary>
		''' Returns 0 when the guID is empty, only whitespace or unmatched; the Trim test means
		''' a value of spaces never reaches the query.
		''' </summary>
		Public Function GetIdByGuID(guID As String) As Integer
			If Len(Trim(guID)) > 0 Then
				Dim sql As String = "Select id as myid From vwEmailMessage Where guID=@guID;"
				Dim dt As New DataTable
				_connection.Open()
				Try
				Dim command As New SqlCommand(sql, _connection)
				command.CommandTimeout = _sqlCommandTimeout
				command.Parameters.Clear()
				command.Parameters.AddWithValue("@guID", guID)
				Dim sda As New SqlDataAdapter
				sda.SelectCommand = command
				sda.Fill(dt)
				Finally
				_connection.Close()
				End Try
				If dt.Rows.Count > 0 Then
					' "myid" is the alias given in the query.
					Return dt.Rows(0)("myid")
				End If
			End If
			Return 0
		End Function
		
		''' <summary>
		''' Lists other messages with exactly this name, excluding the row with the given id;
		''' for a message not yet saved pass 0, so every same-named row with a nonzero id
		''' counts. An empty table means the name is free.
		''' </summary>
		Public Function GetDuplicateEmailMessages(id As Integer, name As String) As DataTable
			Dim sql As String = "Select * From vwEmailMessage Where id<>@id And name=@name;"
			Dim dt As New DataTable
			_connection.Open()
			Try
			Dim command As New SqlCommand(sql, _connection)
			command.CommandTimeout = _sqlCommandTimeout
			command.Parameters.Clear()
			command.Parameters.AddWithValue("@id", id)
			command.Parameters.AddWithValue("@name", name)
			Dim sda As New SqlDataAdapter
			sda.SelectCommand = command
			sda.Fill(dt)
			Finally
			_connection.Close()
			End Try
			Return dt
		End Function
		
		''' <summary>
		''' Inserts the row, reads back its identity, then writes its field history; the
		''' ReturnItem's flag is id &gt; 0 and its value is the new id.
		''' </summary>
		Public Function InsertEmailMessage(emailmessage As EmailMessage) As ReturnItem
			Dim objects As New Objects(_connectionString, _currentuserID)
			Dim objectID As Integer = objects.GetIdByName("EmailMessage")
			Dim insertString As String = "Insert Into [EmailMessage] (name,[description],ownerID,createdByID,lastModifiedByID,parentObjectID,parentID,subject,body,headers,fromName,fromAddress,toAddress,ccAddress,bccAddress,isHTMLBody,hasAttachment,isInbound,isViewed,deliveredDate,receivedDate,status) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@parentObjectID,@parentID,@subject,@body,@headers,@fromName,@fromAddress,@toAddress,@ccAddress,@bccAddress,@isHTMLBody,@hasAttachment,@isInbound,@isViewed,@deliveredDate,@receivedDate,@status);"
			Dim id As Integer = 0
			_connection.Open()
			Try
			Dim command As New SqlCommand(insertString, _connection)
			command.CommandTimeout = _sqlCommandTimeout
			command.Parameters.Clear()
			command.Parameters.AddWithValue("@name", emailmessage.Name)
			command.Parameters.AddWithValue("@description", emailmessage.Description)
			' On insert the owner, creator and last modifier are all the current user; the
			' message's own OwnerID is not read here.
			If _currentuserID > 0 Then
					command.Parameters.AddWithValue("@ownerID", _currentuserID)
				Else
					command.Parameters.AddWithValue("@ownerID", DBNull.Value)
			End If
			If _currentuserID > 0 Then
					command.Parameters.AddWithValue("@createdByID", _currentuserID)
				Else
					command.Parameters.AddWithValue("@createdByID", DBNull.Value)
			End If
			If _currentuserID > 0 Then
					command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
				Else
					command.Parameters.AddWithValue("@lastModifiedByID", DBNull.Value)
			End If
			' Parent links of 0 or less are stored as NULL rather than 0.
			If emailmessage.ParentObjectID > 0 Then
					command.Parameters.AddWithValue("@parentObjectID", emailmessage.ParentObjectID)
				Else
					command.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
			End If
			If emailmessage.ParentID > 0 Then
					command.Parameters.AddWithValue("@parentID", emailmessage.ParentID)
				Else
					command.Parameters.AddWithValue("@parentID", DBNull.Value)
			End If
			command.Parameters.AddWithValue("@subject", emailmessage.Subject)
			command.Parameters.AddWithValue("@body", emailmessage.Body)
			command.Parameters.AddWithValue("@headers", emailmessage.Headers)
			command.Parameters.AddWithValue("@fromName", emailmessage.FromName)
			command.Parameters.AddWithValue("@fromAddress", emailmessage.FromAddress)
			command.Parameters.AddWithValue("@toAddress", emailmessage.ToAddress)
			command.Parameters.AddWithValue("@ccAddress", emailmessage.CCAddress)
			command.Parameters.AddWithValue("@bccAddress", emailmessage.BccAddress)
			command.Parameters.AddWithValue("@isHTMLBody", IIf(emailmessage.IsHTMLBody, 1, 0))
			command.Parameters.AddWithValue("@hasAttachment", IIf(emailmessage.HasAttachment, 1, 0))
			command.Parameters.AddWithValue("@isInbound", IIf(emailmessage.IsInbound, 1, 0))
			command.Parameters.AddWithValue("@isViewed", IIf(emailmessage.IsViewed, 1, 0))
			' A date equal to the DateTime built here means "not set" and is stored as NULL.
			If Not emailmessage.DeliveredDate.Equals(New DateTime(1900, 1, 1)) Then
				command.Parameters.AddWithValue("@deliveredDate", emailmessage.DeliveredDate)
			Else
				command.Parameters.AddWithValue("@deliveredDate", DBNull.Value)
			End If
			If Not emailmessage.ReceivedDate.Equals(New DateTime(1900, 1, 1)) Then
				command.Parameters.AddWithValue("@receivedDate", emailmessage.ReceivedDate)
			Else
				command.Parameters.AddWithValue("@receivedDate", DBNull.Value)
			End If
			command.Parameters.AddWithValue("@status", emailmessage.Status.ToString)
			
			' Putting SCOPE_IDENTITY in the same batch makes ExecuteScalar return the identity
			' created by this insert in this scope, so triggers or other sessions cannot
			' change it.
			command.CommandText = command.CommandText & "Select SCOPE_IDENTITY();"
			id = command.ExecuteScalar
			Finally
			_connection.Close()
			End Try
			'track history
			Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, id)
			Dim rst2 As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)
			Call objects.InsertSystemJobRecordAccess(objectID, id, True)
			
			Return New ReturnItem(id > 0, "", id)
		End Function
		
		''' <summary>
		''' Overwrites every listed column of the row with this ID and records history; the
		''' ReturnItem's flag is ID &gt; 0 and its value is that ID.
		''' </summary>
		Public Function UpdateEmailMessage(emailmessage As EmailMessage) As ReturnItem
			Dim objects As New Objects(_connectionString, _currentuserID)
			Dim objectID As Integer = objects.GetIdByName("EmailMessage")
			'track before-update values for history
			Dim recordobjectdatas As List(Of Objects.RecordObjectData) = objects.GetRecordObjectData(objectID, emailmessage.ID)
			
			Dim updateString As String = "Update [EmailMessage] Set name=@name,[description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,parentObjectID=@parentObjectID,parentID=@parentID,subject=@subject,body=@body,headers=@headers,fromName=@fromName,fromAddress=@fromAddress,toAddress=@toAddress,ccAddress=@ccAddress,bccAddress=@bccAddress,isHTMLBody=@isHTMLBody,hasAttachment=@hasAttachment,isInbound=@isInbound,isViewed=@isViewed,deliveredDate=@deliveredDate,receivedDate=@receivedDate,status=@status,isActive=@isActive Where ID=@ID;"
			_connection.Open()
			Try
			Dim command As New SqlCommand(updateString, _connection)
			command.CommandTimeout = _sqlCommandTimeout
			command.Parameters.Clear()
			command.Parameters.AddWithValue("@ID", emailmessage.ID)
			command.Parameters.AddWithValue("@name", emailmessage.Name)
			command.Parameters.AddWithValue("@description", emailmessage.Description)
			' Unlike insert, the owner comes from the message, so an update can
			' reassign it; createdByID is never written.
			command.Parameters.AddWithValue("@ownerID", emailmessage.OwnerID)
			If _currentuserID > 0 Then
					command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
				Else
					command.Parameters.AddWithValue("@lastModifiedByID", DBNull.Value)
			End If
			command.Parameters.AddWithValue("@lastModifiedDate", System.DateTime.UtcNow)
			If emailmessage.ParentObjectID > 0 Then
					command.Parameters.AddWithValue("@parentObjectID", emailmessage.ParentObjectID)
				Else
					command.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
			End If
			If emailmessage.ParentID > 0 Then
					command.Parameters.AddWithValue("@parentID", emailmessage.ParentID)
				Else
					command.Parameters.AddWithValue("@parentID", DBNull.Value)
			End If
			command.Parameters.AddWithValue("@subject", emailmessage.Subject)
			command.Parameters.AddWithValue("@body", emailmessage.Body)
			command.Parameters.AddWithValue("@headers", emailmessage.Headers)
			command.Parameters.AddWithValue("@fromName", emailmessage.FromName)
			command.Parameters.AddWithValue("@fromAddress", emailmessage.FromAddress)
			command.Parameters.AddWithValue("@toAddress", emailmessage.ToAddress)
			command.Parameters.AddWithValue("@ccAddress", emailmessage.CCAddress)
			command.Parameters.AddWithValue("@bccAddress", emailmessage.BccAddress)
			command.Parameters.AddWithValue("@isHTMLBody", IIf(emailmessage.IsHTMLBody, 1, 0))
			command.Parameters.AddWithValue("@hasAttachment", IIf(emailmessage.HasAttachment, 1, 0))
			command.Parameters.AddWithValue("@isInbound", IIf(emailmessage.IsInbound, 1, 0))
			command.Parameters.AddWithValue("@isViewed", IIf(emailmessage.IsViewed, 1, 0))
			If Not emailmessage.DeliveredDate.Equals(New DateTime(1900, 1, 1)) Then
				command.Parameters.AddWithValue("@deliveredDate", emailmessage.DeliveredDate)
			Else
				command.Parameters.AddWithValue("@deliveredDate", DBNull.Value)
			End If
			If Not emailmessage.ReceivedDate.Equals(New DateTime(1900, 1, 1)) Then
				command.Parameters.AddWithValue("@receivedDate", emailmessage.ReceivedDate)
			Else
				command.Parameters.AddWithValue("@receivedDate", DBNull.Value)
			End If
			command.Parameters.AddWithValue("@status", emailmessage.Status.ToString)
			' isActive is set only on update; the insert omits the column.
			command.Parameters.AddWithValue("@isActive", IIf(emailmessage.IsActive, 1, 0))
			
			command.ExecuteNonQuery()
			Finally
			_connection.Close()
			End Try
			
			'track history
			Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objects.GetRecordFieldValue(objectID, emailmessage.ID)
			Dim rst2 As ReturnItem = objects.InsertObjectRecordFieldHistories(recordFieldValues, recordobjectdatas)
			Call objects.InsertSystemJobRecordAccess(objectID, emailmessage.ID, False)
			
			Return New ReturnItem(emailmessage.ID > 0, "", emailmessage.ID)
		End Function
		
		''' <summary>
		''' Wraps the ID in a one-item list so single and bulk deletes share one path.
		''' </summary>
		Public Function DeleteEmailMessage(ID As Integer) As ReturnItem
			Dim IDs As New List(Of Integer)
			IDs.Add(ID)
			Return DeleteEmailMessages(IDs)
		End Function
		
		''' <summary>
		''' Deletes all listed IDs in one statement; an empty list runs nothing and still
		''' reports success. No history is written for deletions.
		''' </summary>
		Public Function DeleteEmailMessages(IDs As List(Of Integer)) As ReturnItem
			Dim result As Boolean = True
			Dim message As String = ""
			If IDs.Count > 0 Then
				Dim idlist As New List(Of String)
				For Each id As Integer In IDs
					idlist.Add(id)
				Next
				' For IDs {3, 7} this builds "Delete From [EmailMessage] Where ID In (3,7);".
				Dim deleteString As String = "Delete From [EmailMessage] Where ID In (" & String.Join(",", idlist.ToArray) & ");"
				Try
					_connection.Open()
					Dim command As New SqlCommand(deleteString, _connection)
					command.CommandTimeout = _sqlCommandTimeout
					command.ExecuteNonQuery()
					_connection.Close()
					
					result = True
				Catch ex As Exception
					' The full exception text, stack trace included, becomes the returned
					' message; the connection is closed here because the Close inside the Try
					' was skipped.
					message = ex.ToString()
					If _connection.State = Data.ConnectionState.Open Then
						_connection.Close()
					End If
					
					result = False
				End Try
			End If
			
			Return New ReturnItem(result, message)
		End Function
		
	End Class
