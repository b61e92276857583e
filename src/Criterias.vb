Imports System.Data
Imports System.Data.SqlClient
Imports Core.Libraries

''' <summary>
''' Business layer for saved criteria. Reads go through the Objects, CriteriaFilterAssignments,
''' Fields and Users classes. EvaluateCriteria turns a criteria's filter assignments into
''' parameterised condition strings. The insert, update and delete methods write the Criteria,
''' CriteriaFilterAssignment and CriteriaFilterGroup tables directly through one shared connection.
''' </summary>
Public Class Criterias
Inherits BaseBal

    ''' <summary>
    ''' Every direct query here opens this single connection, runs one command and closes it again.
    ''' Calls on one instance must therefore not overlap: opening a SqlConnection that is already
    ''' open throws.
    ''' </summary>
    Private _connection As New SqlConnection
    ''' <summary>
    ''' Kept so that the other business classes created inside these methods (Objects, Fields,
    ''' Users, CriteriaFilterAssignments, Criteria) work against the same database.
    ''' </summary>
    Private _connectionString As String = ""
    ''' <summary>
    ''' Written into the ownerID, createdByID and lastModifiedByID columns. It is also the user
    ''' whose row supplies the {#CURRENTUSER.x#} substitutions in EvaluateCriteria.
    ''' </summary>
    Private _currentuserID As Integer = 0
    ''' <summary>
    ''' Timeout in seconds applied to every SqlCommand built here; the default of 1200 is twenty
    ''' minutes.
    ''' </summary>
    Private _sqlCommandTimeout As Integer = 1200
    Private _administratorID As Integer = 1
    Private _guestuserID As Integer = 1

    Public Property SQLCommandTimeout() As Integer
        Get
            Return _sqlCommandTimeout
        End Get
        Set(value As Integer)
            _sqlCommandTimeout = value
        End Set
    End Property
    Public Property AdministratorID() As Integer
        Get
            Return _administratorID
        End Get
        Set(value As Integer)
            _administratorID = value
        End Set
    End Property
    Public Property GuestuserID() As Integer
        Get
            Return _guestuserID
        End Get
        Set(value As Integer)
            _guestuserID = value
        End Set
    End Property

    ''' <summary>
    ''' One filter row of a criteria: field, operator and value. The properties with a double
    ''' underscore are copied from the same-named columns of the assignment query, so they carry the
    ''' joined field, operator and group details without further lookups.
    ''' </summary>
    Public Class FilterAssignment
        Private _ID As Integer = 0
        Private _fieldID As Integer = 0
        ''' <summary>
        ''' EvaluateCriteria overwrites this in place with the bracketed column name or a parameter
        ''' name. A list that has been evaluated therefore no longer holds the raw field names.
        ''' </summary>
        Private _field__Name As String = ""
        Private _field__FieldTypeID As Integer = 0
        Private _criteriaOperatorID As Integer = 0
        Private _criteriaOperator__Name As String = ""
        ''' <summary>
        ''' Condition template that EvaluateCriteria fills by replacing {#fFieldName#} with the
        ''' field and {#FieldValue#} with one parameter name, or with a comma list of them for the
        ''' In operators.
        ''' </summary>
        Private _criteriaOperator__Logic As String = ""
        Private _value As String = ""
        ''' <summary>
        ''' Zero means the assignment belongs to no group. InsertFilters stores zero or less as
        ''' NULL, and EvaluateCriteria gathers all such assignments under the key "0".
        ''' </summary>
        Private _criteriaFilterGroupID As Integer = 0
        Private _criteriaFilterGroup__Name As String = ""
        Private _criteriaFilterGroup__Condition As String = ""

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
            End Set
        End Property
        Public Property FieldID() As Integer
            Get
                Return _fieldID
            End Get
            Set(value As Integer)
                _fieldID = value
            End Set
        End Property
        Public Property Field__Name() As String
            Get
                Return _field__Name
            End Get
            Set(value As String)
                _field__Name = value
            End Set
        End Property
        Public Property Field__FieldTypeID() As Integer
            Get
                Return _field__FieldTypeID
            End Get
            Set(value As Integer)
                _field__FieldTypeID = value
            End Set
        End Property
        Public Property CriteriaOperatorID() As Integer
            Get
                Return _criteriaOperatorID
            End Get
            Set(value As Integer)
                _criteriaOperatorID = value
            End Set
        End Property
        Public Property CriteriaOperator__Name() As String
            Get
                Return _criteriaOperator__Name
            End Get
            Set(value As String)
                _criteriaOperator__Name = value
            End Set
        End Property
        Public Property CriteriaOperator__Logic() As String
            Get
                Return _criteriaOperator__Logic
            End Get
            Set(value As String)
                _criteriaOperator__Logic = value
            End Set
        End Property
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(value As String)
                _value = value
            End Set
        End Property
        Public Property CriteriaFilterGroupID() As Integer
            Get
                Return _criteriaFilterGroupID
            End Get
            Set(value As Integer)
                _criteriaFilterGroupID = value
            End Set
        End Property
        Public Property CriteriaFilterGroup__Name() As String
            Get
                Return _criteriaFilterGroup__Name
            End Get
            Set(value As String)
                _criteriaFilterGroup__Name = value
            End Set
        End Property
        Public Property CriteriaFilterGroup__Condition() As String
            Get
                Return _criteriaFilterGroup__Condition
            End Get
            Set(value As String)
                _criteriaFilterGroup__Condition = value
            End Set
        End Property

        Public Sub New()

        End Sub
        ''' <summary>
        ''' Sets only the identity and the field; every operator, value and group property keeps its
        ''' empty default.
        ''' </summary>
        Public Sub New(ByVal ID As Integer,
                       ByVal fieldID As Integer)
            _ID = ID
            _fieldID = fieldID
        End Sub
    End Class
    ''' <summary>
    ''' Group definition written by InsertFilterGroups. When filters are evaluated, the group's name
    ''' and condition are read from each assignment's CriteriaFilterGroup__ columns, not from this
    ''' class.
    ''' </summary>
    Public Class FilterGroup
        Private _ID As Integer = 0
        Private _name As String = ""
        ''' <summary>
        ''' Joins the group's subconditions. EvaluateCriteria accepts only "and" or "or" in any case
        ''' and padding; any other value, including an empty one, becomes AND.
        ''' </summary>
        Private _condition As String = ""

        Public Property ID() As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        Public Property Condition() As String
            Get
                Return _condition
            End Get
            Set(value As String)
                _condition = value
            End Set
        End Property

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Builds the connection from the string once and registers the TODAY date literal, which
    ''' ValidateCondition and ReplaceCriteriaDateTimeValue resolve.
    ''' </summary>
    Public Sub New(ByVal connectionString As String,
                   ByVal currentuserID As Integer)
        _connection = New SqlConnection(connectionString)
        _connectionString = connectionString
        _currentuserID = currentuserID

        ' Now is read once, here. An instance kept alive past midnight still resolves TODAY in
        ' ValidateCondition and ReplaceCriteriaDateTimeValue to its creation date.
        ' EvaluateCriteria reads Now itself.
        Me._datetimeLiteralList.Add(New DateTimeLiteralItem("TODAY", "Today", Now))
    End Sub
    ''' <summary>
    ''' A named date keyword, written as {#NAME#} in date inputs, that resolves to Value plus or
    ''' minus an optional number of days.
    ''' </summary>
    Public Class DateTimeLiteralItem
        Public Sub New()

        End Sub
        Public Sub New(ByVal name As String,
                       ByVal label As String,
                       ByVal value As Date)
            _name = name
            _label = label
            _value = value
        End Sub

        Private _name As String = ""
        Private _label As String = ""
        Private _value As Date

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = value
            End Set
        End Property
        Public Property Label() As String
            Get
                Return _label
            End Get
            Set(value As String)
                _label = value
            End Set
        End Property
        Public Property Value() As Date
            Get
                Return _value
            End Get
            Set(value As Date)
                _value = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Literals recognised in date inputs. Only TODAY is added, in the constructor.
    ''' </summary>
    Private _datetimeLiteralList As New List(Of DateTimeLiteralItem)

    Public Function GetCriterias(Optional selectString As String = "*",
                                 Optional ByVal whereString As String = "",
                                 Optional ByVal whereParams As Hashtable = Nothing,
                                 Optional ByVal orderbystring As String = "",
                                 Optional ByVal startRowNumber As Integer = 0,
                                 Optional ByVal endRowNumber As Integer = 0) As DataTable
        Dim objectBal As New Objects(_connectionString, _currentuserID)
        Return objectBal.GetObjectRecords("Criteria", selectString, whereString, whereParams, orderbystring, startRowNumber, endRowNumber, "", "")
    End Function
    ''' <summary>
    ''' Looks up one criteria by ID. Returns the first matching row, or Nothing when none exists.
    ''' </summary>
    Public Function GetCriteria(ByVal ID As Integer) As DataRow
        Dim wheres As New List(Of String)
        wheres.Add("ID=@ID")
        Dim whereparams As New Hashtable
        whereparams.Add("@ID", ID)

        Dim dtCriterias As DataTable = GetCriterias("*",
                                                    String.Join(" And ", wheres.ToArray),
                                                    whereparams,
                                                    "",
                                                    0,
                                                    0)
        If dtCriterias.Rows.Count > 0 Then
            Return dtCriterias.Rows(0)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Active criteria only, sorted by name.
    ''' </summary>
    Public Function GetSelectorCriterias() As DataTable
        Dim wheres As New List(Of String)
        wheres.Add("isActive=@isActive")
        Dim whereparams As New Hashtable
        whereparams.Add("@isActive", 1)

        Return Me.GetCriterias("*",
                               String.Join(" And ", wheres.ToArray),
                               whereparams,
                               "name",
                               0,
                               0)
    End Function
    ''' <summary>
    ''' A blank or whitespace-only guID returns 0 without querying. A guID with no matching row in
    ''' vwCriteria also returns 0.
    ''' </summary>
    Public Function GetIdByGuID(ByVal guID As String) As Integer
        If Len(Trim(guID)) > 0 Then
            Dim sql As String = "Select id as myid From vwCriteria Where guID=@guID;"
            Dim dt As New DataTable
            _connection.Open()
            Try
            Dim sqlComm As New SqlCommand(sql, _connection)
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
                ' The column value is converted to the Integer return type on return.
                Return dt.Rows(0)("myid")
            End If
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Returns other criteria that already use this name. The row with the given id is left out, so
    ''' an existing record does not clash with itself. An id of 0 compares against every row whose
    ''' id is not 0. An empty table means the name is free.
    ''' </summary>
    Public Function GetDuplicateCriterias(ByVal id As Integer,
                                          ByVal name As String) As DataTable
        Dim sql As String = "Select * From vwCriteria Where id<>@id And name=@name;"
        Dim dt As New DataTable
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@id", id)
        sqlComm.Parameters.AddWithValue("@name", name)
        Dim da As New SqlDataAdapter
        da.SelectCommand = sqlComm
        da.Fill(dt)
        Finally
        _connection.Close()
        End Try

        Return dt
    End Function
    ''' <summary>
    ''' Maps the criteria's assignment rows, ordered by CriteriaFilterGroupID, into FilterAssignment
    ''' objects. Numeric columns are copied only when IsNumeric, so a NULL leaves the default 0.
    ''' NULL text columns become empty strings through ToString. ID is never set and stays 0.
    ''' </summary>
    Public Function GetFilterAssignments(ByVal criteriaID As Integer) As List(Of FilterAssignment)
        Dim rst As New List(Of FilterAssignment)

        Dim criteriaFilterAssignmentBal As New CriteriaFilterAssignments(_connectionString, _currentuserID)
        Dim wheres As New List(Of String)
        Dim whereparams As New Hashtable
        wheres.Add("criteriaID=@criteriaID")
        whereparams.Add("@criteriaID", criteriaID)
        Dim dtCriteriaFilterAssignments As DataTable = criteriaFilterAssignmentBal.GetCriteriaFilterAssignments("*", String.Join(" And ", wheres.ToArray), whereparams, "CriteriaFilterGroupID", 0, 0)
        For Each row As DataRow In dtCriteriaFilterAssignments.Rows
            Dim assignment As New FilterAssignment
            If IsNumeric(row("FieldID")) Then assignment.FieldID = row("FieldID")
            assignment.Field__Name = row("Field__Name").ToString
            If IsNumeric(row("Field__FieldTypeID")) Then assignment.Field__FieldTypeID = row("Field__FieldTypeID")
            If IsNumeric(row("CriteriaOperatorID")) Then assignment.CriteriaOperatorID = row("CriteriaOperatorID")
            assignment.CriteriaOperator__Name = row("CriteriaOperator__Name").ToString
            assignment.CriteriaOperator__Logic = row("CriteriaOperator__Logic").ToString
            assignment.Value = row("Value").ToString
            If IsNumeric(row("CriteriaFilterGroupID")) Then assignment.CriteriaFilterGroupID = row("CriteriaFilterGroupID")
            assignment.CriteriaFilterGroup__Name = row("CriteriaFilterGroup__Name").ToString
            assignment.CriteriaFilterGroup__Condition = row("CriteriaFilterGroup__Condition").ToString

            rst.Add(assignment)
        Next

        Return rst
    End Function

    ''' <summary>
    ''' Fills wheres and whereparams with the criteria's conditions and no current-record context,
    ''' clearing both first. Returns the word the caller should use to join the top-level entries of
    ''' wheres: an empty condition gives "AND", while "Or" is returned as stored.
    ''' </summary>
    Public Function GetEvaluatedCriteria(ByVal criteriaID As Integer,
                                         ByRef wheres As List(Of String),
                                         ByRef whereparams As Hashtable) As String
        ' Loaded only to read its Condition for the return value.
        Dim criteria As New Criteria(criteriaID, _connectionString, _currentuserID)
        Dim filterassignmentList As List(Of FilterAssignment) = GetFilterAssignments(criteriaID)

        EvaluateCriteria(criteriaID,
                         filterassignmentList,
                         wheres,
                         whereparams,
                         Nothing)

        ' The returned condition is the stored text itself, untrimmed, whenever it trims and
        ' lowercases to "and" or "or".
        Return IIf(LCase(Trim(criteria.Condition)) <> "and" And LCase(Trim(criteria.Condition)) <> "or", "AND", criteria.Condition)
    End Function
    ''' <summary>
    ''' Checks a filter value against its field type. Number fields need an IsNumeric value. Date
    ''' and DateTime fields may be empty, a valid date, or, when allowSpecialKeyword is set, an
    ''' expression with exactly one literal that resolves to a valid date. Other field types are not
    ''' checked. Success means the error list is empty.
    ''' </summary>
    Public Function ValidateCondition(ByVal currentuser As User,
                                      ByVal fieldtypeID As Enums.FieldTypes,
                                      ByVal value As String,
                                      ByVal allowSpecialKeyword As Boolean) As ReturnItem
        Dim errors As New List(Of String)

        ' IsNumeric is False for an empty string, so an empty number value is reported as invalid,
        ' unlike an empty date.
        If fieldtypeID = Enums.FieldTypes.Number Then
            If Not IsNumeric(value) Then
                errors.Add(currentuser.GetTranslatedLabel("Core__Message__InvalidNumericInput", Nothing))
            End If
        ElseIf fieldtypeID = Enums.FieldTypes.DateTime Or fieldtypeID = Enums.FieldTypes.Date Then
            Dim rst As Boolean = True

            ' An empty or whitespace-only date value passes, because rst stays True.
            If Len(Trim(value)) > 0 Then
                If Tools.IsValidDate(value) = False Then
                    If allowSpecialKeyword Then
                        Dim cntfound As Integer = 0
                        For Each datetimeLiteral As DateTimeLiteralItem In _datetimeLiteralList
                            ' The value is searched case-insensitively for each known literal.
                            ' Each literal counts at most once however often it appears, so with
                            ' only TODAY registered cntfound never exceeds 1.
                            If value.IndexOf("{#" & LCase(Trim(datetimeLiteral.Name)) & "#}", StringComparison.OrdinalIgnoreCase) > -1 Then
                                cntfound += 1
                            End If
                        Next
                        If cntfound > 1 Then rst = False
                        ' The resolved Date is assigned back to the String value, so IsValidDate
                        ' below tests its string form. A bad offset such as "{#TODAY#}+x" makes
                        ' ReplaceCriteriaDateTimeValue throw, which is reported as an invalid date.
                        If cntfound = 1 And rst = True Then
                            Try
                                value = Me.ReplaceCriteriaDateTimeValue(value)
                            Catch
                                rst = False
                            End Try
                        End If
                        ' Also covers the case where no literal was found: the value is unchanged,
                        ' so it fails again and rst becomes False.
                        If Tools.IsValidDate(value) = False Then
                            rst = False
                        End If
                    Else
                        rst = False
                    End If
                End If
            End If

            If rst = False Then errors.Add(currentuser.GetTranslatedLabel("Core__Message__InvalidDateInput", Nothing))
        End If

        Return New ReturnItem(errors.Count = 0, errors)
    End Function
    Public Function MatchCriteria(ByVal criteriaID As Integer,
                                  ByVal filterassignmentList As List(Of FilterAssignment)) As ReturnItem
        Return New ReturnItem(True)
    End Function
    ''' <summary>
    ''' Replaces {#alias.Field#} placeholders with values from datarecord. For example,
    ''' "{#CURRENTUSER.ID#}" with alias CURRENTUSER and an active User field named ID becomes that
    ''' row's ID as text. datarecord must have a column for every active field of objectName,
    ''' because each one is read from it even when it does not appear in value.
    ''' </summary>
    Public Function ReplaceCriteriaGlobalField(ByVal objectName As String,
                                               ByVal objectAliasName As String,
                                               ByVal datarecord As DataRow,
                                               ByVal value As String) As String
        ' Substitution happens only when the whole value starts with {# and ends with #}. A
        ' placeholder inside other text, such as "x{#CURRENTUSER.ID#}", is returned unchanged.
        If value.StartsWith("{#") And value.EndsWith("#}") Then
            Dim wheres As New List(Of String)
            Dim whereparams As New Hashtable
            wheres.Add("isActive=@isActive")
            wheres.Add("object__Name=@object__Name")
            whereparams.Add("@isActive", 1)
            whereparams.Add("@object__Name", objectName)
            Dim fields As New Fields(_connectionString, _currentuserID)
            Dim dtFields As DataTable = fields.GetFields("*",
                                                         String.Join(" And ", wheres.ToArray),
                                                         whereparams,
                                                         "",
                                                         0,
                                                         0)
            For Each rowField As DataRow In dtFields.Rows
                value = Tools.ReplaceString(value, "{#" & objectAliasName & "." & rowField("Name") & "#}", datarecord(rowField("Name").ToString).ToString)
            Next
        End If

        Return value
    End Function

    ''' <summary>
    ''' Resolves a date input that may use a literal. For example, "{#TODAY#} - 2" is not a date, so
    ''' it is lowercased and stripped of spaces to "{#today#}-2". Removing the literal leaves "-2",
    ''' so the result is the literal's date minus two days. A plain date string goes straight to
    ''' CDate.
    ''' </summary>
    Public Function ReplaceCriteriaDateTimeValue(datetimevalue As String) As Date
        ' Only strings that are not already dates are normalised, so a valid date reaches CDate
        ' untouched.
        If IsDate(datetimevalue) = False Then
            datetimevalue = LCase(Tools.ReplaceString(datetimevalue, " ", ""))
        End If

        For Each datetimeLiteral As DateTimeLiteralItem In Me._datetimeLiteralList
            ' The literal name is lowercased because the input was lowercased above. The search
            ' itself is case-sensitive.
            If datetimevalue.Contains("{#" & LCase(Trim(datetimeLiteral.Name)) & "#}") Then
                Dim literalnumber As String = Tools.ReplaceString(datetimevalue, "{#" & LCase(Trim(datetimeLiteral.Name)) & "#}", "")
                If literalnumber.StartsWith("+") Then
                    ' Right drops the leading sign before CInt. A bare "+" or "-", or a
                    ' non-numeric remainder, makes CInt throw.
                    datetimevalue = datetimeLiteral.Value.AddDays(CInt(Right(literalnumber, Len(literalnumber) - 1))).ToShortDateString
                ElseIf literalnumber.StartsWith("-") Then
                    datetimevalue = datetimeLiteral.Value.AddDays(0 - CInt(Right(literalnumber, Len(literalnumber) - 1))).ToShortDateString
                Else
                    datetimevalue = datetimeLiteral.Value.ToShortDateString
                End If
                ' Only the first matching literal is resolved; the result then goes to CDate.
                Exit For
            End If
        Next

        Return CDate(datetimevalue)
    End Function
    Public Sub EvaluateCriteria(ByVal criteriaID As Integer,
                                ByVal filterassignmentList As List(Of FilterAssignment),
                                ByRef wheres As List(Of String),
                                ByRef whereparams As Hashtable,
                                ByVal dtcurrentrecord As DataTable)
        Dim userBal As New Users(_connectionString, _currentuserID)
        ' The current user's row is loaded once and used for every CURRENTUSER substitution, in
        ' both field names and values.
        Dim rowCurrentUser As DataRow = userBal.GetUser(_currentuserID)
        Dim rowCurrentRecord As DataRow = Nothing

        Dim criteriaObject As String = ""
        ' CURRENTRECORD placeholders are resolved only when a record table with at least one row
        ' is given. Its first row is then read using the criteria's object name.
        If Not dtcurrentrecord Is Nothing Then
            If dtcurrentrecord.Rows.Count > 0 Then
                Dim criteria As New Criteria(criteriaID, _connectionString, _currentuserID)
                criteriaObject = criteria.Object__Name
                rowCurrentRecord = dtcurrentrecord.Rows(0)
            End If
        End If

        ' Both ByRef collections are emptied, so anything the caller put in them beforehand is
        ' lost.
        wheres.Clear()
        whereparams.Clear()

        Dim no As Integer = 0
        ' Keyed by the group id as a string. Hashtable enumeration order is unspecified, so groups
        ' may reach wheres in any order.
        Dim groupAssignments As New Hashtable
        For Each filterassignment As FilterAssignment In filterassignmentList
            If Not groupAssignments.ContainsKey(filterassignment.CriteriaFilterGroupID.ToString) Then groupAssignments.Add(filterassignment.CriteriaFilterGroupID.ToString, New List(Of FilterAssignment))
            DirectCast(groupAssignments(filterassignment.CriteriaFilterGroupID.ToString), List(Of FilterAssignment)).Add(filterassignment)
        Next
        For Each groupkey As String In groupAssignments.Keys
            Dim subwheres As New List(Of String)
            Dim subwhereparams As New Hashtable
            Dim containsParams As New Hashtable
            Dim notcontainsParams As New Hashtable
            Dim group As List(Of FilterAssignment) = groupAssignments(groupkey)
            Dim paramdefaultValues As New Dictionary(Of String, String)
            Dim logicdefaults As New Dictionary(Of String, String)
            For Each filterassignment As FilterAssignment In group
                ' The counter advances for every assignment, placeholder or not, so parameter
                ' numbers in this pass skip values.
                no += 1

                ' A field name that is itself a placeholder, such as {#CURRENTUSER.ID#}, is bound
                ' as a parameter holding the user's value and compared like a column. Within one
                ' group the same placeholder reuses its first parameter. With criteriaID 7, two
                ' such assignments both use @param_7_1, even though the second has no = 2.
                If filterassignment.Field__Name.StartsWith("{#") And filterassignment.Field__Name.EndsWith("#}") Then
                    Dim paramfieldName As String = "@param_" & criteriaID & "_" & no
                    Dim replacedValue As String = Me.ReplaceCriteriaGlobalField("User", "CURRENTUSER", rowCurrentUser, filterassignment.Field__Name)
                    If Not paramdefaultValues.ContainsKey(filterassignment.Field__Name) Then
                        paramdefaultValues.Add(filterassignment.Field__Name, paramfieldName)
                        whereparams.Add(paramfieldName, replacedValue)
                    Else
                        paramfieldName = paramdefaultValues(filterassignment.Field__Name)
                    End If
                    filterassignment.Field__Name = paramfieldName
                End If
            Next

            For Each filterassignment As FilterAssignment In group
                ' Numbering continues from the first pass. For the first group of two assignments
                ' in criteria 7, pass one uses 1 and 2 and this pass binds @param_7_3 and
                ' @param_7_4. The next group starts at 5.
                no += 1

                ' "is in" assignments on the same field are collected into one comma list of
                ' parameters. Status in A plus Status in B becomes "@param_7_3,@param_7_4", which
                ' is emitted after the loop as a single condition.
                If LCase(Trim(filterassignment.CriteriaOperator__Name)) = "is in" Then
                    If containsParams.ContainsKey(filterassignment.Field__Name) Then
                        containsParams(filterassignment.Field__Name) = containsParams(filterassignment.Field__Name) & ",@param" & "_" & criteriaID & "_" & no
                    Else
                        containsParams.Add(filterassignment.Field__Name, "@param" & "_" & criteriaID & "_" & no)
                    End If
                    ' The first "is in" assignment's template is used for the whole list on that
                    ' field; the templates of later assignments on the same field are ignored.
                    If Not logicdefaults.ContainsKey(filterassignment.Field__Name & ":is_in") Then
                        logicdefaults.Add(filterassignment.Field__Name & ":is_in", filterassignment.CriteriaOperator__Logic)
                    End If
                ElseIf LCase(Trim(filterassignment.CriteriaOperator__Name)) = "is not in" Then
                    If notcontainsParams.ContainsKey(filterassignment.Field__Name) Then
                        notcontainsParams(filterassignment.Field__Name) = notcontainsParams(filterassignment.Field__Name) & ",@param" & "_" & criteriaID & "_" & no
                    Else
                        notcontainsParams.Add(filterassignment.Field__Name, "@param" & "_" & criteriaID & "_" & no)
                    End If
                    If Not logicdefaults.ContainsKey(filterassignment.Field__Name & ":is_not_in") Then
                        logicdefaults.Add(filterassignment.Field__Name & ":is_not_in", filterassignment.CriteriaOperator__Logic)
                    End If
                Else
                    ' Real column names are bracketed for SQL Server. Parameter names from the
                    ' first pass start with @ and are left bare.
                    If Not filterassignment.Field__Name.StartsWith("@") Then filterassignment.Field__Name = "[" & filterassignment.Field__Name & "]"

                    ' For a template such as "{#fFieldName#} = {#FieldValue#}", the field and this
                    ' assignment's own parameter are inserted.
                    Dim criteriastr As String = filterassignment.CriteriaOperator__Logic
                    criteriastr = Tools.ReplaceString(criteriastr, "{#fFieldName#}", filterassignment.Field__Name)
                    criteriastr = Tools.ReplaceString(criteriastr, "{#FieldValue#}", "@param" & "_" & criteriaID & "_" & no)
                    subwheres.Add(criteriastr)
                End If
                ' Every assignment binds its value under its own number, including In and Not In
                ' ones, whose numbers went into the comma lists above.
                Dim fieldvalue As String = filterassignment.Value
                ' In a SQL Server LIKE pattern, "[_]" matches a literal underscore instead of any
                ' single character.
                If filterassignment.CriteriaOperator__Logic.Contains(" Like ") Then fieldvalue = Tools.ReplaceString(fieldvalue, "_", "[_]")
                ' User placeholders are resolved first, then record placeholders, and each applies
                ' only when the whole value is one placeholder.
                fieldvalue = Me.ReplaceCriteriaGlobalField("User", "CURRENTUSER", rowCurrentUser, fieldvalue)
                If Len(Trim(criteriaObject)) > 0 And Not rowCurrentRecord Is Nothing Then
                    fieldvalue = Me.ReplaceCriteriaGlobalField(criteriaObject, "CURRENTRECORD", rowCurrentRecord, fieldvalue)
                End If

                ' A numeric value is bound as a Double. Anything else, such as an unresolved
                ' placeholder, is bound as text unchanged.
                If filterassignment.Field__FieldTypeID = Enums.FieldTypes.Number Then
                    If IsNumeric(fieldvalue) Then
                        whereparams.Add("@param" & "_" & criteriaID & "_" & no, Double.Parse(fieldvalue))
                    Else
                        whereparams.Add("@param" & "_" & criteriaID & "_" & no, fieldvalue)
                    End If
                Else
                    If filterassignment.Field__FieldTypeID = Enums.FieldTypes.Bit Then
                        ' "1" or "true" in any case binds "1". Every other value, including an
                        ' empty one, binds "0", as a string.
                        If String.Compare(fieldvalue, "1", True) = 0 Or String.Compare(fieldvalue, "True", True) = 0 Then
                            fieldvalue = "1"
                        Else
                            fieldvalue = "0"
                        End If
                        whereparams.Add("@param" & "_" & criteriaID & "_" & no, fieldvalue)
                    ElseIf filterassignment.Field__FieldTypeID = Enums.FieldTypes.DateTime Or filterassignment.Field__FieldTypeID = Enums.FieldTypes.Date Then
                        ' Date values are lowercased and stripped of spaces, then bound as a
                        ' string, leaving conversion to SQL Server.
                        fieldvalue = LCase(Tools.ReplaceString(fieldvalue, " ", ""))
                        If fieldvalue.Contains("{#today#}") Then
                            Dim literalnumber As String = Tools.ReplaceString(fieldvalue, "{#TODAY#}", "")
                            ' After the literal is removed, a remainder starting with + or -
                            ' shifts the current date by that many days. Now is read at this
                            ' point, not from the stored TODAY literal.
                            If literalnumber.StartsWith("+") Then
                                fieldvalue = Now.AddDays(CInt(Right(literalnumber, Len(literalnumber) - 1))).ToShortDateString
                            ElseIf literalnumber.StartsWith("-") Then
                                fieldvalue = Now.AddDays(0 - CInt(Right(literalnumber, Len(literalnumber) - 1))).ToShortDateString
                            Else
                                fieldvalue = Now.ToShortDateString
                            End If
                        End If
                        whereparams.Add("@param" & "_" & criteriaID & "_" & no, fieldvalue)
                    Else
                        whereparams.Add("@param" & "_" & criteriaID & "_" & no, fieldvalue)
                    End If
                End If
            Next
            ' One condition per "is in" field: the saved template with {#FieldValue#} replaced by
            ' the whole comma list of parameters.
            If containsParams.Count > 0 Then
                For Each containkey As String In containsParams.Keys
                    Dim containkeyField As String = containkey
                    ' The key is the field name as it stood. Unlike the other operators, In fields
                    ' were not bracketed earlier, so it happens here, again skipping parameter
                    ' names.
                    If Not containkey.StartsWith("@") Then containkeyField = "[" & containkey & "]"

                    If logicdefaults.ContainsKey(containkey & ":is_in") Then
                        Dim defaultValue As String = logicdefaults(containkey & ":is_in")
                        defaultValue = Tools.ReplaceString(defaultValue, "{#fFieldName#}", containkeyField)
                        defaultValue = Tools.ReplaceString(defaultValue, "{#FieldValue#}", containsParams(containkey))
                        subwheres.Add(defaultValue)
                    Else
                        subwheres.Add(containkeyField & " In (" & containsParams(containkey) & ")")
                    End If
                Next
            End If
            ' Same as the In handling, but for "is not in" fields, using their own templates and
            ' parameter lists.
            If notcontainsParams.Count > 0 Then
                For Each notcontainkey As String In notcontainsParams.Keys
                    Dim notcontainkeyField As String = notcontainkey
                    If Not notcontainkey.StartsWith("@") Then notcontainkeyField = "[" & notcontainkey & "]"

                    If logicdefaults.ContainsKey(notcontainkey & ":is_not_in") Then
                        Dim defaultValue As String = logicdefaults(notcontainkey & ":is_not_in")
                        defaultValue = Tools.ReplaceString(defaultValue, "{#fFieldName#}", notcontainkeyField)
                        defaultValue = Tools.ReplaceString(defaultValue, "{#FieldValue#}", notcontainsParams(notcontainkey))
                        subwheres.Add(defaultValue)
                    Else
                        subwheres.Add(notcontainkeyField & " Not In (" & notcontainsParams(notcontainkey) & ")")
                    End If
                Next
            End If
            ' A group with no conditions adds nothing. A named group becomes one parenthesised
            ' entry joined by its condition: a and b with "or" become "(a or b)". Unnamed
            ' assignments, such as group 0, are added one by one, and the caller joins them with
            ' the criteria's condition.
            If subwheres.Count > 0 Then
                If Len(Trim(group(0).CriteriaFilterGroup__Name)) > 0 Then
                    Dim groupCondition As String = group(0).CriteriaFilterGroup__Condition
                    Dim groupConditionValue As String = IIf(LCase(Trim(groupCondition)) <> "and" And LCase(Trim(groupCondition)) <> "or", "AND", groupCondition)

                    wheres.Add("(" & String.Join(" " & groupConditionValue & " ", subwheres.ToArray) & ")")
                Else
                    wheres.AddRange(subwheres)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Inserts the criteria, recording the current user as owner, creator and last modifier. A
    ''' non-positive ObjectID is stored as NULL. Success is a positive new ID, which is returned as
    ''' the item's value after the new field values are logged as history.
    ''' </summary>
    Public Function InsertCriteria(ByVal criteria As Criteria) As ReturnItem
        Dim objectBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectBal.GetIdByName("Criteria")

        Dim criteriaID As Integer

        Dim sql As String = "Insert Into [Criteria] (name,[description],ownerID,createdByID,lastModifiedByID,objectID,condition) Values (@name,@description,@ownerID,@createdByID,@lastModifiedByID,@objectID,@condition);"
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@name", criteria.Name)
        sqlComm.Parameters.AddWithValue("@description", criteria.Description)
        sqlComm.Parameters.AddWithValue("@ownerID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        If criteria.ObjectID > 0 Then
            sqlComm.Parameters.AddWithValue("@objectID", criteria.ObjectID)
        Else
            sqlComm.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        sqlComm.Parameters.AddWithValue("@condition", criteria.Condition)
        ' Appended to the same batch, so SCOPE_IDENTITY returns the id generated by this insert in
        ' this scope.
        sqlComm.CommandText &= "Select SCOPE_IDENTITY();"

        ' ExecuteScalar returns the identity as an Object, which is converted here to Integer.
        criteriaID = sqlComm.ExecuteScalar
        Finally
        _connection.Close()
        End Try

        Dim objRecordFieldValues As List(Of Objects.RecordFieldValue) = objectBal.GetRecordFieldValue(objectID, criteriaID)
        ' Nothing for the previous data, since a new record has no earlier values to compare with.
        Dim historyItem As ReturnItem = objectBal.InsertObjectRecordFieldHistories(objRecordFieldValues, Nothing)

        Return New ReturnItem(criteriaID > 0, "", criteriaID)
    End Function
    ''' <summary>
    ''' Updates the criteria and stamps lastModifiedDate in UTC. Success reflects only that the
    ''' given ID is positive, not how many rows changed.
    ''' </summary>
    Public Function UpdateCriteria(ByVal criteria As Criteria) As ReturnItem
        Dim objectBal As New Objects(_connectionString, _currentuserID)
        Dim objectID As Integer = objectBal.GetIdByName("Criteria")
        ' Snapshot taken before the update, so InsertObjectRecordFieldHistories can compare old
        ' values with the new ones read afterwards.
        Dim objRecordObjectData As List(Of Objects.RecordObjectData) = objectBal.GetRecordObjectData(objectID, criteria.ID)

        Dim sql As String = "Update [Criteria] Set name=@name,[description]=@description,ownerID=COALESCE(@ownerID,ownerID),lastModifiedByID=@lastModifiedByID,lastModifiedDate=@lastModifiedDate,objectID=@objectID,condition=@condition,isActive=@isActive Where ID=@ID;"
        _connection.Open()
        Try
        Dim sqlComm As New SqlCommand(sql, _connection)
        sqlComm.CommandTimeout = _sqlCommandTimeout
        sqlComm.Parameters.Clear()
        sqlComm.Parameters.AddWithValue("@ID", criteria.ID)
        sqlComm.Parameters.AddWithValue("@name", criteria.Name)
        sqlComm.Parameters.AddWithValue("@description", criteria.Description)
        If criteria.OwnerID > 0 Then
            sqlComm.Parameters.AddWithValue("@ownerID", criteria.OwnerID)
        Else
            sqlComm.Parameters.AddWithValue("@ownerID", DBNull.Value)
        End If
        sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
        sqlComm.Parameters.AddWithValue("@lastModifiedDate", Date.UtcNow)
        If criteria.ObjectID > 0 Then
            sqlComm.Parameters.AddWithValue("@objectID", criteria.ObjectID)
        Else
            sqlComm.Parameters.AddWithValue("@objectID", DBNull.Value)
        End If
        sqlComm.Parameters.AddWithValue("@condition", criteria.Condition)
        ' Stored as 1 or 0.
        sqlComm.Parameters.AddWithValue("@isActive", IIf(criteria.IsActive, 1, 0))
        sqlComm.ExecuteNonQuery()
        Finally
            If _connection.State = Data.ConnectionState.Open Then _connection.Close()
        End Try

        Dim objRecordFieldValues As List(Of Objects.RecordFieldValue) = objectBal.GetRecordFieldValue(objectID, criteria.ID)
        Dim historyItem As ReturnItem = objectBal.InsertObjectRecordFieldHistories(objRecordFieldValues, objRecordObjectData)

        Return New ReturnItem(criteria.ID > 0, "", criteria.ID)
    End Function
    Public Function DeleteCriteria(ByVal ID As Integer) As ReturnItem
        Dim IDs As New List(Of Integer)
        IDs.Add(ID)

        ' Wraps the single id so both delete paths share one statement.
        Return DeleteCriterias(IDs)
    End Function
    ''' <summary>
    ''' Deletes all the given criteria in one statement. An empty list runs nothing and reports
    ''' success. On error the result carries the full exception text. Assignment and group rows are
    ''' not removed here.
    ''' </summary>
    Public Function DeleteCriterias(ByVal IDs As List(Of Integer)) As ReturnItem
        Dim rst As Boolean = True
        Dim msg As String = ""

        If IDs.Count > 0 Then
            Dim deleteIDs As New List(Of String)

            For Each ID As Integer In IDs
                ' Each Integer is converted to its string form, so only digits and a minus sign
                ' enter the In list.
                deleteIDs.Add(ID)
            Next

            Dim sql As String = "Delete From [Criteria] Where ID In (" & String.Join(",", deleteIDs.ToArray) & ");"

            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(sql, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.ExecuteNonQuery()
                _connection.Close()

                rst = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = Data.ConnectionState.Open Then _connection.Close()
                rst = False
            End Try
        End If

        Return New ReturnItem(rst, msg)
    End Function
    ''' <summary>
    ''' Builds one batch with an INSERT…SELECT per filter, using numbered parameters. A filter whose
    ''' field id has no row in vwField inserts nothing. Nothing or an empty list skips the query and
    ''' reports success.
    ''' </summary>
    Public Function InsertFilters(ByVal criteriaID As Integer,
                                  ByVal fields As List(Of FilterAssignment)) As ReturnItem
        Dim rst As Boolean = True
        Dim msg As String = ""

        If Not fields Is Nothing AndAlso fields.Count > 0 Then
            Dim no As Integer = 0
            Dim params As New Hashtable
            Dim strsql As String = ""

            For Each fielditem As FilterAssignment In fields
                no += 1
                strsql &= "Insert Into [CriteriaFilterAssignment] (createdByID,lastModifiedByID,criteriaID,criteriaOperatorID,value,criteriaFilterGroupID,fieldID) Select @createdByID,@lastModifiedByID,@criteriaID,@criteriaOperatorID" & no & ",@value" & no & ",@criteriaFilterGroupID" & no & ",ID From vwField Where ID In (@fieldID" & no & ");"
                params.Add("@fieldID" & no, fielditem.FieldID)
                params.Add("@criteriaOperatorID" & no, fielditem.CriteriaOperatorID)
                params.Add("@value" & no, fielditem.Value)
                ' A group id of zero or less is stored as NULL, meaning the filter belongs to no
                ' group.
                If fielditem.CriteriaFilterGroupID > 0 Then
                    params.Add("@criteriaFilterGroupID" & no, fielditem.CriteriaFilterGroupID)
                Else
                    params.Add("@criteriaFilterGroupID" & no, DBNull.Value)
                End If
            Next

            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(strsql, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.Parameters.Clear()
                If Not params Is Nothing Then
                    For Each param As String In params.Keys
                        sqlComm.Parameters.AddWithValue(param, params(param))
                    Next
                End If
                ' Added once and shared by every statement in the batch.
                sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
                sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                sqlComm.Parameters.AddWithValue("@criteriaID", criteriaID)

                sqlComm.ExecuteNonQuery()
                _connection.Close()

                rst = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = Data.ConnectionState.Open Then _connection.Close()
                rst = False
            End Try
        End If

        Return New ReturnItem(rst, msg)
    End Function
    ''' <summary>
    ''' Removes every filter assignment of the criteria. Calling it before InsertFilters replaces
    ''' the set instead of adding to it.
    ''' </summary>
    Public Function DeleteAllFilters(ByVal criteriaID As Integer) As ReturnItem
        Dim rst As Boolean = True
        Dim msg As String = ""

        Dim sql As String = "Delete From [CriteriaFilterAssignment] Where criteriaID=@criteriaID;"
        Try
            _connection.Open()
            Dim sqlComm As New SqlCommand(sql, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.AddWithValue("@criteriaID", criteriaID)
            sqlComm.ExecuteNonQuery()
            _connection.Close()

            rst = True
        Catch ex As Exception
            msg = ex.ToString
            If _connection.State = Data.ConnectionState.Open Then _connection.Close()
            rst = False
        End Try

        Return New ReturnItem(rst, msg)
    End Function
    ''' <summary>
    ''' Inserts all groups in one batch with numbered name and condition parameters. The new group
    ''' ids are not returned. Nothing or an empty list skips the query and reports success.
    ''' </summary>
    Public Function InsertFilterGroups(ByVal criteriaID As Integer,
                                       ByVal groups As List(Of FilterGroup)) As ReturnItem
        Dim rst As Boolean = True
        Dim msg As String = ""

        If Not groups Is Nothing AndAlso groups.Count > 0 Then
            Dim no As Integer = 0
            Dim params As New Hashtable
            Dim strsql As String = ""

            For Each group As FilterGroup In groups
                no += 1
                strsql &= "Insert Into [CriteriaFilterGroup] (createdByID,lastModifiedByID,criteriaID,name,condition) Values (@createdByID,@lastModifiedByID,@criteriaID,@name" & no & ",@condition" & no & ");"
                params.Add("@name" & no, group.Name)
                params.Add("@condition" & no, group.Condition)
            Next

            Try
                _connection.Open()
                Dim sqlComm As New SqlCommand(strsql, _connection)
                sqlComm.CommandTimeout = _sqlCommandTimeout
                sqlComm.Parameters.Clear()
                If Not params Is Nothing Then
                    For Each param As String In params.Keys
                        sqlComm.Parameters.AddWithValue(param, params(param))
                    Next
                End If
                sqlComm.Parameters.AddWithValue("@createdByID", _currentuserID)
                sqlComm.Parameters.AddWithValue("@lastModifiedByID", _currentuserID)
                sqlComm.Parameters.AddWithValue("@criteriaID", criteriaID)

                sqlComm.ExecuteNonQuery()
                _connection.Close()

                rst = True
            Catch ex As Exception
                msg = ex.ToString
                If _connection.State = Data.ConnectionState.Open Then _connection.Close()
                rst = False
            End Try
        End If

        Return New ReturnItem(rst, msg)
    End Function
    ''' <summary>
    ''' Removes every filter group of the criteria. On error the result carries the exception text
    ''' and success is False.
    ''' </summary>
    Public Function DeleteAllFilterGroups(ByVal criteriaID As Integer) As ReturnItem
        Dim rst As Boolean = True
        Dim msg As String = ""

        Dim sql As String = "Delete From [CriteriaFilterGroup] Where criteriaID=@criteriaID;"
        Try
            _connection.Open()
            Dim sqlComm As New SqlCommand(sql, _connection)
            sqlComm.CommandTimeout = _sqlCommandTimeout
            sqlComm.Parameters.AddWithValue("@criteriaID", criteriaID)
            sqlComm.ExecuteNonQuery()
            _connection.Close()

            rst = True
        Catch ex As Exception
            msg = ex.ToString
            If _connection.State = Data.ConnectionState.Open Then _connection.Close()
            rst = False
        End Try

        Return New ReturnItem(rst, msg)
    End Function

End Class
