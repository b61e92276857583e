Imports Core.Libraries
''' <summary>
''' Data-access class for report types, built the same way as Reports. List and single-row reads go
''' through Objects for the "ReportType" object. The GUID lookup runs its own query on vwReportType
''' over the instance's shared connection.
''' </summary>
Public Class ReportTypes
    Inherits BaseBal

#Region " Properties "
    Private _connection As New SqlClient.SqlConnection()
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' In seconds, default 1200. Only GetIdByGuID uses it, because reads through Objects do not
    ''' receive it.
    ''' </summary>
    Private _SQLCommandTimeout As Integer = 1200
    Public Property SQLCommandTimeout() As Integer
        Get
            Return _SQLCommandTimeout
        End Get
        Set(ByVal value As Integer)
            _SQLCommandTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' AdministratorID and GuestuserID are only stored; no method here reads them.
    ''' </summary>
    Private _AdministratorID As Integer = 1
    Public Property AdministratorID() As Integer
        Get
            Return _AdministratorID
        End Get
        Set(ByVal value As Integer)
            _AdministratorID = value
        End Set
    End Property

    Private _GuestuserID As Integer = 1
    Public Property GuestuserID() As Integer
        Get
            Return _GuestuserID
        End Get
        Set(ByVal value As Integer)
            _GuestuserID = value
        End Set
    End Property
#End Region

#Region " Constructors "
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region " Methods "
    ''' <summary>
    ''' Passes the caller's select, where, order and row-range arguments straight to
    ''' Objects.GetObjectRecords; whereParams supplies the values for the parameters named in
    ''' whereString.
    ''' </summary>
    Public Function GetReportTypes(
                      Optional ByVal selectString As String = "*",
                      Optional ByVal whereString As String = "",
                      Optional ByVal whereParams As Hashtable = Nothing,
                      Optional ByVal orderbystring As String = "",
                      Optional ByVal startRowNumber As Integer = 0,
                      Optional ByVal endRowNumber As Integer = 0
                  ) As DataTable
        Dim myOB As New Objects(_connectionString, _currentuserID)
        Return myOB.GetObjectRecords("ReportType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' The ReportType ID constructor relies on this returning Nothing for an unknown ID; that is
    ''' what makes it reset ID to 0.
    ''' </summary>
    Public Function GetReportType(ByVal ID As Integer) As DataRow
        Dim listOfWheres As New List(Of String)
        listOfWheres.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim t As DataTable = GetReportTypes("*", String.Join(" And ", listOfWheres.ToArray()), whereParams)
        If t.Rows.Count > 0 Then
            Return t.Rows(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns active types only, sorted by the Order column. The name is bracketed because ORDER
    ''' is a reserved word in SQL.
    ''' </summary>
    Public Function GetSelectorReportTypes() As DataTable
        Dim listOfWheres As New List(Of String)
        listOfWheres.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        Return GetReportTypes("*", String.Join(" And ", listOfWheres.ToArray()), whereParams, "[Order]")
    End Function

    ''' <summary>
    ''' Returns 0 for blank input and also when no row matches. The connection is opened and closed
    ''' within the call, and the first matching row wins.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim selectString As String = "Select id as myid From vwReportType Where guID=@guID;"
            _connection.Open()
            Dim cm As SqlClient.SqlCommand = New SqlClient.SqlCommand(selectString, _connection)
            cm.CommandTimeout = _sqlCommandTimeout
            cm.Parameters.Clear()
            cm.Parameters.AddWithValue("@guID", guID)
            Dim dt As New DataTable
            Dim da As New SqlClient.SqlDataAdapter
            da.SelectCommand = cm
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function
#End Region

#Region " Enums "
    ''' <summary>
    ''' The values are explicit, so the numbers stay fixed even if the members are reordered.
    ''' </summary>
    Public Enum Types
        Detail = 1
        Summary = 2
        Matrix = 3
    End Enum
#End Region

End Class
