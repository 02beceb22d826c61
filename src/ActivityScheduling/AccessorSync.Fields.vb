Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        Public DeveloperMode As Boolean
        Public CaseModeFailed As Boolean
        ' ---------------- Field definitions ----------------
        ''' <summary>The host record type of a record kind: the same number (Activity is 4).</summary>
        Public Function GetRecordType(ByVal kind As FieldKind) As Act.Framework.Database.RecordType
            Return CType(kind, Act.Framework.Database.RecordType)
        End Function
        ''' <summary>
        ''' Adds a phone template of the given name under a lock and returns that name: the twin of
        ''' BuildAddressTemplate.
        ''' </summary>
        Public Function BuildPhoneTemplate(ByVal name As Object, ByVal kind As FieldKind) As String
            Dim pMap As New Act.Framework.Database.PhoneTemplate(CStr(name), GetRecordType(kind))
            CurrentFramework.Database.LockDatabase(CType(6, Act.Framework.Database.DatabaseLockReason))
            CurrentFramework.Templates.Add(pMap)
            CurrentFramework.Database.UnlockDatabase()
            Return CStr(name)
        End Function
        ''' <summary>
        ''' Called after a save found the field already there. The field lists are read from the
        ''' framework on every call and nothing is kept here, so there is nothing to refresh.
        ''' </summary>
        Public Sub RefreshFieldList(ByVal kind As FieldKind)
        End Sub

        ''' <summary>
        ''' The mapping settings PersistRecordField records for each field it creates, by record kind
        ''' and field name.
        ''' </summary>
        Public ReadOnly FieldMappings As New Dictionary(Of Tuple(Of FieldKind, String), FieldMapping)

        Private Function MappingOf(ByVal fieldName As Object, ByVal kind As FieldKind) As FieldMapping
            Dim key As Tuple(Of FieldKind, String) = Tuple.Create(kind, CStr(fieldName))
            If Not FieldMappings.ContainsKey(key) Then FieldMappings(key) = New FieldMapping()
            Return FieldMappings(key)
        End Function
        ''' <summary>Whether the field takes the first name.</summary>
        Public Sub UpdateFirstName(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            MappingOf(fieldName, kind).FirstName = value
        End Sub
        ''' <summary>Whether the field takes the last name.</summary>
        Public Sub UpdateLastName(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            MappingOf(fieldName, kind).LastName = value
        End Sub
        ''' <summary>Whether the field takes the second last name.</summary>
        Public Sub UpdateLastName2(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            MappingOf(fieldName, kind).LastName2 = value
        End Sub
        Public Sub UpdateMap(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            MappingOf(fieldName, kind).Map = map
        End Sub
        ''' <summary>The map whose value is stored in upper case.</summary>
        Public Sub UpdateMapToUpper(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            MappingOf(fieldName, kind).MapToUpper = map
        End Sub
        Public Sub UpdateMapLen(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal length As Integer)
            MappingOf(fieldName, kind).MapLength = length
        End Sub
        Public Sub UpdateLastNameMap(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            MappingOf(fieldName, kind).LastNameMap = map
        End Sub
        ''' <summary>The two numbers of the field's pattern map (first name, second last name).</summary>
        Public Sub UpdateMapRegex(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal first As Integer, ByVal second As Integer)
            MappingOf(fieldName, kind).RegexFirst = first
            MappingOf(fieldName, kind).RegexSecond = second
        End Sub

        ' ---------------- Field values ----------------
        ''' <summary>
        ''' The field accessor of a field of the record kind named by entityTypeKey (LCase of the
        ''' record's simple type name: "contact", "company", "group", "opportunity", "note", "history"),
        ''' found by Name, or also by DisplayName when byDisplayName is True; with ignoreCase the names
        ''' are compared without regard to case. Nothing when the kind is unknown or no field matches.
        ''' </summary>
        Public Function GetFieldDescriptorByFieldName(ByVal fieldName As Object, ByVal entityTypeKey As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Dim key As String = LCase(Convert.ToString(entityTypeKey))
            Dim recordType As Integer
            ' Notes and histories have no RecordType name in the host; they take the numbers after
            ' the activities' 4.
            Select Case key
                Case "contact" : recordType = 0
                Case "company" : recordType = 1
                Case "group" : recordType = 2
                Case "opportunity" : recordType = 3
                Case "note" : recordType = 5
                Case "history" : recordType = 6
                Case Else : Return Nothing
            End Select
            If fieldName Is Nothing Then Return Nothing
            Dim name As String = CStr(fieldName)
            Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim fields As Act.Framework.Database.FieldDescriptorCollection = CurrentFramework.Fields.GetFields(CType(recordType, Act.Framework.Database.RecordType))
            For i As Integer = 0 To fields.Count - 1
                Dim fd As Act.Framework.Database.FieldDescriptor = fields(i)
                If String.Equals(fd.Name, name, comparison) OrElse (byDisplayName AndAlso String.Equals(fd.DisplayName, name, comparison)) Then
                    Select Case key
                        Case "contact" : Return New Act.Framework.Contacts.ContactFieldDescriptor(fd)
                        Case "company" : Return New Act.Framework.Companies.CompanyFieldDescriptor(fd)
                        Case "group" : Return New Act.Framework.Groups.GroupFieldDescriptor(fd)
                        Case "note" : Return New Act.Framework.Notes.NoteFieldDescriptor(fd)
                        Case "history" : Return New Act.Framework.Histories.HistoryFieldDescriptor(fd)
                        Case Else : Return New Act.Framework.MutableEntities.MutableEntityFieldDescriptor(fd)
                    End Select
                End If
            Next
            Return Nothing
        End Function
        ''' <summary>The imported value converted for the field: the same as ConvertToFieldValue.</summary>
        Public Function ConvertImportValue(ByVal field As Object, ByVal value As Object) As Object
            Return ConvertToFieldValue(field, value)
        End Function
        ''' <summary>The key of a type is the type itself; TypeKeyName gives its simple name.</summary>
        Public Function TypeKeyOf(ByVal t As Type) As Object
            Return t
        End Function
        Public Function TypeKeyName(ByVal key As Object) As Object
            Return GetTypeName(CType(key, Type))
        End Function
        ''' <summary>A name as text, without surrounding spaces.</summary>
        Public Function NormalizeKey(ByVal key As Object) As Object
            Return Trim(CStr(key))
        End Function
        ''' <summary>Whether SourceRecords holds a conversion for the same field.</summary>
        Public Function NeedsLookup(ByVal conversion As LookupContainer.FieldConversion) As Boolean
            Return FindMatchingEntry(conversion) IsNot Nothing
        End Function
        ''' <summary>The conversion SourceRecords holds for the same field.</summary>
        Public Function LookupConversion(ByVal conversion As LookupContainer.FieldConversion) As LookupContainer.FieldConversion
            Return FindMatchingEntry(conversion)
        End Function
        ''' <summary>The number to write into a field of floating-point numbers.</summary>
        Public Function ToNumber(ByVal value As Double) As Object
            Return value
        End Function

        ''' <summary>The record kind registered for each field name.</summary>
        Public ReadOnly FieldKinds As New Dictionary(Of String, FieldKind)

        ''' <summary>Registers the field's kind. flag is False at the only call.</summary>
        Public Sub RegisterFieldKind(ByVal fieldName As String, ByVal kind As FieldKind, ByVal flag As Boolean)
            FieldKinds(fieldName) = kind
        End Sub
        Public Function ReadTypeName(ByVal t As Type) As Object
            Return GetTypeName(t)
        End Function
        Public Function NormalizeName(ByVal name As Object) As Object
            Return NormalizeKey(name)
        End Function
        ''' <summary>Starts SourceRecords as an empty list of conversions when no caller has set it.</summary>
        Public Sub InitializeLookups()
            If SourceRecords Is Nothing Then SourceRecords = New LookupContainer.FieldConversion() {}
        End Sub
        ''' <summary>The simple name of a type, e.g. "String", "Int32", "Contact".</summary>
        Public Function GetTypeName(ByVal t As Type) As Object
            Return t.Name
        End Function
        ''' <summary>The table of a record type name, e.g. "Contact" → "TBL_CONTACT".</summary>
        Public Function GetTableName(ByVal typeName As Object) As Object
            Return "TBL_" & UCase(CStr(typeName))
        End Function
        Public Function IsMapped(ByVal conversion As LookupContainer.FieldConversion) As Boolean
            Return NeedsLookup(conversion)
        End Function
        Public Function ResolveConversion(ByVal conversion As LookupContainer.FieldConversion) As LookupContainer.FieldConversion
            Return LookupConversion(conversion)
        End Function
        ''' <summary>The field accessor of a table's field ("TBL_CONTACT", …): GetFieldDescriptorByFieldName.</summary>
        Public Function GetFieldAccessor(ByVal tableName As Object, ByVal fieldName As Object, ByVal byDisplayName As Boolean, ByVal ignoreCase As Boolean) As Object
            Return GetFieldDescriptorByFieldName(fieldName, Replace(UCase(CStr(tableName)), "TBL_", ""), byDisplayName, ignoreCase)
        End Function
        Public Function NullToEmpty(ByVal value As Object) As String
            Return If(value Is Nothing OrElse value Is DBNull.Value, "", CStr(value))
        End Function
        ''' <summary>The text to use for an empty result: the text itself.</summary>
        Public Function ResolveText(ByVal text As String) As Object
            Return text
        End Function
        ''' <summary>The item being worked on: the module keeps none.</summary>
        Public Function GetCurrentItem() As Object
            Return Nothing
        End Function
        Public Function DescribeItem(ByVal item As Object) As Object
            Return If(item Is Nothing, "", item.ToString())
        End Function

    End Module

    ''' <summary>What PersistRecordField's mapping updates record for one field.</summary>
    Public Class FieldMapping
        Public Property FirstName As Boolean
        Public Property LastName As Boolean
        Public Property LastName2 As Boolean
        Public Property Map As Object
        Public Property MapToUpper As Object
        Public Property MapLength As Integer
        Public Property LastNameMap As Object
        Public Property RegexFirst As Integer
        Public Property RegexSecond As Integer
    End Class
End Namespace
