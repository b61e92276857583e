''' <summary>
''' Data access for button records: reads go through the generic Objects.GetObjectRecords for the
''' object named "Button" or through direct queries on the vwButton view, while writes run
''' parameterised SQL against the Button table. The direct-query methods open the shared connection
''' field, run one command and close it, so calls on one instance must not overlap. Insert and
''' update each read the stored field values back through Objects and write an audit history. Update
''' takes its before-snapshot ahead of the UPDATE.
''' </summary>
Public Class Buttons
    Inherits Libraries.BaseBal


    ''' <summary>
    ''' One connection shared by all direct-query methods, each of which opens and closes it around
    ''' its own command.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""

    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' GetButtons hands its work to Objects without passing this value along.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200 'used in all sql commands, default 1200 sec = 20 min

    ''' <summary>
    ''' Used by the System for loading Default Data
    ''' </summary>
    Private _administratorID As Integer = 1

    ''' <summary>
    ''' Used by the System for loading Default Data
    ''' </summary>
    Private _guestuserID As Integer = 1


    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Used by the System for tracking Main Administrator ID
    ''' </summary>
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    ''' <summary>
    ''' Used by the System for tracking Guest User ID
    ''' </summary>
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property


    '------------------------------------------------
    'Constructor
    '------------------------------------------------
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString

        _currentuserID = currentuserID
    End Sub

    'Enums
    ''' <summary>
    ''' Types: DetailViewButton, ListViewButton
    ''' </summary>
    Public Enum Types
        ''' <summary>
        ''' Unknown is the 0 value that insert and update turn into NULL, and the other numbers are
        ''' what LoadDataRow reads back from the type column.
        ''' </summary>
        Unknown = 0
        DetailViewButton = 1
        ListViewButton = 2
    End Enum

    ''' <summary>
    ''' Load rows from table Buttons
    ''' </summary>
    Public Function GetButtons(Optional ByVal selectString As String = "*",
        Optional ByVal whereString As String = "",
        Optional ByVal whereParams As Hashtable = Nothing,
        Optional ByVal orderbystring As String = "",
        Optional ByVal startRowNumber As Integer = 0,
        Optional ByVal endRowNumber As Integer = 0) As DataTable

        ' Objects does all selection, filtering, ordering and row-range paging for the object
        ' named "Button". whereParams supplies values for the @-placeholders in whereString, and
        ' the two trailing empty strings are passed as they stand.
        Dim tblObjects As New Objects(_connectionString, _currentuserID)
        Return tblObjects.GetObjectRecords("Button", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")


    End Function

    ''' <summary>
    ''' Load a single data row from table Buttons by ID
    ''' </summary>
    ''' <param name="ID"></param>
    Function GetButton(ByVal ID As Integer) As DataRow
        Dim dt As DataTable
        Dim whereString As String
        Dim whereParams As Hashtable

        ' Conditions are gathered in a list and joined with " And ". With one entry the result is
        ' just "ID=@ID", and the ID itself travels as a parameter.
        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        whereParams = New Hashtable
        whereParams.Add("@ID", ID)
        whereString = String.Join(" And ", wheres.ToArray)

        dt = GetButtons("*", whereString, whereParams)
        ' Only the first matching row is returned. An empty result gives Nothing, which
        ' Button.OnLoad treats as not found and answers by resetting its ID to 0.
        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Load rows from table Buttons by name for users to make selection as parent records
    ''' </summary>
    ''' <returns></returns>
    Function GetSelectorButtons() As DataTable
        Dim whereString As String
        Dim whereParams As Hashtable

        Dim wheres As New List(Of String)
        ' Only active records are offered, sorted by name, with isActive bound as 1.
        wheres.Add("isActive=@isActive")
        whereParams = New Hashtable
        whereParams.Add("@isActive", 1)

        whereString = String.Join(" And ", wheres.ToArray)

        Return GetButtons("*", whereString, whereParams, "name")
    End Function

    ''' <summary>
    ''' Retrieve ID of a record given its guID - used only for External Integrations
    ''' </summary>
    ''' <param name="guID"></param>
    ''' <returns></returns>
    Function GetIdByGuID(ByVal guID As String) As Integer

        ' A null, empty or whitespace-only guID returns 0 without touching the database.
        If Len(Trim(guID)) > 0 Then

            Dim str As String
            ' Reads from the vwButton view and aliases id as myid, the column name read back
            ' below.
            str = "Select id as myid From vwButton Where guID=@guID;"

            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As SqlClient.SqlCommand
            cmd = New SqlClient.SqlCommand(str, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)

            Dim adapter = New SqlClient.SqlDataAdapter
            adapter.SelectCommand = cmd
            adapter.Fill(dt)
            Finally
            _connection.Close()
            End Try

            ' A guID with no match also gives 0, so 0 always means not found; if several rows
            ' share a guID, the first row wins.
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0

    End Function
    ''' <summary>
    ''' Get table Button duplicate content
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="name"></param>
    ''' <returns></returns>
    Function GetDuplicateButtons(ByVal id As Integer, ByVal name As String) As DataTable

        Dim str As String
        ' Finds other records with exactly the given name. Passing the record's own ID excludes
        ' it, so a record being edited without renaming does not count as its own duplicate.
        str = "Select * From vwButton Where id<>@id And name=@name;"

        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As SqlClient.SqlCommand
        cmd = New SqlClient.SqlCommand(str, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        Dim adapter = New SqlClient.SqlDataAdapter
        adapter.SelectCommand = cmd
        adapter.Fill(dt)
        ' An empty table means no other record has this name.
        Finally
        _connection.Close()
        End Try
        Return dt

    End Function
    ''' <summary>
    ''' Insert a new record into table Buttons
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>    
    Function InsertButton(ByVal button As Button) As Libraries.ReturnItem
        Dim objectID As Integer
        Dim cmd As SqlClient.SqlCommand
        Dim rtn As Libraries.ReturnItem

        ' Objects resolves the table's object ID by name and later supplies the stored field
        ' values for the audit history.
        Dim objects As New Bals.Objects(_connectionString, _currentuserID)
        Dim tableObjectID As Integer = objects.GetIdByName("Button")

        Dim recordFieldValues As List(Of Bals.Objects.RecordFieldValue)

        Dim str As String
        ' createdDate, lastModifiedDate, isActive and guID are not written by this statement.
        str = "Insert Into [Button] " &
        "(name,[description],ownerID,createdByID,lastModifiedByID,label,objectID,[type],[url],[javascript]) Values " &
        "(@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@objectID,@type,@url,@javascript);"

        _connection.Open()
        Try
        cmd = New SqlClient.SqlCommand(str, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", button.Name)
        cmd.Parameters.AddWithValue("@description", button.Description)
        ' Owner, creator and last modifier all come from the current user, whatever OwnerID the
        ' Button carries.
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@label", button.Label)
        ' Zero or negative object IDs and the Unknown type are stored as NULL rather than as 0.
        If button.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", button.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", System.DBNull.Value)
        End If
        If button.Type > 0 Then
            cmd.Parameters.AddWithValue("@type", button.Type)
        Else
            cmd.Parameters.AddWithValue("@type", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@url", button.URL)
        cmd.Parameters.AddWithValue("@javascript", button.Javascript)

        ' SCOPE_IDENTITY is appended to the same batch, so ExecuteScalar returns the ID generated
        ' by this insert (e.g. 57) and not one from another scope.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
        objectID = cmd.ExecuteScalar
        Finally
        _connection.Close()
        End Try

        ' Field values are read back after the insert has run and the connection is closed, so the
        ' history gets what the database stored.
        recordFieldValues = objects.GetRecordFieldValue(tableObjectID, objectID)

        'save the audit trail of the record inserted
        rtn = objects.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)


        ' Success is judged only by a positive new ID, and the audit result in rtn does not affect
        ' it.
        Return New Libraries.ReturnItem(objectID > 0, "", objectID)

    End Function

    ''' <summary>
    ''' Update a record in table Buttons
    ''' </summary>
    ''' <returns></returns>
    Function UpdateButton(ByVal transactionID As Integer, ByVal button As Button) As Libraries.ReturnItem


        Dim objects As New Bals.Objects(_connectionString, _currentuserID)
        Dim tableObjectID As Integer = objects.GetIdByName("Button")

        Dim recordFieldValues As List(Of Bals.Objects.RecordFieldValue)


        ' The old field data is captured before the UPDATE runs, so the history call receives the
        ' values as they were before this change.
        Dim oldObjectData = objects.GetRecordObjectData(tableObjectID, button.ID)

        Dim cmd As SqlClient.SqlCommand
        Dim str As String
        str = "Update [Button] Set " &
        "name=@name,[description]=@description,ownerID=ISNULL(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,objectID=@objectID,[type]=@type,[url]=@url,[javascript]=@javascript,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        cmd = New SqlClient.SqlCommand(str, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", button.ID)
        cmd.Parameters.AddWithValue("@name", button.Name)
        cmd.Parameters.AddWithValue("@description", button.Description)

        If button.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", button.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", System.DBNull.Value)
        End If


        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' lastModifiedDate comes from the application clock in UTC, while createdDate and
        ' createdByID are left untouched.
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        cmd.Parameters.AddWithValue("@label", button.Label)
        If button.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", button.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", System.DBNull.Value)
        End If
        If button.Type > 0 Then
            cmd.Parameters.AddWithValue("@type", button.Type)
        Else
            cmd.Parameters.AddWithValue("@type", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@url", button.URL)
        cmd.Parameters.AddWithValue("@javascript", button.Javascript)

        ' The boolean is bound as the integer 1 or 0.
        cmd.Parameters.AddWithValue("@isActive", IIf(button.IsActive, 1, 0))
        Try
            cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        ' Values read after the update are the new state, handed to the history together with
        ' oldObjectData.
        recordFieldValues = objects.GetRecordFieldValue(tableObjectID, button.ID)

        'save the audit trail of the record updated
        Dim rtn = objects.InsertObjectRecordFieldHistories(recordFieldValues, oldObjectData)

        ' Success here reflects only that the button had a positive ID; it is not derived from
        ' rows affected.
        Return New Libraries.ReturnItem(button.ID > 0, "", button.ID)

    End Function

    ''' <summary>
    ''' Delete a record from table Buttons by ID
    ''' </summary>  
    Function DeleteButton(ByVal ID As Integer) As Libraries.ReturnItem
        Dim IDs = New List(Of Integer)
        IDs.Add(ID)
        Return DeleteButtons(IDs)
    End Function

    ''' <summary>
    ''' Mass delete records from table Buttons by a list of IDs
    ''' </summary>
    Function DeleteButtons(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem

        Dim success As Boolean = True
        Dim errorMessage As String = ""

        ' An empty list skips the database and still returns success with an empty message.
        If IDs.Count > 0 Then

            Dim idStrings = New List(Of String)
            ' IDs are integers, so each string is plain digits. For example, [3, 7] builds "Delete
            ' From [Button] Where ID In (3,7);".
            For Each id As Integer In IDs
                idStrings.Add(CStr(id))
            Next

            Dim str As String
            str = "Delete From [Button] Where ID In (" & String.Join(",", idStrings.ToArray) & ");"

            Try
                _connection.Open()
                Dim cmd As SqlClient.SqlCommand
                cmd = New SqlClient.SqlCommand(str, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout

                ' All IDs go in one statement, so the rows are removed together or the statement
                ' fails as a whole.
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True

            Catch ex As Exception
                ' The full exception text, stack trace included, becomes the message, and the
                ' connection is closed only if the failure left it open.
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                success = False
            End Try
        End If
        Return New Libraries.ReturnItem(success, errorMessage)

    End Function

End Class
