' Creates and updates field definitions for a record type through the shared CurrentFramework
' object, and can read a field's default value. Each function first turns a FieldKind into a
' RecordType with GetRecordType. Changes to fields and templates happen between LockDatabase and
' UnlockDatabase, and each path has to release the lock itself, including on errors.
' PersistRecordField does its work in a fixed order: it saves the descriptor, then runs an
' optional SQL command over a separate SqlConnection, unlocks, and finally applies the name, map,
' length and regex settings one after another.
Imports System.Data.SqlClient
Imports Act.Framework
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Friend Module AccessorSync

    ''' <summary>
    ''' Looks up the field by name within the record type for kind, then compares each attribute's
    ''' runtime type name with a text from GetText. The loop has no early exit, so when several
    ''' attributes match, the last one's value is returned. When none matches, the result is an
    ''' empty string.
    ''' </summary>
    Public Function ReadDefaultValue(ByVal fieldName As Object, ByVal kind As FieldKind) As String

        'Remarks: Gets values for standard data types

        Dim t As RecordType
        Dim fi As FieldDescriptor

        t = GetRecordType(kind)

        Dim fields As FieldDescriptorCollection = CurrentFramework.Fields.GetFields(t)
        fi = Nothing
        fi = fields(CStr(fieldName))

        ReadDefaultValue = ""

        For j As Integer = 0 To fi.Attributes.Count - 1

            If fi.Attributes(j).GetType().ToString() = GetText(13142) Then
                ReadDefaultValue = CStr(CType(fi.Attributes(j), DefaultValueAttribute).Value)
            End If

        Next

    End Function

    ''' <summary>
    ''' Template kinds return right after adding the template. Every other kind builds a
    ''' FieldDescriptor, sets its length and saves it under the lock. It then runs the SQL step if
    ''' the name changed, unlocks, and applies the follow-up settings. Errors from those settings
    ''' are swallowed, so after a successful save the function returns True.
    ''' </summary>
    Public Function PersistRecordField(ByVal fieldName As Object, ByVal kind As FieldKind, ByVal dataKind As FieldDataKind, ByVal firstName As Boolean, ByVal lastName As Boolean, ByVal lastName2 As Boolean, ByVal saveMap As Boolean, ByVal map As Object, ByVal mlen As Integer, ByVal upperCaseMap As Object, ByVal lastNameMap As Object, ByVal regexFirst As Integer, ByVal regexSecond As Integer) As Boolean

        'Remarks: core module for saving information
        'Purpose: do the updates
        'Pass db type=the type of data, value of cell and field name

        Dim val As String
        Dim fi As FieldDescriptor
        Dim sqlCon As SqlConnection
        Dim type As RecordType

        type = GetRecordType(kind)

        ' PhoneTemplate goes to BuildPhoneTemplate and returns here, before any lock is taken.
        If dataKind = FieldDataKind.PhoneTemplate Then
            BuildPhoneTemplate(fieldName, kind)
            Return True
        End If

        ' The default of 0 stays in place for Password, which is the same value the Phone case
        ' assigns explicitly.
        Dim fieldType As FieldDataType = CType(0, FieldDataType)
        Dim isField As Boolean = True

        Select Case dataKind

        Case FieldDataKind.ShortText

            fieldType = CType(8, FieldDataType)

        Case FieldDataKind.Money

            fieldType = CType(11, FieldDataType)

        Case FieldDataKind.Number

            fieldType = CType(16, FieldDataType)

        Case FieldDataKind.Date

            fieldType = CType(6, FieldDataType)

        Case FieldDataKind.Address

            fieldType = CType(10, FieldDataType)

        Case FieldDataKind.TrueFalse

            fieldType = CType(12, FieldDataType)

        Case FieldDataKind.Currency

            fieldType = CType(13, FieldDataType)

        Case FieldDataKind.Phone

            fieldType = CType(0, FieldDataType)

        Case FieldDataKind.PhoneTemplate, FieldDataKind.AddressTemplate
            isField = False

        Case FieldDataKind.Time
            fieldType = CType(9, FieldDataType)

        Case FieldDataKind.LongText
            fieldType = CType(5, FieldDataType)

        Case FieldDataKind.Percentage
            fieldType = CType(4, FieldDataType)

        Case FieldDataKind.Memo
            fieldType = CType(1, FieldDataType)

        Case FieldDataKind.Text
            fieldType = CType(3, FieldDataType)

        Case FieldDataKind.Decimal
            fieldType = CType(14, FieldDataType)

        Case FieldDataKind.Link
            fieldType = CType(7, FieldDataType)

        Case FieldDataKind.File
            fieldType = CType(2, FieldDataType)

        Case FieldDataKind.Password

            'Passwords (do nothing)

        End Select

        ' This flag is False only for the template kinds. Finally releases the lock even when
        ' Templates.Add throws.
        If Not isField Then

            CurrentFramework.Database.LockDatabase(CType(4, DatabaseLockReason))

            Try
                Select Case dataKind
                    Case FieldDataKind.PhoneTemplate
                        Dim phoneMap As New PhoneTemplate(CStr(fieldName), type)  'Phone Map Functionality
                        CurrentFramework.Templates.Add(phoneMap)
                    Case FieldDataKind.AddressTemplate
                        Dim addressMap As New AddressTemplate(CStr(fieldName), type)  'Address Map Functionality
                        CurrentFramework.Templates.Add(addressMap)
                End Select
            Finally
                CurrentFramework.Database.UnlockDatabase()
            End Try

            Return True

        End If

        ' For example, if fieldName contains none of the listed texts, val equals fieldName and
        ' the SQL step below is skipped.
        val = CStr(fieldName)
        ' Each listed text is removed from the given name, so the saved field name can differ from
        ' fieldName; the check further down relies on that difference.
        val = Replace(Replace(Replace(Replace(Replace(Replace(Replace(Replace(CStr(fieldName), GetText(5000), ""), GetText(4226), ""), GetText(158), ""), GetText(13234), ""), GetText(13240), ""), GetText(6230), ""), GetText(13246), ""), GetText(13252), "")

        fi = New FieldDescriptor(val, type, fieldType)

        ' This lock is released by the unlock after the SQL step, or by the catch of the save or of
        ' the SQL step before it rethrows.
        CurrentFramework.Database.LockDatabase(CType(4, DatabaseLockReason))

        Try
            Try
                ' Every LengthAttribute on the new descriptor is swapped for one built from mlen.
                ' Any error while doing this is swallowed, so Save still runs with whatever
                ' attributes the descriptor has.
                Dim maxLen As New LengthAttribute(mlen)
                For i As Integer = 0 To fi.Attributes.Count - 1

                    If TypeOf fi.Attributes(i) Is LengthAttribute Then
                        fi.Attributes(i) = maxLen
                    End If
                Next
            Catch ex As Exception
            End Try
            CurrentFramework.Fields.Save(fi) 'Setting Max Length
        Catch ex As Exception
            ' The lock is released before either exception is thrown. When the message contains a
            ' specific text, the field list for kind is refreshed and a different message is
            ' raised. Any other error is rethrown with the same message, and the original is kept
            ' as the inner exception.
            CurrentFramework.Database.UnlockDatabase()
            If ex.Message.Contains(GetText(13258)) Then
                RefreshFieldList(kind)
                Throw New Exception(GetText(13328))
            End If
            Throw New Exception(ex.Message, ex)
        End Try

        ' This runs only when the stored name differs from the given one. Both names go through
        ' the same Replace before being joined into the command text, together with the enum name
        ' of kind.
        If val <> CStr(fieldName) Then

            ' This connection is separate from the framework and is switched to the framework's
            ' database by name. Finally closes it whether or not the command succeeds.
            sqlCon = New SqlConnection(GetConnectionString())
            Try
                sqlCon.Open()
                sqlCon.ChangeDatabase(CurrentFramework.DatabaseName)

                Dim sqlComm As SqlCommand = New SqlCommand(GetText(13356) _
                & Replace(CStr(fieldName), GetText(5556), GetText(13440)) _
                & GetText(13448) & Replace(val, GetText(5556), GetText(13440)) _
                & GetText(13498) & [Enum].GetName(GetType(FieldKind), kind).ToString() _
                 & GetText(13760), sqlCon)
                sqlComm.ExecuteNonQuery()
            Catch ex As Exception
                CurrentFramework.Database.UnlockDatabase()
                Throw
            Finally
                sqlCon.Close()
            End Try

        End If

        ' Reached only when the save succeeded and, if the SQL step ran, that step succeeded too.
        CurrentFramework.Database.UnlockDatabase()

        ' Each follow-up call sits in its own Try with an empty Catch. A failure in one does not
        ' stop the others or change the True result.
        Try
            UpdateFirstName(fieldName, kind, firstName) 'first name
        Catch ex As Exception
        End Try

        Try
            UpdateLastName(fieldName, kind, lastName) 'last name
        Catch ex As Exception
        End Try

        Try
            UpdateLastName2(fieldName, kind, lastName2) 'last name
        Catch ex As Exception
        End Try

        Try
            If saveMap Then  'map issue
                UpdateMap(fieldName, kind, map)
            End If
        Catch ex As Exception
        End Try

        'Save last name to be toupper
        Try
            If upperCaseMap <> "" Then UpdateMapToUpper(fieldName, kind, upperCaseMap)
        Catch ex As Exception
        End Try

        Try
            ' CStr of an Integer is never empty, so this block always runs. A length of 0 is
            ' raised to 1: mlen = 0 stores 1 here, while the descriptor above was saved with a
            ' LengthAttribute of 0.
            If CStr(mlen) <> "" Then
                If mlen = 0 Then
                    mlen = 1
                End If
                UpdateMapLen(fieldName, kind, mlen)
            End If
        Catch ex As Exception
        End Try

        'Save lastMap
        Try
            If lastNameMap <> "" Then UpdateLastNameMap(fieldName, kind, lastNameMap)
        Catch ex As Exception
        End Try

        Try
            If dataKind = FieldDataKind.ShortText Or 9 Then
                ' Both values are Integers, so their CStr is never empty and this check passes
                ' whenever it is reached.
                If Not CStr(regexFirst) = "" And Not CStr(regexSecond) = "" Then
                    UpdateMapRegex(fieldName, kind, regexFirst, regexSecond)
                End If
            End If
        Catch ex As Exception
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Sets the display name of the field to displayName and returns displayName. On failure it
    ''' returns the exception message instead.
    ''' </summary>
    Public Function SetFieldDisplayName(ByVal fieldName As Object, ByVal displayName As Object, ByVal kind As FieldKind) As String

        Dim result As String = ""

        Try

            'Check type
            Dim type As RecordType = GetRecordType(kind)
            ' fi stays Nothing if the indexer lookup throws, which lets the scan below take over.
            Dim fi As FieldDescriptor = Nothing

            Try
                fi = CurrentFramework.Fields.GetFields(type)(CStr(fieldName))
            Catch ex As Exception
            End Try

            ' The fallback scans every field and accepts a match on either Name or DisplayName.
            ' The first match in collection order is used.
            Try
                If fi Is Nothing Then
                    Dim fields As FieldDescriptorCollection = CurrentFramework.Fields.GetFields(type)
                    For j As Integer = 0 To fields.Count - 1

                        If fields(j).Name.ToString() = CStr(fieldName) Or fields(j).DisplayName.ToString() = CStr(fieldName) Then
                            fi = fields(j)
                            Exit For
                        End If
                    Next

                End If
            Catch ex As Exception
            End Try

            ' When no field is found, nothing is locked or saved and the result stays an empty
            ' string.
            If fi IsNot Nothing Then

                CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
                fi.DisplayName = displayName
                CurrentFramework.Fields.Save(fi)

                result = CStr(displayName)

            End If

        Catch ex As Exception

            ' Any failure while locking, assigning or saving is returned as its message instead of
            ' being thrown.
            result = ex.Message

        End Try

        ' Unlock is attempted on every path, including those where no lock was taken. Its own
        ' errors are ignored.
        Try
            CurrentFramework.Database.UnlockDatabase()
        Catch ex As Exception
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Adds an address template of the given name under a lock and returns that name.
    ''' </summary>
    Public Function BuildAddressTemplate(ByVal name As Object, ByVal kind As FieldKind) As String

        Dim type As RecordType
        Dim aMap As AddressTemplate

        type = GetRecordType(kind)
        aMap = New AddressTemplate(CStr(name), type)

        ' Finally releases the lock whether or not Add succeeds, and the name is returned only
        ' after Add succeeds.
        CurrentFramework.Database.LockDatabase(CType(6, DatabaseLockReason))
        Try
            CurrentFramework.Templates.Add(aMap)
        Finally
            CurrentFramework.Database.UnlockDatabase()
        End Try

        Return CStr(name)

    End Function

End Module
End Namespace
