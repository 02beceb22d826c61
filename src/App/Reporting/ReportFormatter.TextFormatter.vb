' Builds one text block for an ErrorContext entry by appending fixed literal fragments to a
' StringBuilder, with two sections in between that depend on the entry's level. The first Select
' Case writes a fragment holding the source text, the message and a number computed from text
' lengths. It also fills status, which the second Select Case reuses, so the two sections must
' stay in this order. The second section pads with a run of dashes: the line width from
' GetLineWidth, minus a fixed offset and the lengths of the inserted texts.
Imports System.Text

Namespace App.Reporting
    Partial Module ReportFormatter

        Partial Private Class TextReportFormatter
            Inherits FormatterBase

            ''' <summary>
            ''' Levels other than the five handled below leave both variable sections empty, so only
            ''' the fixed fragments are written.
            ''' </summary>
            Public Overrides Function FormatMessage(ByVal entry As ErrorContext) As String
                Dim sourceText As String = entry.Source.ToString()
                Dim targetText As String = entry.Target.ToString()
                Dim status As String = String.Empty
                ' Every dash count below is subtracted from this width. New String throws on a
                ' negative count, so width must be at least the fixed offset plus the inserted
                ' text lengths for the entry's level.
                Dim width As Integer = GetLineWidth(targetText, entry)
                Dim sb As New StringBuilder()

                ' These fragments take no arguments. The six fragments from 87898 through 88152
                ' are written again, in the same order, after the padded section.
                sb.AppendFormat("[86832]")
                sb.AppendFormat("[86866]")
                sb.AppendFormat("[87006]")
                ' The message is the only value inserted in this opening run.
                sb.AppendFormat("[84152]", entry.Message)
                sb.AppendFormat("[87224]")
                sb.AppendFormat("[87298]")
                sb.AppendFormat("[87386]")
                sb.AppendFormat("[87470]")
                sb.AppendFormat("[87298]")
                sb.AppendFormat("[87386]")
                sb.AppendFormat("[87558]")
                sb.AppendFormat("[87298]")
                sb.AppendFormat("[87386]")
                sb.AppendFormat("[87642]")
                sb.AppendFormat("[87298]")
                sb.AppendFormat("[87716]")
                sb.AppendFormat("[87800]")
                sb.AppendFormat("[87898]")
                sb.AppendFormat("[87934]")
                sb.AppendFormat("[87986]")
                sb.AppendFormat("[88036]")
                sb.AppendFormat("[88094]")
                sb.AppendFormat("[88152]")
                sb.AppendFormat("[88262]", sourceText)
                sb.AppendFormat("[88318]")
                sb.AppendFormat("[88412]")
                sb.AppendFormat("[88462]")
                sb.AppendFormat("[88504]")
                sb.AppendFormat("[77058]")
                sb.AppendFormat("[77104]")
                sb.AppendFormat("[88746]")
                sb.AppendFormat("[88800]")
                sb.AppendFormat("[88814]")
                sb.AppendFormat("[77468]")

                ' First variable section. Besides writing its fragment, it sets status for
                ' Warning, Error and Detail entries.
                Select Case entry.Level
                    Case EntryLevel.Warning, EntryLevel.Error
                        ' For Error, status joins a name for each set Kind flag in the fixed order
                        ' Added, Updated, Removed. The separator fragment goes only between parts,
                        ' and status stays empty if none of the three is set. Warning ignores Kind
                        ' and uses the same literal as Removed.
                        If entry.Level = EntryLevel.Error Then
                            If (entry.Kind And EntryKind.Added) <> 0 Then
                                status &= "[89132]"
                            End If
                            If (entry.Kind And EntryKind.Updated) <> 0 Then
                                If status <> String.Empty Then
                                    status &= "[5442]"
                                End If
                                status &= "[89148]"
                            End If
                            If (entry.Kind And EntryKind.Removed) <> 0 Then
                                If status <> String.Empty Then
                                    status &= "[5442]"
                                End If
                                status &= "[89116]"
                            End If
                        Else
                            status = "[89116]"
                        End If
                        ' The last argument is 81, plus twice the source length, plus the message,
                        ' status and code lengths, plus 10 for Warning or 3 for Error. Example:
                        ' Error, source 4 chars, message 20, code 3, status length s gives
                        ' 81+8+20+s+3+3 = 115+s.
                        sb.AppendFormat("[89610]", sourceText, entry.Message, entry.Code.ToString(), IIf(entry.Level = EntryLevel.Warning, "[89970]", "[89994]"), status, 81 + (Len(sourceText) * 2 + Len(entry.Message) + Len(status) + Len(entry.Code.ToString()) + IIf(entry.Level = EntryLevel.Warning, 10, 3)))
                    Case EntryLevel.Information
                        ' Example: source 5 chars and message 10 give 42+5+10 = 57.
                        sb.AppendFormat("[88858]", sourceText, entry.Message, 42 + Len(sourceText) + Len(entry.Message))
                    Case EntryLevel.Detail
                        ' Only these three Kind values set status; any other Kind, including
                        ' combined flags, leaves it empty.
                        Select Case entry.Kind
                            Case EntryKind.Skipped
                                status = "[89504]"
                            Case EntryKind.Duplicate
                                status = "[89518]"
                            Case EntryKind.Unchanged
                                status = "[89592]"
                        End Select
                        ' One test, status equal to the Skipped literal, both drops the optional
                        ' fragment and drops 6 from the count, so the number tracks whether that
                        ' fragment is present.
                        sb.AppendFormat("[90004]", sourceText, entry.Message, status, IIf(status = "[89504]", "", "[90296]"), 53 + (Len(sourceText) + Len(entry.Message) + Len(status) + IIf(status = "[89504]", 0, 6)))
                    Case EntryLevel.Critical
                        sb.AppendFormat("[89164]", sourceText, entry.Message, 83 + (Len(sourceText) + Len(entry.Message)))
                End Select

                sb.AppendFormat("[77832]")
                sb.AppendFormat("[90312]")
                sb.AppendFormat("[90328]")
                sb.AppendFormat("[90488]")
                sb.AppendFormat("[77104]")
                sb.AppendFormat("[78042]")
                sb.AppendFormat("[78054]")
                sb.AppendFormat("[78102]")
                sb.AppendFormat("[90556]")

                ' Second variable section; it relies on status as set in the first.
                Select Case entry.Level
                    Case EntryLevel.Information
                        ' Example: width 100, source 5 and message 10 leave 100-56 = 44 dashes,
                        ' one more than width minus the 57 written earlier.
                        sb.AppendFormat("[90624]", sourceText, entry.Message, New String("-"c, width - (41 + Len(sourceText) + Len(entry.Message))))
                    Case EntryLevel.Detail
                        ' IIf evaluates both branches and returns Object, hence CInt and ToString.
                        ' The third-from-last argument picks one fragment for Unchanged, another
                        ' for Skipped, and empty otherwise.
                        sb.AppendFormat("[91192]", sourceText, entry.Message, status, IIf(status = "[89504]", "", "[90296]"), New String("-"c, CInt(width - (60 + Len(sourceText) + Len(entry.Message) + Len(status) + IIf(status = "[89504]", 29, 11)))), IIf(status = "[89592]", "[91382]", IIf(status = "[89504]", "[91400]", "").ToString()), IIf(status = "[89504]", "", "[91462]"))
                    Case EntryLevel.Warning, EntryLevel.Error
                        ' Uses the same length terms as the earlier Warning/Error number but
                        ' subtracts 80 instead of 81, so the dash count is width minus that number
                        ' plus one.
                        sb.AppendFormat("[90752]", sourceText, entry.Message, entry.Code.ToString(), IIf(entry.Level = EntryLevel.Warning, "[89970]", "[89994]"), status, New String("-"c, CInt(width - (80 + Len(sourceText) * 2 + Len(entry.Message) + Len(status) + Len(entry.Code.ToString()) + IIf(entry.Level = EntryLevel.Warning, 10, 3)))))
                    Case EntryLevel.Critical
                        ' Offset 82 here against 83 earlier, the same one-more pattern as
                        ' Information.
                        sb.AppendFormat("[90982]", sourceText, entry.Message, New String("-"c, width - (82 + Len(sourceText) + Len(entry.Message))))
                End Select

                ' Closing run of fixed fragments; the source text is the only value inserted.
                sb.AppendFormat("[91474]")
                sb.AppendFormat("[87898]")
                sb.AppendFormat("[87934]")
                sb.AppendFormat("[87986]")
                sb.AppendFormat("[88036]")
                sb.AppendFormat("[88094]")
                sb.AppendFormat("[88152]")
                sb.AppendFormat("[91582]", sourceText)
                sb.AppendFormat("[91634]")
                sb.AppendFormat("[91722]")
                sb.AppendFormat("[91796]")
                sb.AppendFormat("[91946]")
                sb.AppendFormat("[91990]")
                sb.AppendFormat("[92170]")
                sb.AppendFormat("[92228]")
                sb.AppendFormat("[77058]")
                sb.AppendFormat("[92290]")
                sb.AppendFormat("[88746]")
                sb.AppendFormat("[77256]")
                sb.AppendFormat("[92398]")
                sb.AppendFormat("[92582]")
                sb.AppendFormat("[85730]")
                sb.AppendFormat("[92762]")
                sb.AppendFormat("[92874]")
                sb.AppendFormat("[77468]")
                sb.AppendFormat("[92956]")
                sb.AppendFormat("[93126]")
                sb.AppendFormat("[93288]")
                sb.AppendFormat("[77832]")
                sb.AppendFormat("[93336]")
                sb.AppendFormat("[93434]")
                sb.AppendFormat("[78042]")
                sb.AppendFormat("[78054]")
                sb.AppendFormat("[78102]")
                sb.AppendFormat("[93544]")
                sb.AppendFormat("[93690]")

                Return sb.ToString()
            End Function

        End Class

    End Module
End Namespace
