' Writes one imported value into a record field through a late-bound field accessor, choosing one
' of several write paths. A blank, "*" or missing value clears the field with writes picked by the
' field's numeric data-type code, then returns before any conversion. Other values go through
' ConvertImportValue and are written either with SetValue or, when the accessor's case and
' encryption settings match, into a slot of entity.Value picked by case mode. When a write fails,
' handlers retry with text cut to a looked-up maximum length or with a numeric coercion picked by
' the error message. The rethrow argument and the DeveloperMode and CaseModeFailed flags, declared
' outside this method, decide whether a failure reaches the caller, shows a message box or is
' dropped.
Imports Act.Framework.Database

Namespace ActivityScheduling
Partial Module AccessorSync

    ''' <summary>
    ''' Writes one imported value into the field accessor field for the record entity. A null field
    ''' does nothing. value is only read, never assigned, so the caller's variable keeps its value.
    ''' With rethrow True, errors reach the caller instead of being shown.
    ''' </summary>
    Public Sub ApplyFieldValue(ByVal entity As Object, ByVal field As Object, ByRef value As Object, Optional ByVal rethrow As Boolean = False)
        ' Label of the last step reached, shown by the outermost handler; a value that skips the
        ' clearing path leaves it at one of the checking labels.
        Dim stage As String = ""
        Dim v As Object = value
        If Not field Is Nothing Then
            Try
                stage = "Determining how to process data"
                ' Turning Nothing into "" routes a missing value into the same clearing path as ""
                ' and "*": Nothing becomes "", passes the String test and reaches the type-code
                ' branch.
                If v Is Nothing Then v = ""
                stage = "Checking field name against '*'"
                If TypeOf v Is String Then
                    stage = "Checking for '*' match"
                    If v = "*" Or v = "" Then
                        stage = "Getting field info"
                        Dim f As Object = field.GetField
                        ' GetField's result is compared with FieldDataType codes; each listed code
                        ' gets its own clearing write, and an unlisted code writes nothing but
                        ' still returns at the exit below, so the field keeps its old value.
                        If f = CType(13, FieldDataType) Then
                            stage = "Getting string value"
                            ' For this code and three others the field is written three times in
                            ' order: "*", then "", then Nothing; an exception from any of them
                            ' skips the rest and reaches the outer handler with stage "Getting
                            ' string value".
                            field.SetValue(entity, "*")
                            field.SetValue(entity, "")
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(15, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(1, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(8, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(10, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "*")
                            field.SetValue(entity, "")
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(12, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "*")
                            field.SetValue(entity, "")
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(9, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(16, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(2, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(3, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(5, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(7, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(17, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(14, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(11, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "*")
                            field.SetValue(entity, "")
                            field.SetValue(entity, Nothing)
                        ElseIf f = CType(4, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(6, FieldDataType) Then
                            stage = "Getting string value"
                            field.SetValue(entity, "")
                        ElseIf f = CType(0, FieldDataType) Then
                            stage = "Getting string value"
                            ' Code 0 is the only one cleared to False rather than to "" or
                            ' Nothing.
                            field.SetValue(entity, False)
                        End If
                        stage = "Exiting method"
                        ' Returning here means a blank or "*" value never reaches
                        ' ConvertImportValue or the write and fallback handling below.
                        Exit Sub
                    End If
                End If
                Try
                    ' A conversion failure does not stop the write: a message box appears whatever
                    ' rethrow and DeveloperMode are, and v keeps its unconverted value for the
                    ' write that follows.
                    v = ConvertImportValue(field, v)
                Catch ex As Exception
                    Try
                        ' If even the field name cannot be read for the message, the second box
                        ' shows the error without it.
                        MsgBox("There is an issue with using the imported value for the field " & field.GetField.ToString & ", because of: " & ex.Message, MsgBoxStyle.OkOnly)
                    Catch ex2 As Exception
                        MsgBox("There is an issue with using the imported value " & ex2.Message, MsgBoxStyle.OkOnly)
                    End Try
                End Try
                Try
                    ' The case-mode path is taken only when AutoCaseMode's text is "Normal" and
                    ' EncryptionEnabled's text is "True"; And does not short-circuit, so both are
                    ' read on every call, and any other pairing writes v through SetValue.
                    If Not (String.Equals(CStr(field.AutoCaseMode), "Normal") And String.Equals(CStr(field.EncryptionEnabled), "True")) Then
                        field.SetValue(entity, v)
                    Else
                        Try
                            ' Once CaseModeFailed is set, each call reaching this branch writes
                            ' through SetValue instead of entity.Value while the flag stays set.
                            If CaseModeFailed Then
                                field.SetValue(entity, v)
                            Else
                                ' Each mode name maps to an index of entity.Value from 0 to 7. An
                                ' unlisted mode writes nothing and raises no error.
                                Select Case field.AutoCaseMode.CaseMode
                                    Case "Lower"
                                        entity.Value(0) = v
                                    Case "Mixed"
                                        entity.Value(1) = v
                                    Case "Native"
                                        entity.Value(2) = v
                                    Case "Upper"
                                        entity.Value(3) = v
                                    Case "Title"
                                        entity.Value(4) = v
                                    Case "Sentence"
                                        entity.Value(5) = v
                                    Case "Toggle"
                                        entity.Value(6) = v
                                    Case "None"
                                        entity.Value(7) = v
                                End Select
                            End If
                        Catch ex As Exception
                            ' A failed indexed write sets the flag for later calls and retries
                            ' this value through SetValue; if the retry throws, the fallback
                            ' handlers below take over.
                            CaseModeFailed = True
                            field.SetValue(entity, v)
                        End Try
                    End If
                Catch ex As Exception
                    Try
                        ' The error text picks the recovery: a too-long error goes to the Else
                        ' branch, which registers a field kind before truncating, while any other
                        ' error tries truncation alone, then numeric coercion.
                        If Not String.Equals(ex.Message, "Value is too long for the field.") Then
                            Try
                                ' The conversion record pairs the field's name text with the
                                ' entity type's key name; LookupConversion replaces it when
                                ' NeedsLookup says so, and its MaxLength bounds the retry.
                                Dim conv As LookupContainer.FieldConversion = New LookupContainer.FieldConversion(field.GetField.ToString, CStr(TypeKeyName(TypeKeyOf(entity.GetType))))
                                If NeedsLookup(conv) Then conv = LookupConversion(conv)
                                ' Mid keeps at most MaxLength characters from the start, so
                                ' "Springfield" with MaxLength 6 is written as "Spring".
                                field.SetValue(entity, Mid(CStr(v), 1, conv.MaxLength))
                            Catch ex2 As Exception
                                Dim handled As Boolean = False
                                ' When the truncated retry also fails, the first SetValue error's
                                ' message, not the retry's, picks the coercion; handled stays
                                ' False if no message matches or the coercion write throws.
                                If String.Equals(ex.Message, "Cannot convert String to Integer.") Then
                                    Try
                                        ' Val reads the leading number and CInt rounds half to
                                        ' even, so "42abc" gives 42 and "2.5" gives 2.
                                        field.SetValue(entity, CInt(Val(v)))
                                        handled = True
                                    Catch ex3 As Exception
                                    End Try
                                ElseIf String.Equals(ex.Message, "Cannot convert String to Long.") Then
                                    Try
                                        field.SetValue(entity, CDec(Val(v)))
                                        handled = True
                                    Catch ex3 As Exception
                                    End Try
                                ElseIf String.Equals(ex.Message, "Cannot convert String to Double.") Then
                                    Try
                                        field.SetValue(entity, ToNumber(Val(v)))
                                        handled = True
                                    Catch ex3 As Exception
                                    End Try
                                End If
                                ' With rethrow True, a failure no numeric fallback handled reaches the
                                ' caller. Otherwise it is shown only in DeveloperMode.
                                If Not handled And rethrow Then Throw ex
                                ' Reached only with rethrow False or after a handled coercion; a
                                ' failure while building the box, such as v not joining into text,
                                ' is swallowed.
                                Try
                                    If Not handled And DeveloperMode Then
                                        MsgBox("There is an issue setting the value of the field " & field.GetField.ToString & " to {" & v & "}" & " because of an error: " & ex.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Catch ex3 As Exception
                                End Try
                            End Try
                        Else
                            Try
                                ' Picks the field kind from v's runtime type. A key not listed
                                ' leaves kind at its default value. The field kind is registered
                                ' first, then the text cut to the field's length is written.
                                Dim typeKey As String = CStr(NormalizeKey(TypeKeyName(TypeKeyOf(v.GetType))))
                                Dim kind As FieldKind
                                Select Case typeKey
                                    Case "String"
                                        kind = FieldKind.Text
                                    Case "Int32"
                                        kind = FieldKind.Number
                                    Case "Decimal"
                                        kind = FieldKind.Money
                                    Case "DateTime"
                                        kind = FieldKind.DateTime
                                End Select
                                RegisterFieldKind(field.GetField.ToString, kind, False)
                                Dim conv As LookupContainer.FieldConversion = New LookupContainer.FieldConversion(field.GetField.ToString, CStr(TypeKeyName(TypeKeyOf(entity.GetType))))
                                If NeedsLookup(conv) Then conv = LookupConversion(conv)
                                field.SetValue(entity, Mid(CStr(v), 1, conv.MaxLength))
                            Catch ex2 As Exception
                                ' The failure passes unchanged to the handler below, where rethrow
                                ' decides whether it reaches the caller.
                                Throw ex2
                            End Try
                        End If
                    Catch ex2 As Exception
                        ' With rethrow True the exception is thrown again from each nested handler
                        ' and leaves through the outermost one to the caller; with rethrow False
                        ' it ends here, shown only in DeveloperMode.
                        Try
                            If Not rethrow Then
                                If DeveloperMode Then
                                    MsgBox("There is an issue processing the field " & field.GetField.ToString & ", because of: " & ex2.Message, MsgBoxStyle.OkOnly)
                                End If
                            Else
                                Throw ex2
                            End If
                        Catch ex3 As Exception
                            ' This level and the next run only when building or showing the
                            ' previous message box fails, each falling back to a plainer message.
                            Try
                                If Not rethrow Then
                                    If DeveloperMode Then
                                        MsgBox("The target expression returned {" & v & "} which could not be coerced into the field" & " because of an error: " & ex3.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Else
                                    Throw ex3
                                End If
                            Catch ex4 As Exception
                                If Not rethrow Then
                                    If DeveloperMode Then
                                        MsgBox("There is an issue with the field value: " & ex4.Message, MsgBoxStyle.OkOnly)
                                    End If
                                Else
                                    Throw ex4
                                End If
                            End Try
                        End Try
                    End Try
                End Try
            Catch ex As Exception
                If Not rethrow Then
                    ' An exception whose message is "Import cancelled." is never shown, so a
                    ' cancellation passes silently unless rethrow is True.
                    If Not String.Equals(ex.Message, "Import cancelled.") AndAlso DeveloperMode Then
                        MsgBox("An error occurred at stage: " & stage & ", because of: " & ex.Message, MsgBoxStyle.OkOnly)
                    End If
                Else
                    Throw ex
                End If
            End Try
        End If

    End Sub

End Module
End Namespace
