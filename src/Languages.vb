Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Caching
''' <summary>
''' Data access for language records. List reads go through Objects.GetObjectRecords, and the other
''' reads query vwLanguage directly. Inserts and updates write to the [Language] table and then log
''' field history through Objects. Every direct query opens the single per-instance _connection and
''' closes it before returning, so calls on one instance must not overlap.
''' </summary>
Public Class Languages
    Inherits Libraries.BaseBal


    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Applied to every command this class builds. CommandTimeout is in seconds, so 1200 allows 20
    ''' minutes.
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

    Public Sub New(connectionString As String, currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

    End Sub

    Public Function GetLanguages(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        Dim myObjects As New Bals.Objects(_connectionString, _currentuserID)
        Return myObjects.GetObjectRecords("Language", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function
    Public Function GetLanguage(ID As Integer) As DataRow
        Dim dt As DataTable
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim params As New Hashtable
        params.Add("@ID", ID)

        dt = GetLanguages("*", String.Join(" And ", whereString.ToArray), params, "", 0, 0)
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Only rows with isActive = 1 are returned, sorted by Label, for use in a selector.
    ''' </summary>
    Public Function GetSelectorLanguages() As DataTable
        Dim whereString As New List(Of String)
        whereString.Add("isActive=@isActive")
        Dim params As New Hashtable
        params.Add("@isActive", 1)
        Return GetLanguages("*", String.Join(" And ", whereString.ToArray), params, "Label", 0, 0)
    End Function

    ''' <summary>
    ''' A blank or whitespace-only guID returns 0 without touching the database, and so does an
    ''' unknown guID. The query uses the guID untrimmed, even though the blank check trims it.
    ''' </summary>
    Public Function GetIdByGuID(guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim mySQL As String = "Select id as myid From vwLanguage Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim myCommand As New SqlClient.SqlCommand(mySQL, _connection)
            myCommand.CommandTimeout = _sqlCommandTimeout
            myCommand.Parameters.Clear()
            myCommand.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = myCommand
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return CInt(dt.Rows(0).Item("myid"))
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns rows with the same name but a different id. Example: id 5 and name "English" return
    ''' every other "English" row but not row 5. Passing 0 for a record not yet saved excludes only
    ''' a row with id 0.
    ''' </summary>
    Public Function GetDuplicateLanguages(id As Integer, name As String) As DataTable
        Dim mySQL As String = "Select * From vwLanguage Where id<>@id And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim myCommand As New SqlClient.SqlCommand(mySQL, _connection)
        myCommand.CommandTimeout = _sqlCommandTimeout
        myCommand.Parameters.Clear()
        myCommand.Parameters.AddWithValue("@id", id)
        myCommand.Parameters.AddWithValue("@name", name)
        Dim da As New SqlDataAdapter
        da.SelectCommand = myCommand
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt

    End Function
    ''' <summary>
    ''' Owner, creator and last modifier are all set to the current user, and language.OwnerID is
    ''' ignored. isActive and the dates are not supplied by this statement.
    ''' </summary>
    Public Function InsertLanguage(language As Language) As Libraries.ReturnItem
        Dim myObjects As New Bals.Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = myObjects.GetIdByName("Language")
        Dim newID As Integer
        Dim mySQL As String

        mySQL = "Insert Into [Language] (name,[description],ownerID,createdByID,lastModifiedByID,label)"
        mySQL += " Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label);"
        Try
        _connection.Open()
        Dim myCommand As New SqlCommand(mySQL, _connection)
        myCommand.CommandTimeout = _sqlCommandTimeout
        myCommand.Parameters.Clear()
        myCommand.Parameters.AddWithValue("@name", language.Name)
        myCommand.Parameters.AddWithValue("@description", language.Description)
        myCommand.Parameters.AddWithValue("@ownerID", _currentuserID)
        myCommand.Parameters.AddWithValue("@createdByID", _currentuserID)
        myCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        myCommand.Parameters.AddWithValue("@label", language.Label)

        ' Appending SELECT SCOPE_IDENTITY() to the same batch returns the identity created by this
        ' insert. ExecuteScalar returns it as an Object, which is narrowed to Integer on
        ' assignment.
        myCommand.CommandText &= "Select SCOPE_IDENTITY();"
        newID = myCommand.ExecuteScalar
        Finally
        _connection.Close()
        End Try
        ' After the insert, reads back the stored field values and logs them as history with
        ' Nothing as the earlier data, since the record has no previous state. The history result
        ' is not used; success depends only on newID > 0.
        Dim myFieldValues As List(Of Bals.Objects.RecordFieldValue) = myObjects.GetRecordFieldValue(objectID, newID)
        Dim myReturnItem_ObjectRecordFieldHistory As Libraries.ReturnItem = myObjects.InsertObjectRecordFieldHistories(myFieldValues, Nothing)
        Return New Libraries.ReturnItem(newID > 0, "", newID)

    End Function

    Public Function UpdateLanguage(language As Bals.Language) As Libraries.ReturnItem
        Dim myObjects As New Bals.Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = myObjects.GetIdByName("Language")
        Dim myFieldValues As List(Of Bals.Objects.RecordFieldValue)
        ' This snapshot is taken before the update runs, so that the history written afterwards
        ' can compare old values with new ones.
        Dim myRecordObjectDatas As List(Of Bals.Objects.RecordObjectData) = myObjects.GetRecordObjectData(objectID, language.ID)

        Dim mySQL As String

        mySQL = "Update [Language] Set" _
            & " name=@name," _
            & "[description]=@description," _
            & "ownerID=ISNULL(@ownerID,ownerID)," _
            & "lastModifiedByID=@lastModifiedByID," _
            & "lastModifiedDate=@lastModifiedDate," _
            & "label=@label," _
            & "isActive=@isActive" _
            & " Where ID=@ID;"
        Try
        _connection.Open()
        Dim myCommand As New SqlCommand(mySQL, _connection)
        myCommand.CommandTimeout = _sqlCommandTimeout
        myCommand.Parameters.Clear()
        myCommand.Parameters.AddWithValue("@ID", language.ID)
        myCommand.Parameters.AddWithValue("@name", language.Name)
        myCommand.Parameters.AddWithValue("@description", language.Description)
        If language.OwnerID > 0 Then
            myCommand.Parameters.AddWithValue("@ownerID", language.OwnerID)
        Else
            myCommand.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        myCommand.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modification time comes from the application's clock in UTC, not from the database.
        myCommand.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        myCommand.Parameters.AddWithValue("@label", language.Label)
        ' IIf returns an Object, either 1 or 0, for the isActive column.
        myCommand.Parameters.AddWithValue("@isActive", IIf(language.IsActive, 1, 0))

        myCommand.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        myFieldValues = myObjects.GetRecordFieldValue(objectID, language.ID)
        ' Passing the earlier snapshot along with the fresh values lets Objects record which
        ' fields changed.
        Dim myReturnItem_ObjectRecordFieldHistory As Libraries.ReturnItem = myObjects.InsertObjectRecordFieldHistories(myFieldValues, myRecordObjectDatas)
        ' Success reflects only language.ID > 0, not the number of rows the update affected.
        Return New Libraries.ReturnItem(language.ID > 0, "", language.ID)

    End Function

    Public Function DeleteLanguage(ID As Integer) As Libraries.ReturnItem
        Dim myIDs As New List(Of Integer)
        myIDs.Add(ID)
        Return DeleteLanguages(myIDs)

    End Function

    ''' <summary>
    ''' An empty list returns success without running any query. Errors are caught: the message
    ''' carries the full exception text, the connection is closed if it is still open, and the
    ''' result is False.
    ''' </summary>
    Public Function DeleteLanguages(IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim myReturn As Boolean = True
        Dim myMessage As String = ""
        If IDs.Count > 0 Then

            Dim myIDs As New List(Of String)
            For Each myID As Integer In IDs
                ' Each Integer is converted to a string when added, so the IN list holds only
                ' digits and commas. Example: IDs 3 and 7 give "Delete From [Language] Where ID In
                ' (3,7);".
                myIDs.Add(myID)
            Next
            Dim mySQL As String = "Delete From [Language] Where ID In (" & String.Join(",", myIDs.ToArray) & ");"
            Try
                _connection.Open()
                Dim myCommand As New SqlClient.SqlCommand(mySQL, _connection)
                myCommand.CommandTimeout = _sqlCommandTimeout
                myCommand.ExecuteNonQuery()
                _connection.Close()
                myReturn = True
            Catch ex As Exception
                myMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                myReturn = False
            End Try

        End If
        Return New Libraries.ReturnItem(myReturn, myMessage)

    End Function

    ''' <summary>
    ''' Runs the stored procedure spCleanUpLanguageTranslation with the language and the current
    ''' user. Success means the first column of the first row it returns is greater than 0. If it
    ''' returns no rows, ExecuteScalar gives Nothing, which becomes 0 and is reported as failure.
    ''' </summary>
    Public Function CleanUpTranslation(languageID As Integer) As Libraries.ReturnItem
        Dim mySql As String
        mySql = "spCleanUpLanguageTranslation"
        Dim myID As Integer
        Try
        _connection.Open()
        Dim myCommand As New SqlCommand(mySql, _connection)

        myCommand.CommandTimeout = _sqlCommandTimeout
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.Parameters.Clear()
        myCommand.Parameters.AddWithValue("@LanguageID", languageID)
        myCommand.Parameters.AddWithValue("@UserID", _currentuserID)
        myID = myCommand.ExecuteScalar
        Finally
        _connection.Close()
        End Try
        Return New Libraries.ReturnItem(myID > 0, "", myID)


    End Function

End Class
