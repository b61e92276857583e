''' <summary>
''' Reads post-access records. Filtered lists and single rows come through
''' Objects.GetObjectRecords for the "PostAccess" object. Lookups by guID go straight to
''' vwPostAccess on this instance's own connection.
''' </summary>
Public Class PostAccesses
    Inherits Libraries.BaseBal

#Region "Properties"

    ''' <summary>
    ''' Used only by GetIdByGuID, which opens and closes it within the call; overlapping calls
    ''' on one instance would try to open it twice.
    ''' </summary>
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' In seconds; applies to the direct query in GetIdByGuID, while list queries run through
    ''' Objects.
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
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(ByVal value As Integer)
            _administratorID = value
        End Set
    End Property

    Private _guestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(ByVal value As Integer)
            _guestuserID = value
        End Set
    End Property

#End Region

#Region "Constructor Methods"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlClient.SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Retrieval Methods"

    ''' <summary>
    ''' Arguments are passed unchanged to Objects.GetObjectRecords, and each placeholder in
    ''' whereString must match a key in whereParams.
    ''' </summary>
    Public Function GetPostAccesses(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim oObjects As New Objects(_connectionString, _currentuserID)
        Return oObjects.GetObjectRecords("PostAccess", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    Public Function GetPostAccess(ByVal ID As Integer) As DataRow

        Dim _dt_Local As DataTable
        Dim _whereParams As Hashtable

        Dim _wC As New List(Of String)
        _wC.Add("ID=@ID")
        _whereParams = New Hashtable
        _whereParams.Add("@ID", ID)
        _dt_Local = GetPostAccesses("*", String.Join(" And ", _wC.ToArray), _whereParams)

        If _dt_Local.Rows.Count > 0 Then Return _dt_Local.Rows(0)
        Return Nothing

    End Function

    ''' <summary>
    ''' A blank or whitespace-only guID returns 0 without a query, and a guID with no match also
    ''' returns 0, so 0 means not found either way.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer

        If Len(Trim(guID)) > 0 Then

            Dim _sqlStr As String = "Select id as myid From vwPostAccess Where guID=@guID;"

            ' Fill keeps an already open connection open, so the Close after Fill is needed to
            ' release it.
            _connection.Open()
            Dim _sqlCmd As New SqlClient.SqlCommand(_sqlStr, _connection)
            _sqlCmd.CommandTimeout = _sqlCommandTimeout
            _sqlCmd.Parameters.Clear()
            _sqlCmd.Parameters.AddWithValue("@guID", guID)
            Dim _sqlDataTable As New DataTable
            Dim _sqlDataAdapter As New SqlClient.SqlDataAdapter
            _sqlDataAdapter.SelectCommand = _sqlCmd
            Try
                _sqlDataAdapter.Fill(_sqlDataTable)
            Finally
                _connection.Close()
            End Try
            If _sqlDataTable.Rows.Count > 0 Then
                Return CInt(_sqlDataTable.Rows(0)("myid"))
            End If

        End If

        Return 0

    End Function

#End Region

End Class
