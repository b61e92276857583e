Imports Core.Bals
Namespace Global.Core.Libraries

    ''' <summary>
    ''' Pairs a display text and value with a database column name and type. It is marked
    ''' Serializable, and its four fields are all strings. The parameterless constructor leaves
    ''' every field Nothing, since none has an initializer.
    ''' </summary>
    <Serializable()> _
    Public Class FilterCaseItem
        Private _text As String
        Private _value As String
        Private _dbfieldname As String
        ''' <summary>
        ''' Declared as a string even though the full constructor takes an Enums.FieldTypes value.
        ''' </summary>
        Private _dbfieldtype As String
        '----------------------------------------------------------------------------------------'
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property Value As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property DBFieldName As String
            Get
                Return _dbfieldname
            End Get
            Set(ByVal value As String)
                _dbfieldname = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property DBFieldType As String
            Get
                Return _dbfieldtype
            End Get
            Set(ByVal value As String)
                _dbfieldtype = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Sub New()
        End Sub
        '----------------------------------------------------------------------------------------'
        Public Sub New(ByVal text As String, ByVal value As String, ByVal dbFieldName As String, ByVal dbfieldtype As Enums.FieldTypes)
            Me._text = text
            Me._value = value
            Me._dbfieldname = dbFieldName
            ' The enum argument is converted implicitly to a string on assignment, so DBFieldType
            ' returns that string form rather than the enum itself.
            Me._dbfieldtype = dbfieldtype
        End Sub

    End Class

    ''' <summary>
    ''' A plain text and value pair. Unlike FilterItem, it gets no generated identifier, and its
    ''' parameterless constructor leaves both fields Nothing.
    ''' </summary>
    <Serializable()> _
    Public Class FilterGroup
        Private _text As String
        Private _value As String
        '----------------------------------------------------------------------------------------'
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(ByVal value As String)
                _text = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property Value As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Sub New()
        End Sub
        '----------------------------------------------------------------------------------------'
        Public Sub New(ByVal text As String, ByVal value As String)
            ' Both values are stored exactly as given, with no trimming or checking.
            Me._text = text
            Me._value = value
        End Sub
    End Class

    ''' <summary>
    ''' One filter entry holding a case id and name, a condition id and name, the value, the
    ''' database column and its type, and an optional group name. Unlike FilterCaseItem, every
    ''' string field starts as an empty string, so a freshly built item never returns Nothing from
    ''' its getters.
    ''' </summary>
    <Serializable()> _
    Public Class FilterItem
        ''' <summary>
        ''' Every constructor generates this id, but the public setter can replace it. Uniqueness
        ''' therefore holds only while callers leave it untouched.
        ''' </summary>
        Private _itemId As String = ""
        Private _caseId As String = ""
        Private _caseName As String = ""
        Private _conditionId As String = ""
        Private _conditionName As String = ""
        Private _value As String = ""
        Private _dbfieldname As String = ""
        ''' <summary>
        ''' Stored as the enum rather than a string, and defaults to Enums.FieldTypes.Text when the
        ''' constructor used does not set it.
        ''' </summary>
        Private _dbfieldtype As Enums.FieldTypes = Enums.FieldTypes.Text
        ''' <summary>
        ''' Stays empty unless the eight-argument constructor or the setter supplies it.
        ''' </summary>
        Private _groupName As String = ""
        '----------------------------------------------------------------------------------------'
        Public Property ItemId As String
            Get
                Return _itemId
            End Get
            Set(ByVal value As String)
                _itemId = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property CaseId As String
            Get
                Return _caseId
            End Get
            Set(ByVal value As String)
                _caseId = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property CaseName As String
            Get
                Return _caseName
            End Get
            Set(ByVal value As String)
                _caseName = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property ConditionId As String
            Get
                Return _conditionId
            End Get
            Set(ByVal value As String)
                _conditionId = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property ConditionName As String
            Get
                Return _conditionName
            End Get
            Set(ByVal value As String)
                _conditionName = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property Value As String
            Get
                Return _value
            End Get
            Set(ByVal value As String)
                _value = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property DBFieldName As String
            Get
                Return _dbfieldname
            End Get
            Set(ByVal value As String)
                _dbfieldname = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property DBFieldType As String
            Get
                ' The property is a string over an enum field. The getter converts the enum to a
                ' string and the setter converts the incoming string back to Enums.FieldTypes,
                ' both implicitly.
                Return _dbfieldtype
            End Get
            Set(ByVal value As String)
                _dbfieldtype = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property GroupName As String
            Get
                Return _groupName
            End Get
            Set(ByVal value As String)
                _groupName = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Sub New()
            ' Each item gets a new GUID as text with its four hyphens removed, leaving 32
            ' hexadecimal characters. Two items built from identical arguments therefore still get
            ' different ItemIds.
            Me._itemId = Replace(System.Guid.NewGuid.ToString(), "-", "")
        End Sub

        ''' <summary>
        ''' Sets the case, condition and value. DBFieldName and GroupName stay empty and DBFieldType
        ''' stays Text.
        ''' </summary>
        Public Sub New(ByVal caseId As String, ByVal caseName As String, ByVal conditionId As String, ByVal conditionName As String, ByVal value As String)
            Me._itemId = Replace(System.Guid.NewGuid.ToString(), "-", "")
            Me._caseId = caseId
            Me._caseName = caseName
            Me._conditionId = conditionId
            Me._conditionName = conditionName
            Me._value = value
        End Sub

        ''' <summary>
        ''' Same as the five-argument form plus the database column and its type. GroupName stays
        ''' empty.
        ''' </summary>
        Public Sub New(ByVal caseId As String, ByVal caseName As String, ByVal conditionId As String, ByVal conditionName As String, ByVal value As String, ByVal dbFieldName As String, ByVal dbFieldType As Enums.FieldTypes)
            Me._itemId = Replace(System.Guid.NewGuid.ToString(), "-", "")
            Me._caseId = caseId
            Me._caseName = caseName
            Me._conditionId = conditionId
            Me._conditionName = conditionName
            Me._value = value
            Me._dbfieldname = dbFieldName
            Me._dbfieldtype = dbFieldType
        End Sub

        ''' <summary>
        ''' The full form: every field except the generated ItemId comes from the caller.
        ''' </summary>
        Public Sub New(ByVal caseId As String, ByVal caseName As String, ByVal conditionId As String, ByVal conditionName As String, ByVal value As String, ByVal dbFieldName As String, ByVal dbFieldType As Enums.FieldTypes, ByVal groupName As String)
            Me._itemId = Replace(System.Guid.NewGuid.ToString(), "-", "")
            Me._caseId = caseId
            Me._caseName = caseName
            Me._conditionId = conditionId
            Me._conditionName = conditionName
            Me._value = value
            Me._dbfieldname = dbFieldName
            Me._dbfieldtype = dbFieldType
            Me._groupName = groupName
        End Sub

    End Class

End Namespace
