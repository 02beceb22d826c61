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

    Public Enum FieldDataKind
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
        ''' <summary>
        ''' How a field's value is found: the field's name, its accessor on the record kind (TargetField)
        ''' and that field's maximum length. The source members are set on the mapped entries the
        ''' caller keeps in AccessorSync.SourceRecords.
        ''' </summary>
        Public Class FieldConversion
            ''' <param name="typeKey">The record's simple type name, e.g. "Contact".</param>
            Public Sub New(ByVal fieldName As String, ByVal typeKey As String)
                Me.FieldName = fieldName
                TargetField = AccessorSync.GetFieldDescriptorByFieldName(fieldName, LCase(typeKey), True, True)
                If TargetField IsNot Nothing Then MaxLength = DirectCast(TargetField, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).Field.MaximumLength
            End Sub
            Public Sub New(ByVal fieldName As String, ByVal entity As Object)
                Me.New(fieldName, CStr(AccessorSync.GetTypeName(entity.GetType())))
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
