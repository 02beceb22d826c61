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
        Public Function GetFieldDescriptorByFieldName(ByVal fieldName As Object, ByVal entityName As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ConvertImportValue(ByVal field As Object, ByVal value As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function TypeKeyOf(ByVal t As Type) As Object
            Throw New NotImplementedException()
        End Function
        Public Function TypeKeyName(ByVal key As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function NormalizeKey(ByVal key As Object) As Object
            Throw New NotImplementedException()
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
        Public Function GetTypeName(ByVal t As Type) As Object
            Throw New NotImplementedException()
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
