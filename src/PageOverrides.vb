Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Data access for page overrides. Listing goes through the shared Objects query builder, and
''' lookups by GUID or by object and type are direct parameterised queries on vwPageOverride. Insert
''' and update write the PageOverride table and then log field history, and deletes remove rows by
''' ID list.
''' </summary>
Public Class PageOverrides
    Inherits BaseBal

#Region "Properties"
    ''' <summary>
    ''' One connection per instance. The direct-query methods open it and close it around each
    ''' command; the list methods go through Objects and do not touch it.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Seconds applied as CommandTimeout to every command this class builds itself, so 1200 is 20
    ''' minutes. It is not passed to Objects, so listing is unaffected.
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
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Stores the connection details only; no query runs here.
    ''' </summary>
    Public Sub New(connectionString As String, currentuserID As Integer)
        MyBase.New()
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Will return a DataTable of pageoverrides.
    ''' </summary>
    ''' <param name="selectString">The string for the select sql statement, default is *.</param>
    ''' <param name="whereString">The string for the filtering of the view, default is empty.</param>
    ''' <param name="whereParams">A hashtable of the where parameters as key (string - the parameter) value (object - the value) pairs.</param>
    ''' <param name="orderbystring">The string for the sorting of the view, default is empty.</param>
    ''' <param name="startRowNumber">Set start row to limit records returned, default is 0.</param>
    ''' <param name="endRowNumber">Set end row to limit records returned, default is 0.</param>
    ''' <returns>Datatable - table of records from the sql view vwPageOverride.</returns>
    Public Function GetPageOverrides(Optional selectString As String = "*", _
                                Optional whereString As String = "", _
                                Optional whereParams As Hashtable = Nothing, _
                                Optional orderbystring As String = "", _
                                Optional startRowNumber As Integer = 0, _
                                Optional endRowNumber As Integer = 0 _
                                ) As DataTable
        ' Delegates to Objects.GetObjectRecords under the object name "PageOverride". The where
        ' text and hashtable must agree, for example "ID=@ID" with key "@ID". The two trailing
        ' empty strings are passed as they stand.
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("PageOverride", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Returns pageoverride data for given parameters as a row in a datatable. If no records exist then null is returned.
    ''' </summary>
    ''' <param name="ID">Id.</param>
    ''' <returns>DataRow - row in a datatable.</returns>
    Public Function GetPageOverride(ID As Integer) As DataRow
        ' Conditions are kept in a list and joined with " And "; with one entry the result is just
        ' "ID=@ID", and the ID travels as a parameter.
        Dim listwhere As New List(Of String)
        listwhere.Add("ID=@ID")
        Dim whereparams As New Hashtable
        whereparams.Add("@ID", ID)
        ' No order or row limit is given, so if several rows matched, the first one returned wins.
        Dim dt As DataTable = GetPageOverrides("*", Join(listwhere.ToArray, " And "), whereparams)
        'Check for a record
        If dt.Rows.Count > 0 Then
            ' The row stays attached to its DataTable; PageOverride.OnLoad reads its columns by
            ' name.
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function
#End Region

#Region "Selector related methods"
    ''' <summary>
    ''' Will return a DataTable of pageoverrides suitable for a selector.
    ''' </summary>
    ''' <returns>Datatable - table of records from the sql view vwPageOverride.</returns>
    Public Function GetSelectorPageOverrides() As DataTable
        Dim listWhere As New List(Of String)
        ' Lists only active records, sorted by name.
        listWhere.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        ' The value 1 is compared against the isActive column.
        whereParams.Add("@isActive", 1)
        Return GetPageOverrides("*", Join(listWhere.ToArray, " And "), whereParams, "name")
    End Function
#End Region

