Imports Core.Bals
Namespace Global.Core.Libraries

    ''' <summary>
    ''' Describes one notification target. Types tags the kind of target, and RecipientObjectName,
    ''' RecipientID and RecipientValue hold its name, identifier and value as given.
    ''' </summary>
    <Serializable()> _
    Public Class RecipientItem

        ''' <summary>
        ''' Numbered from 1, so the default 0 is not a member. The field below starts at Email, so
        ''' an item reads 0 only if 0 is assigned explicitly.
        ''' </summary>
        Enum Types
            [Email] = 1
            [Field] = 2
            [User] = 3
            [Role] = 4
        End Enum

        Private _itemID As String = ""
        Private _recipientType As Types = Types.Email
        Private _recipientObjectName As String = ""
        Private _recipientID As String = ""
        ''' <summary>
        ''' All string fields start as empty strings rather than Nothing.
        ''' </summary>
        Private _recipientValue As String = ""
        '----------------------------------------------------------------------------------------'
        Public Property ItemID As String
            Get
                Return _itemID
            End Get
            Set(ByVal value As String)
                _itemID = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property RecipientType As Types
            Get
                Return _recipientType
            End Get
            Set(ByVal value As Types)
                _recipientType = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property RecipientObjectName As String
            Get
                Return _recipientObjectName
            End Get
            Set(ByVal value As String)
                _recipientObjectName = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property RecipientID As String
            Get
                Return _recipientID
            End Get
            Set(ByVal value As String)
                _recipientID = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Property RecipientValue As String
            Get
                Return _recipientValue
            End Get
            Set(ByVal value As String)
                _recipientValue = value
            End Set
        End Property
        '----------------------------------------------------------------------------------------'
        Public Sub New()
            ' ItemID is a new GUID with its hyphens removed, leaving 32 hexadecimal characters.
            ' Both constructors generate one, and the public setter can overwrite it.
            Me._itemID = Replace(System.Guid.NewGuid.ToString(), "-", "")
        End Sub
        '----------------------------------------------------------------------------------------'
        Public Sub New(ByVal recipientType As Types, ByVal recipientObjectName As String, ByVal recipientID As String, ByVal recipientValue As String)
            ' The typed constructor still generates its own ItemID; only the four recipient fields
            ' come from the caller.
            Me._itemID = Replace(System.Guid.NewGuid.ToString(), "-", "")
            Me._recipientType = recipientType
            Me._recipientObjectName = recipientObjectName
            Me._recipientID = recipientID
            Me._recipientValue = recipientValue
        End Sub

    End Class

End Namespace
