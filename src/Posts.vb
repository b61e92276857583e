Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Every method that queries the database opens and closes the one _connection made in the
''' constructor. Two such calls on one instance must therefore not overlap, because
''' SqlConnection.Open throws if the connection is already open. Generic record work is handed to a
''' new Objects instance built from the same connection string and user: fetching, validation,
''' transaction processes and field histories.
''' </summary>
Public Class Posts
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' The constructor always replaces this with a connection bound to the given connection string,
    ''' so this initial parameterless instance is never opened.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept next to the connection because each Objects helper built below needs the string to
    ''' create its own connection.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Written into ownerID, createdByID and lastModifiedByID on insert and into lastModifiedByID
    ''' on update. It is also passed to every Objects instance this class creates.
    ''' </summary>
    Private _currentuserID As Int32 = 0

    ''' <summary>
    ''' Applied as CommandTimeout, which ADO.NET counts in seconds, so by default each command may
    ''' run for 1200 seconds (20 minutes) before it is aborted.
    ''' </summary>
    Private _sqlCommandTimeout As Int32 = 1200
    Public Property SQLCommandTimeout() As Int32
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Int32)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Int32 = 1
    Public Property AdministratorID() As Int32
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Int32)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Int32 = 1
    Public Property GuestuserID() As Int32
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Int32)
            _guestuserID = value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        'set the connection
        _connection = New SqlConnection(connectionString)
        'set connectionstring
        _connectionString = connectionString

        _currentuserID = currentuserID
    End Sub

#Region "Fetch"

    ''' <summary>
    ''' Passes the select list, filter, named filter parameters, sort and both row numbers unchanged
    ''' to Objects.GetObjectRecords for the "Post" object, with two fixed empty strings at the end.
    ''' The row numbers default to 0.
    ''' </summary>
    Public Function GetPosts(Optional selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Int32 = 0, Optional ByVal endRowNumber As Int32 = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("Post", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' The ID is bound as a named parameter rather than joined into the filter text. Returns the
    ''' first matching row, or Nothing when no post has that ID.
    ''' </summary>
    Public Function GetPost(ByVal ID As Int32) As DataRow
        Dim whereList As New List(Of String)
        whereList.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim dt As DataTable = GetPosts(, String.Join(" And ", whereList.ToArray), whereParams)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns all columns of only those posts whose isActive equals 1, sorted by name.
    ''' </summary>
    Public Function GetSelectorPosts() As DataTable
        Dim whereList As New List(Of String)
        whereList.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetPosts("*", String.Join(" And ", whereList.ToArray), whereParams, "name")
    End Function

    ''' <summary>
    ''' Looks the ID up in vwPost by guID; an empty or all-blank guID skips the query entirely. In
    ''' that case, and when no row matches, Return Nothing in a function typed Int32 yields 0, so
    ''' callers see 0 for not found. A found value is converted from the row's object to Int32 on
    ''' return.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Int32
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwPost Where guID=@guID;"
            'open connection
            _connection.Open()
            'command
            Dim command As New SqlCommand(sql, _connection)
            'set the command timeout
            command.CommandTimeout = _sqlCommandTimeout
            'setup the command
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            'fill data table
            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            Try
                da.Fill(dt)
            Finally
                'close connection
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then Return dt.Rows(0)("myid")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds other posts with the same name. For example, checking post 5 named "News" returns
    ''' every other vwPost row named "News" but never row 5 itself. Whether two names match follows
    ''' the database's own string comparison.
    ''' </summary>
    Public Function GetDuplicatePosts(ByVal id As Int32, ByVal name As String) As DataTable
        Dim sql As String = "Select * From vwPost Where id<>@id And name=@name;"
        '1. open a database connection
        '2. create command
        'open connection
        _connection.Open()
        'command
        Dim command As New SqlCommand(sql, _connection)
        'set the command timeout
        command.CommandTimeout = _sqlCommandTimeout
        'setup the command
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)

        '3. load up the datatable
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(dt)
        Finally
            'close connection
            _connection.Close()
        End Try
        'return
        Return dt
    End Function

    ''' <summary>
    ''' Pairs a record ID with a group ID. Neither constructor sets Group__Name, so it stays empty
    ''' until it is assigned.
    ''' </summary>
    Public Class AccessibleTo
        Public Sub New()
        End Sub
        Public Sub New(ByVal ID As Int32, ByVal groupID As Int32)
            _ID = ID
            _groupID = groupID
        End Sub
        Private _ID As Int32 = 0
        Public Property ID() As Int32
            Get
                Return _ID
            End Get
            Set(ByVal value As Int32)
                _ID = value
            End Set
        End Property
        Private _groupID As Int32 = 0
        Public Property GroupID() As Int32
            Get
                Return _groupID
            End Get
            Set(ByVal value As Int32)
                _groupID = value
            End Set
        End Property
        Private _group__Name As String = ""
        Public Property Group__Name() As String
            Get
                Return _group__Name
            End Get
            Set(ByVal value As String)
                _group__Name = value
            End Set
        End Property
    End Class

#End Region

#Region "Insert"

    ''' <summary>
    ''' This SqlCommand never gets a connection and is never executed. It only gathers the post's
    ''' values as named parameters, which Objects turns into field values for the "Post" object and
    ''' checks against the given action event. Owner, creator and modifier always take the current
    ''' user, and isActive is sent as 1 or 0. The values passed only if the returned item holds no
    ''' messages.
    ''' </summary>
    Public Function ValidatePost(ByVal post As Post, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        'create an command for validations
        Dim command As New SqlCommand
        command.Parameters.AddWithValue("@ID", post.ID)
        command.Parameters.AddWithValue("@name", post.Name)
        command.Parameters.AddWithValue("@description", post.Description)
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@message", post.Message)
        command.Parameters.AddWithValue("@ispublic", post.IsPublic)
        command.Parameters.AddWithValue("@isActive", IIf(post.IsActive, 1, 0))

        'objects bal
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim returnValue As ReturnItem = objectsBal.ValidateRecordFieldValues(objectsBal.GetRecordFieldValuesBySQLParameters("Post", post.ID, command.Parameters), actionevent)
        Return returnValue
    End Function

    ''' <summary>
    ''' The steps run in a fixed order. The transaction process starts with record ID 0 because the
    ''' row does not exist yet; validation then decides whether the insert runs; the process is
    ''' evaluated against the new ID; and last the field history is written. Success means a new ID
    ''' came back, so a failed validation returns success False, ID 0 and the validation messages.
    ''' </summary>
    Public Function InsertPost(ByVal transactionID As Int32, ByVal post As Post) As ReturnItem
        'objects bal
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Int32 = objectsBal.GetIdByName("Post")

        Dim transactionDataset As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)

#Region "Insert Post"

        '1. open a database connection
        '2. create command
        Dim sql As String = "Insert Into [Post] (name,[description],ownerID,createdByID,lastModifiedByID,message,ispublic) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@message,@ispublic);"
        'open connection
        _connection.Open()
        'command
        Dim command As New SqlCommand(sql, _connection)
        'set the command timeout
        command.CommandTimeout = _sqlCommandTimeout
        'setup the command
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@name", post.Name)
        command.Parameters.AddWithValue("@description", post.Description)
        command.Parameters.AddWithValue("@ownerID", _currentuserID)
        command.Parameters.AddWithValue("@createdByID", _currentuserID)
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        command.Parameters.AddWithValue("@message", post.Message)
        command.Parameters.AddWithValue("@ispublic", post.IsPublic)
        ' Adding SCOPE_IDENTITY to the same batch makes ExecuteScalar return the identity this
        ' insert produced. It arrives as a decimal and is converted to Int32 when assigned.
        command.CommandText += "Select SCOPE_IDENTITY();"

        Dim newID As Int32 = 0
        ' ValidatePost uses its own Objects instance, not the connection opened above. The insert
        ' runs only when validation produced no messages.
        Dim returnValue As ReturnItem = Nothing
        Try
            returnValue = ValidatePost(post, Objects.ActionEvents.Insert)
            If returnValue.GetMessages.Count = 0 Then
                '3. get new id
                newID = command.ExecuteScalar
            End If
        Finally
            'close connection
            _connection.Close()
        End Try

        ' This runs even when the insert was skipped, and newID is then still 0.
        Dim processReturnValue = objectsBal.EvaluateTransactionProcess(transactionID, objectID, newID, transactionDataset)
        returnValue.AddMessages(processReturnValue.GetMessages)

        Dim rfvs As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, newID)
        ' A new row has no earlier snapshot, so Nothing goes where UpdatePost passes its
        ' pre-update values. The result of the history write is not added to the returned
        ' messages.
        Dim postReturnItem As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(rfvs, Nothing)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, newID, True)

        Return New ReturnItem(newID > 0, returnValue.GetMessages, newID)
