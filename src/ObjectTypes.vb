Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Query helper for object type records. General and filtered reads go through
''' Objects.GetObjectRecords, while the GUID and duplicate lookups run their own parameterised
''' SQL against vwObjectType on this instance's connection.
''' </summary>
Public Class ObjectTypes
    Inherits Libraries.BaseBal
    Public Enum Types As Integer
        Standard = 1
        Report = 2
        Core = 3
    End Enum

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0

    ''' <summary>
    ''' CommandTimeout is in seconds, so the default allows 20 minutes. Only the commands built
    ''' in this class use it; GetObjectTypes delegates to Objects, which takes no timeout from
    ''' here.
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

    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub

    ''' <summary>
    ''' whereString is SQL text whose @ placeholders are filled from whereParams. All arguments,
    ''' including the row range, pass unchanged to Objects.GetObjectRecords, with the record
    ''' name fixed to "ObjectType".
    ''' </summary>
    Public Function GetObjectTypes(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectsBal As New Objects(_connectionString, _currentuserID)
        Return objectsBal.GetObjectRecords("ObjectType", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function

    Public Function GetObjectType(ByVal ID As Integer) As DataRow
        Dim whereString As New List(Of String)
        whereString.Add("ID=@ID")
        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)
        Dim records As DataTable = GetObjectTypes("*", String.Join(" And ", whereString.ToArray()), whereParams)
        If records.Rows.Count > 0 Then
            Return records.Rows(0)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetSelectorObjectTypes() As DataTable
        Dim whereString As New List(Of String)
        whereString.Add("isActive=@isActive")
        Dim whereParams As New Hashtable
        whereParams.Add("@isActive", 1)
        ' Only active rows, sorted by name, for filling selectors.
        Return GetObjectTypes("*", String.Join(" And ", whereString.ToArray()), whereParams, "name")
    End Function

    ''' <summary>
    ''' Returns 0 without querying when guID is empty or only spaces. Otherwise the guID is
    ''' matched as passed, untrimmed, and a result of 0 also means no match.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim SQL As String = "Select id as myid From vwObjectType Where guID=@guID;"
            ' Each call opens and closes the one connection held by this instance. Calls on
            ' the same instance must therefore not overlap, and the connection must be closed
            ' when a call starts.
            _connection.Open()
            Dim command As New SqlCommand(SQL, _connection)
            command.CommandTimeout = _sqlCommandTimeout
            command.Parameters.Clear()
            command.Parameters.AddWithValue("@guID", guID)

            Dim dt As New DataTable
            Dim da As New SqlDataAdapter
            da.SelectCommand = command
            Try
                da.Fill(dt)
            Finally
                _connection.Close()
            End Try

            If dt.Rows.Count > 0 Then
                ' The id column is aliased myid, and the value is converted to Integer on
                ' return.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function

    ' Select Duplicate ObjectType
    Public Function GetDuplicateObjectTypes(ByVal id As Integer, ByVal name As String) As DataTable
        ' Finds other rows with the same name by excluding the given id. Example: id 7 with
        ' name "Sales" returns every row named "Sales" except row 7. An empty table means the
        ' name is not used elsewhere.
        Dim SQL As String = "Select * From vwObjectType Where id<>@id And name=@name;"
        'Open sql connection
        _connection.Open()
        Dim command As New SqlCommand(SQL, _connection)
        command.CommandTimeout = _sqlCommandTimeout
        command.Parameters.Clear()
        command.Parameters.AddWithValue("@id", id)
        command.Parameters.AddWithValue("@name", name)

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = command
        Try
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function
End Class
