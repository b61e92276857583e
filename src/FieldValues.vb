Imports System.Data
Imports Core.Libraries
Imports System.Data.SqlClient
''' <summary>
''' Business-layer access to the FieldValue table. Reads go through Objects.GetObjectRecords, while
''' guID lookups, duplicate checks, inserts, updates and deletes run their own SQL on the shared
''' connection.
''' </summary>
Public Class FieldValues
    Inherits BaseBal


    ''' <summary>
    ''' Each instance has one connection, which every method opens before its command and closes
    ''' afterwards, so calls on the same instance must run one at a time.
    ''' </summary>
    Dim _connection As SqlConnection = New SqlConnection()
    Dim _connectionString As String = ""
    ''' <summary>
    ''' This user ID is written as owner, creator and last modifier on insert and as last modifier
    ''' on update, and is passed to every helper business object created here.
    ''' </summary>
    Dim _currentuserID As Int32 = 0
    ''' <summary>
    ''' The value is applied as SqlCommand.CommandTimeout, which is in seconds, so the default of
    ''' 1200 allows each command 20 minutes.
    ''' </summary>
    Dim _sqlCommandTimeout As Integer = 1200

    Dim _administratorID As Integer = 1
    Dim _guestuserID As Integer = 1

#Region "Properties"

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



    ''' <summary>
    ''' Replaces the connection from the field initializer with one bound to the given string, and
    ''' keeps the string so helpers such as Objects and Translations can make their own connections.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Int32)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Reads FieldValue records through Objects.GetObjectRecords; whereString refers to parameters
    ''' by @-name and whereParams supplies their values, as GetFieldValue and GetSelectorFieldValues
    ''' do.
    ''' </summary>
    Public Function GetFieldValues(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, _
                                   Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Int32 = 0, Optional ByVal endRowNumber As Int32 = 0) As DataTable
        Dim objectsBal As Objects = New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("FieldValue", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    Public Function GetFieldValue(ByVal ID As Int32) As DataRow
        Dim wheres As List(Of String) = New List(Of String)
        wheres.Add("ID=@ID")
        Dim params As Hashtable = New Hashtable()
        params.Add("@ID", ID)
        ' The empty first argument keeps the default "*" select list.
        Dim dt As DataTable = GetFieldValues(, String.Join(" And ", wheres.ToArray()), params)
        ' An ID that matches no row yields Nothing rather than an exception.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the active values offered for one field of one object, sorted by their [Order]
    ''' column, with labels replaced by translations when a language is given.
    ''' </summary>
    Public Function GetSelectorFieldValues(objectName As String, fieldName As String, languageID As Integer) As DataTable
        'Get fieldvalues
        Dim wheres As List(Of String) = New List(Of String)
        wheres.Add("isActive=@isActive")
        wheres.Add("field__Object__Name=@field__Object__Name")
        wheres.Add("field__Name=@fieldName")
        Dim params As Hashtable = New Hashtable()
        params.Add("@isActive", 1)
        params.Add("@field__Object__Name", objectName)
        params.Add("@fieldName", fieldName)

        ' Order is bracketed because ORDER is a reserved word in SQL Server.
        Dim fieldValues As DataTable = GetFieldValues("*", String.Join(" And ", wheres.ToArray()), params, "[Order]")

        'Convert Labels
        If languageID > 0 Then
            ' All row IDs are gathered first so the translations for the whole list come back in
            ' one call instead of one call per row.
            Dim IDs As List(Of Integer) = New List(Of Integer)
            For Each item As DataRow In fieldValues.Rows
                IDs.Add(item("ID"))
            Next
            Dim translationsBal As Translations = New Translations(_connectionString, _currentuserID)
            Dim translationlabels As Dictionary(Of Integer, Translations.TranslationLabel) = translationsBal.GetTranslationDictionaryByObjectName(languageID, "FieldValue", IDs)

            ' Only rows that have a translation are changed; with IDs 4 and 9 and a translation
            ' only for 9, row 4 keeps its stored label. The change is made only in the returned
            ' DataTable and is not written back.
            For Each item As DataRow In fieldValues.Rows
                If translationlabels.ContainsKey(item("ID")) Then
                    item("Label") = translationlabels(item("ID")).Label
                End If
            Next
        End If

        Return fieldValues

    End Function



    ''' <summary>
    ''' Maps a guID to its numeric ID through the vwFieldValue view. A blank guID skips the query,
    ''' and because the function returns Int32, the final Return Nothing gives the caller 0 when no
    ''' row matches.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Int32
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwFieldValue Where guID=@guID;"
            Dim dt As DataTable = New DataTable()
            _connection.Open()
            Try
            Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As SqlDataAdapter = New SqlDataAdapter()
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds other records with the same name. Passing the record's own ID excludes it, so an
    ''' update that keeps its name does not match itself.
    ''' </summary>
    Public Function GetDuplicateFieldValues(ByVal id As Integer, ByVal name As String) As DataTable
        Dim sql As String = "Select * From vwFieldValue Where id<>@id And name=@name;"
        Dim dt As DataTable = New DataTable()
        _connection.Open()
        Try
        Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        Dim da As SqlDataAdapter = New SqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Inserts a field value and records its first field history. Owner, creator and last modifier
    ''' are all set to the current user; the OwnerID on the passed object is not used here.
    ''' </summary>
    Public Function InsertFieldValue(ByVal fieldvalue As FieldValue) As ReturnItem

        'Get objectID
        Dim objectsBal As Bals.Objects = New Bals.Objects(_connectionString, _currentuserID)
        ' The object ID is looked up by name because the history helpers below identify a record
        ' by object ID plus record ID.
        Dim objectID As Integer = objectsBal.GetIdByName("FieldValue")

        'Insert record
        Dim sql As String = "Insert Into [FieldValue] (name,[description],ownerID,createdByID,lastModifiedByID,[order],label,objectID,fieldID) " _
        & "Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@order,@label,@objectID,@fieldID);"
        Dim newID As Integer = 0
        _connection.Open()
        Try
        Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", fieldvalue.Name)
        cmd.Parameters.AddWithValue("@description", fieldvalue.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)


        cmd.Parameters.AddWithValue("@order", fieldvalue.Order)
        cmd.Parameters.AddWithValue("@label", fieldvalue.Label)
        ' An ObjectID or FieldID of 0 or less is stored as NULL rather than as a number.
        If fieldvalue.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", fieldvalue.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If fieldvalue.FieldID > 0 Then
            cmd.Parameters.AddWithValue("@fieldID", fieldvalue.FieldID)
        Else
            cmd.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If

        ' SCOPE_IDENTITY() is appended to the same batch so that it returns the identity this
        ' insert generated; ExecuteScalar returns that value, and it is converted to Integer.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
            newID = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try


        ' The new record is read back and passed with no previous data, so its history starts from
        ' the stored values.
        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, newID)
        Dim historiesResult As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)


        ' Success means a positive new ID came back; a new ID of 57 gives a successful item that
        ' carries 57.
        Return New ReturnItem(newID > 0, "", newID)
    End Function
    ''' <summary>
    ''' Updates every editable column of one field value, stamps the current user and UTC time as
    ''' last modifier, and records history by comparing the values from before and after.
    ''' </summary>
    Public Function UpdateFieldValue(ByVal fieldvalue As FieldValue) As ReturnItem

        'Get objectID
        Dim objectsBal As Bals.Objects = New Bals.Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("FieldValue")

        'Get prev data-
        Dim prevRecords As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(objectID, fieldvalue.ID)

        Dim sql As String = "Update [FieldValue] Set name=@name,[description]=@description,ownerID=ISNULL(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,[order]=@order,label=@label,objectID=@objectID,fieldID=@fieldID,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
        Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", fieldvalue.ID)
        cmd.Parameters.AddWithValue("@name", fieldvalue.Name)
        cmd.Parameters.AddWithValue("@description", fieldvalue.Description)
        ' A positive OwnerID replaces the owner; otherwise NULL is sent and the stored owner is kept.
        If fieldvalue.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", fieldvalue.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)


        cmd.Parameters.AddWithValue("@order", fieldvalue.Order)
        cmd.Parameters.AddWithValue("@label", fieldvalue.Label)
        If fieldvalue.ObjectID > 0 Then
            cmd.Parameters.AddWithValue("@objectID", fieldvalue.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        If fieldvalue.FieldID > 0 Then
            cmd.Parameters.AddWithValue("@fieldID", fieldvalue.FieldID)
        Else
            cmd.Parameters.AddWithValue("@fieldID", DBNull.Value)
        End If

        ' IsActive is sent as 1 or 0.
        cmd.Parameters.AddWithValue("@isActive", IIf(fieldvalue.IsActive, 1, 0))
        cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        Dim recordFieldValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, fieldvalue.ID)
        Dim historiesResult As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, prevRecords)


        ' The result reflects only whether the passed ID is positive, not how many rows the UPDATE
        ' changed.
        Return New ReturnItem(fieldvalue.ID > 0, "", fieldvalue.ID)
    End Function

    ''' <summary>
    ''' Wraps a single ID in a list so that both delete paths share one query.
    ''' </summary>
    Public Function DeleteFieldValue(ByVal ID As Int32) As ReturnItem
        Dim IDs As List(Of Int32) = New List(Of Int32)
        IDs.Add(ID)
        Return DeleteFieldValues(IDs)
    End Function
    ''' <summary>
    ''' Deletes all listed rows in one statement. An empty list runs no query and reports success.
    ''' </summary>
    Public Function DeleteFieldValues(ByVal IDs As List(Of Int32)) As ReturnItem
        Dim success As Boolean = True
        Dim errorMessage As String = ""
        If IDs.Count > 0 Then
            Dim idlist As List(Of String) = New List(Of String)
            ' Each Int32 becomes its decimal text, so IDs 3 and 7 build "Delete From [FieldValue]
            ' Where ID In (3,7);".
            For Each ID As Integer In IDs
                idlist.Add(ID)
            Next
            Dim sql As String = "Delete From [FieldValue] Where ID In (" & String.Join(",", idlist.ToArray()) & ");"
            Try
                _connection.Open()
                Dim cmd As SqlCommand = New SqlCommand(sql, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                success = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                success = False
            End Try
        End If
        Return New ReturnItem(success, errorMessage)
    End Function

End Class