#Region "Other Methods"

    ''' <summary>
    ''' Returns id for given guid, zero otherwise.
    ''' </summary>
    ''' <param name="guID">Guid.</param>
    ''' <returns>Integer - Id.</returns>
    Public Function GetIdByGuID(guID As String) As Integer
        ' Nothing, blank or whitespace-only GUIDs skip the query and fall through to 0.
        If Len(Trim(guID)) > 0 Then
            ' The alias myid is the column name read back below.
            Dim sql As String = "Select id as myid From vwPageOverride Where guID=@guID;"
            _connection.Open()
            Dim cm As New SqlClient.SqlCommand(sql, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable()
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cm
            ' Fill runs on the connection opened above, which is closed right after, before the
            ' result is checked.
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            'Check for a record
            If dt.Rows.Count > 0 Then
                ' If several rows share the GUID, the first one is used.
                Return CInt(dt.Rows(0).Item("myid"))
            End If
        End If
        ' Zero is the not-found value, so a missing GUID and a blank GUID look the same to
        ' callers.
        Return 0
    End Function

    ''' <summary>
    ''' Given a objectGuID and type return a record instance.
    ''' </summary>
    ''' <param name="objectGuID">ObjectGuID.</param>
    ''' <param name="type">Type.</param>
    ''' <returns>PageOverride - record instance.</returns>
    Public Function GetRecord(objectGuID As String, type As String) As PageOverride
        ' Only type is checked for blank; a blank type returns an empty instance without querying,
        ' while objectGuID goes to the query as given.
        If Len(Trim(type)) > 0 Then
            ' Matches on the linked object's GUID from the view plus the override type; only the
            ' first match's ID is used.
            Dim sql As String = "Select id as myid From vwPageOverride Where object__GuID=@objectGuID And type=@type;"
            Dim dt As New DataTable()
            _connection.Open()
            Try
            Dim cm As New SqlClient.SqlCommand(sql, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@objectGuID", objectGuID)
            cm.Parameters.AddWithValue("@type", type)
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cm
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try

            'Check for a record
            If dt.Rows.Count > 0 Then
                ' Constructing with the found ID runs a second query through GetPageOverride to
                ' fill every field.
                Return New PageOverride(CInt(dt.Rows(0).Item("myid")), _connectionString, _currentuserID)
            End If
        End If
        ' No match or a blank type yields an unloaded instance with ID 0, never Nothing, so
        ' callers check ID instead of testing for null.
        Return New PageOverride(_connectionString, _currentuserID)
    End Function

    ''' <summary>
    ''' Given name return duplicate records if any.
    ''' </summary>
    ''' <param name="id">Id.</param>
    ''' <param name="name">Name.</param>
    ''' <returns>Datatable - duplicate records.</returns>
    Public Function GetDuplicatePageOverrides(id As Integer, name As String) As DataTable
        ' Excluding id lets a record's name be checked against all other records. Pass 0 for a
        ' record not yet saved.
        Dim sql As String = "Select * From vwPageOverride Where id<>@id And name=@name;"
        Dim dt As New DataTable()
        _connection.Open()
        Try
        Dim cm As New SqlClient.SqlCommand(sql, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@id", id)
        cm.Parameters.AddWithValue("@name", name)
        Dim da As New SqlClient.SqlDataAdapter
        da.SelectCommand = cm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        ' An empty table means no other record has this name.
        Return dt
    End Function

    ''' <summary>
    ''' Inserts record into table pageoverride.
    ''' </summary>
    ''' <param name="pageoverride">PageOverride instance object.</param>
    ''' <returns>Returns ReturnItem instance object.</returns>
    Public Function InsertPageOverride(pageoverride As PageOverride) As ReturnItem

        'Log start
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object ID for "PageOverride" is looked up before the insert and used afterwards to
        ' read back the new row's field values for history.
        Dim objectID As Integer = objectsBal.GetIdByName("PageOverride")

        ' Only these columns are written; guID, the dates, isActive and isDeleted are not in the
        ' insert list.
        Dim sql As String = "Insert Into [PageOverride] (name,[description],ownerID,createdByID,lastModifiedByID,objectID,[type],url) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@type,@url);"
        _connection.Open()
        Dim cm As New SqlClient.SqlCommand(sql, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@name", pageoverride.Name)
        cm.Parameters.AddWithValue("@description", pageoverride.Description)
        ' Owner, creator and last modifier are all the current user; the instance's OwnerID is not
        ' used here.
        cm.Parameters.AddWithValue("@ownerID", _currentuserID)
        cm.Parameters.AddWithValue("@createdByID", _currentuserID)
        cm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' An ObjectID of 0 or less is stored as NULL rather than 0.
        If pageoverride.ObjectID > 0 Then
            cm.Parameters.AddWithValue("@objectID", pageoverride.ObjectID)
        Else
            cm.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        cm.Parameters.AddWithValue("@type", pageoverride.Type)
        cm.Parameters.AddWithValue("@url", pageoverride.URL)

        'Add in select for newID after cm.Parameters
        cm.CommandText &= "Select SCOPE_IDENTITY();"

        ' SCOPE_IDENTITY was appended to the command text after the parameters were added, so one
        ' batch inserts the row and returns its new identity. ExecuteScalar returns that value as
        ' a decimal, and CInt converts it.
        Dim newID As Integer
        Try
            newID = CInt(cm.ExecuteScalar())
        Finally
            ' The connection is closed before history logging, which goes through Objects.
            _connection.Close()
        End Try

        'Log record field values
        Dim recordFieldValues = objectsBal.GetRecordFieldValue(objectID, newID)
        ' Nothing is passed as the earlier data because a new record has no prior state.
        ' historyResult is not checked, so the return value reflects only the insert.
        Dim historyResult = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, Nothing)

        'Return the result
        Return New ReturnItem(newID > 0, "", newID)
    End Function

    ''' <summary>
    ''' Updates record in table pageoverride.
    ''' </summary>
    ''' <param name="pageoverride">PageOverride instance object.</param>
    ''' <returns>Returns ReturnItem instance object.</returns>
    Public Function UpdatePageOverride(pageoverride As PageOverride) As ReturnItem

        'Log start
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object ID is needed twice: to read the record's before-values in the next step,
        ' before the update runs, and to read the after-values once it has finished.
        Dim objectID As Integer = objectsBal.GetIdByName("PageOverride")

        'Log history data
        Dim recordData = objectsBal.GetRecordObjectData(objectID, pageoverride.ID)

        'Execute sql using pageoverride parameter data
        Dim sql As String = "Update [PageOverride] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID,[type]=@type,url=@url,isActive=@isActive Where ID=@ID;"
        ' Rewrites lastModifiedDate and isActive along with the editable fields; createdByID,
        ' createdDate and guID are left as they are.
        _connection.Open()
        Try
        Dim cm As New SqlClient.SqlCommand(sql, _connection)
        cm.CommandTimeout = _sqlCommandTimeout
        cm.Parameters.Clear()
        cm.Parameters.AddWithValue("@ID", pageoverride.ID)
        cm.Parameters.AddWithValue("@name", pageoverride.Name)
        cm.Parameters.AddWithValue("@description", pageoverride.Description)
        ' Unlike insert, the owner here comes from the instance rather than the current user.
        If (pageoverride.OwnerID > 0) Then
            cm.Parameters.AddWithValue("@ownerID", pageoverride.OwnerID)
        Else
            cm.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' Uses this machine's UTC clock, consistent with the UTC defaults in PageOverride.
        cm.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        ' Same rule as insert: 0 or less is stored as NULL.
        If (pageoverride.ObjectID > 0) Then
            cm.Parameters.AddWithValue("@objectID", pageoverride.ObjectID)
        Else
            cm.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        cm.Parameters.AddWithValue("@type", pageoverride.Type)
        cm.Parameters.AddWithValue("@url", pageoverride.URL)
        ' IIf turns the Boolean into 1 or 0 for the isActive column.
        cm.Parameters.AddWithValue("@isActive", IIf(pageoverride.IsActive, 1, 0))
        ' The count of rows affected is not checked. An ID with no row still reaches the history
        ' step and is reported as success when it is above 0.
        cm.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try

        'Log record field values
        Dim recordFieldValues = objectsBal.GetRecordFieldValue(objectID, pageoverride.ID)
        ' The before-values read earlier go in with the after-values read now. The history result
        ' is not checked.
        Dim historyResult = objectsBal.InsertObjectRecordFieldHistories(recordFieldValues, recordData)

        'Return the result
        Return New ReturnItem(pageoverride.ID > 0, "", pageoverride.ID)
    End Function

    ''' <summary>
    ''' Deletes a record from pageoverride.
    ''' </summary>
    ''' <param name="ID">Id.</param>
    ''' <returns>Returns ReturnItem instance object.</returns>
    Public Function DeletePageOverride(ID As Integer) As ReturnItem
        ' Wraps the single ID in a list so single and bulk deletes share one path.
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeletePageOverrides(IDs)
    End Function

    ''' <summary>
    ''' Deletes records from pageoverride in list.
    ''' </summary>
    ''' <param name="IDs">List of Integer - Id list.</param>
    ''' <returns>Returns ReturnItem instance object.</returns>
    Public Function DeletePageOverrides(IDs As List(Of Integer)) As ReturnItem
        ' Result starts True, so an empty list runs no SQL and returns success with an empty
        ' message.
        Dim result As Boolean = True
        Dim returnMessage As String = ""
        If IDs.Count > 0 Then
            Dim listIDs As New List(Of String)
            For Each id As Integer In IDs
                ' Each Integer becomes its digits, so the IN list holds only numbers; for example,
                ' [3, 7] gives "Delete From [PageOverride] Where ID In (3,7);".
                listIDs.Add(CStr(id))
            Next
            Dim sql As String = "Delete From [PageOverride] Where ID In (" & Join(listIDs.ToArray, ",") & ");"
            Try
                _connection.Open()
                Dim cm As New SqlClient.SqlCommand(sql, _connection)
                cm.CommandTimeout = _sqlCommandTimeout
                ' Rows are removed outright rather than flagged with isDeleted; IDs with no
                ' matching row raise no error.
                cm.ExecuteNonQuery()
                _connection.Close()
                result = True
            Catch ex As Exception
                ' The full exception text, including the stack trace, is returned as the message.
                ' The connection is closed only if it was left open.
                returnMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                result = False
            End Try
        End If
        ' Deletes return only the outcome and the message; no ID is passed.
        Return New ReturnItem(result, returnMessage)
    End Function

#End Region

End Class
