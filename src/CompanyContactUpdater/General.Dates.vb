' Turns loosely formatted date values into a DateTime and never lets an exception reach the
' caller. Null-like or unreadable input comes back as Nothing, which for DateTime is
' DateTime.MinValue. The checks run in a fixed order: the o FB time marker, digit-only strings
' chosen by length, GMT text, stamps with T and Z, and finally text that leaves 12, 14 or 16
' characters once separators are removed. Where a digit layout is ambiguous, each branch tries
' year-first, then month-first, then day-first, and keeps the first reading that passes a range
' check. Anything no branch returns, or any branch that throws, falls through to a plain CDate on
' the original value.
Namespace CompanyContactUpdater
Partial Public Module General
    ''' <summary>
    ''' Nested Try blocks swallow every exception, so a result of DateTime.MinValue means no date
    ''' could be read.
    ''' </summary>
    Friend Function ParseFlexibleDate(ByVal value As Object) As DateTime
        Try

            ' DBNull, Nothing and whitespace-only text all return Nothing, which a DateTime
            ' function hands back as DateTime.MinValue.
            If TypeOf value Is DBNull Then Return Nothing
            If (value Is Nothing) Then Return Nothing
            If Trim(value.ToString) = "" Then Return Nothing
            ' A value that is already a date is returned unchanged and skips all text parsing.
            If TypeOf value Is DateTime Or TypeOf value Is Date Then Return CDate(value)

            Try
                Dim s As String = CStr(value)


                ' Val reads only the leading numeric part and skips spaces, so text like 14:30
                ' gives 14. The result is compared with GetNumeric below to decide whether s
                ' counts as a plain number.
                Dim dbl As Decimal = CDec(Val(s))

                ' Text carrying this marker is read as a time of day on today's date. The marker
                ' is removed from the upper-cased text and the rest is parsed as a TimeSpan, so
                ' 14:30 o FB gives today at 14:30. If the parse throws, the final CDate is tried
                ' instead.
                If s.Contains("o FB") Then
                    Dim strHours As String = Replace(UCase(s), "O FB", "")

                    Dim tmpDate As DateTime
                    tmpDate = Today
                    tmpDate = tmpDate.Add(TimeSpan.Parse(strHours))
                    Return tmpDate
                End If

                Try

                    ' The length tests apply only when Val's reading equals what GetNumeric
                    ' returns for s. Otherwise, or if any CInt or CDate in here throws, control
                    ' drops past this Try to the separator-based checks.
                    If dbl = CDec(GetNumeric(s, True, False, False)) Then


                        ' Nine to eleven characters with no dash, slash or colon are a count of
                        ' seconds added to a fixed base date. That base is not marked local, so
                        ' ToLocalTime treats it as UTC and shifts the result into the machine's
                        ' zone.
                        If s.Count > 8 And s.Count < 12 And Not s.Contains("-") And Not s.Contains("/") And Not s.Contains(":") Then
                            Dim tmpDate As DateTime = CDate("[unreadable]")
                            tmpDate = tmpDate.AddSeconds(CDbl(dbl))
                            Return tmpDate.ToLocalTime

                        ElseIf s.Count > 14 And s.Count < 18 And Not s.Contains("/") And Not s.Contains(":") Then
                            ' Fifteen to seventeen characters are read the same way but as
                            ' milliseconds. A dash is allowed here, but a slash or colon is not.
                            Dim tmpDate As DateTime = CDate("[unreadable]")
                            tmpDate = tmpDate.AddMilliseconds(CDbl(dbl))
                            Return tmpDate.ToLocalTime

                        ElseIf s.Count = 8 Then
                            ' Eight digits are tried as year-month-day, then month-day-year, then
                            ' day-month-year, and the first reading with year 1901-2099, month
                            ' 1-12 and day 1-31 wins. Input starting 0315 gives year 315, which
                            ' fails, so the month-first reading takes month 03 and day 15. The day
                            ' check ignores month length, so an impossible day makes CDate throw,
                            ' and the Catch below absorbs it.
                            Dim tmpDate As DateTime
                            Dim intYear As Integer = CInt(Mid(s, 1, 4))
                            Dim intMonth As Integer = CInt(Mid(s, 5, 2))
                            Dim intDay As Integer = CInt(Mid(s, 7, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                tmpDate = CDate(intYear & "/" & intMonth & "/" & intDay)
                                Return tmpDate
                            End If

                            intYear = CInt(Mid(s, 5, 4))
                            ' Because month-first comes before day-first, leading pairs that are
                            ' both 12 or less, such as 0102, are read as month 1 and day 2.
                            intMonth = CInt(Mid(s, 1, 2))
                            intDay = CInt(Mid(s, 3, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                tmpDate = CDate(intYear & "/" & intMonth & "/" & intDay)
                                Return tmpDate
                            End If

                            ' Day-first is reached only when both earlier readings are out of
                            ' range. If it fails too, nothing is returned here and the text moves
                            ' on to the later checks.
                            intYear = CInt(Mid(s, 5, 4))
                            intMonth = CInt(Mid(s, 3, 2))
                            intDay = CInt(Mid(s, 1, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                tmpDate = CDate(intYear & "/" & intMonth & "/" & intDay)
                                Return tmpDate
                            End If

                        ElseIf s.Count = 12 Then
                            ' Twelve digits use the same three orderings for the first eight
                            ' characters. Characters 9-10 become the hour and 11-12 the minute in
                            ' the text given to CDate.
                            Dim intYear As Integer = CInt(Mid(s, 1, 4))
                            Dim intMonth As Integer = CInt(Mid(s, 5, 2))
                            Dim intDay As Integer = CInt(Mid(s, 7, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                            End If

                            intYear = CInt(Mid(s, 5, 4))
                            intMonth = CInt(Mid(s, 1, 2))
                            intDay = CInt(Mid(s, 3, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                            End If

                            intYear = CInt(Mid(s, 5, 4))
                            intMonth = CInt(Mid(s, 3, 2))
                            intDay = CInt(Mid(s, 1, 2))
                            If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                                Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                            End If
                        End If

                    End If

                Catch ex As Exception
                End Try


                ' Tested before the "T" and "Z" branch because "GMT" itself contains a T. CDate
                ' reads such text as UTC and gives the stated time in local time.
                If s.Contains("GMT") Then
                    Return CDate(s)

                ElseIf s.Contains("T") And s.Contains("Z") Then

                    Try
                        ' A 24-character stamp has fixed positions: year 1-4, month 6-7, day 9-10,
                        ' hour 12-13, minute 15-16, second 18-19 and milliseconds 21-23. The
                        ' fields are rejoined without the Z, so CDate returns the stated clock
                        ' time with no zone conversion.
                        If Len(s) = 24 Then
                            Dim intYear As Integer = CInt(Mid(s, 1, 4))
                            Dim intMonth As Integer = CInt(Mid(s, 6, 2))
                            Dim intDay As Integer = CInt(Mid(s, 9, 2))
                            Dim intHour As Integer = CInt(Mid(s, 12, 2))
                            Dim intMinute As Integer = CInt(Mid(s, 15, 2))
                            Dim intSecond As Integer = CInt(Mid(s, 18, 2))
                            Dim intMillisecond As Integer = CInt(Mid(s, 21, 3))
                            Return CDate(intYear.ToString("[unreadable]") & "/" & intMonth.ToString("[unreadable]") & "/" & intDay.ToString("[unreadable]") & " " & intHour.ToString("[unreadable]") & ":" & intMinute.ToString("[unreadable]") & ":" & intSecond.ToString("[unreadable]") & "." & intMillisecond.ToString("[unreadable]"))

                        ElseIf Len(s) = 20 Then
                            ' This is the same layout without fractional seconds. Any other length
                            ' leaves the branch with no result, and the final CDate on the
                            ' original value is tried.
                            Dim intYear As Integer = CInt(Mid(s, 1, 4))
                            Dim intMonth As Integer = CInt(Mid(s, 6, 2))
                            Dim intDay As Integer = CInt(Mid(s, 9, 2))
                            Dim intHour As Integer = CInt(Mid(s, 12, 2))
                            Dim intMinute As Integer = CInt(Mid(s, 15, 2))
                            Dim intSecond As Integer = CInt(Mid(s, 18, 2))
                            Return CDate(intYear.ToString("[unreadable]") & "/" & intMonth.ToString("[unreadable]") & "/" & intDay.ToString("[unreadable]") & " " & intHour.ToString("[unreadable]") & ":" & intMinute.ToString("[unreadable]") & ":" & intSecond.ToString("[unreadable]"))
                        End If
                    Catch ex As Exception
                    End Try


                ElseIf Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "").Count = 12 And s.Count > 12 Then


                    ' Slash, dash, dot, space and colon are stripped. This branch needs 12
                    ' characters left and a longer original, so YYYY-MM-DD hh:mm (16 characters)
                    ' lands here, while unseparated 12-character text never does.
                    s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")


                    ' Ambiguous layouts use the same year-first, month-first, day-first order. A
                    ' letter in a numeric position makes CInt throw, which sends control to the
                    ' final CDate.
                    Dim intYear As Integer = CInt(Mid(s, 1, 4))
                    Dim intMonth As Integer = CInt(Mid(s, 5, 2))
                    Dim intDay As Integer = CInt(Mid(s, 7, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 1, 2))
                    intDay = CInt(Mid(s, 3, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 3, 2))
                    intDay = CInt(Mid(s, 1, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2))
                    End If


                ElseIf Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "").Count = 14 And s.Count > 14 Then


                    ' Fourteen characters after stripping hold either seconds or an AM/PM marker
                    ' in the last two places. For example, MM/DD/YYYY hh:mm PM strips to
                    ' MMDDYYYYhhmmPM.
                    s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")


                    Dim intYear As Integer = CInt(Mid(s, 1, 4))
                    Dim intMonth As Integer = CInt(Mid(s, 5, 2))
                    Dim intDay As Integer = CInt(Mid(s, 7, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        ' A meridiem in the last two places is put after the minutes with a space.
                        ' Otherwise those two characters are used as seconds.
                        If UCase(Mid(s, 13, 2)) = "AM" _
                        Or Mid(s, 13, 2) = "PM" Then
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                        Else
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 1, 2))
                    intDay = CInt(Mid(s, 3, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        If UCase(Mid(s, 13, 2)) = "AM" _
                        Or Mid(s, 13, 2) = "PM" Then
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                        Else
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 3, 2))
                    intDay = CInt(Mid(s, 1, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        If UCase(Mid(s, 13, 2)) = "AM" _
                        Or Mid(s, 13, 2) = "PM" Then
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & " " & Mid(s, 13, 2))
                        Else
                            Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2))
                        End If
                    End If


                ElseIf Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "").Count = 16 And s.Count > 16 Then


                    ' Sixteen characters after stripping are read as date, hour, minute and second
                    ' plus a trailing two-character part, as in YYYY-MM-DD hh:mm:ss PM. That
                    ' trailing part goes to CDate after a space.
                    s = Replace(Replace(Replace(Replace(Replace(s, "/", ""), "-", ""), ".", ""), " ", ""), ":", "")


                    Dim intYear As Integer = CInt(Mid(s, 1, 4))
                    Dim intMonth As Integer = CInt(Mid(s, 5, 2))
                    Dim intDay As Integer = CInt(Mid(s, 7, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 1, 2))
                    intDay = CInt(Mid(s, 3, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                    End If

                    intYear = CInt(Mid(s, 5, 4))
                    intMonth = CInt(Mid(s, 3, 2))
                    intDay = CInt(Mid(s, 1, 2))
                    If intYear > 1900 And intYear < 2100 And intMonth > 0 And intMonth < 13 And intDay > 0 And intDay < 32 Then
                        Return CDate(intYear & "/" & intMonth & "/" & intDay & " " & Mid(s, 9, 2) & ":" & Mid(s, 11, 2) & ":" & Mid(s, 13, 2) & " " & Mid(s, 15, 2))
                    End If


                End If

            Catch ex As Exception
            End Try

            Try
                ' This is the last resort for anything no branch returned. It calls CDate on the
                ' original value, not the stripped s, using the current culture's rules, and a
                ' failure here returns Nothing.
                Return CDate(value)
            Catch ex As Exception
                Return Nothing
            End Try

        Catch ex As Exception
            ' Catches anything thrown by the early null, blank and type checks and again yields
            ' DateTime.MinValue.
            Return Nothing
        End Try
    End Function
End Module
End Namespace
