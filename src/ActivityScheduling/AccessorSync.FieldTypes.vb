' Works out field metadata: how many characters a field may hold for a given record kind, which
' .NET type holds a field's data, and which shared conversion entry matches a field name. The
' length lookup tries the general field descriptors for the mapped record type first and falls
' back to a database query when that yields zero. Only when the descriptor list cannot be read
' does it try contact field attributes, and only for contacts. A result of 0 means no length was
' found.
Imports Act.Framework
Imports Act.Framework.Contacts
Imports Act.Framework.Database
Imports Act.Framework.MutableEntities
Imports System.Data.SqlClient

Namespace ActivityScheduling
Partial Friend Module AccessorSync

    ''' <summary>
    ''' Shared state read by FindMatchingEntry, which casts it to a FieldConversion array.
    ''' </summary>
    Public SourceRecords As Object

    ''' <summary>
    ''' Returns the length of a given field
    ''' </summary>
    ''' <param name="field">The fieldname</param>
    ''' <param name="kind">The kind of record the field belongs to</param>
    ''' <returns>Integer</returns>
    ''' <remarks>Used to trim data from files and restrict user input to keep data within allowed limit.</remarks>
    Public Function ResolveFieldLength(field As Object, kind As FieldKind) As Integer
        Dim fd As FieldDescriptor
        Dim rt As RecordType
        Dim fields As FieldDescriptorCollection
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim length As Integer
        Dim kindName As String
        Dim conn As SqlConnection
        Dim contactField As ContactFieldDescriptor
        Dim contactFields As ContactFieldDescriptor()
        Dim size As Integer

        fd = Nothing
        rt = RecordType.Contact

        ' A kind not listed here keeps the Contact default set just above.
        Select Case kind
            Case FieldKind.Contact
                rt = RecordType.Contact
            Case FieldKind.Group
                rt = RecordType.Group
            Case FieldKind.Company
                rt = RecordType.Company
            Case FieldKind.Opportunity
                rt = RecordType.Opportunity
            Case FieldKind.Activity
                rt = CType(4, RecordType)
        End Select

        fields = Nothing

        ' Any failure here is swallowed and leaves fields as Nothing, which sends control to the
        ' contact-attribute path below.
        Try
            fields = Db.FieldInfo.GetFieldDescriptors(rt, CType(1, FieldDescriptorAccess))
        Catch ex As Exception
        End Try

        If fields IsNot Nothing Then

            i = 0
            ' The first descriptor whose FieldName equals the given field wins. If no descriptor
            ' matches, the function returns 0 without trying the contact path.
            For i = 0 To fields.Count - 1
                If fields(i).FieldName.ToString() = field.ToString() Then
                    fd = fields(i)
                    Exit For
                End If
            Next

            If fd Is Nothing Then Return 0

            length = 0

            Try
                ' CInt rounds halves to even, so a Length of 101 gives 50 and 103 gives 52. A
                ' Length of 0 or 1 gives 0, which triggers the database query below.
                length = CInt(fd.Length / 2)
            Catch ex As Exception
            End Try

            If length = 0 Then
                Try
                    conn = New SqlConnection(GetConnectionString())
                    conn.Open()
                    kindName = [Enum].GetName(GetType(FieldKind), kind)
                    ' The record kind's enum name and the field are spliced into the command text.
                    ' A result that cannot convert to Integer throws, is caught, and leaves length
                    ' at 0.
                    length = CInt(New SqlCommand("TEXT_1" & Replace(kindName, "TEXT_2", "TEXT_3") & "TEXT_4" & Replace(field, "TEXT_2", "TEXT_3") & "TEXT_2", conn).ExecuteScalar())
                    conn.Close()
                Catch ex As Exception
                Finally
                    ' This runs whether or not the query succeeded. The guard covers a constructor
                    ' failure that leaves conn unset.
                    If conn IsNot Nothing Then conn.Close()
                End Try
            End If

            Return length

        End If

        ' Reached only when the descriptor list could not be read. Kinds other than Contact return
        ' 0.
        Select Case kind
            Case FieldKind.Contact
                contactField = Nothing
                contactFields = Db.Contacts.GetContactFieldDescriptors()

                ' The loop does not exit early, so if several names match, the last one wins.
                ' Display names are searched only when no internal name matches.
                For j = 0 To contactFields.Length - 1
                    If contactFields(j).Name.ToString() = field.ToString() Then
                        contactField = contactFields(j)
                    End If
                Next

                If contactField Is Nothing Then
                    For k = 0 To contactFields.Length - 1
                        If contactFields(k).DisplayName.ToString() = field.ToString() Then
                            contactField = contactFields(k)
                        End If
                    Next
                End If

                If contactField Is Nothing Then Return 0

                size = 0

                ' LengthAttribute is preferred. If the attribute lookup or cast fails, or the
                ' value is not positive, size stays 0 and StringSizeAttribute is tried next.
                Try
                    Dim lengthAttr As LengthAttribute = CType(contactField.Attributes(GetType(LengthAttribute)), LengthAttribute)
                    If lengthAttr.Length > 0 Then
                        size = lengthAttr.Length
                    End If
                Catch ex As Exception
                End Try

                If size = 0 Then
                    Try
                        Dim sizeAttr As StringSizeAttribute = CType(contactField.Attributes(GetType(StringSizeAttribute)), StringSizeAttribute)
                        If sizeAttr.Size > 0 Then
                            size = sizeAttr.Size
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Return size

            Case Else
                Return 0
        End Select

    End Function

    ''' <summary>
    ''' Returns the .NET type that holds the data of the given field.
    ''' </summary>
    Public Function MapToClrType(field As Object) As Type
        Dim dataType As Object

        ' The property is read late-bound, so field must expose it, or CallByName throws to the
        ' caller.
        dataType = CallByName(field, "TEXT_5", CallType.Get)

        ' Each numeric data type value maps to one CLR type. Any value not listed falls back to
        ' String.
        Select Case dataType
            Case CType(13, FieldDataType)
                MapToClrType = GetType(DateTime)
            Case CType(1, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(8, FieldDataType)
                MapToClrType = GetType(Decimal)
            Case CType(10, FieldDataType)
                MapToClrType = GetType(DateTime)
            Case CType(12, FieldDataType)
                MapToClrType = GetType(DateTime)
            Case CType(9, FieldDataType)
                MapToClrType = GetType(Decimal)
            Case CType(16, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(2, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(3, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(5, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(7, FieldDataType)
                MapToClrType = GetType(Integer)
            Case CType(17, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(11, FieldDataType)
                MapToClrType = GetType(DateTime)
            Case CType(4, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(6, FieldDataType)
                MapToClrType = GetType(String)
            Case CType(0, FieldDataType)
                MapToClrType = GetType(Boolean)
            Case Else
                MapToClrType = GetType(String)
        End Select

    End Function

    ''' <summary>
    ''' Returns the first entry in SourceRecords with the same FieldName, or Nothing if none
    ''' matches. It also returns Nothing if SourceRecords is unset or is not a FieldConversion
    ''' array, because the resulting exception is caught.
    ''' </summary>
    Private Function FindMatchingEntry(entry As LookupContainer.FieldConversion) As LookupContainer.FieldConversion
        Try
            For Each record As LookupContainer.FieldConversion In CType(SourceRecords, LookupContainer.FieldConversion())
                If record.FieldName = entry.FieldName Then
                    Return record
                End If
            Next

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Module
End Namespace
