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

    Public Class ColumnValues
        Public Property LastModified As String
        Public Property Name As String
        Public Property Classification As String
        Public Property Notes As String
        Public Property CallStatus As String
        Public Property Address As String
        Public Property Fax As String
        Public Property Website As String
        Public Property Email As String
        Public Property Phone As String
        Public Property FieldNames As String()
        Public Property FieldValues As String()
        Public Function FieldCount() As Integer
            Throw New NotImplementedException()
        End Function
    End Class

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
