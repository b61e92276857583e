Imports System.Data.SqlClient
Imports Core.Libraries

#Region "Main Class"
' ReSharper disable once CheckNamespace
Public Class Apps
    Inherits BaseBal

#Region "Variables"

    ''' <summary>
    ''' Every direct query in this class shares this one connection and opens and closes it
    ''' around a single statement. Two such calls must not overlap on the same instance, because
    ''' opening a SqlConnection that is already open throws.
    ''' </summary>
    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

#End Region

#Region "Properties"

    ''' <summary>
    ''' Applied in seconds as CommandTimeout to the direct queries below through the property's
    ''' backing field; the default of 1200 allows 20 minutes.
    ''' </summary>
    Public Property SQLCommandTimeout As Int32 = 1200
    Public Property AdministratorID As Int32 = 1
    Public Property GuestuserID As Int32 = 1

#End Region

#Region "Enums"
    Public Enum Names
        Home
    End Enum
#End Region

#Region "New Function"

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

#End Region

#Region "Get Functions"

    ''' <summary>
    ''' Hands the query to Objects.GetObjectRecords under the object name "App". whereString
    ''' carries parameter placeholders whose values come from whereParams. The row-number bounds
    ''' default to 0 and pass through unchanged.
    ''' </summary>
    Public Function GetApps(Optional ByVal selectString As String = "*",
                                    Optional ByVal whereString As String = "",
                                    Optional ByVal whereParams As Hashtable = Nothing,
                                    Optional ByVal orderbystring As String = "",
                                    Optional ByVal startRowNumber As Integer = 0,
                                    Optional ByVal endRowNumber As Integer = 0) As DataTable

        Dim objObjects = New Objects(_connectionString, _currentuserID)
        Return objObjects.GetObjectRecords("App", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")

    End Function

    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when no app has that ID.
    ''' </summary>
    Public Function GetApp(ByVal ID As Integer) As DataRow

        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        Dim whereParams As New Hashtable()
        whereParams.Add("@ID", ID)
        Dim dt As DataTable = GetApps("*", String.Join(" And ", wheres.ToArray()), whereParams)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns only rows with isActive = 1, ordered by name.
    ''' </summary>
    Public Function GetSelectorApps() As DataTable

        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")
        Dim whereParams As New Hashtable()
        whereParams.Add("@isActive", 1)
        Return GetApps("*", String.Join(" And ", wheres.ToArray()), whereParams, "name")
    End Function

    ''' <summary>
    ''' A GUID that is empty or only whitespace returns 0 without querying. A GUID that matches
    ''' no row also returns 0, so callers treat 0 as not found.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim query = "Select id as myid From vwApp Where guID=@guID;"
            _connection.Open()
            Dim command = New SqlCommand(query, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)
            Dim dt = New DataTable()
            Dim sda = New SqlDataAdapter
            sda.SelectCommand = command
            Try
                sda.Fill(dt)
            Finally
                _connection.Close()
            End Try
            If dt.Rows.Count > 0 Then
                Return dt.Rows(0)("myid")
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Finds rows that share the name but have a different id. Passing the record's own id
    ''' keeps it from matching itself; for example, id 5 with name "Home" returns every other
    ''' row named "Home".
    ''' </summary>
    Public Function GetDuplicateApps(ByVal id As Int32, ByVal name As String) As DataTable
        Dim query = "Select * From vwApp Where id<>@id And name=@name;"
        _connection.Open()
        Dim command = New SqlCommand(query, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)
        Dim dt = New DataTable()
        Dim sda = New SqlDataAdapter
        sda.SelectCommand = command
        Try
            sda.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function

#End Region

End Class
#End Region
