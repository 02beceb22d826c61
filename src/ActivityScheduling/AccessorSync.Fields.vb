Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        Public DeveloperMode As Boolean
        Public CaseModeFailed As Boolean
        ' ---------------- AccessorSync.8/9/10.vb (field definitions) ----------------
        Public Function GetRecordType(ByVal kind As FieldKind) As Act.Framework.Database.RecordType
            Throw New NotImplementedException()
        End Function
        Public Sub BuildPhoneTemplate(ByVal name As Object, ByVal kind As FieldKind)
            Throw New NotImplementedException()
        End Sub
        Public Sub RefreshFieldList(ByVal kind As FieldKind)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateFirstName(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateLastName(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateLastName2(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateMap(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateMapToUpper(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateMapLen(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal length As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateLastNameMap(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal map As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub UpdateMapRegex(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal first As Integer, ByVal second As Integer)
            Throw New NotImplementedException()
        End Sub

        ' ---------------- AccessorSync.11/12/13/15.vb (field values) ----------------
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
        Public Function NeedsLookup(ByVal conversion As LookupContainer.FieldConversion) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function LookupConversion(ByVal conversion As LookupContainer.FieldConversion) As LookupContainer.FieldConversion
            Throw New NotImplementedException()
        End Function
        Public Function ToNumber(ByVal value As Double) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub RegisterFieldKind(ByVal fieldName As String, ByVal kind As FieldKind, ByVal flag As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Function ReadTypeName(ByVal t As Type) As Object
            Throw New NotImplementedException()
        End Function
        Public Function NormalizeName(ByVal name As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub InitializeLookups()
            Throw New NotImplementedException()
        End Sub
        ''' <summary>The simple name of a type, e.g. "String", "Int32", "Contact".</summary>
        Public Function GetTypeName(ByVal t As Type) As Object
            Return t.Name
        End Function
        Public Function GetTableName(ByVal typeName As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function IsMapped(ByVal conversion As LookupContainer.FieldConversion) As Boolean
            Throw New NotImplementedException()
        End Function
        Public Function ResolveConversion(ByVal conversion As LookupContainer.FieldConversion) As LookupContainer.FieldConversion
            Throw New NotImplementedException()
        End Function
        Public Function GetFieldAccessor(ByVal tableName As Object, ByVal fieldName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function NullToEmpty(ByVal value As Object) As String
            Throw New NotImplementedException()
        End Function
        Public Function ResolveText(ByVal text As String) As Object
            Throw New NotImplementedException()
        End Function
        Public Function GetCurrentItem() As Object
            Throw New NotImplementedException()
        End Function
        Public Function DescribeItem(ByVal item As Object) As Object
            Throw New NotImplementedException()
        End Function


    End Module
End Namespace
