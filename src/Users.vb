Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Data
Imports System.Web
Imports Core.Libraries
Imports Core.Enums

''' <summary>
''' Each public method opens the shared _connection for one command and closes it again before
''' returning. Validation, transactions, field history, login history and list views are handed
''' to helper business objects. Each helper is built from the same connection string and acting
''' user ID, so all work runs against one database on behalf of one user.
''' </summary>
Public Class Users
    Inherits BaseBal

    '**********************************
    '   Objects
    '**********************************
    Public Enum SummaryListViewUpdateModes
        None
        Always
        Hourly
    End Enum

    Public Enum RecordAccessModes
        Read
        Update
        Delete
    End Enum
    '**********************************
    '   Classes
    '**********************************
    Public Class CallCenterAccess
        Private _ID As Integer = 0
        Private _callcenterID As Integer = 0
        Private _callcenter__Name As String = ""
        Private _callcenter__Code As String = ""
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property CallCenterID() As Integer
            Get
                Return (_callcenterID)
            End Get
            Set(ByVal Value As Integer)
                _callcenterID = Value
            End Set
        End Property
        Public Property CallCenter__Name() As String
            Get
                Return (_callcenter__Name)
            End Get
            Set(ByVal Value As String)
                _callcenter__Name = Value
            End Set
        End Property
        Public Property CallCenter__Code() As String
            Get
                Return (_callcenter__Code)
            End Get
            Set(ByVal Value As String)
                _callcenter__Code = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Sets only the two IDs. Name and code stay empty strings until assigned, so no
        ''' property ever returns Nothing unless a caller sets it.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, ByVal callcenterID As Integer)
            _ID = ID
            _callcenterID = callcenterID
        End Sub
    End Class

    ''' <summary>
    ''' Holds one app grant. IDs and order default to 0, strings to empty and IsHidden to False,
    ''' so a grant built with New() carries no Nothing strings.
    ''' </summary>
    Public Class AppGrant
        Private _ID As Integer = 0
        Private _appID As Integer = 0
        Private _app__Name As String = ""
        Private _app__Label As String = ""
        Private _app__Target As String = ""
        Private _app__URL As String = ""
        Private _order As Integer = 0
        Private _isHidden As Boolean = False
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property AppID() As Integer
            Get
                Return (_appID)
            End Get
            Set(ByVal Value As Integer)
                _appID = Value
            End Set
        End Property
        Public Property App__Name() As String
            Get
                Return (_app__Name)
            End Get
            Set(ByVal Value As String)
                _app__Name = Value
            End Set
        End Property
        Public Property App__Label() As String
            Get
                Return (_app__Label)
            End Get
            Set(ByVal Value As String)
                _app__Label = Value
            End Set
        End Property
        Public Property App__Target() As String
            Get
                Return (_app__Target)
            End Get
            Set(ByVal Value As String)
                _app__Target = Value
            End Set
        End Property
        Public Property App__URL() As String
            Get
                Return (_app__URL)
            End Get
            Set(ByVal Value As String)
                _app__URL = Value
            End Set
        End Property
        Public Property [Order]() As Integer
            Get
                Return (_order)
            End Get
            Set(ByVal Value As Integer)
                _order = Value
            End Set
        End Property
        Public Property IsHidden() As Boolean
            Get
                Return (_isHidden)
            End Get
            Set(ByVal Value As Boolean)
                _isHidden = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' appID is declared As String and converted to Integer on assignment. A numeric string
        ''' such as "12" stores 12, and a non-numeric string throws InvalidCastException here.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, appID As String)
            _ID = ID
            _appID = appID
        End Sub
    End Class
    ''' <summary>
    ''' Same shape and defaults as AppGrant, for one tab grant.
    ''' </summary>
    Public Class TabGrant
        Private _ID As Integer = 0
        Private _tabID As Integer = 0
        Private _tab__Name As String = ""
        Private _tab__Label As String = ""
        Private _tab__Target As String = ""
        Private _tab__URL As String = ""
        Private _order As Integer = 0
        Private _isHidden As Boolean = False
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property TabID() As Integer
            Get
                Return (_tabID)
            End Get
            Set(ByVal Value As Integer)
                _tabID = Value
            End Set
        End Property
        Public Property Tab__Name() As String
            Get
                Return (_tab__Name)
            End Get
            Set(ByVal Value As String)
                _tab__Name = Value
            End Set
        End Property
        Public Property Tab__Label() As String
            Get
                Return (_tab__Label)
            End Get
            Set(ByVal Value As String)
                _tab__Label = Value
            End Set
        End Property
        Public Property Tab__Target() As String
            Get
                Return (_tab__Target)
            End Get
            Set(ByVal Value As String)
                _tab__Target = Value
            End Set
        End Property
        Public Property Tab__URL() As String
            Get
                Return (_tab__URL)
            End Get
            Set(ByVal Value As String)
                _tab__URL = Value
            End Set
        End Property
        Public Property [Order]() As Integer
            Get
                Return (_order)
            End Get
            Set(ByVal Value As Integer)
                _order = Value
            End Set
        End Property
        Public Property IsHidden() As Boolean
            Get
                Return (_isHidden)
            End Get
            Set(ByVal Value As Boolean)
                _isHidden = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' tabID is converted from String to Integer as in AppGrant. "7" stores 7, and text
        ''' that isn't a number throws InvalidCastException.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, tabID As String)
            _ID = ID
            _tabID = tabID
        End Sub
    End Class
    ''' <summary>
    ''' Holds one permission grant with an ID, the permission ID and a name that defaults to an
    ''' empty string.
    ''' </summary>
    Public Class PermissionGrant
        Private _ID As Integer = 0
        Private _permissionID As Integer = 0
        Private _permission__Name As String = ""
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property PermissionID() As Integer
            Get
                Return (_permissionID)
            End Get
            Set(ByVal Value As Integer)
                _permissionID = Value
            End Set
        End Property
        Public Property Permission__Name() As String
            Get
                Return (_permission__Name)
            End Get
            Set(ByVal Value As String)
                _permission__Name = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' permissionID is converted from String to Integer on assignment, so it must hold
        ''' digits or the constructor throws.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, permissionID As String)
            _ID = ID
            _permissionID = permissionID
        End Sub
    End Class
    ''' <summary>
    ''' Holds create, read, update and delete flags for one object. All four start as False, so
    ''' a grant built with New() reports no rights until they are set.
    ''' </summary>
    Public Class ObjectGrant
        Private _ID As Integer = 0
        Private _objectID As Integer = 0
        Private _object__Name As String = ""
        Private _create As Boolean = False
        Private _read As Boolean = False
        Private _update As Boolean = False
        Private _delete As Boolean = False
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property ObjectID() As Integer
            Get
                Return (_objectID)
            End Get
            Set(ByVal Value As Integer)
                _objectID = Value
            End Set
        End Property
        Public Property Object__Name() As String
            Get
                Return (_object__Name)
            End Get
            Set(ByVal Value As String)
                _object__Name = Value
            End Set
        End Property
        Public Property [Create]() As Boolean
            Get
                Return (_create)
            End Get
            Set(ByVal Value As Boolean)
                _create = Value
            End Set
        End Property
        Public Property Read() As Boolean
            Get
                Return (_read)
            End Get
            Set(ByVal Value As Boolean)
                _read = Value
            End Set
        End Property
        Public Property [Update]() As Boolean
            Get
                Return (_update)
            End Get
            Set(ByVal Value As Boolean)
                _update = Value
            End Set
        End Property
        Public Property [Delete]() As Boolean
            Get
                Return (_delete)
            End Get
            Set(ByVal Value As Boolean)
                _delete = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        ''' <summary>
        ''' objectID is converted from String to Integer as in the other grant classes. The four
        ''' flags are stored exactly as passed.
        ''' </summary>
        Public Sub New(ByVal ID As Integer, objectID As String, [create] As Boolean, [read] As Boolean, [update] As Boolean, [delete] As Boolean)
            _ID = ID
            _objectID = objectID
            _create = [create]
            _read = [read]
            _update = [update]
            _delete = [delete]
        End Sub
    End Class
    ''' <summary>
    ''' Carries one list view's record count for a user. GetSummaryListViews fills only
    ''' ListViewID and ListView__Criteria__Condition before passing a list of these to
    ''' SetupListViewRecordCountUsages. That method reads nothing else from them.
    ''' </summary>
    Public Class ListViewRecordCountUsage
        Private _ID As Integer = 0
        Private _listviewID As Integer = 0
        Private _recordCount As Integer = 0
        Private _listview__Name As String = ""
        Private _listview__Label As String = ""
        Private _listview__Criteria__Condition As String = ""
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property ListViewID() As Integer
            Get
                Return (_listviewID)
            End Get
            Set(ByVal Value As Integer)
                _listviewID = Value
            End Set
        End Property
        Public Property RecordCount() As Integer
            Get
                Return (_recordCount)
            End Get
            Set(ByVal Value As Integer)
                _recordCount = Value
            End Set
        End Property
        Public Property ListView__Name() As String
            Get
                Return (_listview__Name)
            End Get
            Set(ByVal Value As String)
                _listview__Name = Value
            End Set
        End Property
        Public Property ListView__Label() As String
            Get
                Return (_listview__Label)
            End Get
            Set(ByVal Value As String)
                _listview__Label = Value
            End Set
        End Property
        ''' <summary>
        ''' SetupListViewRecordCountUsages joins a list view's criteria conditions with this
        ''' value. Anything other than "and" or "or", after trimming and ignoring case, is
        ''' replaced by AND.
        ''' </summary>
        Public Property ListView__Criteria__Condition() As String
            Get
                Return (_listview__Criteria__Condition)
            End Get
            Set(ByVal Value As String)
                _listview__Criteria__Condition = Value
            End Set
        End Property
        Public Sub New()

        End Sub
        Public Sub New(ByVal ID As Integer, listviewID As Integer)
            _ID = ID
            _listviewID = listviewID
        End Sub
    End Class

    ''' <summary>
    ''' Holds one record reference. Integer IDs default to 0 and the GUID, name and label
    ''' strings default to empty.
    ''' </summary>
    Public Class RecordUsage
        Private _ID As Integer = 0
        Private _objectID As Integer = 0
        Private _recordID As Integer = 0
        Private _object__GuID As String = ""
        Private _object__Name As String = ""
        Private _record__GuID As String = ""
        Private _record__Name As String = ""
        Private _record__Label As String = ""
        Public Property ID() As Integer
            Get
                Return (_ID)
            End Get
            Set(ByVal Value As Integer)
                _ID = Value
            End Set
        End Property
        Public Property ObjectID() As Integer
            Get
                Return (_objectID)
            End Get
            Set(ByVal Value As Integer)
                _objectID = Value
            End Set
        End Property
        Public Property RecordID() As Integer
            Get
                Return (_recordID)
            End Get
            Set(ByVal Value As Integer)
                _recordID = Value
            End Set
        End Property
        Public Property Object__GuID() As String
            Get
                Return (_object__GuID)
            End Get
            Set(ByVal Value As String)
                _object__GuID = Value
            End Set
        End Property
        Public Property Object__Name() As String
            Get
                Return (_object__Name)
            End Get
            Set(ByVal Value As String)
                _object__Name = Value
            End Set
        End Property
        Public Property Record__GuID() As String
            Get
                Return (_record__GuID)
            End Get
            Set(ByVal Value As String)
                _record__GuID = Value
            End Set
        End Property
        Public Property Record__Name() As String
            Get
                Return (_record__Name)
            End Get
            Set(ByVal Value As String)
                _record__Name = Value
            End Set
        End Property
        Public Property Record__Label() As String
            Get
                Return (_record__Label)
            End Get
            Set(ByVal Value As String)
                _record__Label = Value
            End Set
        End Property
        Public Sub New()

        End Sub
    End Class
    ''' <summary>
    ''' One SqlConnection serves every method of an instance, and the constructor replaces this
    ''' default with one bound to the given connection string. Each method opens and closes it
    ''' around its own command. Methods must therefore not run at the same time on one instance,
    ''' because opening an already open SqlConnection throws InvalidOperationException.
    ''' </summary>
    Private _connection As New SqlConnection()
    ''' <summary>
    ''' Kept so that every helper business object created inside the methods connects to the
    ''' same database as _connection.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Acting user ID. It is written into ownerID, createdByID and lastModifiedByID and handed
    ''' to every helper object. Login overwrites it with the matched user's ID, so later calls
    ''' on the same instance act as that user.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Applied as CommandTimeout, in seconds, to every SqlCommand built here. 1200 gives each
    ''' command twenty minutes before the provider raises a timeout exception.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    ''' <summary>
    ''' Both IDs default to 1 and can be changed through AdministratorID and GuestuserID.
    ''' </summary>
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1

    Public Property SQLCommandTimeout() As Integer
        Get
            Return (_sqlCommandTimeout)
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID() As Integer
        Get
            Return (_administratorID)
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property
    Public Property GuestuserID() As Integer
        Get
            Return (_guestuserID)
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
    ''' <summary>
    ''' The connection is created but not opened. Each method opens it only when it runs a
    ''' command.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub


    '// Returns all the rows of User X corresponding to a Given criteria
    '// ----------------------------------------------------------------
    '// Input:   String SelectString [Optional], String WhereString [Optional]
    '// Output:  Datatable
    Public Function GetUsers(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' Passes the filter, its parameters, the ordering and the row range unchanged to
        ' Objects.GetObjectRecords for the "User" object, plus two empty strings. GetUser,
        ' GetSelectorUsers and HasEditAccess build their filters as condition lists joined by
        ' " And ", with values supplied through whereParams.
        Dim modulebo As New Bals.Objects(_connectionString, _currentuserID)
        Return (modulebo.GetObjectRecords("User", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", ""))
    End Function

    '// Returns the row of the User with the given ID
    '// ----------------------------------------------------------------
    '// Input:   Integer ID
    '// Output:  DataRow
    Public Function GetUser(ByVal ID As Integer) As DataRow
        ' The filter is built as a list so more conditions could be joined later. With one
        ' entry, String.Join yields just "ID=@ID".
        Dim conditionList As New List(Of String)()
        conditionList.Add("ID=@ID")
        Dim conditionParams As New Hashtable()
        conditionParams.Add("@ID", ID)
        Dim dt As DataTable = GetUsers("*", String.Join(" And ", conditionList.ToArray()), conditionParams)
        ' Returns the first row if several match and Nothing if none does, so callers must
        ' test for Nothing before reading columns.
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0)
        End If
        Return Nothing
    End Function

    Public Function GetSelectorUsers() As DataTable
        Dim conditionList As New List(Of String)()
        ' Selects active users only, ordered by name. Passing 1 for @isActive matches rows
        ' whose isActive flag is set.
        conditionList.Add("isActive=@isActive")
        Dim conditionParams As New Hashtable()
        conditionParams.Add("@isActive", 1)
        Dim dt As DataTable = GetUsers("*", String.Join(" And ", conditionList.ToArray()), conditionParams, "name")
        Return dt
    End Function
    '// Gets the ID corresponding to the record with the given username
    '// ----------------------------------------------------------------
    '// Input:   String username
    '// Output:  Integer
    Public Function GetIdByUsername(ByVal username As String) As Integer
        ' An empty or whitespace-only username returns 0 without a query. Trim strips the
        ' spaces, so "   " counts as empty.
        If Len(Trim(username)) > 0 Then
            Dim sSql As String = "Select id as myid From vwUser Where username=@username;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@username", username)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            ' The found value is converted from the row's Object to Integer. If several rows
            ' share the username, the first row the server returns wins. A return of 0 means
            ' no user matched.
            If dt.Rows.Count > 0 Then
                Return (dt.Rows(0)("myid"))
            End If
        End If
        Return (0)
    End Function
    '// Gets the ID corresponding to the record with the given email
    '// ----------------------------------------------------------------
    '// Input:   String email
    '// Output:  Integer
    Public Function GetIdByEmail(ByVal email As String) As Integer
        ' Same flow as GetIdByUsername. A blank email returns 0 at once, a match returns the
        ' first row's ID, and no match also returns 0.
        If Len(Trim(email)) > 0 Then
            Dim sSql As String = "Select id as myid From vwUser Where email=@email;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@email", email)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return (dt.Rows(0)("myid"))
            End If
        End If
        Return (0)
    End Function
    '// Gets the ID corresponding to the record with the given guID
    '// ----------------------------------------------------------------
    '// Input:   String guID
    '// Output:  Integer
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' A blank guID returns 0 without a query. Otherwise the first matching row's ID is
        ' returned, or 0 when none matches.
        If Len(Trim(guID)) > 0 Then
            Dim sSql As String = "Select id as myid From vwUser Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@guID", guID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return (dt.Rows(0)("myid"))
            End If
        End If
        Return (0)
    End Function
    '// Gets the ID corresponding to the record with the given associated group
    '// ----------------------------------------------------------------
    '// Input:   Integer associatedGroupID
    '// Output:  Integer
    Public Function GetIdByAssciatedGroupID(ByVal associatedGroupID As Integer) As Integer
        ' Only positive group IDs are looked up. 0 or a negative value returns 0 without
        ' touching the database.
        If associatedGroupID > 0 Then
            Dim sSql As String = "Select id as myid From vwUser Where associatedGroupID=@associatedGroupID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@associatedGroupID", associatedGroupID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return (dt.Rows(0)("myid"))
            End If
        End If
        Return (0)
    End Function
    '// Gets the language ID of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  Integer
    Public Function GetLanguageID(ByVal userID As Integer) As Integer
        ' Non-positive user IDs return 0 without a query.
        If userID > 0 Then
            Dim sSql As String = "Select LanguageID From vwUser Where ID=@ID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@ID", userID)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' A NULL LanguageID arrives as DBNull, and converting DBNull to Integer throws
                ' InvalidCastException. So 0 comes back only for a missing user or a
                ' non-positive ID.
                Return (dt.Rows(0)("LanguageID"))
            End If
        End If
        Return (0)
    End Function

    '// Gets the duplicate users for the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer ID, String username
    '// Output:  DataTable
    Public Function GetDuplicateUsers(ByVal ID As Integer, ByVal username As String) As DataTable
        ' Rows with the given ID are excluded, so a saved user is compared only with other
        ' users. An empty table means no other row has this username. Matching follows the
        ' database collation, so case may or may not matter.
        Dim sSql As String = "Select * From vwUser Where id<>@id And username=@username;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@id", ID)
        cmd.Parameters.AddWithValue("@username", username)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function

    '// Gets the associated App grant of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetAppGrants(ByVal userID As Integer) As DataTable
        ' Rights come from the user's usertypeID, joined to vwAppGrant, so every user of the
        ' same type receives the same rows. Only rows whose isActive equals Statuses.Active
        ' are kept. Rows are sorted by [order] to return them in display sequence. An unknown
        ' userID gives an empty table.
        Dim sSql As String = "Select xyz.* From vwAppGrant xyz Inner Join vwUser u On u.usertypeID=xyz.usertypeID Where u.ID=@userID And xyz.isActive In (@isActive) Order By xyz.[order];"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isActive", Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function

    '// Gets the associated Tab grant of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetTabGrants(ByVal userID As Integer) As DataTable
        ' Same rule as GetAppGrants: tab rights follow the user's type, inactive grants are
        ' dropped and rows come back sorted by [order].
        Dim sSql As String = "Select xyz.* From vwTabGrant xyz Inner Join vwUser u On u.usertypeID=xyz.usertypeID Where u.ID=@userID And xyz.isActive In (@isActive) Order By xyz.[order];"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isActive", Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function

    '// Gets the associated Object grant of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetObjectGrants(ByVal userID As Integer) As DataTable
        ' Object rights follow the user's type through usertypeID, with inactive grants
        ' dropped. No Order By is given, so callers must not rely on row order.
        Dim sSql As String = "Select xyz.* From vwObjectGrant xyz Inner Join vwUser u On u.usertypeID=xyz.usertypeID Where u.ID=@userID And xyz.isActive In (@isActive);"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isActive", Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function

    '// Gets the associated permission grant of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetPermissionGrants(ByVal userID As Integer) As DataTable
        ' Permission rights follow the user's type in the same way as the other grant queries.
        ' The result is unordered and holds active grants only.
        Dim sSql As String = "Select xyz.* From vwPermissionGrant xyz Inner Join vwUser u On u.usertypeID=xyz.usertypeID Where u.ID=@userID And xyz.isActive In (@isActive);"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isActive", Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function

    '// Gets the Call Center accesses of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetCallCenterAccesses(ByVal userID As Integer) As DataTable
        ' A call centre is reachable through three group sources joined by Or. The first is
        ' the user's own associatedGroupID. The second is the associated group of the user's
        ' role. The third is the associated groups of roles reached through
        ' vwUserRoleParentHierarchyLink. Because the sources are Or-ed conditions on one
        ' table, each access row appears at most once even when several sources match it.
        ' @userID is declared once and reused in every subquery.
        Dim sSql As String = "Select xyz.* From vwCallCenterAccess xyz Where ( xyz.groupID In (Select associatedGroupID From vwUser Where ID=@userID) Or xyz.groupID In (Select associatedGroupID From vwUserRole Where ID In (Select userroleID From vwUser Where ID=@userID)) Or xyz.groupID In (Select Distinct associatedGroupID From vwUserRole Where ID In (Select Distinct LinkID From vwUserRoleParentHierarchyLink Where RecordID In (Select userroleID From vwUser Where ID=@userID)))) And xyz.isActive In (@isActive);"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isActive", Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function
    '// Gets the associated groups  of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetAssociatedGroups(ByVal userID As Integer) As DataTable
        ' Runs the stored procedure spGetUserAssociatedGroup with @UserID.
        ' SetupListViewRecordCountUsages reads its GroupID column to limit record counts to
        ' the user's groups.
        Dim sSql As String = "spGetUserAssociatedGroup"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@UserID", userID)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function
    '// Gets the record level access rights of the given user
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  DataTable
    Public Function GetUserRecordAccesses(ByVal userID As Integer, ByVal objectID As Integer, ByVal recordID As Integer, Optional ByVal filterUserKeyword As String = "") As DataTable
        ' All four arguments go to spGetUserRecordAccess. An omitted filterUserKeyword is sent
        ' as an empty string, not as NULL.
        Dim sSql As String = "spGetUserRecordAccess"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@UserID", userID)
        cmd.Parameters.AddWithValue("@ObjectID", objectID)
        cmd.Parameters.AddWithValue("@RecordID", recordID)
        cmd.Parameters.AddWithValue("@FilterUserKeyword", filterUserKeyword)
        Dim da As New SqlDataAdapter
        da.SelectCommand = cmd
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try
        Return (dt)
    End Function
    '// Confirms the login credentials of the given user
    '// ----------------------------------------------------------------
    '// Input:   String username, String password, Integer max number of login attempts allowed
    '// Output:  Integer userID, 0 on failure
    Public Function Login(ByVal username As String, ByVal password As String, ByVal securekey As String, ByVal maximumNumberOfAttempt As Integer) As Integer
        ' returnValue stays 0 for every failed path: a blank username, an unknown or inactive
        ' user, a locked account or a wrong password. Only a correct password for an unlocked
        ' active user returns the user's ID.
        Dim returnValue As Integer = 0
        If Len(Trim(username)) > 0 Then
            ' Inactive users are filtered out in SQL, so logging in as one returns 0 and
            ' writes no login history row.
            Dim sSql As String = "Select id, password, isLocked From vwUser Where username=@username And isActive=1;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@username", username)
            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            da.Fill(dt)
            Finally
            _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' From this point _currentuserID is the matched user. The login history
                ' objects created below and any later call on this instance act as that user.
                _currentuserID = dt.Rows(0)("id")
                Dim logintime As DateTime = DateTime.UtcNow
                Dim loginhistoryitem As New LoginHistory(_connectionString, _currentuserID)
                loginhistoryitem.UserID = dt.Rows(0)("id")
                loginhistoryitem.LoginTime = logintime
                ' Outside a web request, such as a background job, HttpContext.Current is
                ' Nothing. The host, URL and browser fields are then left unset instead of
                ' throwing.
                If Not HttpContext.Current Is Nothing Then
                    loginhistoryitem.HostAddress = HttpContext.Current.Request.UserHostAddress.ToString()
                    loginhistoryitem.URL = HttpContext.Current.Request.Path
                    loginhistoryitem.BrowserName = HttpContext.Current.Request.Browser.Browser
                    loginhistoryitem.BrowserType = HttpContext.Current.Request.Browser.Type
                    loginhistoryitem.BrowserVersion = HttpContext.Current.Request.Browser.Version
                    loginhistoryitem.BrowserPlatform = HttpContext.Current.Request.Browser.Platform
                End If
                Dim objectbo As New Objects(_connectionString, _currentuserID)
                ' A locked account fails even with the correct password, and its history row
                ' gets status "Locked". LockUserOnLoginFailure only ever sets isLocked to 1,
                ' so calling it here cannot unlock the account.
                If CType(dt.Rows(0)("isLocked"), Boolean) = True Then
                    loginhistoryitem.Status = "Locked"
                    LockUserOnLoginFailure(dt.Rows(0)("id"), maximumNumberOfAttempt)
                Else
                    ' The typed password is encrypted with securekey and compared with the
                    ' stored value after trimming both sides. It only matches if securekey is
                    ' the same key UpdateLoginPassword used when the password was saved.
                    If Trim(Encryptor.EncryptSecureText(password, securekey)) = Trim(dt.Rows(0)("password").ToString()) Then
                        returnValue = dt.Rows(0)("id")
                        loginhistoryitem.Status = "Success"
                        ' The login time is the same UTC value stored in the history row, so
                        ' lastLoginDate and the history entry agree.
                        UpdateLastLoginDate(returnValue, logintime)
                    Else
                        loginhistoryitem.Status = "Incorrect Password"
                        ' The lock check runs before this attempt's history row is inserted,
                        ' so it counts earlier attempts only. With maximumNumberOfAttempt 3
                        ' and no success since the last lock, the third wrong attempt sees two
                        ' failures and passes. The fourth sees three failures and locks the
                        ' account.
                        LockUserOnLoginFailure(dt.Rows(0)("id"), maximumNumberOfAttempt)
                    End If
                End If
                ' A history row is written for every matched user, whatever the outcome.
                ' LockUserOnLoginFailure looks for the "Locked" and "Success" status texts set
                ' above in these rows.
                Dim loginhistorybo As New LoginHistories(_connectionString, _currentuserID)
                Dim loginhistoryID As Integer = loginhistorybo.InsertLoginHistory(loginhistoryitem).RecordID
            End If
        End If
        Return (returnValue)
    End Function
    '// Validates User
    '// ----------------------------------------------------------------
    '// Input:   User user, ActionEvents actionevent
    '// Output:  ReturnItem
    Public Function ValidateUser(ByVal user As User, ByVal actionevent As Objects.ActionEvents) As ReturnItem
        ' This command is never executed. It serves only as a named parameter collection that
        ' GetRecordFieldValuesBySQLParameters turns into field values for the "User" object.
        ' The parameter names mirror those used by InsertUser and UpdateUser.
        Dim cmd As New SqlCommand()
        cmd.Parameters.AddWithValue("@ID", user.ID)
        cmd.Parameters.AddWithValue("@description", user.Description)
        ' Owner, creator and last modifier are always the acting user here, whatever the User
        ' object holds.
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' IIf returns Object, so each Boolean is passed as the integer 1 or 0, matching the
        ' bit values written by the insert and update statements.
        cmd.Parameters.AddWithValue("@isLocked", IIf(user.IsLocked = True, 1, 0))
        cmd.Parameters.AddWithValue("@firstname", user.Firstname)
        cmd.Parameters.AddWithValue("@lastname", user.Lastname)
        cmd.Parameters.AddWithValue("@username", user.UserName)
        cmd.Parameters.AddWithValue("@phone", user.Phone)
        cmd.Parameters.AddWithValue("@email", user.Email)
        ' Lookup IDs of 0 or below are sent as DBNull. An unset reference is then validated as
        ' empty rather than as a link to record 0. The same rule is repeated for every
        ' optional ID below.
        If user.UserTypeID > 0 Then
            cmd.Parameters.AddWithValue("@usertypeID", user.UserTypeID)
        Else
            cmd.Parameters.AddWithValue("@usertypeID", DBNull.Value)
        End If
        If user.UserRoleID > 0 Then
            cmd.Parameters.AddWithValue("@userroleID", user.UserRoleID)
        Else
            cmd.Parameters.AddWithValue("@userroleID", DBNull.Value)
        End If
        If user.CallCenterID > 0 Then
            cmd.Parameters.AddWithValue("@callcenterID", user.CallCenterID)
        Else
            cmd.Parameters.AddWithValue("@callcenterID", DBNull.Value)
        End If
        If user.AgentTypeID > 0 Then
            cmd.Parameters.AddWithValue("@agenttypeID", user.AgentTypeID)
        Else
            cmd.Parameters.AddWithValue("@agenttypeID", DBNull.Value)
        End If
        If user.ManagerID > 0 Then
            cmd.Parameters.AddWithValue("@managerID", user.ManagerID)
        Else
            cmd.Parameters.AddWithValue("@managerID", DBNull.Value)
        End If
        If user.TimeZoneID > 0 Then
            cmd.Parameters.AddWithValue("@timeZoneID", user.TimeZoneID)
        Else
            cmd.Parameters.AddWithValue("@timeZoneID", DBNull.Value)
        End If
        If user.LanguageID > 0 Then
            cmd.Parameters.AddWithValue("@languageID", user.LanguageID)
        Else
            cmd.Parameters.AddWithValue("@languageID", DBNull.Value)
        End If
        If user.LocaleID > 0 Then
            cmd.Parameters.AddWithValue("@localeID", user.LocaleID)
        Else
            cmd.Parameters.AddWithValue("@localeID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@isDeveloper", IIf(user.IsDeveloper = True, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(user.IsActive = True, 1, 0))
        Dim objectbo As New Objects(_connectionString, _currentuserID)
        ' The returned ReturnItem carries validation messages. InsertUser and UpdateUser treat
        ' any message at all as a reason not to write.
        Return (objectbo.ValidateRecordFieldValues(objectbo.GetRecordFieldValuesBySQLParameters("User", user.ID, cmd.Parameters), actionevent))
    End Function

    '// Inserts a record in the User table
    '// ----------------------------------------------------------------
    '// Input:   User User
    '// Output:  ReturnItem
    Public Function InsertUser(ByVal transactionID As Integer, ByVal user As User) As ReturnItem
        ' The transaction process starts before the insert with record ID 0, because the new
        ' ID doesn't exist yet. EvaluateTransactionProcess later receives the real ID, or 0 if
        ' nothing was inserted.
        Dim objectbo As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectbo.GetIdByName("User")
        Dim transactionDs As DataSet = objectbo.InitiateTransactionProcess(transactionID, objectID, 0, Objects.ActionEvents.Insert)
        ' The column list leaves out isActive, associatedGroupID, password and
        ' lastModifiedDate, so a new user gets whatever the table supplies for them. The
        ' password is set separately through UpdateLoginPassword.
        Dim sSql As String = "Insert Into [User] ([description],ownerID,createdByID,lastModifiedByID,isLocked,firstname,lastname,username,phone,email,usertypeID,userroleID,callcenterID,agenttypeID,managerID,timeZoneID,languageID,localeID,isDeveloper) Values (@description,@ownerID,@createdByID,@lastModifiedByID,@isLocked,@firstname,@lastname,@username,@phone,@email,@usertypeID,@userroleID,@callcenterID,@agenttypeID,@managerID,@timeZoneID,@languageID,@localeID,@isDeveloper);"
        Dim returnValue As Integer = 0
        Dim objectvalidateResult As ReturnItem = Nothing
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@description", user.Description)
        cmd.Parameters.AddWithValue("@ownerID", _currentuserID)
        cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        cmd.Parameters.AddWithValue("@isLocked", IIf(user.IsLocked = True, 1, 0))
        cmd.Parameters.AddWithValue("@firstname", user.Firstname)
        cmd.Parameters.AddWithValue("@lastname", user.Lastname)
        cmd.Parameters.AddWithValue("@username", user.UserName)
        cmd.Parameters.AddWithValue("@phone", user.Phone)
        cmd.Parameters.AddWithValue("@email", user.Email)
        If user.UserTypeID > 0 Then
            cmd.Parameters.AddWithValue("@usertypeID", user.UserTypeID)
        Else
            cmd.Parameters.AddWithValue("@usertypeID", DBNull.Value)
        End If
        If user.UserRoleID > 0 Then
            cmd.Parameters.AddWithValue("@userroleID", user.UserRoleID)
        Else
            cmd.Parameters.AddWithValue("@userroleID", DBNull.Value)
        End If
        If user.CallCenterID > 0 Then
            cmd.Parameters.AddWithValue("@callcenterID", user.CallCenterID)
        Else
            cmd.Parameters.AddWithValue("@callcenterID", DBNull.Value)
        End If
        If user.AgentTypeID > 0 Then
            cmd.Parameters.AddWithValue("@agenttypeID", user.AgentTypeID)
        Else
            cmd.Parameters.AddWithValue("@agenttypeID", DBNull.Value)
        End If
        If user.ManagerID > 0 Then
            cmd.Parameters.AddWithValue("@managerID", user.ManagerID)
        Else
            cmd.Parameters.AddWithValue("@managerID", DBNull.Value)
        End If
        If user.TimeZoneID > 0 Then
            cmd.Parameters.AddWithValue("@timeZoneID", user.TimeZoneID)
        Else
            cmd.Parameters.AddWithValue("@timeZoneID", DBNull.Value)
        End If
        If user.LanguageID > 0 Then
            cmd.Parameters.AddWithValue("@languageID", user.LanguageID)
        Else
            cmd.Parameters.AddWithValue("@languageID", DBNull.Value)
        End If
        If user.LocaleID > 0 Then
            cmd.Parameters.AddWithValue("@localeID", user.LocaleID)
        Else
            cmd.Parameters.AddWithValue("@localeID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@isDeveloper", IIf(user.IsDeveloper = True, 1, 0))
        ' Appending "Select SCOPE_IDENTITY();" makes one round trip both insert the row and
        ' return its new identity value to ExecuteScalar.
        cmd.CommandText &= "Select SCOPE_IDENTITY();"
        ' Validation runs while _connection is already open. ValidateUser builds its own
        ' Objects helper and never touches _connection, so the two don't clash. Any message at
        ' all skips the insert and leaves returnValue at 0.
        objectvalidateResult = ValidateUser(user, Objects.ActionEvents.Insert)
        If objectvalidateResult.GetMessages().Count = 0 Then
            ' SCOPE_IDENTITY comes back as a decimal, which is converted to Integer. For
            ' example, a new row with ID 42 sets returnValue to 42.
            returnValue = (cmd.ExecuteScalar())
        End If
        Finally
        _connection.Close()
        End Try
        ' Transaction evaluation and field history run even when validation failed, in which
        ' case they receive record ID 0. Transaction messages are merged with the validation
        ' messages, and success is reported only when a positive ID came back.
        Dim objecttransactionResult As ReturnItem = objectbo.EvaluateTransactionProcess(transactionID, objectID, returnValue, transactionDs)
        objectvalidateResult.AddMessages(objecttransactionResult.GetMessages())
        Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objectbo.GetRecordFieldValue(objectID, returnValue)
        ' Nothing is passed as the previous data because a newly inserted record has no
        ' earlier field values to compare.
        Dim result As ReturnItem = objectbo.InsertObjectRecordFieldHistories(recordfieldvalues, Nothing)
        Return (New ReturnItem(returnValue > 0, objectvalidateResult.GetMessages(), returnValue))
    End Function

    '// Updates the record(s) of User corresponding to the given criteria
    '// ----------------------------------------------------------------
    '// Input:   User User
    '// Output:  ReturnItem
    Public Function UpdateUser(ByVal transactionID As Integer, ByVal user As User) As ReturnItem
        Dim objectbo As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectbo.GetIdByName("User")
        ' The record's current values are captured before the update so that
        ' InsertObjectRecordFieldHistories can compare old and new values afterwards. Moving
        ' this line after ExecuteNonQuery would record no changes.
        Dim objectdata As List(Of Objects.RecordObjectData) = objectbo.GetRecordObjectData(objectID, user.ID)
        Dim transactionDs As DataSet = objectbo.InitiateTransactionProcess(transactionID, objectID, user.ID, Objects.ActionEvents.Update)
        ' The update sets lastModifiedDate to the current UTC time. It leaves createdByID,
        ' password and lastLoginDate untouched, so those stay as they were.
        Dim sSql As String = "Update [User] Set [description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,isLocked=@isLocked,firstname=@firstname,lastname=@lastname,username=@username,phone=@phone,email=@email,usertypeID=@usertypeID,userroleID=@userroleID,callcenterID=@callcenterID,agenttypeID=@agenttypeID,managerID=@managerID,timeZoneID=@timeZoneID,languageID=@languageID,localeID=@localeID,isDeveloper=@isDeveloper,associatedGroupID=@associatedGroupID,isActive=@isActive Where ID=@ID;"
        Dim returnValue As Integer = 0
        Dim objectvalidateResult As ReturnItem = Nothing
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@ID", user.ID)
        cmd.Parameters.AddWithValue("@description", user.Description)
        If user.OwnerID > 0 Then
            cmd.Parameters.AddWithValue("@ownerID", user.OwnerID)
        Else
            cmd.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        ' DateTime.UtcNow keeps modification times in UTC, like the login times written by
        ' Login.
        cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
        cmd.Parameters.AddWithValue("@isLocked", IIf(user.IsLocked = True, 1, 0))
        cmd.Parameters.AddWithValue("@firstname", user.Firstname)
        cmd.Parameters.AddWithValue("@lastname", user.Lastname)
        cmd.Parameters.AddWithValue("@username", user.UserName)
        cmd.Parameters.AddWithValue("@phone", user.Phone)
        cmd.Parameters.AddWithValue("@email", user.Email)
        If user.UserTypeID > 0 Then
            cmd.Parameters.AddWithValue("@usertypeID", user.UserTypeID)
        Else
            cmd.Parameters.AddWithValue("@usertypeID", DBNull.Value)
        End If
        If user.UserRoleID > 0 Then
            cmd.Parameters.AddWithValue("@userroleID", user.UserRoleID)
        Else
            cmd.Parameters.AddWithValue("@userroleID", DBNull.Value)
        End If
        If user.CallCenterID > 0 Then
            cmd.Parameters.AddWithValue("@callcenterID", user.CallCenterID)
        Else
            cmd.Parameters.AddWithValue("@callcenterID", DBNull.Value)
        End If
        If user.AgentTypeID > 0 Then
            cmd.Parameters.AddWithValue("@agenttypeID", user.AgentTypeID)
        Else
            cmd.Parameters.AddWithValue("@agenttypeID", DBNull.Value)
        End If
        If user.ManagerID > 0 Then
            cmd.Parameters.AddWithValue("@managerID", user.ManagerID)
        Else
            cmd.Parameters.AddWithValue("@managerID", DBNull.Value)
        End If
        If user.TimeZoneID > 0 Then
            cmd.Parameters.AddWithValue("@timeZoneID", user.TimeZoneID)
        Else
            cmd.Parameters.AddWithValue("@timeZoneID", DBNull.Value)
        End If
        If user.LanguageID > 0 Then
            cmd.Parameters.AddWithValue("@languageID", user.LanguageID)
        Else
            cmd.Parameters.AddWithValue("@languageID", DBNull.Value)
        End If
        If user.LocaleID > 0 Then
            cmd.Parameters.AddWithValue("@localeID", user.LocaleID)
        Else
            cmd.Parameters.AddWithValue("@localeID", DBNull.Value)
        End If
        ' associatedGroupID is written only here. InsertUser doesn't include it, so a user
        ' gets a group only through an update.
        If user.AssociatedGroupID > 0 Then
            cmd.Parameters.AddWithValue("@associatedGroupID", user.AssociatedGroupID)
        Else
            cmd.Parameters.AddWithValue("@associatedGroupID", DBNull.Value)
        End If
        cmd.Parameters.AddWithValue("@isDeveloper", IIf(user.IsDeveloper = True, 1, 0))
        cmd.Parameters.AddWithValue("@isActive", IIf(user.IsActive = True, 1, 0))
        ' Same validation as on insert. Any message leaves returnValue at 0 and skips the
        ' database write.
        objectvalidateResult = ValidateUser(user, Objects.ActionEvents.Update)
        If objectvalidateResult.GetMessages().Count = 0 Then
            ' returnValue is set to user.ID regardless of how many rows the update changes. An
            ' ID that matches no row still reports success.
            returnValue = user.ID
            cmd.ExecuteNonQuery()
        End If
        Finally
        _connection.Close()
        End Try
        Dim objecttransactionResult As ReturnItem = objectbo.EvaluateTransactionProcess(transactionID, objectID, user.ID, transactionDs)
        objectvalidateResult.AddMessages(objecttransactionResult.GetMessages())
        ' On a validation failure returnValue is 0, so the field values are read for record 0
        ' and compared with the snapshot taken earlier.
        Dim recordfieldvalues As List(Of Objects.RecordFieldValue) = objectbo.GetRecordFieldValue(objectID, returnValue)
        Dim result As ReturnItem = objectbo.InsertObjectRecordFieldHistories(recordfieldvalues, objectdata)
        Return (New ReturnItem(returnValue > 0, objectvalidateResult.GetMessages(), returnValue))
    End Function

    '// Deletes the entry corresponding to the given criteria
    '// ----------------------------------------------------------------
    '// Input:   Integer ID
    '// Output:  ReturnItem
    Public Function DeleteUser(ByVal transactionID As Integer, ByVal ID As Integer) As ReturnItem
        ' Wraps the single ID in a one-item list so single and bulk deletes share one code
        ' path and result shape.
        Return (DeleteUsers(transactionID, New List(Of Integer) From {ID}))
    End Function

    '// Deletes the entries corresponding to the given criteria
    '// ----------------------------------------------------------------
    '// Input:   List IDs
    '// Output:  ReturnItem
    Public Function DeleteUsers(ByVal transactionID As Integer, ByVal IDs As List(Of Integer)) As ReturnItem
        Dim result As Boolean = True
        Dim message As String = ""
        ' An empty list runs no SQL and returns success with an empty message.
        If IDs.Count > 0 Then
            Dim idList As New List(Of String)()
            For Each id As Integer In IDs
                ' Adding an Integer to a List(Of String) converts it to its decimal text, so
                ' the IN list contains only numbers. IDs {3, 7} produce "Delete From [User]
                ' Where ID In (3,7);".
                idList.Add(id)
            Next
            Dim sSql As String = "Delete From [User] Where ID In (" & String.Join(",", idList.ToArray()) & ");"
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sSql, _connection)
                cmd.CommandTimeout = _sqlcommandTimeout
                cmd.ExecuteNonQuery()
                _connection.Close()
                result = True
            Catch ex As Exception
                message = ex.ToString()
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                result = False
            End Try
        End If
        Return (New ReturnItem(result, message))
    End Function
    '// Updates the login password of the given userID
    '// ----------------------------------------------------------------
    '// Input:   Integer userID, String Password
    '// Output:  ReturnItem
    Public Function UpdateLoginPassword(ByVal userID As Integer, ByVal password As String, ByVal securekey As String) As ReturnItem
        Dim objectbo As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectbo.GetIdByName("User")
        ' The current values are captured before the password changes so the history entry can
        ' show the earlier value.
        Dim objectdata As List(Of Objects.RecordObjectData) = objectbo.GetRecordObjectData(objectID, userID)
        Dim sSql As String = "Update [User] Set password=@password, isLocked=@isLocked Where ID=@userID;"
        ' Encrypted with the same Encryptor call and key that Login uses for comparison. Both
        ' must receive the same securekey for the user to log in afterwards.
        Dim encryptedpassword As String = Encryptor.EncryptSecureText(password, securekey)
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@password", encryptedpassword)
        ' Setting a password also clears isLocked, so a password reset unlocks the account.
        cmd.Parameters.AddWithValue("@isLocked", 0)
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        Dim recordfieldvalues As New List(Of Objects.RecordFieldValue)()
        Dim objectitem As New [Object](objectID, _connectionString, _currentuserID)
        ' History is recorded for the "Password" field only, with the encrypted text as the
        ' new value; the ID field is passed too, as history is written only for values whose
        ' record carries it.
        Dim objectfielditem As Field = objectitem.GetField("Password")
        Dim recordfieldvalue As New Objects.RecordFieldValue()
        recordfieldvalue.RecordID = userID
        recordfieldvalue.RecordField = objectfielditem
        recordfieldvalue.Value = encryptedpassword
        recordfieldvalues.Add(recordfieldvalue)
        recordfieldvalues.Add(New Objects.RecordFieldValue(userID, objectitem.GetField("ID"), userID))
        Dim result As ReturnItem = objectbo.InsertObjectRecordFieldHistories(recordfieldvalues, objectdata)
        ' Success depends only on userID being positive, not on whether a row was updated.
        Return (New ReturnItem(userID > 0, "", userID))
    End Function

    '// Updates the login date of the given userID
    '// ----------------------------------------------------------------
    '// Input:   Integer userID, DATE logindate
    '// Output:  ReturnItem
    Public Function UpdateLastLoginDate(ByVal userID As Integer, ByVal logindate As Date) As ReturnItem
        ' Login passes the UTC time of the successful attempt here, so lastLoginDate is UTC.
        Dim sSql As String = "Update [User] Set lastLoginDate=@logindate Where ID=@userID;"
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@logindate", logindate)
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        Return (New ReturnItem(userID > 0, "", userID))
    End Function

    '// Locks the given userID when the maximum number of failed logins is reached
    '// ----------------------------------------------------------------
    '// Input:   Integer userID, Integer max number of login attempts allowed
    '// Output:  ReturnItem
    Public Function LockUserOnLoginFailure(ByVal userID As Integer, ByVal maximumNumberOfAttempt As Integer) As ReturnItem
        Dim conditionList As New List(Of String)()
        Dim conditionParams As New Hashtable()
        conditionList.Add("userID=@userID")
        ' The window starts after the newest "Locked" history row for this user. If there is
        ' none, it starts after the user's earliest history row, by lowest ID. The comparison
        ' is strict, so the boundary row itself is never counted. Each attempt on a locked
        ' account writes a new "Locked" row and restarts the window.
        conditionList.Add("logintime > IsNull((Select Top 1 logintime From vwLoginHistory Where [status]='Locked' And userID=@userID Order By [logintime] Desc),(Select Top 1 logintime From vwLoginHistory Where userID=@userID Order By ID))")
        conditionParams.Add("@userID", userID)
        Dim loginhistoriesbo As New LoginHistories(_connectionString, _currentuserID)
        ' maximumNumberOfAttempt is placed straight into the Top clause, and rows are sorted
        ' newest first. So only the most recent N attempts inside the window are examined.
        Dim dt As DataTable = loginhistoriesbo.GetLoginHistories("Top " & maximumNumberOfAttempt & " *", String.Join(" And ", conditionList.ToArray()), conditionParams, "logintime desc")
        Dim hasreached As Boolean = False
        ' Locking needs at least N attempts in the window with no "Success" among them. For N
        ' = 3, rows Incorrect, Incorrect, Incorrect lock the account, while Incorrect,
        ' Success, Incorrect do not. With N = 0, no rows come back, 0 >= 0 holds and the
        ' account locks on its first failure.
        If dt.Rows.Count >= maximumNumberOfAttempt Then
            hasreached = True
            For Each row As DataRow In dt.Rows
                If row("status").ToString().Equals("Success", StringComparison.OrdinalIgnoreCase) Then
                    hasreached = False
                End If
            Next
        End If
        If hasreached Then
            ' Only sets isLocked. Unlocking happens through UnlockUser or UpdateLoginPassword,
            ' and neither this method nor Login ever clears the flag.
            Dim sSql As String = "Update [User] Set isLocked=@isLocked Where ID=@userID;"
            _connection.Open()
            Try
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("@userID", userID)
            cmd.Parameters.AddWithValue("@isLocked", 1)
            cmd.ExecuteNonQuery()
            Finally
            _connection.Close()
            End Try
        End If

        Return (New ReturnItem(userID > 0, "", userID))
    End Function
    '// Unlocks the given userID
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  ReturnItem
    Public Function UnlockUser(ByVal userID As Integer) As ReturnItem
        Dim sSql As String = "Update [User] Set isLocked=@isLocked Where ID=@userID;"
        Dim objectbo As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectbo.GetIdByName("User")
        ' Current values are captured before the change so the history entry can compare old
        ' and new lock states.
        Dim objectdata As List(Of Objects.RecordObjectData) = objectbo.GetRecordObjectData(objectID, userID)
        _connection.Open()
        Try
        Dim cmd As New SqlCommand(sSql, _connection)
        cmd.CommandTimeout = _sqlcommandTimeout
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@userID", userID)
        cmd.Parameters.AddWithValue("@isLocked", 0)
        cmd.ExecuteNonQuery()
        Finally
        _connection.Close()
        End Try
        Dim recordfieldvalues As New List(Of Objects.RecordFieldValue)()
        Dim objectitem As New [Object](objectID, _connectionString, _currentuserID)
        Dim objectfielditem As Field = objectitem.GetField("IsLocked")
        Dim recordfieldvalue As New Objects.RecordFieldValue()
        recordfieldvalue.RecordID = userID
        recordfieldvalue.RecordField = objectfielditem
        ' History records the "IsLocked" field with the new value 0. No check is made on
        ' whether the user was locked before.
        recordfieldvalue.Value = 0
        recordfieldvalues.Add(recordfieldvalue)
        recordfieldvalues.Add(New Objects.RecordFieldValue(userID, objectitem.GetField("ID"), userID))
        Dim result As ReturnItem = objectbo.InsertObjectRecordFieldHistories(recordfieldvalues, objectdata)
        Return (New ReturnItem(userID > 0, "", userID))
    End Function
    '// Deletes all the entries of the given userID in ListViewRecordCountUsage
    '// ----------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  ReturnItem
    Public Function DeleteAllListViewRecordCountUsages(ByVal userID As Integer) As ReturnItem
        Dim returnValue As Boolean = True
        Dim message As String = ""
        ' Removes every stored list-view count for the user across all components. Exceptions
        ' are returned as text with False instead of being thrown.
        Dim sSql As String = "Delete From [ListViewRecordCountUsage] Where userID=@userID;"
        Try
            _connection.Open()
            Dim cmd As New SqlCommand(sSql, _connection)
            cmd.CommandTimeout = _sqlcommandTimeout
            cmd.Parameters.AddWithValue("@userID", userID)
            cmd.ExecuteNonQuery()
            _connection.Close()
            returnValue = True
        Catch ex As Exception
            message = ex.ToString()
            If _connection.State = ConnectionState.Open Then
                _connection.Close()
            End If
            returnValue = False
        End Try
        Return (New ReturnItem(returnValue, message))
    End Function
    '// Calculates the number of records associated to each listview
    '// ----------------------------------------------------------------
    '// Input:   UserID, ComponentID, List of listview record count usages
    '// Output:  ReturnItem
    Public Function SetupListViewRecordCountUsages(ByVal userID As Integer, ByVal componentID As Integer, ByVal listviewrecordcountusage As List(Of ListViewRecordCountUsage)) As ReturnItem
        Dim returnValue As Boolean = True
        Dim message As String = ""
        ' A Nothing list does nothing and returns success. A non-empty list is required,
        ' because an empty one would put an empty "In ()" into the list view query.
        ' GetSummaryListViews only calls this method with at least one item.
        If Not listviewrecordcountusage Is Nothing Then
            Dim objectbo As New Objects(_connectionString, _currentuserID)
            Dim listviewlist As New List(Of String)()
            For Each item As ListViewRecordCountUsage In listviewrecordcountusage
                ' ListViewID is an Integer and is added to a List(Of String) as its decimal
                ' text. Every IN list built from listviewlist therefore holds only numbers.
                listviewlist.Add(item.ListViewID)
            Next
            Dim groups As New List(Of String)()
            Dim userbo As New Users(_connectionString, _currentuserID)
            ' Groups are read for the acting user in _currentuserID, not for the userID
            ' argument. A fresh Users instance is used, so this call does not touch this
            ' instance's _connection.
            Dim groupsdt As DataTable = userbo.GetAssociatedGroups(_currentuserID)
            For Each row As DataRow In groupsdt.Rows
                If Not IsDBNull(row("GroupID")) Then
                    groups.Add(row("GroupID").ToString())
                End If
            Next
            ' The "0" placeholder keeps the "GroupID In (...)" list from being empty, which
            ' SQL Server would reject as a syntax error.
            If groups.Count = 0 Then
                groups.Add("0")
            End If
            Dim listviewbo As New ListViews(_connectionString, _currentuserID)
            ' List views are indexed by their ID text so the loop below can find each item's
            ' row without another query.
            Dim listviewdt As DataTable = listviewbo.GetListViews("*", "ID In (" & String.Join(",", listviewlist.ToArray()) & ")")
            Dim listviewdata As New Hashtable
            Dim objectaccessdata As New Dictionary(Of Integer, Boolean)
            For Each row As DataRow In listviewdt.Rows
                listviewdata.Add(row("ID").ToString(), row)
                If IsNumeric(row("ObjectID")) Then
                    ' GetIsAccessEnforcedByName is asked once per object, and the answer is
                    ' cached in objectaccessdata. Ten list views on the same object therefore
                    ' trigger one lookup.
                    If Not objectaccessdata.ContainsKey(row("ObjectID")) Then
                        objectaccessdata.Add(row("ObjectID"), objectbo.GetIsAccessEnforcedByName(row("Object__Name").ToString(), _currentuserID))
                    End If
                End If
            Next
            Dim criteriafilterassignmentbo As New CriteriaFilterAssignments(_connectionString, _currentuserID)
            ' All filter assignments for every requested list view are fetched in one query.
            ' The loop below then picks out each list view's own rows by criteriaID.
            Dim criteriafilterassignmentdt As DataTable = criteriafilterassignmentbo.GetCriteriaFilterAssignments("*", "criteriaID In (Select Distinct criteriaID From vwListView Where ID In (" & String.Join(",", listviewlist.ToArray()) & "))")
            Dim criteriaevaluateinputvariables As New Criterias(_connectionString, _currentuserID)
            ' Collects the SQL parameters produced by every list view's criteria so they can
            ' be attached to the single batched command. List views sharing a criteria
            ' produce the same parameter names and values, which are added once.
            Dim recordcountvariables As New Hashtable
            ' The batch starts with a delete of this user's count rows whose list view is not in
            ' the list, limited to list views that belong to componentID. Per-list-view statements
            ' are appended after it.
            Dim sSql As String = "Delete From [ListViewRecordCountUsage] Where userID=@userID And listviewID Not In (" & String.Join(",", listviewlist.ToArray()) & ") And listviewID In (Select ID From vwListView Where componentID=@componentID);"
            For Each item As ListViewRecordCountUsage In listviewrecordcountusage
                Dim criteriaevaluatewhereconditions As New List(Of String)()
                Dim criteriaevaluatewhereparams As New Hashtable
                ' Each ListViewID must have been returned by GetListViews. Otherwise
                ' listviewrow is Nothing and the next line throws NullReferenceException
                ' outside the Try.
                Dim listviewrow As DataRow = listviewdata(item.ListViewID.ToString())
                ' criteriaID goes through text to Integer (a view without criteria gives 0). The
                ' comparison below then matches each assignment's CriteriaID text against it.
                Dim criteriaID As Integer = Val(listviewrow("criteriaID").ToString())
                Dim criteriafilterassignments As New List(Of Criterias.FilterAssignment)()
                For Each row As DataRow In criteriafilterassignmentdt.Rows
                    If row("CriteriaID").ToString() = criteriaID Then
                        Dim criteriafilterassignment As New Criterias.FilterAssignment()
                        ' Numeric columns are copied only when they hold numbers, so NULL
                        ' keeps the FilterAssignment default. Text columns go through
                        ' ToString, turning NULL into an empty string.
                        If IsNumeric(row("FieldID")) Then
                            criteriafilterassignment.FieldID = row("FieldID")
                        End If
                        criteriafilterassignment.Field__Name = row("Field__Name").ToString()
                        If IsNumeric(row("Field__FieldTypeID")) Then
                            criteriafilterassignment.Field__FieldTypeID = row("Field__FieldTypeID")
                        End If
                        If IsNumeric(row("CriteriaOperatorID")) Then
                            criteriafilterassignment.CriteriaOperatorID = row("CriteriaOperatorID")
                        End If
                        criteriafilterassignment.CriteriaOperator__Name = row("CriteriaOperator__Name").ToString()
                        criteriafilterassignment.CriteriaOperator__Logic = row("CriteriaOperator__Logic").ToString()
                        criteriafilterassignment.Value = row("Value").ToString()
                        If IsNumeric(row("CriteriaFilterGroupID")) Then
                            criteriafilterassignment.CriteriaFilterGroupID = row("CriteriaFilterGroupID")
                        End If
                        criteriafilterassignment.CriteriaFilterGroup__Name = row("CriteriaFilterGroup__Name").ToString()
                        criteriafilterassignment.CriteriaFilterGroup__Condition = row("CriteriaFilterGroup__Condition").ToString()
                        criteriafilterassignments.Add(criteriafilterassignment)
                    End If
                Next
                ' The two lists passed in are read afterwards as this list view's where
                ' conditions and their parameter values.
                criteriaevaluateinputvariables.EvaluateCriteria(criteriaID, criteriafilterassignments, criteriaevaluatewhereconditions, criteriaevaluatewhereparams, Nothing)
                For Each varname As String In criteriaevaluatewhereparams.Keys
                    If Not recordcountvariables.ContainsKey(varname) Then recordcountvariables.Add(varname, criteriaevaluatewhereparams(varname))
                Next

                ' The joiner between conditions falls back to AND unless the stored value is
                ' "and" or "or", after trimming and ignoring case. "OR" is kept as given,
                ' while "" and "xor" both become "AND".
                Dim criteriaCondition As String = IIf(LCase(Trim(item.ListView__Criteria__Condition)) <> "and" And LCase(Trim(item.ListView__Criteria__Condition)) <> "or", "AND", item.ListView__Criteria__Condition)
                Dim listviewobjectaccess As Boolean = False
                If IsNumeric(listviewrow("ObjectID")) Then
                    If objectaccessdata.ContainsKey(listviewrow("ObjectID")) Then
                        listviewobjectaccess = objectaccessdata(listviewrow("ObjectID"))
                    End If
                End If
                ' Each list view gets its own variable named after its ID, such as
                ' @recordcount_12. This lets all counts sit in one batch without name clashes.
                sSql &= "Declare @recordcount_" & item.ListViewID & " int;"
                ' The count is taken over the object's view, named "vw" plus the object name,
                ' wrapped as a derived table x. The criteria conditions are applied to that
                ' outer alias.
                sSql &= "Select @recordcount_" & item.ListViewID & "=Count(*) From (Select xyz.* From vw" & listviewrow("Object__Name").ToString() & " xyz"
                If listviewobjectaccess = True Then
                    ' When access is enforced for the object, only records granted to one of
                    ' the user's groups in vwAccess are counted. Example: object ID 5 and
                    ' groups 4 and 9 give "xyz_ra.ObjectID=5 And xyz_ra.GroupID In (4,9)".
                    sSql &= " Where xyz.ID In (Select Distinct xyz_ra.RecordID From vwAccess xyz_ra Where xyz_ra.ObjectID=" & listviewrow("ObjectID").ToString() & " And xyz_ra.GroupID In (" & String.Join(",", groups.ToArray()) & ")) "
                End If
                sSql &= ") x"
                ' " Where " is added only when there are conditions. With conditions A and B
                ' and joiner OR this yields " Where A OR B ;", and with none just " ;".
                sSql &= IIf(criteriaevaluatewhereconditions.Count > 0, " Where ", "") & String.Join(" " & criteriaCondition & " ", criteriaevaluatewhereconditions.ToArray) & " ;"
                ' A count row is inserted only if the user has none for this list view. The
                ' update that follows then sets the count and modification date for both new
                ' and existing rows.
                sSql &= "Insert Into [ListViewRecordCountUsage] (createdByID,lastModifiedByID,userID,listviewID,recordCount) Select @createdByID,@lastModifiedByID,@userID,ID,@recordcount_" & item.ListViewID & " From vwListView Where ID In (" & item.ListViewID & ") And ID Not In (Select listviewID From vwListViewRecordCountUsage Where userID=@userID);"
                sSql &= "Update [ListViewRecordCountUsage] Set lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,recordCount=@recordcount_" & item.ListViewID & " Where listviewID=" & item.ListViewID & " And userID=@userID;"
            Next
            Try
                _connection.Open()
                Dim cmd As New SqlCommand(sSql, _connection)
                cmd.CommandTimeout = _sqlcommandTimeout
                cmd.Parameters.Clear()
                ' Criteria parameters are added first, followed by the fixed ones used by the
                ' delete, insert and update statements. One ExecuteNonQuery runs the whole
                ' batch.
                If Not recordcountvariables Is Nothing Then
                    For Each varname As String In recordcountvariables.Keys
                        cmd.Parameters.AddWithValue(varname, recordcountvariables(varname))
                    Next
                End If
                cmd.Parameters.AddWithValue("@createdByID", _currentuserID)
                cmd.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                ' lastModifiedDate is passed as the text form of the current UTC time.
                ' GetSummaryListViews later compares that stored value with the start of the
                ' current UTC hour.
                cmd.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow.ToString())
                cmd.Parameters.AddWithValue("@userID", userID)
                cmd.Parameters.AddWithValue("@componentID", componentID)
                cmd.ExecuteNonQuery()
                _connection.Close()
                returnValue = True
            Catch ex As Exception
                ' Any failure in the batch, such as a bad criteria condition, returns the
                ' exception text and False. It doesn't throw, and the connection is closed so
                ' the instance stays usable.
                message = ex.ToString()
                If _connection.State = ConnectionState.Open Then
                    _connection.Close()
                End If
                returnValue = False
            End Try
        End If
        Return (New ReturnItem(returnValue, message))
    End Function

    '// Gets the number of records associated to each listview
    '// ----------------------------------------------------------------
    '// Input:   User user, componentID, filterCallCenter, updateMode
    '// Output:  Datatable
    Public Function GetSummaryListViews(ByVal user As User, ByVal componentID As Integer, ByVal filterCallCenter As Boolean, ByVal updateMode As SummaryListViewUpdateModes) As DataTable
        Dim conditionList As New List(Of String)()
        Dim conditionParams As New Hashtable
        conditionList.Add("IsActive=1")
        ' A list view is visible if the user owns it, or it is public. It is also visible if
        ' it is shared with the user's group, the user role's group, or the group of any role
        ' linked to the user's role in vwUserRoleParentHierarchyLink.
        conditionList.Add("(ownerID=@ownerID OR isPublic=1 OR ID In (Select listviewID From vwListViewAccess Where groupID=@groupID Or groupID=@userrolegroupID Or groupID In (Select Distinct associatedGroupID From vwUserRole Where ID In (Select Distinct LinkID From vwUserRoleParentHierarchyLink Where RecordID=@userroleID))))")
        conditionList.Add("ComponentID=@ComponentID")
        ' List views tied to no call centre are always included. Ones tied to a call centre
        ' appear only for users of that call centre.
        conditionList.Add("(ComponentCallCenterID Is Null Or ComponentCallCenterID=@ComponentCallCenterID)")
        conditionParams.Add("@ownerID", user.ID)
        conditionParams.Add("@groupID", user.AssociatedGroupID)
        conditionParams.Add("@ComponentID", componentID)
        conditionParams.Add("@ComponentCallCenterID", user.CallCenterID)
        conditionParams.Add("@userroleID", user.UserRoleID)
        conditionParams.Add("@userrolegroupID", user.UserRole__AssociatedGroupID)
        Dim listviewbo As New ListViews(_connectionString, _currentuserID)
        Dim listviewdt As DataTable = listviewbo.GetListViews("*", String.Join(" And ", conditionList.ToArray()), conditionParams, "label")
        Dim updateRecordCountStatistics As Boolean = False
        If updateMode = SummaryListViewUpdateModes.Hourly Then
            ' 1900-01-01 acts as "never updated". When no count row exists yet, the hourly
            ' check below always triggers a recount.
            Dim lastupdatedon As New Date(1900, 1, 1)
            Dim listviewrecordcountusagebo As New ListViewRecordCountUsages(_connectionString, _currentuserID)
            Dim lastupdatedrecord As DataRow = listviewrecordcountusagebo.GetLastUpdatedRecord(user, componentID, filterCallCenter)
            If Not lastupdatedrecord Is Nothing Then
                lastupdatedon = lastupdatedrecord("lastModifiedDate")
            End If
            ' The boundary is the start of the current UTC hour. At 14:37 UTC it is 14:00, so
            ' a last update at 13:55 triggers a recount and one at 14:05 does not.
            If lastupdatedon < New Date(DateTime.UtcNow.Year, DateTime.UtcNow.Month, DateTime.UtcNow.Day, DateTime.UtcNow.Hour, 0, 0) Then
                updateRecordCountStatistics = True
            End If
        ElseIf updateMode = SummaryListViewUpdateModes.Always Then
            updateRecordCountStatistics = True
        Else
            updateRecordCountStatistics = False
        End If
        If updateRecordCountStatistics Then
            Dim listviewrecordcountusages As New List(Of ListViewRecordCountUsage)()
            ' Only the ID and criteria condition of each visible list view are passed on,
            ' because SetupListViewRecordCountUsages reads nothing else from the items.
            For Each row As DataRow In listviewdt.Rows
                Dim listviewrecordcountusageitem As New ListViewRecordCountUsage()
                listviewrecordcountusageitem.ListViewID = row("ID")
                listviewrecordcountusageitem.ListView__Criteria__Condition = row("Criteria__Condition").ToString()
                listviewrecordcountusages.Add(listviewrecordcountusageitem)
            Next
            ' This guard keeps an empty IN list out of the recount queries when the user can
            ' see no list views. The recount result is not checked, so a failed recount leaves
            ' the older stored counts in place.
            If listviewrecordcountusages.Count > 0 Then
                SetupListViewRecordCountUsages(user.ID, componentID, listviewrecordcountusages)
            End If
        End If
        Dim conditionList2 As New List(Of String)()
        Dim conditionParams2 As New Hashtable
        ' The stored counts are read again after any recount, using the same component and
        ' call-centre rules as the list view query.
        conditionList2.Add("ListView__ComponentID=@ListView__ComponentID")
        conditionList2.Add("(ListView__ComponentCallCenterID Is Null Or ListView__ComponentCallCenterID=@ListView__ComponentCallCenterID)")
        conditionList2.Add("userId=@userID")
        conditionParams2.Add("@userID", user.ID)
        conditionParams2.Add("@ListView__ComponentID", componentID)
        conditionParams2.Add("@ListView__ComponentCallCenterID", user.CallCenterID)
        Dim summarydata As New Hashtable
        Dim listviewrecordcountusagebo2 As New ListViewRecordCountUsages(_connectionString, _currentuserID)
        Dim dt2 As DataTable = listviewrecordcountusagebo2.GetListViewRecordCountUsages("*", String.Join(" And ", conditionList2.ToArray()), conditionParams2)
        For Each row As DataRow In dt2.Rows
            ' Counts are indexed by list view ID text. Hashtable.Add throws if the user has
            ' two count rows for one list view.
            summarydata.Add(row("listviewID").ToString(), row)
        Next
        ' Two columns are added to the list view table. Rows without a stored count keep
        ' DBNull in both, which tells the caller no count exists.
        listviewdt.Columns.Add("RecordCount", GetType(Integer))
        listviewdt.Columns.Add("RecordCountLastModifiedDate", GetType(DateTime))
        For Each row As DataRow In listviewdt.Rows
            If summarydata.ContainsKey(row("ID").ToString()) Then
                row("RecordCount") = summarydata(row("ID").ToString())("RecordCount")
                row("RecordCountLastModifiedDate") = summarydata(row("ID").ToString())("LastModifiedDate")
            End If
        Next
        Return (listviewdt)
    End Function
    '// Checks if the current user has the right to update the profile of the given user
    '// ------------------------------------------------------------------------------
    '// Input:   Integer userID
    '// Output:  True/False
    Public Function HasEditAccess(ByVal userID As Integer) As Boolean
        Dim returnValue As Boolean = False
        ' An acting user ID of 0 or below never has edit access.
        If _currentuserID > 0 Then
            Dim userbo As New User(_currentuserID, _connectionString, _currentuserID)
            ' Users may always edit their own profile, whatever their permissions.
            If userID = userbo.ID Then
                returnValue = True
            Else
                ' FullControl grants edit access to every user, so no target lookup is made.
                If userbo.HasPermission(Enums.Permissions.FullControl) Then
                    returnValue = True
                Else
                    ' ManageUser allows editing users whose type is the editor's own type, or
                    ' a type linked to it in vwUserTypeParentHierarchyLink. The target must
                    ' also pass the call-centre limit below.
                    If userbo.HasPermission(Enums.Permissions.ManageUser) Then
                        Dim conditionList As New List(Of String)()
                        Dim conditionParams As New Hashtable()
                        conditionList.Add("ID=@userID")
                        conditionList.Add("(usertypeID=@usertypeID Or usertypeID In (Select linkID From vwUserTypeParentHierarchyLink Where recordID=@usertypeID))")
                        conditionParams.Add("@userID", userID)
                        conditionParams.Add("@usertypeID", userbo.UserTypeID)
                        ' Without ManageCallCenter, the editor is limited to users in their
                        ' own call centre plus those in CallCenterAccesses.
                        If Not userbo.HasPermission(Enums.Permissions.ManageCallCenter) Then
                            Dim callCenterList As New List(Of String)()
                            ' The editor's own CallCenterID is always added, even when it is
                            ' 0, so the list is never empty and the condition is always
                            ' applied. For example, call centre 3 with accesses to 5 and 8
                            ' gives "CallCenterID In (3,5,8)".
                            callCenterList.Add(userbo.CallCenterID)
                            For Each callcenteraccessitem As CallCenterAccess In userbo.CallCenterAccesses
                                callCenterList.Add(callcenteraccessitem.CallCenterID)
                            Next
                            If callCenterList.Count > 0 Then
                                conditionList.Add("CallCenterID In (" & String.Join(",", callCenterList.ToArray()) & ")")
                            End If
                        End If
                        Dim dt As DataTable = GetUsers("*", String.Join(" And ", conditionList.ToArray()), conditionParams)
                        ' Access is granted when the target user matches every condition at
                        ' once. An unknown userID returns no rows and so returns False.
                        returnValue = dt.Rows.Count > 0
                    End If
                End If
            End If
        End If
        Return (returnValue)
    End Function
End Class
