Imports Core.Libraries
Public Class Errors
    Inherits BaseBal
    ''' <summary>
    ''' Shared connection used by GetIdByGuID, GetDuplicateErrors, InsertError, UpdateError and
    ''' DeleteErrors. Each of them opens it and closes it again, and opening a connection that is
    ''' already open throws, so calls on one instance must not overlap. The constructor replaces
    ''' this default instance with one built from the connection string.
    ''' </summary>
    Dim _connection As New SqlClient.SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>
    ''' Assigned to CommandTimeout on every command this class builds itself, so the value is in
    ''' seconds. It is not passed to the Objects helper that GetErrors uses.
    ''' </summary>
    Dim _sqlCommandTimeout As Integer = 1200
    ''' <summary>
    ''' Recipient of the new-error email in InsertError. A value of zero or less turns that email
    ''' off.
    ''' </summary>
    Dim _administratorID As Integer = 1
    ''' <summary>
    ''' Written into the owner and modified-by columns in place of the acting user whenever the
    ''' current user ID is zero or negative.
    ''' </summary>
    Dim _guestuserID As Integer = 1

    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

    ''' <summary>
    ''' The connection string is kept because GetErrors, InsertError and UpdateError build Objects,
    ''' EmailTemplate and User helpers from it rather than reusing the shared connection.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub


    ''' <summary>
    ''' Delegates to the Objects helper's generic record query for the "Error" object, so filtering,
    ''' ordering and row range are all handled there. whereString holds @-named placeholders whose
    ''' values come from whereParams, as GetError and GetSelectorErrors show.
    ''' </summary>
    Function GetErrors(Optional ByVal selectString As String = "*", _
               Optional ByVal whereString As String = "", _
               Optional ByVal whereParams As Hashtable = Nothing, _
               Optional ByVal orderbystring As String = "", _
               Optional ByVal startRowNumber As Integer = 0, _
               Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim ben As New Objects(_connectionString, _currentuserID)
        Return ben.GetObjectRecords("Error", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Function GetError(ByVal ID As Integer) As DataRow
        Dim whereString As String
        Dim whereParams As Hashtable
        Dim wheres As New List(Of String)
        Dim Selector As DataTable

        ' With one condition, the join produces just "ID=@ID", and the ID itself travels as a
        ' parameter.
        wheres.Add("ID=@ID")
        whereParams = New Hashtable
        whereParams.Add("@ID", ID)
        whereString = String.Join(" And ", wheres.ToArray)
        Selector = GetErrors("*", whereString, whereParams)
        ' Returns the first matching row, or Nothing when no error has that ID, so callers must
        ' check for Nothing.
        If Selector.Rows.Count > 0 Then
            Return Selector.Rows(0)
        End If
        Return Nothing
    End Function

    Function GetSelectorErrors() As DataTable
        Dim whereString As String
        Dim whereParams As Hashtable
        Dim wheres As New List(Of String)

        ' Keeps only rows whose isActive is 1, and orders them by name.
        wheres.Add("isActive=@isActive")
        whereParams = New Hashtable
        whereParams.Add("@isActive", 1)
        whereString = String.Join(" And ", wheres.ToArray)
        Return GetErrors("*", whereString, whereParams, "name")
    End Function


    Function GetIdByGuID(ByVal guID As String) As Integer
        ' A blank or whitespace-only guID skips the query and returns 0, the same result as a guID
        ' that matches no row.
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwError Where guID=@guID;"
            _connection.Open()
            Dim cmd As New SqlClient.SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim mydt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cmd
            Try
                da.Fill(mydt)
            Finally
                _connection.Close()
            End Try
            If mydt.Rows.Count > 0 Then
                ' The value is read through the alias myid, and only the first row is used if
                ' several share the guID.
                Return mydt.Rows(0).Item("myid")
            End If
        End If
        Return 0
    End Function

    Function GetDuplicateErrors(ByVal id As Integer, ByVal name As String) As DataTable
        ' Finds other rows with the same name. With id 0, as for an error not yet saved, every
        ' stored row with that name is returned.
        Dim sql As String = "Select * From vwError Where id<>@id And name=@name;"
        _connection.Open()
        Dim cmd As New SqlClient.SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        Dim mydt As New DataTable
        Dim da As New SqlClient.SqlDataAdapter
        da.SelectCommand = cmd
        Try
            da.Fill(mydt)
        Finally
            _connection.Close()
        End Try
        Return mydt
    End Function

    Function InsertError(ByVal aerror As [Error], Optional sendemail As Boolean = True) As ReturnItem
        Dim bo As New Objects(_connectionString, _currentuserID)
        ' Looked up before the insert because the history snapshot taken after it needs the object
        ' ID.
        Dim objectID As Integer = bo.GetIdByName("Error")
        Dim ID As Integer
        Dim sql As String
        sql = "Insert Into [Error] (name,[description],ownerID,createdByID,lastModifiedByID,innerException,url,hostAddress) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@innerException,@url,@hostAddress);"
        _connection.Open()
        Dim cmd As New SqlClient.SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", aerror.Name)
        cmd.Parameters.AddWithValue("@description", aerror.Description)
        ' With no signed-in user, all three user columns take GuestuserID. For example,
        ' currentuserID 0 and GuestuserID 1 write 1 into ownerID, createdByID and
        ' lastModifiedByID.
        If _currentuserID > 0 Then cmd.Parameters.AddWithValue("@ownerID", _currentuserID) Else cmd.Parameters.AddWithValue("@ownerID", _guestuserID)
        If _currentuserID > 0 Then cmd.Parameters.AddWithValue("@createdByID", _currentuserID) Else cmd.Parameters.AddWithValue("@createdByID", _guestuserID)
        If _currentuserID > 0 Then cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID) Else cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
        cmd.Parameters.AddWithValue("@innerException", aerror.InnerException)
        cmd.Parameters.AddWithValue("@url", aerror.URL)
        cmd.Parameters.AddWithValue("@hostAddress", aerror.HostAddress)
        ' Appending SCOPE_IDENTITY to the same batch returns the identity generated by this
        ' insert, so ExecuteScalar yields the new ID.
        cmd.CommandText = cmd.CommandText & "Select SCOPE_IDENTITY();"
        Try
            ID = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try
        ' Reads the stored field values of the new row and records them as its first history
        ' entry. Nothing is passed as the old values because no earlier state exists.
        Dim rfvs As List(Of Objects.RecordFieldValue) = bo.GetRecordFieldValue(objectID, ID)
        Dim ri As ReturnItem = bo.InsertObjectRecordFieldHistories(rfvs, Nothing)
        'Send Email Item
        Dim Template As New EmailTemplate(1, _connectionString, _currentuserID) 'newerror :::1
        ' The email goes only when sendemail is True, the template exists (its ID is above 0) and
        ' an administrator ID is set.
        If sendemail And Template.ID > 0 And _administratorID > 0 Then
            Dim administrator As New User(_administratorID, _connectionString, _currentuserID)
            ' An administrator with no email address gets no mail, and the insert still counts as
            ' successful.
            If Len(Trim(administrator.Email)) > 0 Then
                Dim obe As New Objects(_connectionString, _currentuserID)
                Dim objid As Integer = obe.GetIdByName("Error")
                ' Binds the template to the new record's object and ID. The parent object and
                ' parent ID set below link the sent mail to the same record.
                Template.AddObjectFieldParameters(objid, ID, "")
                Dim sendit As New SendTemplateEmail(Template)
                sendit.AddTo(administrator.Email)
                sendit.ParentObjectID = objid
                sendit.ParentID = ID
                sendit.SendEmail(_connectionString, _currentuserID)
            End If
        End If
        ' Success means SCOPE_IDENTITY gave a positive ID, and that ID is carried in the
        ' ReturnItem.
        Return New ReturnItem(ID > 0, "", ID)
    End Function

    Function UpdateError(ByVal aerror As [Error]) As ReturnItem
        Dim bo As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = bo.GetIdByName("Error")
        ' Snapshot of the record's values before the update. Paired with the values read
        ' afterwards, it lets the history store what changed.
        Dim rodold As List(Of Objects.RecordObjectData) = bo.GetRecordObjectData(objectID, aerror.ID)
        Dim sql As String
        sql = "Update [Error] Set name=@name,[description]=@description,ownerID=@ownerID,lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,innerException=@innerException,url=@url,hostAddress=@hostAddress,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim cmd As New SqlClient.SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", aerror.ID)
        cmd.Parameters.AddWithValue("@name", aerror.Name)
        cmd.Parameters.AddWithValue("@description", aerror.Description)
        ' An update by a signed-in user keeps the OwnerID carried by aerror. An update with no
        ' user sets the owner to GuestuserID.
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", aerror.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", _guestuserID)
        End If
        If _currentuserID > 0 Then
            cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        Else
            cmd.Parameters.AddWithValue("@lastModifiedByID", _guestuserID)
        End If
        ' The modification time is set here from UTC, not by the database.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        cmd.Parameters.AddWithValue("@innerException", aerror.InnerException)
        cmd.Parameters.AddWithValue("@url", aerror.URL)
        cmd.Parameters.AddWithValue("@hostAddress", aerror.HostAddress)
        ' IsActive is written as 1 or 0, matching the isActive=1 filter in GetSelectorErrors.
        cmd.Parameters.AddWithValue("@isActive", IIf(aerror.IsActive, 1, 0))
        Try
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        Dim rfvs As List(Of Objects.RecordFieldValue) = bo.GetRecordFieldValue(objectID, aerror.ID)
        Dim ri As ReturnItem = bo.InsertObjectRecordFieldHistories(rfvs, rodold)
        ' Success is judged from aerror.ID alone, since the row count from ExecuteNonQuery is not
        ' read.
        Return New ReturnItem(aerror.ID > 0, "", aerror.ID)
    End Function
    ''' <summary>
    ''' Wraps the single ID in a list, so single and bulk deletes share one path and return the same
    ''' result shape.
    ''' </summary>
    Function DeleteError(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteErrors(IDs)
    End Function

    Function DeleteErrors(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim ReturnSuccess As Boolean = True
        Dim ReturnMessage As String = ""
        ' An empty list runs no SQL and still reports success with an empty message.
        If IDs.Count > 0 Then
            Dim sids As New List(Of String)
            For Each id As Integer In IDs
                ' Each Integer is converted to its decimal string, so the IN list holds only
                ' numbers. For example, IDs 3 and 7 give "Delete From [Error] Where ID In (3,7);".
                sids.Add(id)
            Next
            Dim sql As String
            sql = "Delete From [Error] Where ID In (" & String.Join(",", sids.ToArray) & ");"
            Try
                _connection.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                ReturnSuccess = True
            Catch ex As Exception
                ReturnMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                ReturnSuccess = False
            End Try
        End If
        Return New ReturnItem(ReturnSuccess, ReturnMessage)
    End Function

End Class
