Namespace Global.Core.Enums

    ''' <summary>
    ''' Field types of the metadata. The numbers are the IDs of the FieldType rows in the
    ''' database; Email = 11 and LookupName = 12 are also written as literals into SQL.
    ''' </summary>
    Public Enum FieldTypes As Integer
        Text = 1
        TextLong = 2
        TextRich = 3
        Number = 4
        Currency = 5
        Percent = 6
        [Date] = 7
        DateTime = 8
        [Boolean] = 9
        BooleanName = 10
        Email = 11
        LookupName = 12
        Lookup = 13
        Phone = 14
        Password = 15
        EncryptedText = 16
        Selectlist = 17
        MultiSelectlist = 18
        ComboBox = 19
        Bit = 20
    End Enum

    ''' <summary>
    ''' Record statuses, bound against the bit column isActive.
    ''' </summary>
    Public Enum Statuses As Integer
        Active = 1
    End Enum

    ''' <summary>
    ''' Permissions checked in code. The numbers are the IDs of the Permission rows in the database.
    ''' </summary>
    Public Enum Permissions As Integer
        FullControl = 1
        ManageUser = 2
        ManageCallCenter = 3
        ManageListView = 4
        ManageReport = 5
    End Enum

End Namespace
