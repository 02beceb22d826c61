' Reads and rewrites per-field metadata kept as attribute objects on a field descriptor: pick list
' name and values, mask, length, decimal precision and scale, and default value. Each function
' converts the caller's FieldKind to a RecordType, fetches that record type's fields and indexes
' them by the given name, then scans the descriptor's Attributes collection. Readers keep the
' value from the last matching attribute and fall back to an empty string, zero or Nothing when
' none matches. Setters replace only an attribute of the matching type that already exists, then
' save the whole descriptor through Fields.Update while the database is locked.
Imports Act.Framework
Imports Act.Framework.Database
Imports Act.Framework.PickLists

Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ''' <summary>
        ''' Returns the name of the pick list that the field's pick list attribute points to, or an
        ''' empty string when there is no such attribute or the lookup fails.
        ''' </summary>
        Public Function GetPickListLabel(ByVal fieldName As Object, ByVal kind As FieldKind) As String
            Dim pValue As PickListAttribute
            ' The enum-to-enum CType converts by underlying numeric value, so each FieldKind value
            ' must equal the RecordType value it stands for.
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            ' The field lookup sits outside the Try, so an error while fetching fields or casting
            ' the descriptor reaches the caller.
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            Dim result As String = ""
            Try
                For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                    ' Comparing the full type name matches only that exact class, not subclasses,
                    ' unlike the TypeOf checks used by the other functions.
                    If fieldDescriptor.Attributes(i).GetType.ToString = "Act.Framework.Database.PickListAttribute" Then
                        Try
                            pValue = CType(fieldDescriptor.Attributes(i), PickListAttribute)
                            result = ActFramework.PickLists.GetPickList(pValue.PickListID).Name
                        Catch ex As Exception
                            ' The loop keeps going, so a later failing attribute clears a name
                            ' already found by an earlier one.
                            result = ""
                        End Try
                    End If
                Next
            Catch ex As Exception
                result = ""
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Returns the pick list's item values as strings, or Nothing when the field has no pick
        ''' list attribute or the lookup failed.
        ''' </summary>
        Public Function GetPickListItems(ByVal fieldName As Object, ByVal kind As FieldKind) As String()
            Dim rt As RecordType = CType(kind, RecordType)
            Dim pList As PickListItemCollection
            Dim pValue As PickListAttribute
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            pList = Nothing
            Try
                For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                    If fieldDescriptor.Attributes(i).GetType.ToString = "Act.Framework.Database.PickListAttribute" Then
                        Try
                            pValue = CType(fieldDescriptor.Attributes(i), PickListAttribute)
                            pList = ActFramework.PickLists.GetPickList(pValue.PickListID).Items
                        Catch ex As Exception
                            pList = Nothing
                        End Try
                    End If
                Next
            Catch ex As Exception
                pList = Nothing
            End Try
            ' Nothing means "no pick list", while a pick list with no items gives a zero-length
            ' array, because result(-1) declares an empty array.
            If pList Is Nothing Then Return Nothing
            ' The bound is the last index, so a list of 3 items gives result(2), holding indexes 0
            ' to 2.
            Dim result(pList.Count - 1) As String

            For i As Integer = 0 To pList.Count - 1
                result(i) = CStr(pList(i).Value)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Writes a new maximum length into the field and returns it. Only an existing
        ''' LengthAttribute is replaced; if there is none, the field is still saved unchanged.
        ''' </summary>
        Public Function SetFieldLength(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal length As Integer) As Integer
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            Dim attrib As New LengthAttribute(length)
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is LengthAttribute Then
                    fieldDescriptor.Attributes(i) = attrib
                End If
            Next
            ' The framework's lock and unlock calls are paired by the Try/Finally, so the lock is
            ' released even when Update throws; if LockDatabase itself throws, Update and unlock
            ' are both skipped.
            ActFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
            Try
                ActFramework.Fields.Update(fieldDescriptor)
            Finally
                ActFramework.Database.UnlockDatabase()
            End Try
            ' This reports the maximum held by the new attribute, even when no LengthAttribute was
            ' found and the field was saved unchanged.
            Return attrib.Maximum
        End Function

        ''' <summary>
        ''' Replaces an existing mask attribute with one built from the mask text; if the field has
        ''' none, no mask is added but the descriptor is still saved.
        ''' </summary>
        Public Function SetFieldMask(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal mask As Object) As String
            Dim rt As RecordType = CType(kind, RecordType)
            Dim attrib As MaskAttribute
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is MaskAttribute Then
                    attrib = New MaskAttribute(CStr(mask))
                    fieldDescriptor.Attributes(i) = attrib
                End If
            Next
            ActFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
            Try
                ActFramework.Fields.Update(fieldDescriptor)
            Finally
                ActFramework.Database.UnlockDatabase()
            End Try
            ' The caller's mask is returned as given, not read back from the saved field.
            Return CStr(mask)
        End Function

        ''' <summary>
        ''' Returns the mask of the last MaskAttribute on the field, or an empty string when it has
        ''' none.
        ''' </summary>
        Public Function GetFieldMask(ByVal fieldName As Object, ByVal kind As FieldKind) As String
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            Dim result As String = ""
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is MaskAttribute Then
                    result = CType(fieldDescriptor.Attributes(i), MaskAttribute).Mask
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Reads Maximum of the field's DecimalPrecisionAttribute; GetDecimalScale reads Minimum of
        ''' the same attribute, and both return 0 when the field has none.
        ''' </summary>
        Public Function GetDecimalPrecision(ByVal fieldName As Object, ByVal kind As FieldKind) As Integer
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            Dim result As Integer = 0
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is DecimalPrecisionAttribute Then
                    result = CType(fieldDescriptor.Attributes(i), DecimalPrecisionAttribute).Maximum
                End If
            Next
            Return result
        End Function

        Public Function GetDecimalScale(ByVal fieldName As Object, ByVal kind As FieldKind) As Integer
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            Dim result As Integer = 0
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is DecimalPrecisionAttribute Then
                    result = CType(fieldDescriptor.Attributes(i), DecimalPrecisionAttribute).Minimum
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' Replaces an existing decimal precision attribute, then saves the descriptor; if the
        ''' field has no such attribute, it is saved unchanged.
        ''' </summary>
        Public Function SetDecimalPrecision(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal precision As Integer, ByVal scale As Integer) As Integer
            Dim rt As RecordType = CType(kind, RecordType)
            Dim attrib As DecimalPrecisionAttribute
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            Dim fieldDescriptor As FieldDescriptor = CType(fields(fieldName), FieldDescriptor)

            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is DecimalPrecisionAttribute Then
                    ' Arguments go in as (precision, scale), and the returned value is precision.
                    attrib = New DecimalPrecisionAttribute(precision, scale)
                    fieldDescriptor.Attributes(i) = attrib
                End If
            Next

            ' Unlike the other setters, a failure to lock is swallowed and Update still runs,
            ' without the lock; lockTaken makes sure only a lock that was actually taken is
            ' released.
            Dim lockTaken As Boolean = False
            Try
                ActFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
                lockTaken = True
            Catch ex As Exception

            End Try
            Try
                ActFramework.Fields.Update(fieldDescriptor)
            Finally
                Try
                    ' An error from UnlockDatabase is swallowed as well, so only an error from
                    ' Update reaches the caller.
                    If lockTaken Then ActFramework.Database.UnlockDatabase()
                Catch ex As Exception

                End Try
            End Try
            ' This echoes the precision argument rather than reading it back from the saved field.
            Return precision
        End Function

        ''' <summary>
        ''' Replaces an existing default-value attribute with one holding the value as a string,
        ''' then saves the descriptor under the same lock pattern as SetFieldLength; a field without
        ''' such an attribute gets no default added.
        ''' </summary>
        Public Function SetDefaultValue(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal value As Object) As String
            Dim rt As RecordType = CType(kind, RecordType)
            Dim fieldDescriptor As FieldDescriptor
            Dim attrib As DefaultValueAttribute
            Dim fields As Object = ActFramework.Fields.GetFields(rt)
            fieldDescriptor = CType(fields(fieldName), FieldDescriptor)
            For i As Integer = 0 To fieldDescriptor.Attributes.Count - 1
                If TypeOf fieldDescriptor.Attributes(i) Is DefaultValueAttribute Then
                    attrib = New DefaultValueAttribute(CStr(value))
                    fieldDescriptor.Attributes(i) = attrib
                End If
            Next
            ActFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
            Try
                ActFramework.Fields.Update(fieldDescriptor)
            Finally
                ActFramework.Database.UnlockDatabase()
            End Try
            ' The value is returned after the same CStr conversion that was stored, so the caller
            ' sees the string form of what was written.
            Return CStr(value)
        End Function
    End Module
End Namespace
