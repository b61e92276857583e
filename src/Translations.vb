Imports Core.Libraries
Imports System.Data.SqlClient

''' <summary>
''' Reads translation records and translatable labels for a language. It uses one shared connection
''' that each method opens and closes itself, so calls on one instance must not overlap. Generic
''' reads go through Objects.GetObjectRecords under the object name "Translation", and the two label
''' lists come from stored procedures. GetTranslationDictionaryByObjectName turns matching
''' translation rows into a dictionary of TranslationLabel pairs keyed by record ID, with line
''' breaks rewritten as HTML.
''' </summary>
Public Class Translations
    Inherits BaseBal

#Region "Properties"

    Private _connection As New SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Every command here gets this as its timeout, counted in seconds.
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

#Region "Constructor"
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID
    End Sub
#End Region

#Region "Information Retrieval"
    ''' <summary>
    ''' Forwards its arguments unchanged to Objects.GetObjectRecords for the object name
    ''' "Translation".
    ''' </summary>
    Function GetTranslations(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objbal As New Objects(_connectionString, _currentuserID)
        Return objbal.GetObjectRecords("Translation", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Returns the first row with the given ID, or Nothing if none matches.
    ''' </summary>
    Function GetTranslation(ByVal ID As Integer) As DataRow
        Dim sWhere As New List(Of String)

        sWhere.Add("ID=@ID")

        Dim whereParams As New Hashtable
        whereParams.Add("@ID", ID)

        Dim dt As DataTable = GetTranslations("*", String.Join(" And ", sWhere.ToArray), whereParams)
        If dt.Rows.Count > 0 Then Return dt.Rows(0)

        Return Nothing
    End Function
    ''' <summary>
    ''' Calls spGetObjectTranslatableLabel with language, object, row limit and the two filters as
    ''' named parameters, and returns the rows it selects. The object ID is sent as a string.
    ''' </summary>
    Function GetObjectTranslatableLabels(ByVal languageID As Integer, ByVal objectID As String, ByVal maxReturn As Integer, ByVal filterTranslated As String, ByVal filterRecordLabelKeyword As String) As DataTable
        Dim sSQL As String = "spGetObjectTranslatableLabel"
        _connection.Open()
        Dim sqlComm As New SqlCommand(sSQL, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@SuppliedLanguageID", languageID)
        sqlComm.Parameters.AddWithValue("@SuppliedObjectID", objectID)
        sqlComm.Parameters.AddWithValue("@SuppliedMaxReturn", maxReturn)
        sqlComm.Parameters.AddWithValue("@SuppliedFilterRecordLabelKeyword", filterRecordLabelKeyword)
        sqlComm.Parameters.AddWithValue("@SuppliedFilterTranslated", filterTranslated)

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        Try
            da.Fill(dt)
            Dim rowsAffected As Integer = sqlComm.ExecuteScalar()
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Calls spGetTranslatableLabel with only the language ID and returns its rows.
    ''' </summary>
    Function GetTranslatableLabels(ByVal languageID As Integer) As DataTable
        Dim sSQL As String = "spGetTranslatableLabel"
        _connection.Open()
        Dim sqlComm As New SqlCommand(sSQL, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@SuppliedLanguageID", languageID)

        Dim dt As New DataTable
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        Try
            da.Fill(dt)
        Finally
            _connection.Close()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds a map from record ID to label for one translatable object and language, using only
    ''' active rows. Passing recordIDs limits the result to those records.
    ''' </summary>
    Function GetTranslationDictionaryByObjectName(ByVal languageID As Integer, ByVal objectName As String, Optional ByVal recordIDs As List(Of Integer) = Nothing) As Dictionary(Of Integer, TranslationLabel)
        Dim objbal As New Bals.Objects(_connectionString, _currentuserID)
        Dim dict As New Dictionary(Of Integer, TranslationLabel)

        Dim sWhere As New List(Of String)
        Dim whereParams As New Hashtable
        sWhere.Add("IsActive=1")
        sWhere.Add("Object__IsTranslatable=1")
        sWhere.Add("Object__Name=@Object__Name")
        sWhere.Add("LanguageID=@LanguageID")
        whereParams.Add("@Object__Name", objectName)
        whereParams.Add("@LanguageID", languageID)

        If recordIDs IsNot Nothing Then
            Dim recordIDstrings As New List(Of String)
            For Each recI As Integer In recordIDs
                recordIDstrings.Add(recI)
            Next
            ' An empty list that is not null becomes "RecordID In (0)" so the clause stays valid
            ' SQL. A null list adds no record filter at all.
            If recordIDstrings.Count = 0 Then recordIDstrings.Add("0")
            ' The values are integers, so joining them as text gives a plain list such as
            ' "RecordID In (4,9)".
            sWhere.Add("RecordID In (" & String.Join(",", recordIDstrings.ToArray) & ")")
        End If

        Dim dt As DataTable = objbal.GetObjectRecords("Translation", "*", String.Join(" And ", sWhere.ToArray), whereParams, "", 0, 0, "", "")
        For Each dr As DataRow In dt.Rows
            ' Rows with a blank label are skipped, so those records get no entry.
            If Len(Trim(dr("Label").ToString)) > 0 Then
                ' When several rows share a RecordID, the first one read is kept. No sort order is
                ' requested, so the query decides which row comes first.
                If Not dict.ContainsKey(dr("RecordID")) Then
                    ' Each label goes through Tools.ParseHTMLString as text, then each
                    ' Environment.NewLine becomes <br/> so multi-line text keeps its breaks when
                    ' shown as HTML. The plural label gets the same treatment but is not checked
                    ' for blanks.
                    Dim label As String = Replace(Tools.ParseHTMLString(dr("Label").ToString, Tools.StringType.Text), Environment.NewLine, "<br/>")
                    Dim pluralLabel As String = Replace(Tools.ParseHTMLString(dr("PluralLabel").ToString, Tools.StringType.Text), Environment.NewLine, "<br/>")

                    dict.Add(dr("RecordID"), New TranslationLabel(label, pluralLabel))

                End If
            End If
        Next


        Return dict
    End Function

    ''' <summary>
    ''' Holds the processed singular and plural label of one record. Both default to empty strings.
    ''' </summary>
    Public Class TranslationLabel

        Private _label As String = ""
        Public Property Label() As String
            Get
                Return _label
            End Get
            Set(ByVal value As String)
                _label = value
            End Set
        End Property

        Private _pluralLabel As String = ""
        Public Property PluralLabel() As String
            Get
                Return _pluralLabel
            End Get
            Set(ByVal value As String)
                _pluralLabel = value
            End Set
        End Property

        Public Sub New(ByVal label As String, ByVal pluralLabel As String)
            _label = label
            _pluralLabel = pluralLabel
        End Sub

    End Class

#End Region


End Class
