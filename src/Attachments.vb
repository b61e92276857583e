Imports System.Data.SqlClient
Imports Core.Libraries

#Region "Entity Class"
' ReSharper disable once CheckNamespace
Public Class Attachment
    Inherits BaseBal

#Region "Variables"

    ''' <summary>
    ''' This connection serves only the entity; loading goes through a separate Attachments
    ''' instance created in OnLoad.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    Private _ID As Int32 = 0
    Private _guID As String = ""
    Private _createdByID As Int32 = 0
    Private _lastModifiedByID As Int32 = 0
    ''' <summary>
    ''' Both timestamps start as the construction time in UTC. OnLoad replaces them only when
    ''' the loaded row holds non-null dates.
    ''' </summary>
    Private _createdDate As DateTime = DateTime.UtcNow
    Private _lastModifiedDate As DateTime = DateTime.UtcNow
    Private _isDeleted As Boolean = False
    ''' <summary>
    ''' This field and the three name fields below come only from the loaded row.
    ''' InsertAttachment and UpdateAttachment never write them back.
    ''' </summary>
    Private _dlinkSalesforceID As String = ""
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

#End Region

#Region "Properties"

    Public ReadOnly Property ID As Int32
        Get
            Return _ID
        End Get
    End Property

    Public ReadOnly Property GuID As String
        Get
            Return _guID
        End Get
    End Property

    ''' <summary>
    ''' Auto-property: OnLoad fills its backing field _name directly, and the other
    ''' auto-properties are filled the same way.
    ''' </summary>
    Public Property Name As String = ""

    Public Property Description As String = ""

    Public Property OwnerID As Int32 = 0

    Public ReadOnly Property CreatedByID As Int32
        Get
            Return _createdByID
        End Get
    End Property

    Public ReadOnly Property LastModifiedByID As Int32
        Get
            Return _lastModifiedByID
        End Get
    End Property

    Public ReadOnly Property CreatedDate As DateTime
        Get
            Return _createdDate
        End Get
    End Property

    Public ReadOnly Property LastModifiedDate As DateTime
        Get
            Return _lastModifiedDate
        End Get
    End Property

    Public Property IsActive As Boolean = False

    Public ReadOnly Property IsDeleted As Boolean
        Get
            Return _isDeleted
        End Get
    End Property

    Public Property ParentObjectID As Int32 = 0

    Public Property ParentID As Int32 = 0

    Public Property IsPublic As Boolean = True

    Public Property ContentType As String = ""

    Public Property BodyLength As Int32 = 0

    Public Property Filename As String = ""

    Public ReadOnly Property DLinkSalesforceID As String
        Get
            Return _dlinkSalesforceID
        End Get
    End Property
    Public ReadOnly Property Owner__Name As String
        Get
            Return _owner__Name
        End Get
    End Property
    Public ReadOnly Property CreatedBy__Name As String
        Get
            Return _createdBy__Name
        End Get
    End Property
    Public ReadOnly Property LastModifiedBy__Name As String
        Get
            Return _lastModifiedBy__Name
        End Get
    End Property
#End Region

#Region "New Function"

    ''' <summary>
    ''' Creates an empty attachment with ID 0, the state InsertAttachment expects for a new
    ''' record.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Loads the record at construction. If no row exists, OnLoad resets ID to 0, so callers
    ''' can test ID to see whether the load found anything.
    ''' </summary>
    Public Sub New(ByVal ID As Int32, ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
        _ID = ID
        OnLoad()
    End Sub

    ''' <summary>
    ''' Text columns are trimmed, and ToString turns DBNull into an empty string. Numeric
    ''' columns are copied only when IsNumeric passes, and flags and dates only when not DBNull,
    ''' so null columns keep the field defaults.
    ''' </summary>
    Private Sub OnLoad()

        Dim datarow As DataRow = New Attachments(_connectionString, _currentuserID).GetAttachment(_ID)
        If Not datarow Is Nothing Then
            _guID = Trim(datarow("guID").ToString)
            _name = Trim(datarow("name").ToString)
            _description = Trim(datarow("description").ToString)
            ' IsNumeric is False for DBNull, so a null ownerID leaves OwnerID at 0.
            If IsNumeric(datarow("ownerID")) Then _ownerID = datarow("ownerID")
            If IsNumeric(datarow("createdByID")) Then _createdByID = datarow("createdByID")
            If IsNumeric(datarow("lastModifiedByID")) Then _lastModifiedByID = datarow("lastModifiedByID")
            If Not IsDBNull(datarow("createdDate")) Then _createdDate = datarow("createdDate")
            If Not IsDBNull(datarow("lastModifiedDate")) Then _lastModifiedDate = datarow("lastModifiedDate")
            If Not IsDBNull(datarow("isActive")) Then _isActive = datarow("isActive")
            If Not IsDBNull(datarow("isDeleted")) Then _isDeleted = datarow("isDeleted")
            If IsNumeric(datarow("parentObjectID")) Then _parentObjectID = datarow("parentObjectID")
            If IsNumeric(datarow("parentID")) Then _parentID = datarow("parentID")
            If Not IsDBNull(datarow("isPublic")) Then _isPublic = datarow("isPublic")
            _contentType = Trim(datarow("contentType").ToString)
            If IsNumeric(datarow("bodyLength")) Then _bodyLength = datarow("bodyLength")
            _filename = Trim(datarow("filename").ToString)
            _dlinkSalesforceID = Trim(datarow("dlinkSalesforceID").ToString)
            _owner__Name = Trim(datarow("owner__Name").ToString)
            _createdBy__Name = Trim(datarow("createdBy__Name").ToString)
            _lastModifiedBy__Name = Trim(datarow("lastModifiedBy__Name").ToString)
        Else
            ' A missing row leaves all other fields at their defaults and marks the object as
            ' not loaded.
            _ID = 0
        End If
    End Sub

#End Region

End Class
#End Region

#Region "Main Class"
' ReSharper disable once CheckNamespace
Public Class Attachments
    Inherits BaseBal

#Region "Variables"

    ''' <summary>
    ''' As in the entity class, direct queries open and close this shared connection one
    ''' statement at a time, so calls on one instance must not overlap.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

#End Region

#Region "Properties"

    Public Property SQLCommandTimeout As Int32 = 1200
    Public Property AdministratorID As Int32 = 1
    Public Property GuestuserID As Int32 = 1

#End Region

#Region "New Function"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Same delegation as the other Get functions, using the object name "Attachment".
    ''' Attachment.OnLoad reaches the data through GetAttachment, which calls this.
    ''' </summary>
    Public Function GetAttachments(Optional ByVal selectString As String = "*",
                                    Optional ByVal whereString As String = "",
                                    Optional ByVal whereParams As Hashtable = Nothing,
                                    Optional ByVal orderbystring As String = "",
                                    Optional ByVal startRowNumber As Integer = 0,
                                    Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim objObjects = New Objects(_connectionString, _currentuserID)
        Return objObjects.GetObjectRecords("Attachment", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing, which Attachment.OnLoad turns into
    ''' ID 0.
    ''' </summary>
    Public Function GetAttachment(ByVal ID As Integer) As DataRow

        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        Dim whereParams As New Hashtable()
        whereParams.Add("@ID", ID)
        Dim dt As DataTable = GetAttachments("*", String.Join(" And ", wheres.ToArray()), whereParams)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    Public Function GetSelectorAttachments() As DataTable

        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")
        Dim whereParams As New Hashtable()
        whereParams.Add("@isActive", 1)
        Return GetAttachments("*", String.Join(" And ", wheres.ToArray()), whereParams, "name")
    End Function

    ''' <summary>
    ''' A blank GUID or a GUID with no match returns 0.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim query = "Select id as myid From vwAttachment Where guID=@guID;"
            _connection.Open()
            Dim command = New SqlCommand(query, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dt = New DataTable()
            Dim sda = New SqlDataAdapter
            sda.SelectCommand = command
            Try
                sda.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Rows from vwAttachment with the same name and a different id. Pass the record's own id
    ''' so that an edit does not match itself.
    ''' </summary>
    Public Function GetDuplicateAttachments(ByVal id As Int32, ByVal name As String) As DataTable
        Dim query = "Select * From vwAttachment Where id<>@id And name=@name;"
        _connection.Open()
        Dim command = New SqlCommand(query, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim dt = New DataTable()
        Dim sda = New SqlDataAdapter
        sda.SelectCommand = command
        Try
            sda.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function

#End Region

#Region "Validate Functions"

    ''' <summary>
    ''' The SqlCommand here is never executed. It only collects named values, which
    ''' GetRecordFieldValuesBySQLParameters maps to the Attachment fields of this record before
    ''' ValidateRecordFieldValues checks them for the action. InsertAttachment and
    ''' UpdateAttachment write only when the returned item has no messages.
    ''' </summary>
    Public Function ValidateAttachment(ByVal attachment As Attachment, ByVal actionevent As Objects.ActionEvents) As ReturnItem

        Dim command As New SqlCommand
        command.Parameters.AddWithValue("@ID", attachment.ID)
        command.Parameters.AddWithValue("@name", attachment.Name)
        command.Parameters.AddWithValue("@description", attachment.Description)
        ' The three user fields take the current user, not the attachment's OwnerID, and are
        ' left out when the user ID is 0.
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@ownerID", _currentuserID)
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@createdByID", _currentuserID)
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' parentObjectID is left out entirely when it is zero, while parentID is sent as
        ' DBNull.
        If attachment.ParentObjectID > 0 Then command.Parameters.AddWithValue("@parentObjectID", attachment.ParentObjectID)
        If attachment.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", attachment.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@isPublic", attachment.IsPublic)
        command.Parameters.AddWithValue("@contentType", attachment.ContentType)
        command.Parameters.AddWithValue("@bodyLength", attachment.BodyLength)
        command.Parameters.AddWithValue("@filename", attachment.Filename)
        ' The Boolean is sent as 1 or 0, matching the form used by UpdateAttachment.
        command.Parameters.AddWithValue("@isActive", IIf(attachment.IsActive, 1, 0))

        Dim objObjects = New Objects(_connectionString, _currentuserID)
        Return objObjects.ValidateRecordFieldValues(objObjects.GetRecordFieldValuesBySQLParameters("Attachment", attachment.ID, command.Parameters), actionevent)

    End Function

#End Region

#Region "Insert Functions"

    ''' <summary>
    ''' The order matters. The transaction process starts with record ID 0 before the write.
    ''' Validation then decides whether the insert runs. The process is evaluated with the new
    ''' ID, and field histories are stored with Nothing as prior data because the record had no
    ''' earlier values.
    ''' </summary>
    Public Function InsertAttachment(ByVal transactionID As Integer, ByVal attachment As Attachment) As ReturnItem
        Dim objObjects = New Objects(_connectionString, _currentuserID)
        Dim objectID = objObjects.GetIdByName("Attachment")
        Dim ds As DataSet = objObjects.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)

        ' isActive is not among the inserted columns, so IsActive on the attachment has no
        ' effect on the stored row.
        Dim query = "Insert Into [Attachment] (name,[description],ownerID,createdByID,lastModifiedByID,parentObjectID,parentID,isPublic,contentType,bodyLength,filename) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@parentObjectID,@parentID,@isPublic,@contentType,@bodyLength,@filename);"

        _connection.Open()
        Dim command = New SqlCommand(query, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", attachment.Name)
        command.Parameters.AddWithValue("@description", attachment.Description)
        ' Owner, creator and last modifier all come from the current user. When that ID is 0,
        ' these placeholders are sent as NULL.
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@ownerID", _currentuserID) Else command.Parameters.AddWithValue("@ownerID", DBNull.Value)
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@createdByID", _currentuserID) Else command.Parameters.AddWithValue("@createdByID", DBNull.Value)
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID) Else command.Parameters.AddWithValue("@lastModifiedByID", DBNull.Value)
        ' A zero parent reference is stored as NULL rather than 0.
        If attachment.ParentObjectID > 0 Then
            command.Parameters.AddWithValue("@parentObjectID", attachment.ParentObjectID)
        Else
            command.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
        End If
        If attachment.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", attachment.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@isPublic", attachment.IsPublic)
        command.Parameters.AddWithValue("@contentType", attachment.ContentType)
        command.Parameters.AddWithValue("@bodyLength", attachment.BodyLength)
        command.Parameters.AddWithValue("@filename", attachment.Filename)

        ' Adding this to the same batch makes ExecuteScalar return the identity of the row
        ' just inserted. For example, a new row with identity 42 sets id to 42.
        command.CommandText += "Select SCOPE_IDENTITY();"
        Dim id As Integer = 0

        ' Validation runs while the connection is already open. Any message skips the insert
        ' and leaves id at 0.
        Dim validationResult As ReturnItem = Nothing
        Try
            validationResult = ValidateAttachment(attachment, Objects.ActionEvents.Insert)
            If validationResult.GetMessages.Count = 0 Then
                id = command.ExecuteScalar
            End If
        Finally
            _connection.Close()
        End Try

        ' Transaction evaluation and history recording run even when the insert was skipped,
        ' with id 0. Messages from the evaluation are merged into the validation messages.
        Dim processResult = objObjects.EvaluateTransactionProcess(transactionID, objectID, id, ds)
        validationResult.AddMessages(processResult.GetMessages)
        Dim objFieldValues As List(Of Objects.RecordFieldValue) = objObjects.GetRecordFieldValue(objectID, id)
        Dim retXhistories = objObjects.InsertObjectRecordFieldHistories(objFieldValues, Nothing)
        Call objObjects.InsertSystemJobRecordAccess(objectID, id, True)

        ' The item reports success only when a row was inserted, and carries the new ID as its
        ' value.
        Return New ReturnItem(id > 0, validationResult.GetMessages, id)
    End Function

#End Region

#Region "Update Functions"

    ''' <summary>
    ''' The prior field data is captured before the transaction process starts and before the
    ''' update runs. InsertObjectRecordFieldHistories can then compare it with the values read
    ''' back after the write.
    ''' </summary>
    Public Function UpdateAttachment(ByVal transactionID As Integer, ByVal attachment As Attachment) As ReturnItem
        Dim objObjects = New Objects(_connectionString, _currentuserID)
        Dim objectID = objObjects.GetIdByName("Attachment")
        Dim datapriors As List(Of Objects.RecordObjectData) = objObjects.GetRecordObjectData(objectID, attachment.ID)
        Dim ds As DataSet = objObjects.InitiateTransactionProcess(transactionID, objectID, attachment.ID, Objects.ActionEvents.Update)

        Dim query = "Update [Attachment] Set name=@name,[description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,parentObjectID=@parentObjectID,parentID=@parentID,isPublic=@isPublic,contentType=@contentType,bodyLength=@bodyLength,filename=@filename,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim command = New SqlCommand(query, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", attachment.ID)
        command.Parameters.AddWithValue("@name", attachment.Name)
        command.Parameters.AddWithValue("@description", attachment.Description)
        ' Unlike the insert, the owner comes from the attachment's OwnerID; the last modifier
        ' is still the current user.
        command.Parameters.AddWithValue("@ownerID", attachment.OwnerID)
        If _currentuserID > 0 Then command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID) Else command.Parameters.AddWithValue("@lastModifiedByID", DBNull.Value)
        ' The modification time is set to UTC now on every update. createdByID and createdDate
        ' are absent from the SET list, so they keep their stored values.
        command.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        If attachment.ParentObjectID > 0 Then
            command.Parameters.AddWithValue("@parentObjectID", attachment.ParentObjectID)
        Else
            command.Parameters.AddWithValue("@parentObjectID", DBNull.Value)
        End If
        If attachment.ParentID > 0 Then
            command.Parameters.AddWithValue("@parentID", attachment.ParentID)
        Else
            command.Parameters.AddWithValue("@parentID", DBNull.Value)
        End If
        command.Parameters.AddWithValue("@isPublic", attachment.IsPublic)
        command.Parameters.AddWithValue("@contentType", attachment.ContentType)
        command.Parameters.AddWithValue("@bodyLength", attachment.BodyLength)
        command.Parameters.AddWithValue("@filename", attachment.Filename)
        command.Parameters.AddWithValue("@isActive", IIf(attachment.IsActive, 1, 0))

        ' id becomes the attachment's ID only when validation passes. Otherwise the item
        ' reports failure and the field values below are read for id 0.
        Dim id As Integer = 0
        Dim validationResult As ReturnItem = Nothing
        Try
            validationResult = ValidateAttachment(attachment, Objects.ActionEvents.Update)
            If validationResult.GetMessages.Count = 0 Then
                id = attachment.ID
                command.ExecuteNonQuery()
            End If
        Finally
            _connection.Close()
        End Try

        ' Evaluation always uses attachment.ID, even when validation blocked the update.
        Dim processResult = objObjects.EvaluateTransactionProcess(transactionID, objectID, attachment.ID, ds)
        validationResult.AddMessages(processResult.GetMessages)
        Dim objFieldValues As List(Of Objects.RecordFieldValue) = objObjects.GetRecordFieldValue(objectID, id)
        Dim retXhistories = objObjects.InsertObjectRecordFieldHistories(objFieldValues, datapriors)
        Call objObjects.InsertSystemJobRecordAccess(objectID, id, False)

        Return New ReturnItem(id > 0, validationResult.GetMessages, id)
    End Function

#End Region

#Region "Delete Functions"

    ''' <summary>
    ''' Wraps a single ID in a list so one delete path serves both cases.
    ''' </summary>
    Public Function DeleteAttachment(ByVal transactionID As Integer, ByVal ID As Int32) As ReturnItem
        Dim listOfIDs As New List(Of Integer)
        listOfIDs.Add(ID)
        Return DeleteAttachments(transactionID, listOfIDs)
    End Function

    ''' <summary>
    ''' Unlike insert and update, deletion runs no validation, transaction processing or field
    ''' history. An empty list skips the database and returns success with an empty message.
    ''' </summary>
    Public Function DeleteAttachments(ByVal transactionID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem

        Dim success As Boolean = True
        Dim message As String = ""
        If IDs.Count > 0 Then
            Dim arrIDs As New List(Of String)
            ' The integer IDs are joined into the IN list; for example, IDs 3 and 7 produce
            ' "Delete From [Attachment] Where ID In (3,7);".
            For Each id In IDs : arrIDs.Add(id) : Next
            Dim query = "Delete From [Attachment] Where ID In (" & String.Join(",", arrIDs.ToArray) & ");"
            ' On any exception, the message holds the full exception text, and the connection
            ' is closed if still open so the next call can open it again.
            Try
                _connection.Open()
                Dim command = New SqlCommand(query, _connection)
                command.CommandTimeout = _sqlCommandTimeout
                command.ExecuteNonQuery()
                _connection.Close()
                ' Success does not depend on how many rows were removed, because the count
                ' from ExecuteNonQuery is not read.
                success = True
            Catch ex As Exception
                message = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                success = False
            End Try

        End If
        Return New ReturnItem(success, message)
    End Function

#End Region

End Class
#End Region
