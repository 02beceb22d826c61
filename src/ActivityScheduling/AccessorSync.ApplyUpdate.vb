Imports System.Data.SqlClient
Imports App.Reporting

Namespace ActivityScheduling
Partial Module AccessorSync
    ''' <summary>
    ''' Applies one new value to a named field or property of a framework entity. It resolves a
    ''' field descriptor for the name, then tests the original key against a series of special keys,
    ''' each of which performs its own update and returns. A key that matches none of them falls
    ''' through to the Select Case on entity type, which hands the descriptor to ApplyFieldValue
    ''' together with bIgnoreEmptyValues. Every exception raised in the body is swallowed unless
    ''' bThrowErrorIfFieldNotFound is True.
    ''' </summary>
    Public Sub ApplyUpdate(ByVal oEntity As Object, ByVal sPropertyOrKey As Object, ByVal vNewValue As Object, Optional ByVal bAsExactString As Boolean = False, Optional ByVal bThrowErrorIfFieldNotFound As Boolean = False, Optional ByVal bIgnoreEmptyValues As Boolean = False)
        ' Holds the step in progress so the rethrown message in the final Catch can name it;
        ' branches overwrite it as they are entered.
        Dim sProgress As String = ""

        Try
            sProgress = ""
            Dim sEntityType As String
            ' DirectCast succeeds only if the key object is already a String at runtime; any other
            ' type throws InvalidCastException, which goes to the outer Catch.
            Dim sProp As String = DirectCast(sPropertyOrKey, String)
            ' Lower-cased short type name, so a Contact object yields "contact". The Select Case
            ' near the end matches on this value, while the database branches compare the full
            ' type name instead.
            sEntityType = LCase(oEntity.GetType.Name.ToString)
            ' Lookups escalate through the two Boolean arguments: (False, False) here, (True,
            ' False) for the aliases, (False, True) as a fallback, and (True, True) inside the
            ' type cases.
            Dim oFieldDescriptor As Object = GetFieldDescriptorByFieldName(sProp, sEntityType, False, False)

            ' Only when the name as given resolves to nothing are three names remapped, compared
            ' case-insensitively: keyname to Title, middlename to AdditionalName and firstname to
            ' Name. sProp is overwritten, so later lookups and the progress text use the mapped
            ' name, while the key checks below still read sPropertyOrKey.
            If oFieldDescriptor Is Nothing Then
                If sProp.ToLower = "keyname" Then
                    sProp = "Title"
                    oFieldDescriptor = GetFieldDescriptorByFieldName(sProp, sEntityType, True, False)
                ElseIf sProp.ToLower = "middlename" Then
                    sProp = "AdditionalName"
                    oFieldDescriptor = GetFieldDescriptorByFieldName(sProp, sEntityType, True, False)
                ElseIf sProp.ToLower = "firstname" Then
                    sProp = "Name"
                    oFieldDescriptor = GetFieldDescriptorByFieldName(sProp, sEntityType, True, False)
                End If
            End If

            ' Reached when there was no alias or the alias lookup also failed; retries the
            ' possibly remapped name with the second flag set.
            If oFieldDescriptor Is Nothing Then
                oFieldDescriptor = GetFieldDescriptorByFieldName(sProp, sEntityType, False, True)
            End If

            ' A blank or whitespace-only key leaves the entity unchanged, but only after the
            ' descriptor lookups above have already run.
            If Trim(CStr(sPropertyOrKey)).ToString = "" Then
                Exit Sub
            End If

            ' Each following block compares the lower-cased original key, is tested in order and
            ' ends with Exit Sub, so the first matching block is the only one that runs.
            sProgress = "Updating Property " & sPropertyOrKey

            If LCase(CStr(sPropertyOrKey)) = "" Then
                ' This key skips descriptors and passes the value, as a string, to
                ' AssignRecordManager.
                AssignRecordManager(oEntity, CStr(vNewValue))
                Exit Sub
            End If

            ' This key writes a date and time for the entity straight to the database. vNewValue
            ' must convert with CDate, or the outer Catch takes over. Only Contact, Group, Company
            ' and Opportunity, matched on full type name, get a command; for any other type the
            ' connection is opened and closed with nothing executed.
            If LCase(CStr(sPropertyOrKey)) = "" Then
                Dim oConnection As New SqlConnection(SqlConnectionString)
                oConnection.Open()
                ' Commands run in ActFramework.DatabaseName, whichever database the connection
                ' string opened.
                oConnection.ChangeDatabase(ActFramework.DatabaseName)
                Dim sEntityTypeName As String = oEntity.GetType.ToString
                If sEntityTypeName = GetType(Act.Framework.Contacts.Contact).ToString Then
                    ' ToShortDateString and ToShortTimeString format with the current thread
                    ' culture, so the same date can produce different text under different culture
                    ' settings. The entity identifier is read late-bound through CallByName.
                    Dim oCommand As New SqlCommand("" & CDate(vNewValue).ToShortDateString & "" & CDate(vNewValue).ToShortTimeString & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                    oCommand.ExecuteNonQuery()
                    oCommand.Dispose()
                ElseIf sEntityTypeName = GetType(Act.Framework.Groups.Group).ToString Then
                    Dim oCommand As New SqlCommand("" & CDate(vNewValue).ToShortDateString & "" & CDate(vNewValue).ToShortTimeString & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                    oCommand.ExecuteNonQuery()
                    oCommand.Dispose()
                ElseIf sEntityTypeName = GetType(Act.Framework.Companies.Company).ToString Then
                    Dim oCommand As New SqlCommand("" & CDate(vNewValue).ToShortDateString & "" & CDate(vNewValue).ToShortTimeString & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                    oCommand.ExecuteNonQuery()
                    oCommand.Dispose()
                ElseIf sEntityTypeName = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
                    Dim oCommand As New SqlCommand("" & CDate(vNewValue).ToShortDateString & "" & CDate(vNewValue).ToShortTimeString & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                    oCommand.ExecuteNonQuery()
                    oCommand.Dispose()
                End If
                oConnection.Close()
                Exit Sub
            End If

            ' This key first runs a query built from the value through
            ' ReportFormatter.FillDataTableWithRetry. Only when at least one row returns is a
            ' column of the first row, lower-cased, written for the entity with the same per-type
            ' commands. With zero rows nothing is written and the method still exits.
            If LCase(CStr(sPropertyOrKey)) = "" Then
                Dim oConnection As New SqlConnection(SqlConnectionString)
                oConnection.Open()
                oConnection.ChangeDatabase(ActFramework.DatabaseName)
                Dim oTable As DataTable = ReportFormatter.FillDataTableWithRetry(oConnection, "" & Replace(CStr(vNewValue), "", "") & "")
                If oTable.Rows.Count > 0 Then
                    Dim sEntityTypeName As String = oEntity.GetType.ToString
                    If sEntityTypeName = GetType(Act.Framework.Contacts.Contact).ToString Then
                        Dim oCommand As New SqlCommand("" & oTable.Rows(0)("").ToString.ToLower & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                        oCommand.ExecuteNonQuery()
                        oCommand.Dispose()
                    ElseIf sEntityTypeName = GetType(Act.Framework.Groups.Group).ToString Then
                        Dim oCommand As New SqlCommand("" & oTable.Rows(0)("").ToString.ToLower & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                        oCommand.ExecuteNonQuery()
                        oCommand.Dispose()
                    ElseIf sEntityTypeName = GetType(Act.Framework.Companies.Company).ToString Then
                        Dim oCommand As New SqlCommand("" & oTable.Rows(0)("").ToString.ToLower & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                        oCommand.ExecuteNonQuery()
                        oCommand.Dispose()
                    ElseIf sEntityTypeName = GetType(Act.Framework.Opportunities.Opportunity).ToString Then
                        Dim oCommand As New SqlCommand("" & oTable.Rows(0)("").ToString.ToLower & "" & CallByName(oEntity, "", CallType.Get).ToString & "", oConnection)
                        oCommand.ExecuteNonQuery()
                        oCommand.Dispose()
                    End If
                End If
                oConnection.Close()
                Exit Sub
            End If

            ' This key replaces the first name. The prefix, middle name and suffix are recovered
            ' by locating the current first and last names inside the stored full name, and the
            ' name is then rebuilt around vNewValue. Worked trace with full name "Dr John Q Smith
            ' Jr", first "John" and last "Smith": prefix "Dr", remainder "Q Smith Jr", suffix
            ' "Jr", middle "Q".
            If LCase(CStr(sPropertyOrKey)) = "" Then
                Dim oContact As Act.Framework.Contacts.Contact = CType(oEntity, Act.Framework.Contacts.Contact)
                Dim sFirstName As String = CStr(CallByName(oEntity, "", CallType.Get))
                Dim sLastName As String = CStr(CallByName(oEntity, "", CallType.Get))
                Dim sMiddleName As String = ""
                Dim sRemaining As String = CStr(CallByName(oEntity, "", CallType.Get))
                Dim sPrefix As String = ""
                Dim sSuffix As String = ""
                If Len(sFirstName) > 0 Then
                    Try
                        ' InStr is 1-based and case-insensitive here, so for "Dr John Q Smith Jr"
                        ' it returns 4 and iPos becomes 8, the position just past "John". If the
                        ' first name is absent, InStr gives 0 and iPos equals the first name's
                        ' length, so that many leading characters are taken as the prefix.
                        Dim iPos As Integer = InStr(sRemaining, sFirstName, CompareMethod.Text) + sFirstName.Length
                        Try
                            ' Mid(s, 1, 8) is "Dr John "; removing the first name and trimming
                            ' leaves the prefix "Dr".
                            sPrefix = Trim(Replace(Trim(Mid(sRemaining, 1, iPos)), sFirstName, ""))
                        Catch ex As Exception
                        End Try
                        ' Keeps the text after iPos, which is "Q Smith Jr" in the example.
                        sRemaining = Mid(sRemaining, iPos + 1, sRemaining.Length)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sFirstName, "")
                End If
                If Len(sLastName) > 0 Then
                    Try
                        ' The suffix starts one character past the end of the last name: InStr("Q
                        ' Smith Jr", "Smith") is 3, so Mid starts at 3 + 5 + 1 = 9 and yields
                        ' "Jr".
                        sSuffix = Trim(Mid(sRemaining, InStr(sRemaining, sLastName, CompareMethod.Text) + sLastName.Length + 1, sRemaining.Length))
                        ' Keeps what precedes the last name, "Q " in the example. When the last
                        ' name is absent, InStr returns 0 and the length becomes -1, so Mid throws
                        ' ArgumentException and the Catch leaves the remainder as it was.
                        sRemaining = Mid(sRemaining, 1, InStr(sRemaining, sLastName, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sLastName, "")
                End If
                sMiddleName = Trim(sRemaining)
                Try
                    ' Drops a leading copy of the first name from the middle, compared
                    ' case-insensitively.
                    If Mid(sMiddleName, 1, sFirstName.Length).ToLower = sFirstName.ToLower Then
                        sMiddleName = Mid(sMiddleName, sFirstName.Length + 1, sMiddleName.Length)
                    End If
                Catch ex As Exception
                End Try
                sMiddleName = Trim(sMiddleName)
                Try
                    ' Tries to drop a trailing copy of the last name. In the example "Q" is
                    ' shorter than "Smith", so the start is not positive, Mid throws, and the
                    ' Catch keeps "Q".
                    If Mid(Trim(sMiddleName), Trim(sMiddleName).Length - Trim(sLastName).Length, Trim(sLastName).Length).ToLower = Trim(sLastName).ToLower Then
                        sMiddleName = Mid(Trim(sMiddleName), 1, Trim(sMiddleName).Length - Trim(sLastName).Length)
                    End If
                Catch ex As Exception
                End Try
                sMiddleName = Trim(sMiddleName)
                Try
                    ' Parts are joined in the order prefix, new first name, middle, last, suffix,
                    ' and four replacements are applied to the joined text before it is stored.
                    Dim sFullName As String = Replace(Replace(Replace(Replace(Trim(Trim(sPrefix) & "" & Trim(CStr(vNewValue)) & "" & Trim(sMiddleName) & "" & Trim(sLastName) & "" & Trim(sSuffix)), "", ""), "", ""), "", ""), "", "")
                    oContact.FullName = sFullName
                    ' FullName and NameParts are both set from the same rebuilt parts; a failure
                    ' in either call is swallowed and the method still exits.
                    oContact.NameParts.SetParts(sFullName, Trim(CStr(vNewValue)), Trim(sMiddleName), Trim(sLastName))
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            ' Either of two keys replaces the last name. The parse matches the first-name branch,
            ' except that the stored first, last and full names are trimmed first. The rebuilt
            ' name keeps the current first name and puts vNewValue in the last-name position, so
            ' in the example a new value "Jones" takes the place of "Smith".
            If LCase(CStr(sPropertyOrKey)) = "" Or LCase(CStr(sPropertyOrKey)) = "" Then
                Dim oContact As Act.Framework.Contacts.Contact = CType(oEntity, Act.Framework.Contacts.Contact)
                Dim sFirstName As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sLastName As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sMiddleName As String = ""
                Dim sRemaining As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sPrefix As String = ""
                Dim sSuffix As String = ""
                If Len(sFirstName) > 0 Then
                    Try
                        Dim iPos As Integer = InStr(sRemaining, sFirstName, CompareMethod.Text) + sFirstName.Length
                        Try
                            sPrefix = Trim(Replace(Trim(Mid(sRemaining, 1, iPos)), sFirstName, ""))
                        Catch ex As Exception
                        End Try
                        sRemaining = Mid(sRemaining, iPos + 1, sRemaining.Length)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sFirstName, "")
                End If
                If Len(sLastName) > 0 Then
                    Try
                        sSuffix = Trim(Mid(sRemaining, InStr(sRemaining, sLastName, CompareMethod.Text) + sLastName.Length + 1, sRemaining.Length))
                        sRemaining = Mid(sRemaining, 1, InStr(sRemaining, sLastName, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sLastName, "")
                End If
                sMiddleName = Trim(sRemaining)
                Try
                    If Mid(sMiddleName, 1, sFirstName.Length).ToLower = sFirstName.ToLower Then
                        sMiddleName = Mid(sMiddleName, sFirstName.Length + 1, sMiddleName.Length)
                    End If
                Catch ex As Exception
                End Try
                sMiddleName = Trim(sMiddleName)
                Try
                    If Mid(Trim(sMiddleName), Trim(sMiddleName).Length - Trim(sLastName).Length, Trim(sLastName).Length).ToLower = Trim(sLastName).ToLower Then
                        sMiddleName = Mid(Trim(sMiddleName), 1, Trim(sMiddleName).Length - Trim(sLastName).Length)
                    End If
                Catch ex As Exception
                End Try
                sMiddleName = Trim(sMiddleName)
                Try
                    Dim sFullName As String = Replace(Replace(Replace(Replace(Trim(Trim(sPrefix) & "" & Trim(sFirstName) & "" & Trim(sMiddleName) & "" & Trim(CStr(vNewValue)) & "" & Trim(sSuffix)), "", ""), "", ""), "", ""), "", "")
                    oContact.FullName = sFullName
                    oContact.NameParts.SetParts(sFullName, Trim(sFirstName), Trim(sMiddleName), Trim(CStr(vNewValue)))
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            ' Uses the same prefix and suffix extraction, but the middle name is read from a
            ' property of vNewValue itself, and vNewValue's string form is used as the last name.
            ' That property read sits outside the inner Try, so an object lacking the property
            ' fails to the outer Catch.
            If LCase(CStr(sPropertyOrKey)) = "" Then
                Dim oContact As Act.Framework.Contacts.Contact = CType(oEntity, Act.Framework.Contacts.Contact)
                Dim sFirstName As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sLastName As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sMiddleName As String = ""
                Dim sRemaining As String = Trim(CStr(CallByName(oEntity, "", CallType.Get)))
                Dim sPrefix As String = ""
                Dim sSuffix As String = ""
                If Len(sFirstName) > 0 Then
                    Try
                        Dim iPos As Integer = InStr(sRemaining, sFirstName, CompareMethod.Text) + sFirstName.Length
                        Try
                            sPrefix = Trim(Replace(Trim(Mid(sRemaining, 1, iPos)), sFirstName, ""))
                        Catch ex As Exception
                        End Try
                        sRemaining = Mid(sRemaining, iPos + 1, sRemaining.Length)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sFirstName, "")
                End If
                If Len(sLastName) > 0 Then
                    Try
                        sSuffix = Trim(Mid(sRemaining, InStr(sRemaining, sLastName, CompareMethod.Text) + sLastName.Length + 1, sRemaining.Length))
                        sRemaining = Mid(sRemaining, 1, InStr(sRemaining, sLastName, CompareMethod.Text) - 1)
                    Catch ex As Exception
                    End Try
                    sRemaining = Replace(sRemaining, sLastName, "")
                End If
                sMiddleName = CStr(CallByName(vNewValue, "", CallType.Get))
                Try
                    Dim sFullName As String = Replace(Replace(Replace(Replace(Trim(Trim(sPrefix) & "" & Trim(sFirstName) & "" & Trim(sMiddleName) & "" & Trim(CStr(vNewValue)) & "" & Trim(sSuffix)), "", ""), "", ""), "", ""), "", "")
                    oContact.FullName = sFullName
                    oContact.NameParts.SetParts(sFullName, Trim(sFirstName), Trim(sMiddleName), Trim(CStr(vNewValue)))
                Catch ex As Exception
                End Try
                Exit Sub
            End If

            If LCase(CStr(sPropertyOrKey)) = "" Then
                ' This key sets one property late-bound, with the value converted to a string.
                CallByName(oEntity, "", CallType.Let, CStr(vNewValue))
                Exit Sub
            End If

            If LCase(CStr(sPropertyOrKey)) = "" Then
                ' Appends: the property is rewritten as its current text, a separator, then the
                ' new value.
                CallByName(oEntity, "", CallType.Let, CStr(CallByName(oEntity, "", CallType.Get)) & "" & CStr(vNewValue))
                Exit Sub
            End If

            If LCase(CStr(sPropertyOrKey)) = "" Then
                ' Prepends: the new value, a separator, then the current text.
                CallByName(oEntity, "", CallType.Let, CStr(vNewValue) & "" & CStr(CallByName(oEntity, "", CallType.Get)))
                Exit Sub
            End If

            ' For this key, when the full type name contains a set text, the process whose name
            ' equals the value case-insensitively is chosen and its first stage is taken. If no
            ' process matches, oStage stays Nothing and is still passed on. A matching process
            ' with no stages makes the index throw into the outer Catch.
            If LCase(CStr(sPropertyOrKey)) = "" And oEntity.GetType.ToString.Contains("") Then
                Dim oStage As Act.Framework.Opportunities.Stage = Nothing
                For iProcess As Integer = 0 To ActFramework.Opportunities.GetProcesses.Length - 1
                    If ActFramework.Opportunities.GetProcesses()(iProcess).Name.ToLower = CStr(vNewValue).ToLower Then
                        oStage = ActFramework.Opportunities.GetProcesses()(iProcess).GetStages()(0)
                        Exit For
                    End If
                Next
                ' New Version needs a parseable version string. From major version 12 the stage is
                ' assigned through a property Let; below that, a method is called with the stage
                ' and ActFramework.CurrentUser.
                If (New Version(ActFramework.ApplicationVersion.ToString)).Major >= 12 Then
                    CallByName(oEntity, "", CallType.Let, oStage)
                    Exit Sub
                End If
                CallByName(oEntity, "", CallType.Method, oStage, ActFramework.CurrentUser)
                Exit Sub
            End If

            ' For the stage key, the entity's current process name is read first. If that read
            ' fails or returns a blank name, a three-step chain of late-bound property reads is
            ' tried instead.
            If LCase(CStr(sPropertyOrKey)) = "" And oEntity.GetType.ToString.Contains("") Then
                Dim oStage As Act.Framework.Opportunities.Stage = Nothing
                Dim sProcessName As String = ""
                Try
                    sProcessName = CStr(CallByName(oEntity, "", CallType.Get))
                Catch ex As Exception
                End Try
                If Len(Trim(sProcessName)) = 0 Then
                    Try
                        sProcessName = CStr(CallByName(CallByName(CallByName(oEntity, "", CallType.Get), "", CallType.Get), "", CallType.Get))
                    Catch ex As Exception
                    End Try
                End If
                For iProcess As Integer = 0 To ActFramework.Opportunities.GetProcesses.Length - 1
                    If ActFramework.Opportunities.GetProcesses()(iProcess).Name.ToLower = sProcessName.ToLower Then
                        ' Exit For leaves only the stage loop, so the process loop keeps scanning
                        ' and a later process with the same name can replace the stage found. With
                        ' no match, oStage stays Nothing and is still assigned.
                        For iStage As Integer = 0 To ActFramework.Opportunities.GetProcesses()(iProcess).GetStages.Length - 1
                            If ActFramework.Opportunities.GetProcesses()(iProcess).GetStages()(iStage).Name.ToLower = CStr(vNewValue).ToLower Then
                                oStage = ActFramework.Opportunities.GetProcesses()(iProcess).GetStages()(iStage)
                                Exit For
                            End If
                        Next
                    End If
                Next
                If (New Version(ActFramework.ApplicationVersion.ToString)).Major >= 12 Then
                    CallByName(oEntity, "", CallType.Let, oStage)
                    Exit Sub
                End If
                CallByName(oEntity, "", CallType.Method, oStage, ActFramework.CurrentUser)
                Exit Sub
            End If

            sProgress = ""
            ' DBNull is converted to a string before the value reaches ApplyFieldValue.
            If TypeOf vNewValue Is System.DBNull Then
                vNewValue = ""
            End If
            sProgress = "Setting " & sProp & " To"

            Try
                ' When the descriptor's property reads a certain value and the field is not one
                ' particular name, the user is asked Yes or No, and No cancels with no change. If
                ' there is no descriptor, CallByName throws and the Catch skips the prompt, so the
                ' update proceeds.
                If CallByName(oFieldDescriptor, "", CallType.Get).ToString = "" And LCase(sProp) <> "" Then
                    If MsgBox(sProp & "", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
            End Try

            sProgress = ""
            ' Matches on the lower-cased short type name. Each case casts the descriptor to its
            ' type-specific class, so a descriptor of another class throws into the outer Catch,
            ' while a Nothing descriptor gets one more lookup with both flags True. A type
            ' matching no case updates nothing and raises no error.
            Select Case sEntityType
                Case ""
                    Dim oContactField As Act.Framework.Contacts.ContactFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Contacts.ContactFieldDescriptor)
                    If oContactField Is Nothing Then
                        oContactField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oContactField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oCompanyField As Act.Framework.Companies.CompanyFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Companies.CompanyFieldDescriptor)
                    If oCompanyField Is Nothing Then
                        oCompanyField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.Companies.CompanyFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oCompanyField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oGroupField As Act.Framework.Groups.GroupFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Groups.GroupFieldDescriptor)
                    If oGroupField Is Nothing Then
                        oGroupField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.Groups.GroupFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oGroupField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oNoteField As Act.Framework.Notes.NoteFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Notes.NoteFieldDescriptor)
                    If oNoteField Is Nothing Then
                        oNoteField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.Notes.NoteFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oNoteField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oHistoryField As Act.Framework.Histories.HistoryFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Histories.HistoryFieldDescriptor)
                    If oHistoryField Is Nothing Then
                        oHistoryField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.Histories.HistoryFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oHistoryField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oEntityField As Act.Framework.MutableEntities.MutableEntityFieldDescriptor = CType(oFieldDescriptor, Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
                    If oEntityField Is Nothing Then
                        oEntityField = CType(GetFieldDescriptorByFieldName(sProp, sEntityType, True, True), Act.Framework.MutableEntities.MutableEntityFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oEntityField, vNewValue, bIgnoreEmptyValues)
                Case "", ""
                    Dim oField As Object = Nothing
                    Try
                        oField = oFieldDescriptor
                    Catch ex As Exception
                    End Try
                    Try
                        If oField Is Nothing Then
                            ' Three further lookups, each guarded, run only while nothing has been
                            ' found. The last one passes the original key and sProp as its first
                            ' two arguments instead of sProp and the type name.
                            oField = GetFieldDescriptorByFieldName(sPropertyOrKey, sEntityType, True, True)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        If oField Is Nothing Then
                            oField = GetFieldDescriptorByFieldName(sProp, sEntityType, True, True)
                        End If
                    Catch ex As Exception
                    End Try
                    Try
                        If oField Is Nothing Then
                            oField = GetFieldDescriptorByFieldName(sPropertyOrKey, sProp, True, True)
                        End If
                    Catch ex As Exception
                    End Try
                    ApplyFieldValue(oEntity, oField, vNewValue, bIgnoreEmptyValues)
                Case ""
                    Dim oContactField As Act.Framework.Contacts.ContactFieldDescriptor = CType(oFieldDescriptor, Act.Framework.Contacts.ContactFieldDescriptor)
                    If oContactField Is Nothing Then
                        ' Unlike the earlier cases, this fallback lookup passes the original key
                        ' and sProp as its first two arguments.
                        oContactField = CType(GetFieldDescriptorByFieldName(sPropertyOrKey, sProp, True, True), Act.Framework.Contacts.ContactFieldDescriptor)
                    End If
                    ApplyFieldValue(oEntity, oContactField, vNewValue, bIgnoreEmptyValues)
            End Select
        Catch ex As Exception
            ' The original exception is carried only as text in the message, with its stack trace
            ' appended, not as InnerException, and sProgress names the step that failed. With the
            ' flag False, the caller gets no sign of failure.
            If bThrowErrorIfFieldNotFound Then
                Throw New Exception("UpdateEntity failed at " & sProgress & ": " & ex.ToString & vbCrLf & ex.StackTrace)
            End If
        End Try
    End Sub

End Module
End Namespace
