Imports System.Data.SqlClient
Imports Core.Libraries

Public Class EmailServiceAddresses
    Inherits BaseBal

#Region "Database Connection"

    ''' <summary>
    ''' Shared by GetIdByGuID, GetDuplicateEmailServiceAddresses and the insert, update and delete
    ''' methods. Each of these opens the connection before its command and closes it afterwards, so
    ''' two calls on one instance must not run at the same time.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept apart from the connection so that every Objects helper this class creates receives the
    ''' same connection string.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' The user every write is stamped with, as owner, creator and last modifier. It is also passed
    ''' to each Objects helper.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Applied as CommandTimeout, in seconds, to every SqlCommand this class builds. 1200 seconds
    ''' is twenty minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200

    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

#End Region

    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1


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
    ''' No connection is opened here. Each data method opens the shared connection when it needs it.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#Region "Check duplicates"

    ''' <summary>
    ''' Hands the query to Objects.GetObjectRecords for the "EmailServiceAddress" object.
    ''' selectString, whereString and orderbystring go in as text, so caller values belong in
    ''' whereParams under their parameter names, as the lookups below do.
    ''' </summary>
    Function GetEmailServiceAddresses(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable

        Dim myDatahelper As New Objects(_connectionString, _currentuserID)
        Return myDatahelper.GetObjectRecords("EmailServiceAddress", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Returns the first matching row, or Nothing when no record has this ID, so callers must test
    ''' for Nothing before reading columns.
    ''' </summary>
    Public Function GetEmailServiceAddress(ByVal ID As Integer) As DataRow


        Dim myWheres As New List(Of String)
        myWheres.Add("ID=@ID")

        Dim myPassParams As New Hashtable
        myPassParams.Add("@ID", ID)

        ' With a single condition, String.Join yields just "ID=@ID". The ID itself is bound
        ' through the hashtable, not written into the text.
        Dim myData As DataTable = GetEmailServiceAddresses("*", String.Join(" And ", myWheres.ToArray), myPassParams)
        If myData.Rows.Count > 0 Then
            Return myData.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Function GetSelectorEmailServiceAddresses(Optional category As String = "") As DataTable


        Dim myWheres As New List(Of String)
        Dim myPassParams As New Hashtable

        myWheres.Add("isActive=@isActive")
        myPassParams.Add("@isActive", 1)

        ' A blank or whitespace-only category adds no filter. In VB, Trim and Len treat Nothing as
        ' an empty string, so Nothing also means all categories.
        If Len(Trim(category)) > 0 Then
            myWheres.Add("category=@category")
            myPassParams.Add("@category", category)
        End If

        Return GetEmailServiceAddresses("*", String.Join(" And ", myWheres.ToArray), myPassParams, "name")
    End Function

    ''' <summary>
    ''' Queries vwEmailServiceAddress directly rather than going through Objects. It returns 0 both
    ''' for a blank guID and for a guID that matches no row, so callers must read 0 as "not found".
    ''' </summary>
    Function GetIdByGuID(ByVal guID As String) As Integer

        Dim sourceData As DataTable

        If Len(Trim(guID)) > 0 Then
            Dim sqlString As String

            sqlString = "Select id as myid From vwEmailServiceAddress Where guID=@guID;"

            _connection.Open()
            Try
            Dim sqlComm As New SqlCommand(sqlString, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()
            sqlComm.Parameters.AddWithValue("@guID", guID)

            sourceData = New DataTable
            Dim sqlDa As New SqlDataAdapter()
            sqlDa.SelectCommand = sqlComm
            sqlDa.Fill(sourceData)
            Finally
                _connection.Close()
            End Try

            If sourceData.Rows.Count > 0 Then
                ' The "myid" alias is read as an Object and converted implicitly to the Integer
                ' return type.
                Return sourceData.Rows(0)("myid")
            End If

        End If

        Return 0

    End Function

    Function GetDuplicateEmailServiceAddresses(ByVal id As Integer, ByVal name As String) As DataTable

        Dim sqlString As String

        sqlString = "Select * From vwEmailServiceAddress Where id<>@id And name=@name;"

        _connection.Open()
        Dim sqlComm As New SqlCommand(sqlString, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@id", id)
        sqlComm.Parameters.AddWithValue("@name", name)

        Dim myDatatable As New DataTable
        Try
            Dim sqlDa As New SqlDataAdapter()
            sqlDa.SelectCommand = sqlComm
            sqlDa.Fill(myDatatable)
        Finally
            _connection.Close()
        End Try

        Return myDatatable

    End Function

#End Region


#Region "Manage Records"

    ''' <summary>
    ''' The SqlCommand is never executed; it only serves as a parameter collection. Its names match
    ''' the insert and update columns, with owner, creator and modifier all set to the current user.
    ''' Objects turns these into field values for the given ID and validates them for the action
    ''' event. Any message in the result makes Insert and Update skip their write.
    ''' </summary>
    Public Function ValidateEmailServiceAddress(emailserviceaddress As EmailServiceAddress, ByVal actionevent As Objects.ActionEvents) As ReturnItem

        Dim passparams As New SqlCommand
        passparams.Parameters.AddWithValue("@ID", emailserviceaddress.ID)
        passparams.Parameters.AddWithValue("@name", emailserviceaddress.Name)
        passparams.Parameters.AddWithValue("@description", emailserviceaddress.Description)
        passparams.Parameters.AddWithValue("@ownerID", _currentuserID)
        passparams.Parameters.AddWithValue("@createdByID", _currentuserID)
        passparams.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        passparams.Parameters.AddWithValue("@category", emailserviceaddress.Category)
        passparams.Parameters.AddWithValue("@routingemaillocal", emailserviceaddress.RoutingEmailLocal)
        passparams.Parameters.AddWithValue("@routingemaildomain", emailserviceaddress.RoutingEmailDomain)

        ' Booleans are sent as 1 or 0, the same way UpdateEmailServiceAddress binds isActive.
        passparams.Parameters.AddWithValue("@isActive", IIf(emailserviceaddress.IsActive, 1, 0))



        Dim myObjectInteractor As New Objects(_connectionString, _currentuserID)

        Return myObjectInteractor.ValidateRecordFieldValues(myObjectInteractor.GetRecordFieldValuesBySQLParameters("EmailServiceAddress", emailserviceaddress.ID, passparams.Parameters), actionevent)

    End Function

    ''' <summary>
    ''' The steps run in this order: resolve the object id, start the transaction process with
    ''' record id 0 because no row exists yet, validate, insert only when validation returned no
    ''' messages, then evaluate the transaction with the new id and write field history.
    ''' </summary>
    Public Function InsertEmailServiceAddress(transactionID As Integer, emailserviceaddress As EmailServiceAddress) As ReturnItem

        Dim myObjectInteractor As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = myObjectInteractor.GetIdByName("EmailServiceAddress")
        Dim actionEvent As Objects.ActionEvents = Objects.ActionEvents.Insert
        Dim myTransactionData As DataSet = myObjectInteractor.InitiateTransactionProcess(transactionID, objectID, 0, actionEvent)

        Dim sqlString As String

        sqlString = "Insert Into [EmailServiceAddress] (name,[description],ownerID,createdByID,lastModifiedByID,category,routingemaillocal,routingemaildomain) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@category,@routingemaillocal,@routingemaildomain);"

        _connection.Open()
        Dim sqlComm As New SqlCommand(sqlString, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@name", emailserviceaddress.Name)
        sqlComm.Parameters.AddWithValue("@description", emailserviceaddress.Description)
        sqlComm.Parameters.AddWithValue("@ownerID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@category", emailserviceaddress.Category)
        sqlComm.Parameters.AddWithValue("@routingemaillocal", emailserviceaddress.RoutingEmailLocal)
        sqlComm.Parameters.AddWithValue("@routingemaildomain", emailserviceaddress.RoutingEmailDomain)

        ' Appending SELECT SCOPE_IDENTITY() to the same batch makes ExecuteScalar return the
        ' identity created by this insert. If the new row gets id 42, result becomes 42.
        sqlComm.CommandText = sqlComm.CommandText & "Select SCOPE_IDENTITY();"

        Dim result As Integer = 0
        Dim myReturnItem As ReturnItem = Nothing
        Try
            ' Validation runs while the connection is already open. When it returns messages the
            ' insert is skipped and result stays 0, but the connection is still closed below.
            myReturnItem = ValidateEmailServiceAddress(emailserviceaddress, actionEvent)

            If myReturnItem.GetMessages.Count = 0 Then
                result = sqlComm.ExecuteScalar
            End If
        Finally
            _connection.Close()
        End Try

        ' The transaction is evaluated even when nothing was inserted, in which case it receives
        ' record id 0. Its messages are merged with the validation messages.
        Dim myReturnItem1 = myObjectInteractor.EvaluateTransactionProcess(transactionID, objectID, result, myTransactionData)
        myReturnItem.AddMessages(myReturnItem1.GetMessages)

        Dim myRecordFieldValues As List(Of Objects.RecordFieldValue) = myObjectInteractor.GetRecordFieldValue(objectID, result)
        ' The new record has no earlier state, so Nothing is passed in place of old record data.
        Dim myReturn As ReturnItem = myObjectInteractor.InsertObjectRecordFieldHistories(myRecordFieldValues, Nothing)

        ' Success means a positive id came back. The id is returned as the item's value, together
        ' with all collected messages.
        Return New ReturnItem((result > 0), myReturnItem.GetMessages, result)

    End Function

    ''' <summary>
    ''' The old field data is captured before the transaction process starts and before the row
    ''' changes, so the history call at the end can receive both old and new values.
    ''' </summary>
    Public Function UpdateEmailServiceAddress(transactionID As Integer, emailserviceaddress As EmailServiceAddress) As ReturnItem

        Dim myObjectInteractor As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = myObjectInteractor.GetIdByName("EmailServiceAddress")
        Dim actionEvent As Objects.ActionEvents = Objects.ActionEvents.Update
        Dim oldRecordObjectData As List(Of Objects.RecordObjectData) = myObjectInteractor.GetRecordObjectData(objectID, emailserviceaddress.ID)
        Dim myTransactionData As DataSet = myObjectInteractor.InitiateTransactionProcess(transactionID, objectID, emailserviceaddress.ID, actionEvent)

        Dim sqlString As String

        ' createdByID and the creation details are not in the SET list, so an update keeps the
        ' original creator.
        sqlString = "Update [EmailServiceAddress] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,category=@category,routingemaillocal=@routingemaillocal,routingemaildomain=@routingemaildomain,isActive=@isActive Where ID=@ID;"

        _connection.Open()
        Dim sqlComm As New SqlCommand(sqlString, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@ID", emailserviceaddress.ID)
        sqlComm.Parameters.AddWithValue("@name", emailserviceaddress.Name)
        sqlComm.Parameters.AddWithValue("@description", emailserviceaddress.Description)
        If emailserviceaddress.OwnerID > 0 Then
            sqlComm.Parameters.AddWithValue("@ownerID", emailserviceaddress.OwnerID)
        Else
            sqlComm.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time is stored in UTC.
        sqlComm.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        sqlComm.Parameters.AddWithValue("@category", emailserviceaddress.Category)
        sqlComm.Parameters.AddWithValue("@routingemaillocal", emailserviceaddress.RoutingEmailLocal)
        sqlComm.Parameters.AddWithValue("@routingemaildomain", emailserviceaddress.RoutingEmailDomain)

        sqlComm.Parameters.AddWithValue("@isActive", IIf(emailserviceaddress.IsActive, 1, 0))

        Dim result As Integer = 0
        Dim myReturnItem As ReturnItem = Nothing
        Try
            myReturnItem = ValidateEmailServiceAddress(emailserviceaddress, actionEvent)
            If myReturnItem.GetMessages.Count = 0 Then
                ' result takes the existing ID only when validation passes, and success depends only
                ' on that. The affected row count is not checked, so an ID that matches no row still
                ' returns that ID.
                result = emailserviceaddress.ID
                sqlComm.ExecuteNonQuery()
            End If
        Finally
            _connection.Close()
        End Try

        ' The transaction is evaluated with the record's own ID whether or not the update ran.
        Dim myReturnItem1 = myObjectInteractor.EvaluateTransactionProcess(transactionID, objectID, emailserviceaddress.ID, myTransactionData)
        myReturnItem.AddMessages(myReturnItem1.GetMessages)

        ' When validation failed, result is 0, so the field values passed to history are read for
        ' record 0.
        Dim myRecordFieldValues As List(Of Objects.RecordFieldValue) = myObjectInteractor.GetRecordFieldValue(objectID, result)
        Dim myReturn As ReturnItem = myObjectInteractor.InsertObjectRecordFieldHistories(myRecordFieldValues, oldRecordObjectData)


        Return New ReturnItem((result > 0), myReturnItem.GetMessages, result)

    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so that one delete path handles both cases.
    ''' </summary>
    Public Function DeleteEmailServiceAddress(transactionID As Integer, ID As Integer) As ReturnItem

        Dim myUserRecordIDs As New List(Of Integer)

        myUserRecordIDs.Add(ID)

        Return DeleteEmailServiceAddresses(transactionID, myUserRecordIDs)

    End Function

    ''' <summary>
    ''' An empty list runs no SQL and returns success with an empty message. Deletes go straight to
    ''' the table, with no Objects transaction or field-history call.
    ''' </summary>
    Public Function DeleteEmailServiceAddresses(transactionID As Integer, IDs As List(Of Integer)) As ReturnItem

        Dim result As Boolean = True
        Dim returnmessage As String = ""

        If IDs.Count > 0 Then
            Dim myIDs As New List(Of String)

            For Each myID As Integer In IDs
                myIDs.Add(myID)
            Next

            Dim sqlString As String

            ' The IDs are Integers turned into text, so the IN list holds only numbers. For
            ' example, IDs 3 and 7 produce "Delete From [EmailServiceAddress] Where ID In (3,7);".
            sqlString = "Delete From [EmailServiceAddress] Where ID In (" & String.Join(",", myIDs.ToArray) & ");"

            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(sqlString, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.ExecuteNonQuery()
                _connection.Close()
                result = True

            Catch ex As Exception
                ' Any failure, such as the database refusing the delete, is returned as False with
                ' the full exception text as the message. The connection is closed if it was left
                ' open.
                returnmessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If

                result = False
            End Try

        End If

        Return New ReturnItem(result, returnmessage)

    End Function

#End Region


End Class
