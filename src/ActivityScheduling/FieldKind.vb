Namespace ActivityScheduling
    ''' Converted to Act.Framework.Database.RecordType by number (CType(o, RecordType));
    ''' member names are read at run time with [Enum].GetName and pasted into SQL text.
    Public Enum FieldKind
        Contact = 0
        Company = 1
        Group = 2
        Opportunity = 3
        Activity = 4
        Text = 100
        Number = 101
        Money = 102
        DateTime = 103
    End Enum

    Public Enum FieldKind2
        PhoneTemplate
        ShortText
        Money
        Number
        [Date]
        Address
        TrueFalse
        Currency
        Phone
        AddressTemplate
        Time
        LongText
        Percentage
        Memo
        Text
        [Decimal]
        Link
        File
        Password
        WholeNumber
        DateValue
        Identifier
        Flag
    End Enum

    Public Class LookupContainer
        Public Class FieldConversion
            Public Sub New(ByVal fieldName As String, ByVal typeKey As String)
                Throw New NotImplementedException()
            End Sub
            Public Sub New(ByVal fieldName As String, ByVal entity As Object)
                Throw New NotImplementedException()
            End Sub
            Public Property FieldName As String
            Public Property MaxLength As Integer
            Public Property SourceTable As String
            Public Property SourceField As String
            Public Property DefaultKey As String
            Public Property DefaultLink As String
            Public Property TargetField As Object
        End Class
    End Class
End Namespace
