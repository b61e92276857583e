Imports System.Data.SqlClient
Imports Core.Libraries
''' <summary>
''' Same access pattern as the field-assignment class, but for ListViewRecordCountUsage. It adds a
''' lookup of a user's most recently modified record.
''' </summary>
Public Class ListViewRecordCountUsages
    Inherits BaseBal

#Region "classvariables"
    ''' <summary>
    ''' One connection per instance, opened and closed by GetIdByGuID, so calls on the same instance
    ''' must not overlap.
    ''' </summary>
    Dim _connection As New SqlConnection
    Dim _connectionString As String = ""
    Dim _currentuserID As Integer = 0
    ''' <summary>SQL command Timeout</summary>
    ''' <value>integer value</value>
    ''' <returns>integer value</returns>
    Public Property SQLCommandTimeout As Integer = 1200
    Public Property AdministratorID As Integer = 1
    Public Property GuestuserID As Integer = 1

#End Region

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#Region "get functions"
    ''' <summary>Select listviewRecordCountUsages</summary>
    Public Function GetListViewRecordCountUsages(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        ' Reads build a new Objects instance each call and never use _connection.
        Dim _objects As New Objects(_connectionString, _currentuserID)
        Return _objects.GetObjectRecords("ListViewRecordCountUsage", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    ''' <summary>Select specific listviewRecordCountUsage</summary>
    Public Function GetListViewRecordCountUsage(ByVal ID As Integer) As DataRow
        Dim _wherestring As New List(Of String)
        _wherestring.Add("ID=@ID")
        Dim _params As New Hashtable
        _params.Add("@ID", ID)
        Dim _dt As DataTable = Me.GetListViewRecordCountUsages("*", String.Join(" And ", _wherestring.ToArray), _params)
        If _dt.Rows.Count > 0 Then
            Return _dt.Rows(0)
        End If
        Return Nothing
    End Function

    ''' <summary>Select specific listviewRecordCountUsage by guID</summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        ' Returns 0 for a blank guID and also when no row matches.
        If Len(Trim(guID)) > 0 Then
            ' Queries the view vwListViewRecordCountUsage. id is aliased as myid, the column read
            ' below.
            Dim _q As String = "Select id as myid From vwListViewRecordCountUsage Where guID=@guID;"
            _connection.Open()
            Dim _command As New SqlCommand(_q, _connection)
            _command.CommandTimeout = _sqlCommandTimeout
            _command.Parameters.Clear()
            _command.Parameters.AddWithValue("@guID", guID)
            Dim _dt As New DataTable
            Dim _da As New SqlDataAdapter
            _da.SelectCommand = _command
            Try
                _da.Fill(_dt)
            Finally
                _connection.Close()
            End Try
            If _dt.Rows.Count > 0 Then
                Return CInt(_dt.Rows(0).Item("myid"))
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Grab the last updated user listview preference
    ''' </summary>
    Public Function GetLastUpdatedRecord(ByVal user As User, ByVal component As Integer, ByVal filterCallCenter As Boolean) As DataRow
        Dim _wherestring As New List(Of String)
        Dim _params As New Hashtable
        ' The component and UserID conditions always apply. The call-center condition is added
        ' only when filterCallCenter is True.
        _wherestring.Add("ListView__ComponentID=@ListView__ComponentID")
        If filterCallCenter = True Then
            ' Rows with no call center match every user. With CallCenterID 5, rows holding 5 or
            ' NULL match, but a row holding 7 does not.
            _wherestring.Add("(ListView__ComponentCallCenterID Is Null Or ListView__ComponentCallCenterID=@ListView__ComponentCallCenterID)")
        End If
        _wherestring.Add("UserID=@UserID")
        _params.Add("@UserID", user.ID)
        _params.Add("@ListView__ComponentID", component)
        ' The call-center parameter is added even when the filter is off and the where text does
        ' not use it.
        _params.Add("@ListView__ComponentCallCenterID", user.CallCenterID)
        ' Results are sorted by lastModifiedDate descending and only rows 1 through 1 are
        ' requested, so at most the newest matching record comes back.
        Dim _dt As DataTable = Me.GetListViewRecordCountUsages("*", String.Join(" And ", _wherestring.ToArray), _params, "lastModifiedDate Desc", 1, 1)
        ' Returns Nothing when the user has no record for this component, so callers must test for
        ' Nothing.
        If _dt.Rows.Count > 0 Then
            Return _dt.Rows(0)
        End If
        Return Nothing
    End Function
#End Region


End Class
