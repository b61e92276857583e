Imports Core.Libraries

''' <summary>
''' Reads label records through Objects and builds a name-to-text map of the active labels in a
''' chosen language.
''' </summary>
Public Class Labels
#Region "Properties and Methods"
    Inherits BaseBal
    Private _connection As New SqlClient.SqlConnection
    Private _connectionString As String = ""
    Private _currentuserID As Integer = 0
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
    ' constructors
    Public Sub New(ByVal connectionString As String, ByVal currentuserID As Integer)
        MyBase.New()
        Me._connection = New SqlClient.SqlConnection(connectionString)
        Me._connectionString = connectionString
        Me._currentuserID = currentuserID
    End Sub
#End Region

#Region "Selecting"
    ''' <summary>
    ''' Passes the object name "Label" and all arguments to Objects.GetObjectRecords, in the
    ''' same form as GetHelpArticlePublications.
    ''' </summary>
    Public Function GetLabels(Optional ByVal selectString As String = "*", Optional ByVal whereString As String = "", Optional ByVal whereParams As Hashtable = Nothing, Optional ByVal orderbystring As String = "", Optional ByVal startRowNumber As Integer = 0, Optional ByVal endRowNumber As Integer = 0) As DataTable
        With New Objects(Me._connectionString, Me._currentuserID)
            Return .GetObjectRecords("Label", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
        End With
    End Function
    ''' <summary>
    ''' Returns the first row whose ID matches, or Nothing when none does.
    ''' </summary>
    Public Function GetLabel(ByVal ID As Integer) As DataRow
        Dim clauses As New List(Of String)
        Dim params As New Hashtable
        clauses.Add("ID=@ID")
        params.Add("@ID", ID)
        With GetLabels("*", String.Join(" And ", clauses.ToArray), params)
            If .Rows.Count > 0 Then
                Return .Rows(0)
            Else
                Return Nothing
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns active labels keyed by Name. Each label's text is first run through
    ''' Tools.ParseHTMLString, and each Environment.NewLine is replaced by "&lt;br/&gt;". Where
    ''' languageID has a translation for a label's ID, the translated Label then replaces that
    ''' text unchanged. For example, a label named Save with text "Save" and translation
    ''' "Speichern" yields Save -&gt; "Speichern".
    ''' </summary>
    Public Function GetTranslatedLabels(ByVal languageID As Integer) As Dictionary(Of String, String)
        Dim myReturn As New Dictionary(Of String, String)
        Dim myObject As New Objects(Me._connectionString, Me._currentuserID)
        Dim clauses As New List(Of String)
        Dim params As New Hashtable
        ' The filter is written as a literal, so the params table stays empty.
        clauses.Add("IsActive=1")
        Dim myTable As DataTable = myObject.GetObjectRecords("Label", "*", String.Join(" And ", clauses.ToArray), params, "", 0, 0, "", "")
        For Each mySourceRow As DataRow In myTable.Rows
            mySourceRow("Label") = Replace(Tools.ParseHTMLString(mySourceRow("Label").ToString, Tools.StringType.Text), Environment.NewLine, "<br/>")
        Next
        ' translate
        Dim myIDs As New List(Of Integer)
        ' The IDs of all active labels are collected so that translations are fetched in one
        ' call rather than one per label.
        For Each r As DataRow In myTable.Rows
            myIDs.Add(r("ID"))
        Next
        Dim myT As New Bals.Translations(Me._connectionString, Me._currentuserID)
        Dim myLabelTranslations As Dictionary(Of Integer, Translations.TranslationLabel) = myT.GetTranslationDictionaryByObjectName(languageID, "Label", myIDs)
        ' labels
        For Each myDestinationRow As DataRow In myTable.Rows
            ' Labels without a translation keep the processed source text.
            If myLabelTranslations.ContainsKey(myDestinationRow("ID")) Then
                myDestinationRow("Label") = myLabelTranslations(myDestinationRow("ID")).Label
            End If
        Next
        For Each r As DataRow In myTable.Rows
            ' Dictionary.Add throws on a repeated key, so two active labels with the same Name
            ' make the whole call fail.
            myReturn.Add(r("Name").ToString, r("Label").ToString)
        Next
        Return myReturn
    End Function
#End Region

End Class
