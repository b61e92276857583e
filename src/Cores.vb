Imports Core.Libraries
Imports System.Data.SqlClient

Public Class Cores : Inherits BaseBal
#Region "Properties"
    ''' <summary>
    ''' Shared by the methods that query directly. Each one opens it and closes it around a
    ''' single query. An already open SqlConnection throws on Open, so calls on one instance
    ''' must not overlap.
    ''' </summary>
    Private _connection As New SqlConnection()
    ''' <summary>
    ''' Kept so that list queries can build a new Objects instance with the same connection
    ''' string and user.
    ''' </summary>
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' Seconds. It is applied only to the commands this class builds itself. Queries routed
    ''' through Objects are not given this value here.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    '20 minuten / 1200 seconden
    Public Property SQLCommandTimeout As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Private _administratorID As Integer = 1
    Public Property AdministratorID As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Only stores the settings. The database is not touched until a query method runs.
    ''' </summary>
    Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        Me._connection = New SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region "Queries"
    'Een collectie van Cores ophalen
    Public Function GetCores(Optional selectString As String = "*", Optional whereString As String = "", Optional whereParams As Hashtable = Nothing, Optional orderbystring As String = "", Optional startRowNumber As Integer = 0, Optional endRowNumber As Integer = 0) As DataTable
        ' Delegates to the generic record reader, using the record type "Core". The defaults
        ' of 0 for startRowNumber and endRowNumber are passed on unchanged.
        Dim _objectsBal As New Bals.Objects(Me._connectionString, Me._currentuserID)
        Return _objectsBal.GetObjectRecords("Core", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    'Een enkele Core ophalen
    Public Function GetCore(ByVal ID As Integer) As DataRow
        ' The list is joined with " And ", so this one entry gives "ID=@ID". Any further
        ' conditions added to the list would be combined with it.
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim Cores As DataTable = Me.GetCores("*", String.Join(" And ", whereString.ToArray()), whereParams)
        ' A missing ID gives Nothing rather than an exception. If several rows matched, only
        ' the first would be returned.
        If Cores.Rows.Count > 0 Then
            Return Cores.Rows(0)
        Else
            Return Nothing
        End If
    End Function
    'Selector van alle Cores opvragen
    Public Function GetSelectorCores() As DataTable
        Dim whereString As New List(Of String)
        ' Keeps only rows where isActive equals 1 and sorts them by the name column.
        whereString.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return Me.GetCores("*", String.Join(" And ", whereString.ToArray()), whereParams, "name")
    End Function

    'ID ophalen op basis van guID
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' An empty or whitespace-only guID skips the database entirely and gives 0.
        If Len(Trim(guID)) > 0 Then
            ' Aliasing id as myid lets the result be read by a fixed column name below.
            Dim strSql As String = "Select id as myid From vwCore Where guID=@guID;"
            Me._connection.Open()
            Dim datatable As New DataTable
            Try
            Dim command As New SqlCommand(strSql, Me._connection)
            command.CommandTimeout = Me._sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim sqlDataAdapter As New SqlDataAdapter()
            sqlDataAdapter.SelectCommand = command
            sqlDataAdapter.Fill(datatable)
            Finally
            ' Closing before the rows are read is fine because Fill has already copied them
            ' into the in-memory DataTable.
            Me._connection.Close()
            End Try
            If datatable.Rows.Count > 0 Then
                ' The Object column value is converted to Integer implicitly on return.
                Return datatable.Rows(0)("myid")
            End If
        End If
        ' 0 covers both blank input and no match, so 0 means "not found" to callers.
        Return 0
    End Function
    ''' <summary>
    ''' Returns every other row with exactly this name. For example, id 5 and name "A" return
    ''' all rows named "A" except row 5. An empty table means the name is unused elsewhere. Case
    ''' sensitivity follows the database collation.
    ''' </summary>
    Public Function GetDuplicateCores(ByVal id As Integer, ByVal name As String) As DataTable
        Dim strSql As String = "Select * From vwCore Where id<>@id And name=@name;"
        Me._connection.Open()
        Dim datatable As New DataTable
        Try
        Dim command As New SqlCommand(strSql, Me._connection)
        command.CommandTimeout = Me._sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim sqlDataAdapter As New SqlDataAdapter()
        sqlDataAdapter.SelectCommand = command
        sqlDataAdapter.Fill(datatable)
        Finally
        Me._connection.Close()
        End Try
        Return datatable
    End Function
#End Region

End Class
