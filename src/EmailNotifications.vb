Imports System.Data.SqlClient

''' <summary>
''' Each instance keeps one SqlConnection built from the constructor's connection string. Every
''' method that queries directly opens it, runs one command and closes it again, so calls on one
''' instance must not overlap. Methods that need object metadata or field history create their
''' own Objects helper from the stored connection string and user ID.
''' </summary>
Public Class EmailNotifications
    Inherits Libraries.BaseBal

#Region " Members "
    ''' <summary>
    ''' Shared by every direct query in this class. It is opened and closed around each command
    ''' rather than held open, and the constructor replaces this initial instance.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept beside the connection so each Objects helper can be built with the same database
    ''' settings.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Written into ownerID, createdByID and lastModifiedByID on insert and lastModifiedByID on
    ''' update. It is also passed to the delete procedure and to every Objects helper.
    ''' </summary>
    Private _currentuserID As Integer = 0
#End Region

#Region " Properties "
    ''' <summary>
    ''' Seconds applied to CommandTimeout on every command this class builds itself; 1200 allows
    ''' up to twenty minutes per command. It is not passed to the Objects helper, so
    ''' GetEmailNotifications and the history calls do not use it.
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
#End Region

#Region " Constructor "
    ''' <summary>
    ''' The connection string is stored as well as used for the connection, because later
    ''' methods build Objects helpers that need it.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()

        '' Create connection.
        _connection = New SqlConnection(connectionString)

        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region " EmailNotifications "

    ''' <summary>
    ''' Delegates the whole query to Objects.GetObjectRecords for the EmailNotification object.
    ''' selectString, whereString and orderbystring are passed through as SQL fragments, so
    ''' values should go in whereParams keyed by parameter name. The two trailing arguments are
    ''' always empty strings.
    ''' </summary>
    Public Function GetEmailNotifications(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBAL As New Objects(_connectionString, _currentuserID)

        Return objectsBAL.GetObjectRecords("EmailNotification", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetEmailNotification(ByVal ID As Integer) As DataRow
        Dim whereString As String
        Dim whereParams As Hashtable
        Dim whereArray As New List(Of String)

        whereArray.Add("ID=@ID")

        whereParams = New Hashtable
        whereParams.Add("@ID", ID)

        whereString = String.Join(" And ", whereArray.ToArray)
        Dim dt As DataTable = GetEmailNotifications("*", whereString, whereParams, "", 0, 0)

        ' When no notification has this ID, the method returns Nothing rather than throwing,
        ' so callers must check for it.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Blank or whitespace-only input never reaches the database and yields 0. It also yields 0
    ''' when no row in vwEmailNotification has that guID, so 0 means not found.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If (Len((Trim(guID))) > 0) Then
            Dim sql As String = "Select id as myid From vwEmailNotification Where guID=@guID;"

            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout

            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)

            Dim myTable As New DataTable
            Dim myData As New SqlDataAdapter
            myData.SelectCommand = cmd
            Try
                myData.Fill(myTable)
            Finally
                _connection.Close()
            End Try

            If myTable.Rows.Count > 0 Then
                ' The id column is aliased myid in the query, and the returned Object is
                ' converted implicitly to Integer.
                Return myTable.Rows(0)("myid")
            End If
        End If

        Return 0
    End Function

    Public Function GetDuplicateEmailNotifications(ByVal id As Integer, ByVal objectID As String, ByVal name As String) As DataTable
        Dim sql As String = "Select * From vwEmailNotification Where id<>@id And objectID=@objectID And name=@name;"

        _connection.Open()
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@objectID", objectID)
        cmd.Parameters.AddWithValue("@name", name)

        Dim myTable As New DataTable
        Dim myData As New SqlDataAdapter
        myData.SelectCommand = cmd
        Try
            myData.Fill(myTable)
        Finally
            _connection.Close()
        End Try

        Return myTable
    End Function

    ''' <summary>
    ''' Runs in three steps: insert the row and read its new identity, load the stored field
    ''' values through Objects, then write them to field history with no previous values. Owner,
    ''' creator and last modifier are always the current user, whatever the passed object holds.
    ''' </summary>
    Public Function InsertEmailNotification(ByVal emailnotification As EmailNotification) As Libraries.ReturnItem
        Dim objectsBAL As New Objects(_connectionString, _currentuserID)

        '' Get ObjectID for "EmailNotification".
        Dim objectID As Integer = objectsBAL.GetIdByName("EmailNotification")

        Dim sql As String = _
            "Insert Into [EmailNotification] " & _
            "(" & _
            "name," & _
            "[description]," & _
            "ownerID," & _
            "createdByID," & _
            "lastModifiedByID," & _
            "label," & _
            "objectID," & _
            "emailtemplateID," & _
            "sendemailfromaddress," & _
            "isSystem" & _
            ") Values (" & _
            "@name," & _
            "@description," & _
            "@ownerID," & _
            "@createdByID," & _
            "@lastModifiedByID," & _
            "@label," & _
            "@objectID," & _
            "@emailtemplateID," & _
            "@sendemailfromaddress," & _
            "@isSystem" & _
            ");"

        _connection.Open()
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", emailnotification.Name)
        cmd.Parameters.AddWithValue("@description", emailnotification.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@label", emailnotification.Label)
        ' An ObjectID or EmailTemplateID of 0 or less is stored as NULL, not as a zero key.
        ' The same rule is applied in UpdateEmailNotification.
        If (emailnotification.ObjectID > 0) Then
            cmd.Parameters.AddWithValue("@objectID", emailnotification.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If (emailnotification.EmailTemplateID > 0) Then
            cmd.Parameters.AddWithValue("@emailTemplateID", emailnotification.EmailTemplateID)
        Else
            cmd.Parameters.AddWithValue("@emailTemplateID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@sendemailfromaddress", emailnotification.SendEmailFromAddress)
        ' IIf returns Object, so the flag is bound as a boxed 1 or 0 for the bit column.
        cmd.Parameters.AddWithValue("@isSystem", IIf(emailnotification.IsSystem = True, 1, 0))
        ' Appending SELECT SCOPE_IDENTITY() to the same batch makes ExecuteScalar return the
        ' identity created by this insert. A separate batch would be a different scope.
        cmd.CommandText += "Select SCOPE_IDENTITY();"
        ' SCOPE_IDENTITY yields a decimal, which is narrowed to Integer here.
        Dim intEmailNotificationID As Integer
        Try
            intEmailNotificationID = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try


        '' Get all the field values.
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBAL.GetRecordFieldValue(objectID, intEmailNotificationID)

        '' Insert the recordFieldValues into history.
        Dim returnItem As Libraries.ReturnItem = objectsBAL.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)


        ' Success means a positive new ID. The message is empty, and the new ID is carried as
        ' the item's third argument.
        Return New Libraries.ReturnItem(intEmailNotificationID > 0, "", intEmailNotificationID)
    End Function

    ''' <summary>
    ''' Reads the record's field data before the update and again after it, then passes both to
    ''' InsertObjectRecordFieldHistories so history is written against the prior values. The
    ''' first read must stay ahead of the Update, or both snapshots would hold the new values.
    ''' </summary>
    Public Function UpdateEmailNotification(ByVal emailnotification As EmailNotification) As Libraries.ReturnItem
        Dim objectsBAL As New Objects(_connectionString, _currentuserID)

        '' Get ObjectID for "EmailNotification".
        Dim objectID As Integer = objectsBAL.GetIdByName("EmailNotification")

        '' Get original ObjectRecordData.
        Dim ord As List(Of Objects.RecordObjectData) = objectsBAL.GetRecordObjectData(objectID, emailnotification.ID)

        ' Unlike the insert, this also sets lastModifiedDate and isActive. It leaves
        ' createdByID unchanged.
        Dim sql As String = _
            "Update [EmailNotification] Set " & _
            "name=@name," & _
            "[description]=@description," & _
            "ownerID=ISNULL(@ownerID,ownerID)," & _
            "lastModifiedByID=@lastModifiedByID," & _
            "lastModifiedDate=@lastModifiedDate," & _
            "label=@label," & _
            "objectID=@objectID," & _
            "emailTemplateID=@emailTemplateID," & _
            "sendemailfromaddress=@sendemailfromaddress," & _
            "isSystem=@isSystem," & _
            "isActive=@isActive " & _
            "Where ID=@ID;"

        _connection.Open()
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", emailnotification.ID)
        cmd.Parameters.AddWithValue("@name", emailnotification.Name)
        cmd.Parameters.AddWithValue("@description", emailnotification.Description)
        If (emailnotification.OwnerID > 0) Then
            cmd.Parameters.AddWithValue("@ownerID", emailnotification.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The timestamp is taken in UTC from this process's clock, not from the database
        ' server.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        cmd.Parameters.AddWithValue("@label", emailnotification.Label)
        If (emailnotification.ObjectID > 0) Then
            cmd.Parameters.AddWithValue("@objectID", emailnotification.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If (emailnotification.EmailTemplateID > 0) Then
            cmd.Parameters.AddWithValue("@emailTemplateID", emailnotification.EmailTemplateID)
        Else
            cmd.Parameters.AddWithValue("@emailTemplateID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@sendemailfromaddress", emailnotification.SendEmailFromAddress)
        cmd.Parameters.AddWithValue("@isSystem", IIf(emailnotification.IsSystem = True, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(emailnotification.IsActive = True, 1, 0))
        Try
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        '' Get new field values.
        Dim rfv As List(Of Objects.RecordFieldValue) = objectsBAL.GetRecordFieldValue(objectID, emailnotification.ID)

        '' Insert into history.
        Dim rtn As Libraries.ReturnItem = objectsBAL.InsertObjectRecordFieldHistories(rfv, ord)


        ' Success is derived from the passed ID alone, and that ID is returned as the item's
        ' value.
        Return New Libraries.ReturnItem(emailnotification.ID > 0, "", emailnotification.ID)
    End Function

    ''' <summary>
    ''' Deletion is left to the stored procedure spDeleteEmailNotification, which receives the
    ''' acting user's ID. The first column of its first row is read as an integer: any value
    ''' above 0 counts as success and is returned as the item's value.
    ''' </summary>
    Public Function DeleteEmailNotification(ByVal emailnotificationID As Integer) As Libraries.ReturnItem
        Dim sql As String = "spDeleteEmailNotification"

        _connection.Open()
        Dim cmd As New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@emailnotificationID", emailnotificationID)
        cmd.Parameters.AddWithValue("@userID", _currentuserID)

        Dim myResult As Integer
        Try
            myResult = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try

        Return New Libraries.ReturnItem(myResult > 0, "", myResult)
    End Function

#End Region

#Region " RecipientAssignment "

    '' RecipientAssignment class.
    Public Class RecipientAssignment
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' An assignment targets a recipient by field, by group or by email service address.
        ''' Any of the three IDs left at 0 is written as NULL by InsertRecipients.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal fieldID As Integer, ByVal groupID As Integer, ByVal emailserviceaddressID As Integer, ByVal order As Integer)
            MyBase.New()

            _ID = ID
            _fieldID = fieldID
            _groupID = groupID
            _emailserviceaddressID = emailserviceaddressID
            _order = order

        End Sub

        Private _ID As Integer = 0
        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(ByVal value As Integer)
                _ID = value
            End Set
        End Property

        Private _fieldID As Integer = 0
        Public Property FieldID() As Integer
            Get
                Return _fieldID
            End Get
            Set(ByVal value As Integer)
                _fieldID = value
            End Set
        End Property

        Private _groupID As Integer = 0
        Public Property GroupID() As Integer
            Get
                Return _groupID
            End Get
            Set(ByVal value As Integer)
                _groupID = value
            End Set
        End Property

        Private _emailserviceaddressID As Integer = 0
        Public Property EmailServiceAddressID() As Integer
            Get
                Return _emailserviceaddressID
            End Get
            Set(ByVal value As Integer)
                _emailserviceaddressID = value
            End Set
        End Property

        Private _order As Integer = 0
        Public Property [Order]() As Integer
            Get
                Return _order
            End Get
            Set(ByVal value As Integer)
                _order = value
            End Set
        End Property
    End Class

    Public Function InsertRecipients(ByVal emailnotificationID As Integer, ByVal recipients As List(Of EmailNotifications.RecipientAssignment)) As Libraries.ReturnItem
        Dim myResult As Boolean = True
        Dim myMessage As String = ""

        Dim paramHashtable As New Hashtable
        ' A Nothing or empty list never touches the database and still reports success.
        If (Not recipients Is Nothing) AndAlso recipients.Count > 0 Then
            Dim recipientCount As Integer = 0
            Dim criteriaSql As String = ""
            For Each recipient As EmailNotifications.RecipientAssignment In recipients
                recipientCount += 1
                ' The running count, starting at 1, is the suffix that keeps each recipient's
                ' parameter names unique within the batch.
                criteriaSql &= "Insert Into [EmailNotificationRecipientAssignment] (createdByID,lastModifiedByID,emailnotificationID,fieldID,groupID,emailserviceaddressID,[order]) Select @createdByID,@lastModifiedByID,@emailnotificationID,@fieldID" & recipientCount & ",@groupID" & recipientCount & ",@emailserviceaddressID" & recipientCount & ",@order" & recipientCount & ";"
                If (recipient.FieldID > 0) Then
                    paramHashtable.Add("@fieldID" & recipientCount, recipient.FieldID)
                Else
                    paramHashtable.Add("@fieldID" & recipientCount, DBNull.Value)
                End If

                If (recipient.GroupID > 0) Then
                    paramHashtable.Add("@groupID" & recipientCount, recipient.GroupID)
                Else
                    paramHashtable.Add("@groupID" & recipientCount, DBNull.Value)
                End If

                If (recipient.EmailServiceAddressID > 0) Then
                    paramHashtable.Add("@emailserviceaddressID" & recipientCount, recipient.EmailServiceAddressID)
                Else
                    paramHashtable.Add("@emailserviceaddressID" & recipientCount, DBNull.Value)
                End If

                ' Order is stored as given, including 0. Unlike the three ID columns, it is
                ' never turned into NULL.
                paramHashtable.Add("@order" & recipientCount, recipient.Order)
            Next
            Try
                _connection.Open()

                Dim cmd As New SqlCommand(criteriaSql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.Parameters.Clear()

                If (Not paramHashtable Is Nothing) Then
                    For Each key As String In paramHashtable.Keys
                        cmd.Parameters.AddWithValue(key, paramHashtable(key))
                    Next
                End If

                ' The shared parameters are added after the numbered ones. Every statement in
                ' the batch refers to them by these fixed names.
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                cmd.Parameters.AddWithValue("@emailnotificationID", emailnotificationID)

                cmd.ExecuteNonQuery()

                _connection.Close()
                myResult = True
            Catch ex As Exception
                ' Errors are returned, not thrown: the full exception text becomes the
                ' message. The connection is closed only if the failure left it open.
                myMessage = ex.ToString
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                myResult = False
            End Try
        End If

        Return New Libraries.ReturnItem(myResult, myMessage)
    End Function

    ''' <summary>
    ''' Removes every recipient assignment of the notification in one statement. Deleting no
    ''' rows still counts as success.
    ''' </summary>
    Public Function DeleteAllRecipients(ByVal emailnotificationID As Integer) As Libraries.ReturnItem
        Dim myResult As Boolean = True
        Dim myMessage As String = ""


        '' Delete all the recipients.
        Dim sql As String = "Delete From [EmailNotificationRecipientAssignment] Where emailnotificationID=@emailnotificationID;"

        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout

            cmd.Parameters.AddWithValue("@emailnotificationID", emailnotificationID)

            cmd.ExecuteNonQuery()

            _connection.Close()
            myResult = True
        Catch ex As Exception
            ' As in InsertRecipients, the exception text is returned and the connection is
            ' closed only if it is still open.
            myMessage = ex.ToString
            If (_connection.State = ConnectionState.Open) Then
                _connection.Close()
            End If
            myResult = False
        End Try

        Return New Libraries.ReturnItem(myResult, myMessage)
    End Function

#End Region

End Class
