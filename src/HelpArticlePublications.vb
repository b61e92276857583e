Imports Core.Libraries

''' <summary>
''' Holds one help article publication in plain fields. The ID constructor fills these once from
''' the database through HelpArticlePublications. Nothing here writes them back, so the setters
''' change only this in-memory copy.
''' </summary>
Public Class HelpArticlePublication
    Inherits BaseBal
    ''' <summary>
    ''' Both constructors replace this with a connection built from the given string. Loading
    ''' does not use it: it goes through HelpArticlePublications, which has its own connection.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    ''' <summary>
    ''' Passed on to HelpArticlePublications when the record is loaded, together with the
    ''' connection string.
    ''' </summary>
    Private _currentuserID As Integer = 0

    ' properties
    Private _ID As Integer = 0
    Private _guID As String = ""
    Private _name As String = ""
    Private _description As String = ""
    Private _ownerID As Integer = 0
    Private _createdByID As Integer = 0
    Private _lastModifiedByID As Integer = 0
    ''' <summary>
    ''' Both dates start as the UTC time this object was built. They keep that value when the
    ''' loaded row's column is DBNull or when no row is found.
    ''' </summary>
    Private _createdDate As Date = Date.UtcNow
    Private _lastModifiedDate As Date = Date.UtcNow
    Private _isActive As Boolean = False
    Private _isDeleted As Boolean = False
    Private _language As String = ""
    Private _type As String = ""
    Private _status As String = ""
    Private _versionNumber As Integer = 0
    Private _urlName As String = ""
    Private _articleName As String = ""
    Private _title As String = ""
    Private _body As String = ""
    Private _keywords As String = ""
    Private _viewCount As Integer = 0
    Private _positiveVoteCount As Integer = 0
    Private _negativeVoteCount As Integer = 0
    ''' <summary>
    ''' The three __Name fields are filled from the same-named columns of the loaded row. They
    ''' have only getters, so callers can read them but not set them.
    ''' </summary>
    Private _owner__Name As String = ""
    Private _createdBy__Name As String = ""
    Private _lastModifiedBy__Name As String = ""

    ' public property procedures
    Public ReadOnly Property [ID] As Integer
        Get
            Return Me._ID
        End Get
    End Property
    Public ReadOnly Property [GuID] As String
        Get
            Return Me._guID
        End Get
    End Property
    Public Property [Name] As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property
    Public Property [Description] As String
        Get
            Return Me._description
        End Get
        Set(ByVal value As String)
            Me._description = value
        End Set
    End Property
    Public Property [OwnerID] As Integer
        Get
            Return Me._ownerID
        End Get
        Set(ByVal value As Integer)
            Me._ownerID = value
        End Set
    End Property
    Public ReadOnly Property [CreatedByID] As Integer
        Get
            Return Me._createdByID
        End Get
    End Property
    Public ReadOnly Property [LastModifiedByID] As Integer
        Get
            Return Me._lastModifiedByID
        End Get
    End Property
    Public ReadOnly Property [CreatedDate] As Date
        Get
            Return Me._createdDate
        End Get
    End Property
    Public ReadOnly Property [LastModifiedDate] As Date
        Get
            Return Me._lastModifiedDate
        End Get
    End Property
    Public Property [IsActive] As Boolean
        Get
            Return Me._isActive
        End Get
        Set(ByVal value As Boolean)
            Me._isActive = value
        End Set
    End Property
    Public ReadOnly Property [IsDeleted] As Boolean
        Get
            Return Me._isDeleted
        End Get
    End Property
    Public Property [Language] As String
        Get
            Return Me._language
        End Get
        Set(ByVal value As String)
            Me._language = value
        End Set
    End Property
    Public Property [Type] As String
        Get
            Return Me._type
        End Get
        Set(ByVal value As String)
            Me._type = value
        End Set
    End Property
    Public Property [Status] As String
        Get
            Return Me._status
        End Get
        Set(ByVal value As String)
            Me._status = value
        End Set
    End Property
    Public Property [VersionNumber] As Integer
        Get
            Return Me._versionNumber
        End Get
        Set(ByVal value As Integer)
            Me._versionNumber = value
        End Set
    End Property
    Public Property [URLName] As String
        Get
            Return Me._urlName
        End Get
        Set(ByVal value As String)
            Me._urlName = value
        End Set
    End Property
    Public Property [ArticleName] As String
        Get
            Return Me._articleName
        End Get
        Set(ByVal value As String)
            Me._articleName = value
        End Set
    End Property
    Public Property [Title] As String
        Get
            Return Me._title
        End Get
        Set(ByVal value As String)
            Me._title = value
        End Set
    End Property
    Public Property [Body] As String
        Get
            Return Me._body
        End Get
        Set(ByVal value As String)
            Me._body = value
        End Set
    End Property
    Public Property [Keywords] As String
        Get
            Return Me._keywords
        End Get
        Set(ByVal value As String)
            Me._keywords = value
        End Set
    End Property
    Public Property [ViewCount] As Integer
        Get
            Return Me._viewCount
        End Get
        Set(ByVal value As Integer)
            Me._viewCount = value
        End Set
    End Property
    Public Property [PositiveVoteCount] As Integer
        Get
            Return Me._positiveVoteCount
        End Get
        Set(ByVal value As Integer)
            Me._positiveVoteCount = value
        End Set
    End Property
    Public Property [NegativeVoteCount] As Integer
        Get
            Return Me._negativeVoteCount
        End Get
        Set(ByVal value As Integer)
            Me._negativeVoteCount = value
        End Set
    End Property
    Public ReadOnly Property [Owner__Name] As String
        Get
            Return Me._owner__Name
        End Get
    End Property
    Public ReadOnly Property [CreatedBy__Name] As String
        Get
            Return Me._createdBy__Name
        End Get
    End Property
    Public ReadOnly Property [LastModifiedBy__Name] As String
        Get
            Return Me._lastModifiedBy__Name
        End Get
    End Property
    ' constructors
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        ' Builds an empty record with ID 0 and the field defaults, without any database call.
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    Public Sub New(ByVal ID As Integer, ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
        ' The ID must be stored before OnLoad runs, because OnLoad queries by Me._ID.
        Me._ID = ID
        ' Loads synchronously inside the constructor, so a database error is raised from New
        ' itself.
        Me.OnLoad()
    End Sub
    ''' <summary>
    ''' Copies one row into the fields. Text columns are read with ToString and Trim, so DBNull
    ''' becomes "" and padding is removed. Numeric columns are copied only when IsNumeric
    ''' passes, and date and flag columns only when not DBNull. A null therefore keeps the
    ''' field's initial value: 0, False or the construction time.
    ''' </summary>
    Private Sub OnLoad()
        Dim myrow As DataRow
        ' A fresh HelpArticlePublications is made with the same connection string and user,
        ' and the row comes from its ID lookup.
        With New HelpArticlePublications(Me._connectionString, Me._currentuserID)
            myrow = .GetHelpArticlePublication(Me._ID)
        End With
        If Not (myrow Is Nothing) Then
            Me._guID = Trim(myrow("guID").ToString)
            Me._name = Trim(myrow("name").ToString)
            Me._description = Trim(myrow("description").ToString)
            ' IsNumeric is False for DBNull, so a null owner leaves 0. For example, ownerID
            ' DBNull gives OwnerID 0, while ownerID 17 gives 17.
            If IsNumeric(myrow("ownerID")) Then Me._ownerID = myrow("ownerID")
            If IsNumeric(myrow("createdByID")) Then Me._createdByID = myrow("createdByID")
            If IsNumeric(myrow("lastModifiedByID")) Then Me._lastModifiedByID = myrow("lastModifiedByID")
            If Not IsDBNull(myrow("createdDate")) Then Me._createdDate = myrow("createdDate")
            If Not IsDBNull(myrow("lastModifiedDate")) Then Me._lastModifiedDate = myrow("lastModifiedDate")
            If Not IsDBNull(myrow("isActive")) Then Me._isActive = myrow("isActive")
            If Not IsDBNull(myrow("isDeleted")) Then Me._isDeleted = myrow("isDeleted")
            Me._language = Trim(myrow("language").ToString)
            Me._type = Trim(myrow("type").ToString)
            Me._status = Trim(myrow("status").ToString)
            If IsNumeric(myrow("versionNumber")) Then Me._versionNumber = myrow("versionNumber")
            Me._urlName = Trim(myrow("urlName").ToString)
            Me._articleName = Trim(myrow("articleName").ToString)
            Me._title = Trim(myrow("title").ToString)
            Me._body = Trim(myrow("body").ToString)
            Me._keywords = Trim(myrow("keywords").ToString)
            If IsNumeric(myrow("viewCount")) Then Me._viewCount = myrow("viewCount")
            If IsNumeric(myrow("positiveVoteCount")) Then Me._positiveVoteCount = myrow("positiveVoteCount")
            If IsNumeric(myrow("negativeVoteCount")) Then Me._negativeVoteCount = myrow("negativeVoteCount")
            Me._owner__Name = Trim(myrow("owner__Name").ToString)
            Me._createdBy__Name = Trim(myrow("createdBy__Name").ToString)
            Me._lastModifiedBy__Name = Trim(myrow("lastModifiedBy__Name").ToString)
        Else
            ' No row matched, so ID is reset to 0 and every other field keeps its default. For
            ' example, loading ID 42 when that article is missing ends with ID 0 and Name "".
            Me._ID = 0
        End If
    End Sub
End Class
''' <summary>
''' Query methods for help article publications. The filtered lists go through
''' Objects.GetObjectRecords. The ID lookups, duplicate check, category list and view recording
''' each run their own parameterised SQL on this instance's one connection, opening it before
''' the query and closing it after.
''' </summary>
Public Class HelpArticlePublications
    Inherits BaseBal
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Command timeout in seconds; 1200 is twenty minutes. Only commands built in this class
    ''' use it. Lists fetched through Objects do not, because Objects receives only the
    ''' connection string and user.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1
    Public Property [SQLCommandTimeout] As Integer
        Get
            Return Me._sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            Me._sqlCommandTimeout = value
        End Set
    End Property
    Public Property [AdministratorID] As Integer
        Get
            Return Me._administratorID
        End Get
        Set(ByVal value As Integer)
            Me._administratorID = value
        End Set
    End Property
    Public Property [GuestuserID] As Integer
        Get
            Return Me._guestuserID
        End Get
        Set(ByVal value As Integer)
            Me._guestuserID = value
        End Set
    End Property
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
    ''' <summary>
    ''' Passes the object name "HelpArticlePublication" and every argument straight to
    ''' Objects.GetObjectRecords. whereString uses @-named placeholders whose values come from
    ''' whereParams. The two trailing empty strings are always passed as shown.
    ''' </summary>
    Public Function GetHelpArticlePublications(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        With New Objects(Me._connectionString, Me._currentuserID)
            Return .GetObjectRecords("HelpArticlePublication", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
        End With
    End Function
    Public Function GetHelpArticlePublication(ByVal ID As Integer) As DataRow
        ' Clauses are collected in a list and joined with " And ". With one clause the result
        ' is simply "ID=@ID".
        Dim clauses As New List(Of String)
        Dim params As New Hashtable
        clauses.Add("ID=@ID")
        params.Add("@ID", ID)
        With Me.GetHelpArticlePublications("*", String.Join(" And ", clauses.ToArray), params)
            ' Returns the first row, or Nothing when no row has that ID;
            ' HelpArticlePublication.OnLoad relies on the Nothing case.
            If .Rows.Count > 0 Then
                Return .Rows(0)
            Else
                Return Nothing
            End If
        End With
    End Function
    Public Function GetSelectorHelpArticlePublications() As DataTable
        Dim clauses As New List(Of String)
        Dim params As New Hashtable
        ' Returns only rows with isActive = 1, with all columns, sorted by name.
        clauses.Add("isActive=@isActive")
        params.Add("@isActive", 1)
        Return Me.GetHelpArticlePublications("*", String.Join(" And ", clauses.ToArray), params, "name")
    End Function
    ''' <summary>
    ''' Returns 0 without touching the database when guID is empty or only spaces, and also
    ''' returns 0 when no row matches. The name and URL-name lookups below follow the same
    ''' pattern.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim strSQL As String
            ' Reads from the view and aliases id as myid, which is the column read back after
            ' Fill.
            strSQL = "Select id as myid From vwHelpArticlePublication Where guID=@guID;"
            Dim myTable As New DataTable
            ' Opened here and closed after Fill, so each call leaves the shared connection
            ' closed for the next method on this instance.
            Me._connection.Open()
            Try
            Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
            myCommand.CommandTimeout = Me._sqlCommandTimeout
            With myCommand.Parameters
                .Clear()
                .AddWithValue("@guID", guID)
            End With
            Dim myAdapter As New SqlClient.SqlDataAdapter
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myTable)
            Finally
            Me._connection.Close()
            End Try
            ' If more than one row matches, only the first row's id is returned. The query has
            ' no ORDER BY, so which row comes first is not fixed.
            If myTable.Rows.Count > 0 Then Return myTable.Rows(0)("myid")
        End If
        Return 0
    End Function
    Public Function GetIdByName(ByVal name As String) As Integer
        If Len(Trim(name)) > 0 Then
            Dim strSQL As String
            ' Matches the Name column exactly as passed. The Trim above only decides whether
            ' to query at all, so " Intro" is sent with its leading space.
            strSQL = "Select id as myid From vwHelpArticlePublication Where Name=@Name;"
            Dim myTable As New DataTable
            Me._connection.Open()
            Try
            Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
            myCommand.CommandTimeout = Me._sqlCommandTimeout
            With myCommand.Parameters
                .Clear()
                .AddWithValue("@Name", name)
            End With
            Dim myAdapter As New SqlClient.SqlDataAdapter
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myTable)
            Finally
            Me._connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then Return myTable.Rows(0)("myid")
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Looks up by the URLName column under the same rules as GetIdByGuID: blank input or no
    ''' match gives 0.
    ''' </summary>
    Public Function GetIdByURLName(ByVal urlname As String) As Integer
        If Len(Trim(urlname)) > 0 Then
            Dim strSQL As String
            strSQL = "Select id as myid From vwHelpArticlePublication Where URLName=@URLName;"
            Dim myTable As New DataTable
            Me._connection.Open()
            Try
            Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
            myCommand.CommandTimeout = Me._sqlCommandTimeout
            With myCommand.Parameters
                .Clear()
                .AddWithValue("@URLName", urlname)
            End With
            Dim myAdapter As New SqlClient.SqlDataAdapter
            myAdapter.SelectCommand = myCommand
            myAdapter.Fill(myTable)
            Finally
            Me._connection.Close()
            End Try
            If myTable.Rows.Count > 0 Then Return myTable.Rows(0)("myid")
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Lists other rows with the given name, leaving out the row with this id. For example, id
    ''' 5 and name "Reset password" returns every row with that name whose id is not 5. An empty
    ''' table means no other row uses the name.
    ''' </summary>
    Public Function GetDuplicateHelpArticlePublications(ByVal id As Integer, ByVal name As String) As DataTable
        Dim strSQL As String
        strSQL = "Select * From vwHelpArticlePublication Where id<>@id And name=@name;"
        Dim myTable As New DataTable
        Me._connection.Open()
        Try
        Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
        myCommand.CommandTimeout = Me._sqlCommandTimeout
        With myCommand.Parameters
            .Clear()
            .AddWithValue("@id", id)
            .AddWithValue("@name", name)
        End With
        Dim myAdapter As New SqlClient.SqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myTable)
        Finally
        Me._connection.Close()
        End Try
        Return myTable
    End Function
    ''' <summary>
    ''' Returns rows of vwHelpArticlePublicationCategory for one publication, narrowed to the
    ''' given Type; both filters must match.
    ''' </summary>
    Public Function GetPublicationCategories(ByVal id As Integer, ByVal type As String) As DataTable
        Dim strSQL As String
        strSQL = "Select * From vwHelpArticlePublicationCategory Where HelpArticlePublicationID=@HelpArticlePublicationID And [Type]=@type;"
        Dim myTable As New DataTable
        Me._connection.Open()
        Try
        Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
        myCommand.CommandTimeout = Me._sqlCommandTimeout
        With myCommand.Parameters
            .Clear()
            .AddWithValue("@HelpArticlePublicationID", id)
            .AddWithValue("@type", type)
        End With
        Dim myAdapter As New SqlClient.SqlDataAdapter
        myAdapter.SelectCommand = myCommand
        myAdapter.Fill(myTable)
        Finally
        Me._connection.Close()
        End Try
        Return myTable
    End Function
    ''' <summary>
    ''' Records one view in a single batch. It inserts a view row stamped with the current user
    ''' as owner, creator and last modifier, keeps the new identity, adds 1 to the publication's
    ''' ViewCount, and returns that identity.
    ''' </summary>
    Public Function AddHelpArticlePublicationView(ByVal helparticlepublicationID As Integer) As ReturnItem
        Dim strSQL As String
        ' SCOPE_IDENTITY is read into a variable right after the insert and selected only at
        ' the end. The assigning Select produces no result set, so the closing Select supplies
        ' the value ExecuteScalar returns.
        strSQL = "Declare @helparticlepublicationviewID int;" & _
          "Insert Into [HelpArticlePublicationView] (ownerID,createdByID,lastModifiedByID,helparticlepublicationID) Values (@ownerID,@createdByID,@lastModifiedByID,@helparticlepublicationID);" & _
          "Select @helparticlepublicationviewID=SCOPE_IDENTITY();" & _
          "Update [HelpArticlePublication] Set [ViewCount]=[ViewCount]+1 Where [ID]=@helparticlepublicationID;" & _
          "Select @helparticlepublicationviewID;"
        Me._connection.Open()
        Dim myID As Integer
        Try
        Dim myCommand As New SqlClient.SqlCommand(strSQL, Me._connection)
        myCommand.CommandTimeout = Me._sqlCommandTimeout
        With myCommand.Parameters
            .Clear()
            .AddWithValue("@ownerID", Me._currentuserID)
            .AddWithValue("@createdByID", Me._currentuserID)
            .AddWithValue("@lastModifiedByID", Me._currentuserID)
            .AddWithValue("@helparticlepublicationID", helparticlepublicationID)
        End With
        myCommand.CommandText = myCommand.CommandText
        ' ExecuteScalar takes the first column of the first row, and CInt turns the new view
        ' row's identity into an Integer.
        myID = CInt(myCommand.ExecuteScalar)
        Finally
            Me._connection.Close()
        End Try
        ' Success is reported when the new id is above zero. The message is empty and the id
        ' is passed as the third argument.
        Return New ReturnItem(myID > 0, "", myID)
    End Function
End Class
