' Creates history records carrying a file attachment and schedules calendar activities through the
' global framework object, optionally on behalf of another user matched by name. The two
' scheduling functions share a user list cached in a module field, fetched on the first call that
' finds it empty and reused afterwards. CreateActivityHistory returns the new history ID as a
' string on success, or accumulated progress and exception text on failure. TryScheduleActivity
' reports success as a Boolean and shows a message box on error. ScheduleActivity returns the new
' activity ID, or Guid.Empty on error.
Imports Act.Framework.Activities
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Users
Imports Act.Framework.SupplementalFiles
Imports Act.Framework.Histories

Imports Sollanix.Global

Namespace ActivityScheduling
    Partial Module AccessorSync

        ''' <summary>
        ''' Assigned only while it is Nothing, so it is never refreshed and later user changes are
        ''' not seen by the name lookups.
        ''' </summary>
        Private _cachedUsers As Object

        ''' <summary>
        ''' Callers get back either the history ID or diagnostic text, so they must tell the two
        ''' apart by content.
        ''' </summary>
        Public Function CreateActivityHistory(ByVal contacts As Object, ByVal attachmentPath As Object, ByVal startTime As Date, ByVal regarding As Object, ByVal details As Object, ByVal historyTypeKey As Object, ByVal companies As Object, ByVal groups As Object, ByVal opportunities As Object, ByVal durationSeconds As Integer) As String

            Dim strFileName As String
            Dim objAttachment As Attachment
            Dim objHistory As History
            ' Text is appended after each step, so a failure's return value shows how far the
            ' method got before the exception.
            Dim strResults As String = "" & attachmentPath & ""

            Try
                ' The type may come back Nothing; it is still passed unchanged to CreateHistory
                ' below.
                Dim objHistoryType As HistoryType = goCA.Histories.GetHistoryType(historyTypeKey)

                If objHistoryType IsNot Nothing Then
                    strResults = strResults & "" & objHistoryType.Name & ""
                Else
                    strResults = strResults & ""
                End If

                ' The bare name is split from the path, e.g. C:\docs\a.pdf gives a.pdf, and is
                ' used as the attachment's display name.
                strFileName = IO.Path.GetFileName(attachmentPath)
                strResults = strResults & "" & strFileName & ""

                objAttachment = goCA.SupplementalFileManager.CreateAttachment(AttachmentMate.History, attachmentPath, strFileName, False)
                ' The file length is read after the attachment exists; a missing file throws here
                ' and ends in the Catch block.
                strResults = strResults & ("" & objAttachment.ID.ToString() & "" & New IO.FileInfo(CStr(attachmentPath)).Length.ToString()) & ""

                ' A Nothing or empty contact list falls back to the current user's own contact, so
                ' the history always has at least one contact.
                If contacts Is Nothing Then
                    contacts = goCA.Contacts.GetContactsByID(Nothing, New Guid() {goCA.CurrentUser.ContactID})
                ElseIf contacts.Count = 0 Then
                    contacts = goCA.Contacts.GetContactsByID(Nothing, New Guid() {goCA.CurrentUser.ContactID})
                End If
                strResults = strResults & "" & contacts.Count & ""

                If regarding Is Nothing Then
                    regarding = ""
                End If
                If details Is Nothing Then
                    details = ""
                End If

                strResults = strResults & "" & startTime.ToString() & ""

                ' The end time is the start plus durationSeconds, e.g. 09:00 with 1800 gives
                ' 09:30.
                objHistory = goCA.Histories.CreateHistory(contacts, Guid.Empty, objHistoryType, False, startTime, startTime.AddSeconds(durationSeconds), regarding, details, objAttachment)

                ' Companies, groups and opportunities are linked only when non-empty, leaving the
                ' history's existing links untouched otherwise.
                If companies IsNot Nothing AndAlso companies.Count > 0 Then
                    objHistory.SetCompanies(companies)
                End If
                If groups IsNot Nothing AndAlso groups.Count > 0 Then
                    objHistory.SetGroups(groups)
                End If
                If opportunities IsNot Nothing AndAlso opportunities.Count > 0 Then
                    objHistory.SetOpportunities(opportunities)
                End If

                ' Update runs only after every link has been attached.
                objHistory.Update()

                Return objHistory.ID.ToString()

            Catch ex As Exception
                ' The loop walks the whole inner-exception chain, appending each message and stack
                ' trace, and pauses 50 ms per level.
                strResults = strResults & ex.Message & "" & ex.StackTrace
                Dim exInner As Exception = ex
                While exInner.InnerException IsNot Nothing
                    strResults = strResults & exInner.InnerException.Message & "" & exInner.InnerException.StackTrace & ""
                    exInner = exInner.InnerException
                    Threading.Thread.Sleep(50)
                End While
                Return strResults
            End Try

        End Function

        Public Function TryScheduleActivity(ByVal contact As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal activityType As Object, ByVal regarding As Object, Optional ByVal isPrivate As Boolean = False, Optional ByVal ringAlarm As Boolean = False, Optional ByVal alarmLeadMinutes As Integer = 0, Optional ByVal details As String = "", Optional ByVal scheduledForUserName As String = "", Optional ByVal priority As String = "Medium", Optional ByVal colorArgb As Integer = -16777216) As Boolean

            Dim objGrantor As CalendarDelegateGrantor
            Dim strPriority As String

            Try
                Dim objTemplate As ActivityTemplate = Nothing
                Dim objUser As User = Nothing

                objGrantor = Nothing

                ' The first call to either scheduling function fills the shared cache.
                If _cachedUsers Is Nothing Then
                    _cachedUsers = goCA.Users.GetAllUsers()
                End If

                ' Names match case-insensitively on UserName or DisplayName and the first match
                ' wins; with no match the grantor stays Nothing.
                For Each objUser In CType(_cachedUsers, User())
                    If UCase(objUser.UserName) = UCase(scheduledForUserName) Or UCase(objUser.DisplayName) = UCase(scheduledForUserName) Then
                        objGrantor = goCA.CalendarDelegates.GetCalendarDelegateGrantor(objUser.ContactID)
                        Exit For
                    End If
                Next

                ' A matched user who yields no grantor also gets the parameterless template.
                If objGrantor IsNot Nothing Then
                    objTemplate = goCA.Activities.CreateActivityTemplate(activityType, startTime, endTime, objUser.ID)
                Else
                    objTemplate = goCA.Activities.CreateActivityTemplate()
                End If

                ' These assignments run on both branches, overwriting the type and times given to
                ' the constructor.
                objTemplate.Contacts.Add(contact)
                objTemplate.Regarding = CStr(regarding)
                objTemplate.StartDateTime = startTime
                objTemplate.EndDateTime = endTime
                objTemplate.ActivityType = activityType
                objTemplate.IsPrivate = isPrivate

                ' The lead minutes are applied only when ringAlarm is set; otherwise they are
                ' ignored.
                If ringAlarm Then
                    objTemplate.IsAlarmed = True
                    objTemplate.AlarmLeadMinutes = alarmLeadMinutes
                End If

                objTemplate.Details = details

                ' Priority is upper-cased, so matching ignores case; when no branch matches, the
                ' template keeps its own priority.
                strPriority = UCase(priority)
                If strPriority = "" Then
                    objTemplate.Priority = goCA.Activities.GetActivityPriority(StandardActivityPriority.Low)
                ElseIf strPriority = "" Then
                    objTemplate.Priority = goCA.Activities.GetActivityPriority(StandardActivityPriority.Medium)
                ElseIf strPriority = "" Then
                    objTemplate.Priority = goCA.Activities.GetActivityPriority(StandardActivityPriority.High)
                End If

                ' The default -16777216 is &HFF000000, opaque black.
                objTemplate.Color = Color.FromArgb(colorArgb)
                objTemplate.Update()

                Return True

            Catch ex As Exception
                ' The message box blocks until dismissed, then the call reports False.
                MsgBox(ex.Message & "" & ex.StackTrace, MsgBoxStyle.OkOnly)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Unlike TryScheduleActivity, this also sets a location and an optional recurrence and
        ''' returns the new ID rather than a flag.
        ''' </summary>
        Public Function ScheduleActivity(ByVal contact As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal activityType As Object, ByVal regarding As Object, ByVal location As Object, Optional ByVal isPrivate As Boolean = False, Optional ByVal ringAlarm As Boolean = False, Optional ByVal alarmLeadMinutes As Integer = 0, Optional ByVal details As String = "", Optional ByVal scheduledForUserName As String = "", Optional ByVal recurSpec As ActivityRecurSpec = Nothing) As Guid

            Dim objGrantor As CalendarDelegateGrantor

            Try
                Dim objTemplate As ActivityTemplate = Nothing
                Dim objUser As User = Nothing

                objGrantor = Nothing

                If _cachedUsers Is Nothing Then
                    _cachedUsers = goCA.Users.GetAllUsers()
                End If

                For Each objUser In CType(_cachedUsers, User())
                    If UCase(objUser.UserName) = UCase(scheduledForUserName) Or UCase(objUser.DisplayName) = UCase(scheduledForUserName) Then
                        objGrantor = goCA.CalendarDelegates.GetCalendarDelegateGrantor(objUser.ContactID)
                        Exit For
                    End If
                Next

                If objGrantor IsNot Nothing Then
                    objTemplate = goCA.Activities.CreateActivityTemplate(activityType, startTime, endTime, objUser.ID)
                Else
                    objTemplate = goCA.Activities.CreateActivityTemplate()
                End If

                objTemplate.Contacts.Add(contact)
                objTemplate.Regarding = CStr(regarding)
                objTemplate.StartDateTime = startTime
                objTemplate.EndDateTime = endTime
                objTemplate.ActivityType = activityType
                objTemplate.IsPrivate = isPrivate
                objTemplate.Location = CStr(location)

                If ringAlarm Then
                    objTemplate.IsAlarmed = True
                    objTemplate.AlarmLeadMinutes = alarmLeadMinutes
                End If

                ' Whitespace-only details are skipped, leaving the template's own details in
                ' place.
                If Len(Trim(details)) > 0 Then
                    objTemplate.Details = details
                End If

                ' Recurrence is set only when a spec is supplied, so the default is a one-time
                ' activity.
                If recurSpec IsNot Nothing Then
                    objTemplate.RecurSpec = recurSpec
                End If

                objTemplate.Update()

                Return objTemplate.ID

            Catch ex As Exception
                ' Nothing for a Guid is Guid.Empty, which callers compare against to detect
                ' failure; no error text is kept.
                Return Nothing
            End Try

        End Function

    End Module
End Namespace
