Imports Core.Bals
Namespace Global.Core.Libraries

    ''' <summary>
    ''' Reports an operation's outcome as a Boolean plus any number of messages and per-record
    ''' details. Value starts False until a constructor or the setter changes it.
    ''' </summary>
    Public Class ReturnItem

        Private _value As Boolean = False
        ''' <summary>
        ''' Both lists start empty, so GetRecords and GetMessages never return Nothing.
        ''' </summary>
        Private _records As New List(Of ReturnItem.Record)
        Private _messages As New List(Of String)

        Public Property Value As Boolean
            Get
                Return _value
            End Get
            Set(ByVal value As Boolean)
                _value = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the ID of the first record only, or 0 when there are none, so a record whose ID is
        ''' 0 looks the same as no record. For example, after adding records with IDs 7 and 9,
        ''' RecordID returns 7.
        ''' </summary>
        Public ReadOnly Property RecordID As Integer
            Get
                Dim id As Integer = 0
                If _records.Count > 0 Then
                    id = _records(0).ID
                End If
                Return id
            End Get
        End Property


        Public Sub New()

        End Sub

        Public Sub New(ByVal value As Boolean)
            _value = value
        End Sub

        ''' <summary>
        ''' The message is stored without any check, so Nothing or an empty string becomes an entry.
        ''' </summary>
        Public Sub New(ByVal value As Boolean, ByVal message As String)
            _value = value
            AddMessage(message)
        End Sub

        ''' <summary>
        ''' Copies each string into this item's own list, so later changes to the passed list do not
        ''' affect it.
        ''' </summary>
        Public Sub New(ByVal value As Boolean, ByVal messages As List(Of String))
            _value = value
            For Each m As String In messages
                AddMessage(m)
            Next
        End Sub

        ''' <summary>
        ''' Adds a Record holding only the ID, then the message, so RecordID returns recordID right
        ''' after construction.
        ''' </summary>
        Public Sub New(ByVal value As Boolean, ByVal message As String, ByVal recordID As Integer)
            _value = value
            AddRecord(New ReturnItem.Record(recordID))
            AddMessage(message)
        End Sub

        Public Sub New(ByVal value As Boolean, ByVal messages As List(Of String), ByVal recordID As Integer)
            _value = value
            AddRecord(New ReturnItem.Record(recordID))
            For Each m As String In messages
                AddMessage(m)
            Next
        End Sub

        Public Sub AddMessage(ByVal message As String)
            _messages.Add(message)
        End Sub

        ''' <summary>
        ''' Appends after any existing messages, in the given order, without clearing them first.
        ''' </summary>
        Public Sub AddMessages(ByVal messages As List(Of String))
            For Each m As String In messages
                _messages.Add(m)
            Next
        End Sub

        Public Sub ClearMessages()
            _messages.Clear()
        End Sub

        ''' <summary>
        ''' Returns the live list; edits a caller makes to it change this item's messages.
        ''' </summary>
        Public Function GetMessages() As List(Of String)
            Return _messages
        End Function

        ''' <summary>
        ''' Records are appended, so RecordID keeps reporting whichever record was added first.
        ''' </summary>
        Public Sub AddRecord(ByVal record As ReturnItem.Record)
            _records.Add(record)
        End Sub

        Public Sub AddRecords(ByVal records As List(Of ReturnItem.Record))
            For Each r As Record In records
                _records.Add(r)
            Next
        End Sub

        Public Sub ClearRecords()
            _records.Clear()
        End Sub

        Public Function GetRecords() As List(Of ReturnItem.Record)
            Return _records
        End Function

        ''' <summary>
        ''' Details for one record. Every field starts at 0, False or an empty string, and the
        ''' one-argument constructor sets only ID.
        ''' </summary>
        <Serializable()> _
        Public Class Record

            Private _id As Integer = 0
            Private _objectID As Integer = 0
            Private _message As String = ""
            Private _isInsert As Boolean = False
            Private _isSuccess As Boolean = False
            Private _insertedGroupID As Integer = 0
            Private _externalID As String = ""

            Public Property ID As Integer
                Get
                    Return _id
                End Get
                Set(ByVal value As Integer)
                    _id = value
                End Set
            End Property

            Public Property ObjectID As Integer
                Get
                    Return _objectID
                End Get
                Set(ByVal value As Integer)
                    _objectID = value
                End Set
            End Property

            Public Property Message As String
                Get
                    Return _message
                End Get
                Set(ByVal value As String)
                    _message = value
                End Set
            End Property

            Public Property IsInsert As Boolean
                Get
                    Return _isInsert
                End Get
                Set(ByVal value As Boolean)
                    _isInsert = value
                End Set
            End Property

            Public Property IsSuccess As Boolean
                Get
                    Return _isSuccess
                End Get
                Set(ByVal value As Boolean)
                    _isSuccess = value
                End Set
            End Property

            Public Property InsertedGroupID As Integer
                Get
                    Return _insertedGroupID
                End Get
                Set(ByVal value As Integer)
                    _insertedGroupID = value
                End Set
            End Property

            Public Property ExternalID As String
                Get
                    Return _externalID
                End Get
                Set(value As String)
                    _externalID = value
                End Set
            End Property


            Public Sub New()

            End Sub

            Public Sub New(ByVal id As Integer)
                _id = id
            End Sub

            ''' <summary>
            ''' Sets everything except InsertedGroupID and ExternalID, which keep 0 and an empty
            ''' string.
            ''' </summary>
            Public Sub New(ByVal id As Integer, ByVal objectID As Integer, ByVal message As String, ByVal isInsert As Boolean, ByVal isSuccess As Boolean)
                _id = id
                _objectID = objectID
                _message = message
                _isInsert = isInsert
                _isSuccess = isSuccess
            End Sub

        End Class

    End Class

End Namespace