#End Region
    End Function

#End Region

#Region "Update"

    ''' <summary>
    ''' Follows the same order as InsertPost, but first captures the post's current field values so
    ''' the history step can set them against the values read back afterwards. Success depends on
    ''' newID, which is set to post.ID only when validation passes.
    ''' </summary>
    Public Function UpdatePost(ByVal transactionID As Int32, ByVal post As Post) As ReturnItem
        'objects bal
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Int32 = objectsBal.GetIdByName("Post")

        ' Taken before the transaction process starts and before the Update statement runs; taken
        ' after the update, it would hold the new values rather than the old ones.
        Dim ror As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(objectID, post.ID)
        Dim transactionDataset As DataSet = objectsBal.InitiateTransactionProcess(transactionID, objectID, post.ID, Objects.ActionEvents.Update)

#Region "Update Post"

        '1. open a database connection
        '2. create command
        Dim sql As String = "Update [Post] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,message=@message,ispublic=@ispublic,isActive=@isActive Where ID=@ID;"
        'open connection
        _connection.Open()
        'command
        Dim command As New SqlCommand(sql, _connection)
        'set the command timeout
        command.CommandTimeout = _sqlCommandTimeout
        'setup the command
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@ID", post.ID)
        command.Parameters.AddWithValue("@name", post.Name)
        command.Parameters.AddWithValue("@description", post.Description)
        command.Parameters.AddWithValue("@ownerID", If(post.OwnerID > 0, CObj(post.OwnerID), DBNull.Value))
        command.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time comes from the application's clock in UTC, not from the database
        ' server.
        command.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        command.Parameters.AddWithValue("@message", post.Message)
        ' Both flags are sent as 1 or 0 here, while InsertPost passes IsPublic as given.
        command.Parameters.AddWithValue("@ispublic", IIf(post.IsPublic, 1, 0))
        command.Parameters.AddWithValue("@isActive", IIf(post.IsActive, 1, 0))

        Dim newID As Int32 = 0
        Dim returnValue As ReturnItem = Nothing
        Try
            returnValue = ValidatePost(post, Objects.ActionEvents.Update)
            If returnValue.GetMessages.Count = 0 Then
                '3. command execute nonquery
                newID = post.ID
                command.ExecuteNonQuery()
            End If
        Finally
            'close connection
            _connection.Close()
        End Try

        Dim processReturnValue = objectsBal.EvaluateTransactionProcess(transactionID, objectID, post.ID, transactionDataset)
        returnValue.AddMessages(processReturnValue.GetMessages)

        ' If validation failed, newID is 0, so field values are then read for ID 0 rather than for
        ' the post.
        Dim rfvs As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, newID)
        Dim postReturnItem As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(rfvs, ror)
        Call objectsBal.InsertSystemJobRecordAccess(objectID, newID, False)

        Return New ReturnItem(newID > 0, returnValue.GetMessages, newID)
#End Region
    End Function

#End Region

#Region "Delete"

    ''' <summary>
    ''' Wraps the single ID in a list so that one-row and bulk deletes share one path and one result
    ''' shape.
    ''' </summary>
    Public Function DeletePost(ByVal transactionID As Int32, ByVal ID As Int32) As ReturnItem
        Dim IDs As New List(Of Int32)
        IDs.Add(ID)
        Return DeletePosts(transactionID, IDs)
    End Function

    ''' <summary>
    ''' An empty list skips the database and returns success with an empty message. Any exception is
    ''' caught: its full text becomes the message, the connection is closed if it is still open, and
    ''' success is False.
    ''' </summary>
    Public Function DeletePosts(ByVal transactionID As Int32, ByVal IDs As List(Of Int32)) As ReturnItem
        Dim returnValue As Boolean = True
        Dim returnMessage As String = ""
        If IDs.Count > 0 Then
            Dim IDstrings As New List(Of String)
            For Each ID As Int32 In IDs
                IDstrings.Add(ID)
            Next
            '1. open a database connection
            '2. create command
            Dim sql As String = "Delete From [Post] Where ID In (" & String.Join(",", IDstrings.ToArray) & ");"
            Try
                'open connection
                _connection.Open()
                'command
                Dim command As New SqlCommand(sql, _connection)
                'set the command timeout
                command.CommandTimeout = _sqlCommandTimeout
                '3. command, execute non query
                command.ExecuteNonQuery()
                'close connection
                _connection.Close()

                returnValue = True
            Catch ex As Exception
                returnMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                returnValue = False
            End Try
        End If

        Return New ReturnItem(returnValue, returnMessage)
    End Function

#End Region


#End Region

End Class
