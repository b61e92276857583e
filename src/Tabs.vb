Imports System.Data.SqlClient
Imports Core.Libraries


''' <summary>
''' Data access for tab records. Reads go either through the shared Objects record query for
''' "Tab" (GetTabs, GetTab, GetSelectorTabs) or through direct queries on vwTab. Inserts,
''' updates and deletes run SQL against the Tab table on this instance's single connection,
''' opening and closing it each time. After an insert or update, the record's field values are
''' fetched through Objects and written to the field history, which is why UpdateTab reads the
''' old values before changing the row. The Tab class calls GetTab to load itself and is handed
''' back to InsertTab and UpdateTab.
''' </summary>
Public Class Tabs
    Inherits BaseBal

    ' Variables Declarations
#Region "Variable Declarations"
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' The timeout is in seconds and applies to every command built directly in this class, but
    ''' not to the Objects queries.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
#End Region

#Region "Public Properties"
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

#Region "Constructor"
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

    ''' <summary>
    ''' All Objects-based reads pass through here. selectString, whereString and orderbystring
    ''' are forwarded as given, and the values are supplied in whereParams.
    ''' </summary>
    Public Function GetTabs(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("Tab", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>
    ''' Tab.OnLoad relies on a Nothing result to mark a tab as not found.
    ''' </summary>
    Public Function GetTab(ByVal ID As Integer) As DataRow
        Dim whereClauseString As New List(Of String)
        whereClauseString.Add("ID=@ID")
        Dim whereParamsHash As New Hashtable
        whereParamsHash.Add("@ID", ID)

        Dim dt As DataTable = GetTabs("*", String.Join(" And ", whereClauseString.ToArray), whereParamsHash, "", 0, 0)

        If (dt.Rows.Count > 0) Then
            Return dt.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns only tabs whose isActive equals 1, ordered by name.
    ''' </summary>
    Public Function GetSelectorTabs() As DataTable
        Dim whereClauseString As New List(Of String)
        whereClauseString.Add("isActive=@isActive")
        Dim whereParamsHash As New Hashtable
        whereParamsHash.Add("@isActive", 1)

        Return GetTabs("*", String.Join(" And ", whereClauseString.ToArray), whereParamsHash, "name", 0, 0)
    End Function

    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Works like TabGrants.GetIdByGuID, but against vwTab: a blank GUID and an unknown
        ' GUID both give 0.
        If (Len(Trim(guID)) > 0) Then
            Dim sqlQuery As String = "Select id as myid From vwTab Where guID=@guID;"
            Dim dt As New DataTable()
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sqlQuery, _connection)
            cmd.CommandTimeout = _sqlCommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlDataAdapter()
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try

            If (dt.Rows.Count > 0) Then
                Return dt.Rows(0).Item("myid")
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the other tabs that have exactly this name, leaving out the one with the given
    ''' id. Example: if tabs 4 and 9 are both named "Sales", calling with (4, "Sales") returns
    ''' only row 9.
    ''' </summary>
    Public Function GetDuplicateTabs(ByVal id As Integer, ByVal name As String) As DataTable
        Dim sqlQuery As String = "Select * From vwTab Where id<>@id And name=@name;"
        Dim dt As New DataTable()
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sqlQuery, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", id)
        cmd.Parameters.AddWithValue("@name", name)
        Dim da As New SqlDataAdapter()
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return dt
    End Function

    Public Function InsertTab(ByVal tab As Tab) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        ' The object ID of "Tab" is looked up first because the history calls made after the
        ' insert need it.
        Dim objectID As Integer = objectsBal.GetIdByName("Tab")

        Dim sqlQuery As String = "Insert Into [Tab] (name,[description],ownerID,createdByID,lastModifiedByID,label,objectID,target,url) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@label,@objectID,@target,@url);"
        Dim newID As Integer = 0
        _connection.Open()
        Try

        Dim cmd As New SqlCommand(sqlQuery, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@name", tab.Name)
        cmd.Parameters.AddWithValue("@description", tab.Description)
        ' Owner, creator and last modifier are all set to the acting user; tab.OwnerID is not
        ' used here.
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@label", tab.Label)
        If (tab.ObjectID > 0) Then
            cmd.Parameters.AddWithValue("@objectID", tab.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@target", tab.Target)
        cmd.Parameters.AddWithValue("@url", tab.URL)
        ' Appending SELECT SCOPE_IDENTITY() puts the insert and the ID read in one batch, so
        ' ExecuteScalar returns the identity this insert generated.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
            newID = cmd.ExecuteScalar()
        Finally
            _connection.Close()
        End Try

        ' History is written after the connection is closed, with Nothing as the old values
        ' because a new record has none.
        Dim newObjectValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, newID)
        Dim historyResponse As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(newObjectValues, Nothing)

        ' Success depends on the new ID alone; for example, an identity of 15 gives a
        ' successful item carrying 15.
        Return New ReturnItem(newID > 0, "", newID)
    End Function

    Public Function UpdateTab(ByVal tab As Tab) As ReturnItem
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectsBal.GetIdByName("Tab")
        ' The old field values must be read before the update runs; otherwise the history
        ' would compare the new values with themselves.
        Dim oldObjectValues As List(Of Objects.RecordObjectData) = objectsBal.GetRecordObjectData(objectID, tab.ID)

        Dim sqlQuery As String = "Update [Tab] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,label=@label,objectID=@objectID,target=@target,url=@url,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try

        Dim cmd As New SqlCommand(sqlQuery, _connection)
        cmd.CommandTimeout = _sqlCommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", tab.ID)
        cmd.Parameters.AddWithValue("@name", tab.Name)
        cmd.Parameters.AddWithValue("@description", tab.Description)
        If (tab.OwnerID > 0) Then
            cmd.Parameters.AddWithValue("@ownerID", tab.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' The modified date comes from the application clock in UTC, not from the database.
        cmd.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        cmd.Parameters.AddWithValue("@label", tab.Label)
        If (tab.ObjectID > 0) Then
            cmd.Parameters.AddWithValue("@objectID", tab.ObjectID)
        Else
            cmd.Parameters.AddWithValue("@objectID", System.DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@target", tab.Target)
        cmd.Parameters.AddWithValue("@url", tab.URL)
        cmd.Parameters.AddWithValue("@isActive", IIf(tab.IsActive, 1, 0))
        cmd.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try

        Dim newObjectValues As List(Of Objects.RecordFieldValue) = objectsBal.GetRecordFieldValue(objectID, tab.ID)
        Dim historyResponse As ReturnItem = objectsBal.InsertObjectRecordFieldHistories(newObjectValues, oldObjectValues)

        ' Success depends on tab.ID alone, not on how many rows the update touched.
        Return New ReturnItem(tab.ID > 0, "", tab.ID)
    End Function

    ''' <summary>
    ''' Wraps the single ID in a list so that one delete path serves both cases.
    ''' </summary>
    Public Function DeleteTab(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)
        Return DeleteTabs(IDs)
    End Function

    ''' <summary>
    ''' Deletes every listed tab in one statement, and an empty list runs nothing and reports
    ''' success. Example: IDs 3 and 7 produce "Delete From [Tab] Where ID In (3,7);". No field
    ''' history is written for deletes.
    ''' </summary>
    Public Function DeleteTabs(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim ok As Boolean = True
        Dim errorMessage As String = ""
        If (IDs.Count > 0) Then
            Dim idStrings As New List(Of String)
            For Each ID As Integer In IDs
                ' The IDs are Integers, so each one converts to plain digits before the join.
                idStrings.Add(CStr(ID))
            Next
            'execute query
            Dim strQuery As String = "Delete From [Tab] Where ID In (" & String.Join(",", idStrings.ToArray()) & ");"
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(strQuery, _connection)
                cmd.CommandTimeout = _sqlCommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                ok = True
            Catch ex As Exception
                errorMessage = ex.ToString()
                If (_connection.State = ConnectionState.Open) Then
                    _connection.Close()
                End If
                ok = False
            End Try
        End If
        Return New ReturnItem(ok, errorMessage)
    End Function

    Public Enum Names
        Home = 0
    End Enum

End Class
