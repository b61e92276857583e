Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports Core.Libraries

''' <summary>
''' Reads and writes rows of the Transaction table for one connection string and one current user,
''' both fixed at construction. Generic reads go through Objects.GetObjectRecords under the object
''' name "Transaction". Lookups by guID and the three active job-assignment queries run their own
''' parameterised SQL against views. Inserts, updates and completion stamp the current user as
''' modifier, and updates and completion also stamp the UTC time. Each write returns a ReturnItem
''' whose success flag comes from the record ID. Every method opens and closes the one shared
''' connection itself, so calls on one instance must not overlap.
''' </summary>
Public Class Transactions
    Inherits BaseBal

#Region "Properties"


    ''' <summary>
    ''' The constructor replaces this with a connection built from the supplied string, and all SQL
    ''' in this class runs on that one instance.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so that each generic read can build its own Objects helper with the same connection
    ''' string and user.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' The write methods record this user as owner, creator and last modifier.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Every command gets this as SqlCommand.CommandTimeout, which counts seconds, so the default
    ''' allows 20 minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200

    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property

    Private _administratorID As Integer = 1
    'Admin userID from db
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    'Guest userID from db
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

#End Region

#Region "Contructor"
    ''' <summary>
    ''' Both the connection and the user ID are fixed here, so acting as a different user needs a
    ''' new instance.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Information Retrieval"
    ''' <summary>
    ''' Forwards every argument unchanged to Objects.GetObjectRecords for the object name
    ''' "Transaction", with empty strings for its last two arguments. whereString uses @-named
    ''' parameters whose values come from whereParams.
    ''' </summary>
    Function GetTransactions(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objbal As New Objects(_connectionString, _currentuserID)
        Return objbal.GetObjectRecords("Transaction", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Looks up one record through GetTransactions with a parameterised ID filter and returns the
    ''' first row, or Nothing when no row matches.
    ''' </summary>
    Function GetTransaction(ByVal ID As Integer) As DataRow
        Dim sWhere As New List(Of String)
        sWhere.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim dt As DataTable = GetTransactions("*", String.Join(" And ", sWhere.ToArray), whereParams)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)

        Return Nothing
    End Function

    Function GetIdByGuID(ByVal guID As String) As Integer
        ' A null, empty or blank guID skips the query and returns 0; for example "  " trims to
        ' length 0.
        If Len(Trim(guID)) > 0 Then
            Dim sSQL As String = "" _
                & "Select id as myid" & " " _
                & "From vwTransaction" & " " _
                & "Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
                Dim sqlComm As New SqlCommand(sSQL, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.Parameters.Clear()
                sqlComm.Parameters.AddWithValue("@guID", guID)
                Dim da As New SqlDataAdapter
                da.SelectCommand = sqlComm
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                ' The first matching row wins. When no row matches, control falls through to
                ' return 0, so 0 means not found.
                Return dt.Rows(0).Item("myid")
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns the active email notification assignments for one transaction, sorted by their order
    ''' column so callers can run them in sequence. The In list holds only the single Active status,
    ''' so it acts as an equality test.
    ''' </summary>
    Function GetEmailNotificationJobAssignments(ByVal transactionID As Integer) As DataTable
        Dim sSQL As String = "" _
            & "Select" & " " _
            & "xyz.*" & " " _
            & "From vwTransactionEmailNotificationJobAssignment xyz" & " " _
            & "Where xyz.transactionID=@transactionID" & " " _
            & "And xyz.isActive In (@isActive)" & " " _
            & "Order By xyz.[order];"

        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sSQL, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@transactionID", transactionID)
        sqlComm.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same query shape and filters as GetEmailNotificationJobAssignments, run over the field
    ''' update assignment view.
    ''' </summary>
    Function GetFieldUpdateJobAssignments(ByVal transactionID As Integer) As DataTable
        Dim sSQL As String = "" _
            & "Select" & " " _
            & "xyz.*" & " " _
            & "From vwTransactionFieldUpdateJobAssignment xyz" & " " _
            & "Where xyz.transactionID=@transactionID" & " " _
            & "And xyz.isActive In (@isActive)" & " " _
            & "Order By xyz.[order];"

        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sSQL, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@transactionID", transactionID)
        sqlComm.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Same query shape and filters as GetEmailNotificationJobAssignments, run over the API job
    ''' setup assignment view.
    ''' </summary>
    Function GetAPIJobSetupJobAssignments(ByVal transactionID As Integer) As DataTable
        Dim sSQL As String = "" _
            & "Select" & " " _
            & "xyz.*" & " " _
            & "From vwTransactionAPIJobSetupJobAssignment xyz" & " " _
            & "Where xyz.transactionID=@transactionID" & " " _
            & "And xyz.isActive In (@isActive)" & " " _
            & "Order By xyz.[order];"

        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sSQL, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@transactionID", transactionID)
        sqlComm.Parameters.AddWithValue("@isActive", Enums.Statuses.Active)
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function

#End Region

#Region "Insert/Update Information"
    ''' <summary>
    ''' Only the description is taken from the argument. Owner, creator and last modifier are all
    ''' set to the current user, whatever the object holds.
    ''' </summary>
    Function InsertTransaction(ByVal transaction As Transaction) As Libraries.ReturnItem
        Dim sSQL As String = "" _
            & "Insert Into [Transaction] (" _
            & "[description]" _
            & ",ownerID" _
            & ",createdByID" _
            & ",lastModifiedByID" _
            & ") Values (" _
            & "@description" _
            & ",@ownerID" _
            & ",@createdByID" _
            & ",@lastModifiedByID" _
            & ");"
        Dim newID As Integer = 0
        _connection.Open()
        Try
            Dim sqlComm As New SqlCommand(sSQL, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()

            sqlComm.Parameters.AddWithValue("@description", transaction.Description)
            sqlComm.Parameters.AddWithValue("@ownerID", _currentuserID)
            sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
            sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            ' Appending SCOPE_IDENTITY to the same batch returns the identity created by this insert
            ' in this scope, which ExecuteScalar reads as the first column of the first row.
            sqlComm.CommandText &= "Select SCOPE_IDENTITY();"
            ' The scalar is converted to Integer. The ReturnItem reports success when newID > 0 and
            ' passes the new ID back as its third argument.
            newID = sqlComm.ExecuteScalar()
        Finally
            _connection.Close()
        End Try
        Return New Libraries.ReturnItem(newID > 0, "", newID)

    End Function
    ''' <summary>
    ''' Overwrites the description, owner (kept as is when OwnerID is not above 0), modifier,
    ''' modification time and active flag of the row whose ID is transaction.ID.
    ''' </summary>
    Function UpdateTransaction(ByVal transaction As Transaction) As Libraries.ReturnItem

        Dim sSQL As String = "" _
            & "Update [Transaction] Set" & " " _
            & "[description]=@description" _
            & ",ownerID=COALESCE(@ownerID,ownerID)" _
            & ",lastModifiedByID=@lastModifiedByID" _
            & ",lastModifiedDate=@lastModifiedDate" _
            & ",isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
            Dim sqlComm As New SqlCommand(sSQL, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()

            sqlComm.Parameters.AddWithValue("@ID", transaction.ID)
            sqlComm.Parameters.AddWithValue("@description", transaction.Description)
            If transaction.OwnerID > 0 Then
                sqlComm.Parameters.AddWithValue("@ownerID", transaction.OwnerID)
            Else
                sqlComm.Parameters.AddWithValue("@ownerID", DBNull.Value)
            End If
            sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            ' The modification time is written in UTC, not server local time.
            sqlComm.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
            ' IsActive is written as 1 or 0.
            sqlComm.Parameters.AddWithValue("@isActive", IIf(transaction.IsActive, 1, 0))
            sqlComm.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        ' Success depends only on transaction.ID > 0, not on the number of rows updated. For
        ' example, ID 0 returns false even though the statement ran.
        Return New Libraries.ReturnItem(transaction.ID > 0, "", transaction.ID)


    End Function
#End Region

#Region "Delete Information"

    ''' <summary>
    ''' Wraps the single ID in a list so both delete paths share one query and one error handling
    ''' path.
    ''' </summary>
    Public Function DeleteTransaction(ByVal ID As Integer) As Libraries.ReturnItem

        Dim Ids As New List(Of Integer)
        Ids.Add(ID)

        Return DeleteTransactions(Ids)

    End Function

    Public Function DeleteTransactions(ByVal IDs As List(Of Integer)) As Libraries.ReturnItem
        Dim actionSucceeded As Boolean = True
        Dim errorMessage As String = ""

        ' An empty list sends no query and returns success with an empty message.
        If IDs.Count > 0 Then
            Dim strIDs As New List(Of String)
            For Each ID As Integer In IDs
                strIDs.Add(ID)
            Next
            ' The integer IDs are turned into text and joined, so {3, 7} gives "Delete From
            ' [Transaction] Where ID In (3,7);" and all rows go in one statement.
            Dim sSQL As String = "" _
                & "Delete From [Transaction] Where ID In (" & String.Join(",", strIDs.ToArray) & ");"

            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(sSQL, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.ExecuteNonQuery()
                _connection.Close()
                actionSucceeded = True
            Catch ex As Exception
                errorMessage = ex.ToString
                If _connection.State = ConnectionState.Open Then _connection.Close()
                actionSucceeded = False
            End Try
        End If
        Return New Libraries.ReturnItem(actionSucceeded, errorMessage)
    End Function

#End Region

#Region "Completion"
    ''' <summary>
    ''' Marks the row completed and records whether it ended in error as 1 or 0, stamping the
    ''' current user and UTC time. Other columns are left unchanged.
    ''' </summary>
    Function CompleteTransaction(ByVal transactionID As Integer, ByVal hasError As Boolean) As Libraries.ReturnItem
        Dim sSQL As String = "" _
            & "Update [Transaction] Set" & " " _
            & "lastModifiedByID=@lastModifiedByID" _
            & ",lastModifiedDate=@lastModifiedDate" _
            & ",isCompleted=@isCompleted" _
            & ",isError=@isError" _
            & " Where ID=@ID;"
        _connection.Open()
        Try
            Dim sqlComm As New SqlCommand(sSQL, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.Clear()

            sqlComm.Parameters.AddWithValue("@ID", transactionID)
            sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
            sqlComm.Parameters.AddWithValue("@lastModifiedDate", DateTime.UtcNow)
            sqlComm.Parameters.AddWithValue("@isCompleted", 1)
            sqlComm.Parameters.AddWithValue("@isError", IIf(hasError, 1, 0))
            sqlComm.ExecuteNonQuery()
        Finally
            _connection.Close()
        End Try
        ' As in UpdateTransaction, success depends only on transactionID > 0.
        Return New Libraries.ReturnItem(transactionID > 0, "", transactionID)

    End Function
#End Region

End Class
