' Builds and saves calendar activities through the framework's activity manager. TryCreateActivity
' fills one activity template in a fixed order: an optional attachment (the file itself or a
' generated shortcut to it), then notes, times, type and follow-up settings. It then works out the
' owner from the delegate arguments, merges any extra contacts and resolves scheduled-by and
' scheduled-for grantors against a user list cached in module state, then saves. Any failure
' inside that sequence is shown in a message box and reported as False. BuildActivity either
' gathers the ids of every linked record into one text when a follow-up is requested, or passes
' its other arguments to CreateActivityRecord and returns that result.
Imports Act.Framework
Imports Act.Framework.ConnectionManagement
Imports Act.Framework.Contacts
Imports Act.Framework.Accounts
Imports Act.Framework.Users
Imports Act.Framework.Security
Imports Act.Framework.References
Imports Act.Framework.Opportunities
Imports Act.Framework.Activities
Imports Act.Framework.Lookups
Imports Act.Framework.Products
Imports Act.Framework.CalendarDelegates
Imports Act.Framework.Groups
Imports Act.Framework.Documents
Imports Act.Framework.SupplementalFiles

Namespace ActivityScheduling
Partial Module AccessorSync
#Region " Variables "
    ''' <summary>
    ''' Late-bound object reached only through CallByName, with member names chosen at run time; it
    ''' produces the shortcut object and the values assigned to the shortcut's properties.
    ''' </summary>
    Private _shortcutFactory As Object
#End Region

#Region " User Functions "

    ''' <summary>
    ''' Returns True once the template is saved and False when any step inside the Try throws. The
    ''' delegateFor, grantorDelegate and grantor arguments decide the scheduled-by owner.
    ''' scheduledForUserName decides the scheduled-for user.
    ''' </summary>
    Public Function TryCreateActivity(ByVal contactIds As Object, ByVal regardingIds As Object, ByVal userIds As Object, _
                               ByVal startDate As DateTime, ByVal dueDate As DateTime, ByVal subject As Object, _
                                ByVal notes As Object, Optional ByVal autogenFollowup As Boolean = False, _
                                Optional ByVal autoNoSkipWeekend As Boolean = False, Optional ByVal autoNextDays As Integer = 0, _
                                Optional ByVal attachFileName As String = "", Optional ByVal scheduledForUserName As String = "", _
                                Optional ByVal delegateFor As String = "", Optional ByVal useLastConnectedPC As Boolean = False, _
                                Optional ByVal followupNotes As String = "", Optional ByVal priority As String = "Low", Optional ByVal grantorDelegate As Act.Framework.Users.User = Nothing, _
                                Optional ByVal grantor As Act.Framework.Users.User = Nothing, Optional ByVal OpportunityList As Act.Framework.Opportunities.OpportunityList = Nothing, Optional ByVal attachFromAttachmentIdWithFileName As String = "") As Boolean
        Dim result As Boolean
        ' The template is created outside the Try, so a failure here reaches the caller instead of
        ' the message box below.
        Dim template As Act.Framework.Activities.ActivityTemplate = CType(CreateActivityTemplate(GetActivityManager(GetFramework())), Act.Framework.Activities.ActivityTemplate)
        Try
            Dim attachment As Act.Framework.SupplementalFiles.Attachment = Nothing
            Dim shortcutPath As String = ""
            Dim delegateGrantor As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
            Dim ownerGrantor As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
            Dim ownerName As String
            Dim activityPriority As Act.Framework.Activities.ActivityPriority
            Dim delegateUserId As Guid
            Dim shortcut As Object

            ' An empty attachFromAttachmentIdWithFileName skips attachment handling entirely.
            If GetLength(attachFromAttachmentIdWithFileName) > 0 Then
                ' A path that exists as a file is attached directly. Otherwise a shortcut file is
                ' written in the work folder and that shortcut is attached instead.
                If FileExists(attachFromAttachmentIdWithFileName) Then
                    attachment = CType(CreateAttachment(GetAttachmentManager(GetFramework()), CType(2, Act.Framework.SupplementalFiles.AttachmentMate), attachFromAttachmentIdWithFileName, GetFileName(attachFromAttachmentIdWithFileName), False), Act.Framework.SupplementalFiles.Attachment)
                Else
                    shortcut = Nothing
                    ' The shortcut name is the source file name with its extension replaced by
                    ' decoded text. For "a.txt" it becomes "a" plus that text, placed after the
                    ' work folder and a separator.
                    shortcutPath = CStr(GetWorkFolder() & DecodeText(4226) & ReplaceText(GetFileName(attachFromAttachmentIdWithFileName), GetExtension(attachFromAttachmentIdWithFileName), DecodeText(4232)))
                    shortcutPath = CStr(ReplaceText(shortcutPath, DecodeText(4242), DecodeText(4226)))
                    ' When the built path starts with the separator text, a second copy of it is
                    ' put in front.
                    If MidText(shortcutPath, 1, 1) = DecodeText(4226) Then
                        shortcutPath = DecodeText(4226) & shortcutPath
                    End If
                    ' The factory returns a shortcut object for shortcutPath. Two properties are
                    ' then filled from factory values built from the source path and from its
                    ' directory.
                    shortcut = CallByName(_shortcutFactory, DecodeText(4250), CallType.Get, shortcutPath)
                    CallByName(shortcut, DecodeText(4282), CallType.Let, CallByName(_shortcutFactory, DecodeText(4306), CallType.Get, attachFromAttachmentIdWithFileName))
                    CallByName(shortcut, DecodeText(4358), CallType.Let, CallByName(_shortcutFactory, DecodeText(4306), CallType.Get, GetDirectoryName(attachFromAttachmentIdWithFileName)))
                    ' This property is set to the literal 4, and the following method call is made
                    ' before the shortcut path is attached.
                    CallByName(shortcut, DecodeText(4394), CallType.Let, 4)
                    CallByName(shortcut, DecodeText(4420), CallType.Method)
                    attachment = CType(CreateAttachment(GetAttachmentManager(GetFramework()), CType(2, Act.Framework.SupplementalFiles.AttachmentMate), shortcutPath, GetFileName(shortcutPath), False), Act.Framework.SupplementalFiles.Attachment)
                End If
                ' A Nothing result from CreateAttachment leaves the template without an attachment
                ' rather than failing.
                If attachment IsNot Nothing Then
                    AddAttachment(template, attachment)
                End If
            End If

            SetNotes(template, CStr(notes))
            SetStartTime(template, startDate)
            SetEndTime(template, dueDate)
            ' subject is passed as the activity type. If the template then reports no type, the
            ' standard type 2 is used so the template always carries one.
            SetActivityType(template, subject)
            If GetActivityType(template) Is Nothing Then
                SetActivityType(template, GetStandardActivityType(GetActivityManager(GetFramework()), CType(2, Act.Framework.Activities.StandardActivityType)))
            End If
            SetAutoFollowup(template, autogenFollowup)
            ' The next-days count is applied only together with the no-skip-weekend flag;
            ' autoNextDays is ignored when the flag is False.
            If autoNoSkipWeekend Then
                SetNoSkipWeekend(template, True)
                SetNextDays(template, autoNextDays)
            End If

            delegateGrantor = Nothing
            ownerGrantor = Nothing
            ownerName = ""
            ' Without grantorDelegate, the owner name is resolved from the delegateFor text. With
            ' it, the owner is simply that user's name.
            If grantorDelegate Is Nothing Then
                Dim nameParts As String()
                ' A failed lookup is swallowed and leaves ownerName empty, which drives the
                ' fallback chain below.
                Try
                    ownerName = CStr(GetUserName(FindUser(GetUserManager(GetFramework()), delegateFor)))
                Catch ex As Exception
                End Try
                nameParts = Nothing
                If GetLength(ownerName) < 1 Then
                    ' When delegateFor holds several entries, only the first is the owner. The
                    ' rest are treated as extra contacts after the owner is set. For example,
                    ' splitting on ';' into three parts gives one owner and two contact entries.
                    If ContainsText(delegateFor, DecodeText(5436)) Then
                        nameParts = CType(SplitText(delegateFor, New Char() {";"c}), String())
                        ownerName = nameParts(0)
                    ElseIf ContainsText(delegateFor, DecodeText(5442)) Then
                        nameParts = CType(SplitText(delegateFor, New Char() {","c}), String())
                        ownerName = nameParts(0)
                    Else
                        ownerName = delegateFor
                    End If
                    ' The owner name falls back in order: lookup by the first part, lookup by key,
                    ' lookup by the whole delegateFor text, and finally the current user. Each
                    ' step runs only if the previous one threw.
                    Try
                        ownerName = CStr(GetUserName(FindUser(GetUserManager(GetFramework()), ownerName)))
                    Catch ex As Exception
                        Try
                            ownerName = CStr(GetUserName(FindUserByKey(ownerName)))
                        Catch ex2 As Exception
                            Try
                                ownerName = CStr(GetUserName(FindUser(GetUserManager(GetFramework()), delegateFor)))
                            Catch ex3 As Exception
                                GetCurrentUser(GetFramework())
                                ownerName = CStr(GetUserName(GetCurrentUser(GetFramework())))
                            End Try
                        End Try
                    End Try
                End If
                ' delegateFor is overwritten with the resolved owner. nameParts stays Nothing when
                ' the first lookup succeeded, so in that case no extra contacts are added.
                delegateFor = ownerName
                If nameParts IsNot Nothing AndAlso nameParts.Length > 1 Then
                    Dim contacts As New List(Of Act.Framework.Contacts.Contact)()
                    Dim contactGuids As List(Of Guid)
                    ' Each part after the first is matched against every user by trimmed,
                    ' lower-cased display name, user id text or linked contact name. The first
                    ' match adds that user's contact.
                    For i As Integer = 1 To nameParts.Length - 1
                        Dim found As Boolean = False
                        For j As Integer = 0 To CType(GetAllUsers(GetUserManager(GetFramework())), Array).Length - 1
                            Dim userContact As Act.Framework.Contacts.Contact = CType(GetItem(GetContactsByID(GetContactManager(GetFramework()), Nothing, New Guid() {GetContactId(CType(GetAllUsers(GetUserManager(GetFramework())), Object())(j))}), 0), Act.Framework.Contacts.Contact)
                            If LowerText(TrimText(GetDisplayName(CType(GetAllUsers(GetUserManager(GetFramework())), Object())(j)))) = LowerText(TrimText(nameParts(i))) Or _
                               LowerText(GetUserId(CType(GetAllUsers(GetUserManager(GetFramework())), Object())(j)).ToString()) = LowerText(TrimText(nameParts(i))) Or _
                               LowerText(TrimText(GetContactName(userContact))) = LowerText(TrimText(nameParts(i))) Then
                                contacts.Add(userContact)
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            ' An unmatched part is looked up as a contact by field with operator
                            ' 3. If that finds nothing, the part is parsed as a Guid, and a parse
                            ' or lookup failure leaves it unresolved and skipped.
                            Dim contact As Act.Framework.Contacts.Contact = FindContactByField(DecodeText(1648), TrimText(nameParts(i)), CType(3, Act.Framework.Lookups.OperatorEnum))
                            If contact Is Nothing Then
                                Try
                                    contact = CType(GetItem(GetContactsByID(GetContactManager(GetFramework()), Nothing, New Guid() {New Guid(nameParts(i))}), 0), Act.Framework.Contacts.Contact)
                                Catch ex As Exception
                                    contact = Nothing
                                End Try
                            End If
                            If contact IsNot Nothing Then
                                contacts.Add(contact)
                            End If
                        End If
                    Next
                    ' The merged list keeps the caller's contacts first and appends the resolved
                    ' extra contacts in part order. contactIds is then replaced by a fresh lookup
                    ' of all of them.
                    contactGuids = New List(Of Guid)()
                    For i As Integer = 0 To GetCount(contactIds) - 1
                        contactGuids.Add(GetId(GetItem(contactIds, i)))
                    Next
                    For i As Integer = 0 To contacts.Count - 1
                        contactGuids.Add(GetId(contacts(i)))
                    Next
                    contactIds = GetContactsByID(GetContactManager(GetFramework()), Nothing, contactGuids.ToArray())
                End If
            Else
                ownerName = CStr(GetUserName(grantorDelegate))
            End If

            ' A Nothing contactIds adds no contacts here, which leaves room for the default
            ' contact added before saving.
            If contactIds IsNot Nothing Then
                For i As Integer = 0 To GetCount(contactIds) - 1
                    AddContact(GetTemplateContacts(template), GetItem(contactIds, i))
                Next
            End If

            ' The priority is looked up by its text, "Low" by default. A lookup that returns
            ' Nothing leaves the template's priority unchanged further down.
            activityPriority = CType(GetPriority(GetActivityManager(GetFramework()), priority), Act.Framework.Activities.ActivityPriority)
            delegateUserId = Nothing
            ' The user list is loaded only while the module-level cache is empty, so later calls
            ' reuse the list from the first load.
            If _cachedUsers Is Nothing Then
                _cachedUsers = GetAllUsers(GetUserManager(GetFramework()))
            End If
            ' Without an explicit grantor, the scheduled-for grantor comes from
            ' scheduledForUserName and the scheduled-by grantor from ownerName. Both use the first
            ' cached user whose name or display name matches.
            If grantor Is Nothing Then
                For i As Integer = 0 To CType(_cachedUsers, Array).Length - 1
                    ' The delegate is the first cached user whose user name or display name equals
                    ' scheduledForUserName, trimmed and case-insensitive.
                    If LowerText(TrimText(GetUserName(CType(_cachedUsers, Object())(i)))) = LowerText(TrimText(scheduledForUserName)) Or _
                       LowerText(TrimText(GetDisplayName(CType(_cachedUsers, Object())(i)))) = LowerText(TrimText(scheduledForUserName)) Then
                        delegateGrantor = CType(GetGrantor(GetCalendarDelegateManager(GetFramework()), GetUserId(CType(_cachedUsers, Object())(i))), Act.Framework.CalendarDelegates.CalendarDelegateGrantor)
                        delegateUserId = GetUserId(CType(_cachedUsers, Object())(i))
                        Exit For
                    End If
                Next
                ' The owner is matched the same way, trimmed and case-insensitive, and an owner
                ' name matching no cached user leaves ownerGrantor as Nothing.
                For i As Integer = 0 To CType(_cachedUsers, Array).Length - 1
                    If LowerText(TrimText(GetUserName(CType(_cachedUsers, Object())(i)))) = LowerText(TrimText(ownerName)) Or _
                       LowerText(TrimText(GetDisplayName(CType(_cachedUsers, Object())(i)))) = LowerText(TrimText(ownerName)) Then
                        ownerGrantor = CType(GetGrantor(GetCalendarDelegateManager(GetFramework()), GetUserId(CType(_cachedUsers, Object())(i))), Act.Framework.CalendarDelegates.CalendarDelegateGrantor)
                        Exit For
                    End If
                Next
            Else
                ' With an explicit grantor, delegateGrantor stays Nothing, so the scheduled-for
                ' step below is not taken.
                delegateUserId = GetUserId(grantor)
                ownerGrantor = CType(GetGrantor(GetCalendarDelegateManager(GetFramework()), GetUserId(grantor)), Act.Framework.CalendarDelegates.CalendarDelegateGrantor)
            End If

            If ownerGrantor IsNot Nothing Then
                SetScheduledBy(template, ownerGrantor)
            End If
            ' Scheduled-for is set only when a delegate grantor was matched by name, and a failure
            ' while setting it is ignored, so the save still proceeds.
            If delegateGrantor IsNot Nothing Then
                Try
                    SetScheduledFor(template, delegateUserId)
                Catch ex As Exception
                End Try
            End If
            If activityPriority IsNot Nothing Then
                SetPriority(template, activityPriority)
            End If
            SetFollowupNotes(template, followupNotes)
            SetUseLastConnectedPC(template, useLastConnectedPC)
            ' Users and regarding records are set only when supplied, leaving the template's own
            ' values otherwise.
            If userIds IsNot Nothing Then
                SetUsers(template, userIds)
            End If
            If regardingIds IsNot Nothing Then
                SetRegarding(template, regardingIds)
            End If
            ' The opportunity list is attached through a late-bound call. Any error from that call
            ' is swallowed so the rest of the template still saves.
            Try
                If OpportunityList IsNot Nothing Then
                    CallByName(template, DecodeText(5016), CallType.Method, OpportunityList)
                End If
            Catch ex As Exception
            End Try
            SetAttachFileName(template, attachFileName)
            Try
                GetCount(userIds)
            Catch ex As Exception
            End Try
            Try
                GetCount(regardingIds)
            Catch ex As Exception
            End Try
            ' An activity is never saved without a contact. If none were added, the owner
            ' grantor's contact is used, or the current user's contact when no owner grantor was
            ' resolved.
            If GetCollectionCount(GetTemplateContacts(template)) = 0 Then
                If ownerGrantor IsNot Nothing Then
                    AddContact(GetTemplateContacts(template), GetItem(GetContactsByID(GetContactManager(GetFramework()), Nothing, New Guid() {GetGrantorContactId(ownerGrantor)}), 0))
                Else
                    AddContact(GetTemplateContacts(template), GetItem(GetContactsByID(GetContactManager(GetFramework()), Nothing, New Guid() {GetContactId(GetCurrentUser(GetFramework()))}), 0))
                End If
            End If
            ' Saving is the last step, so an exception anywhere earlier in the Try leaves nothing
            ' saved.
            SaveTemplate(template)
            result = True
        Catch ex As Exception
            ' The message shows the exception text and stack trace between decoded labels, then
            ' the function reports False.
            MsgBox(DecodeText(5448) & GetMessage(ex) & DecodeText(4946) & GetStackTrace(ex), MsgBoxStyle.OkOnly)
            result = False
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns the activity from CreateActivityRecord when autogenFollowup is False. When it is
    ''' True, activity is never assigned here, so Nothing is returned.
    ''' </summary>
    Public Function BuildActivity(ByVal contactIds As Object, ByVal regardingIds As Object, ByVal userIds As Object, _
                               ByVal startDate As DateTime, ByVal dueDate As DateTime, ByVal subject As Object, _
                                ByVal notes As Object, ByVal autogenFollowup As Boolean, Optional ByVal foNoSkipWeekend As Boolean = False, _
                                Optional ByVal foNextDays As Boolean = False, Optional ByVal foCount As Integer = 0, _
                                Optional ByVal attachFileName As String = "", Optional ByVal scheduledForUserName As String = "", _
                                Optional ByVal activityDelegate As String = "", Optional ByVal useLastConnectedPC As Boolean = False, _
                                Optional ByVal followupNotes As String = "", Optional ByVal priority As String = "Low", Optional ByVal grantorDelegate As Act.Framework.Users.User = Nothing, _
                                Optional ByVal grantor As Act.Framework.Users.User = Nothing, Optional ByVal OpportunityList As Act.Framework.Opportunities.OpportunityList = Nothing, Optional ByVal attachFromAttachmentIdWithFileName As String = "") As Act.Framework.Activities.Activity
        Dim activity As Act.Framework.Activities.Activity = Nothing
        ' Each linked record id is added to one text. A separator goes before every id except the
        ' first, and each id is wrapped in the same decoded text on both sides.
        If autogenFollowup Then
            Dim ids As New System.Text.StringBuilder()
            If contactIds IsNot Nothing Then
                For i As Integer = 0 To GetCount(contactIds) - 1
                    If ids.Length > 0 Then
                        ids.Append(DecodeText(5548))
                    End If
                    ids.Append(DecodeText(5556) & GetId(GetItem(contactIds, i)).ToString() & DecodeText(5556))
                Next
            End If
            If regardingIds IsNot Nothing Then
                For i As Integer = 0 To GetCount(regardingIds) - 1
                    If ids.Length > 0 Then
                        ids.Append(DecodeText(5548))
                    End If
                    ids.Append(DecodeText(5556) & GetId(GetRegardingItem(regardingIds, i)).ToString() & DecodeText(5556))
                Next
            End If
            If userIds IsNot Nothing Then
                For i As Integer = 0 To GetCount(userIds) - 1
                    If ids.Length > 0 Then
                        ids.Append(DecodeText(5548))
                    End If
                    ids.Append(DecodeText(5556) & GetId(GetUserItem(userIds, i)).ToString() & DecodeText(5556))
                Next
            End If
            If OpportunityList IsNot Nothing Then
                For i As Integer = 0 To GetCount(OpportunityList) - 1
                    If ids.Length > 0 Then
                        ids.Append(DecodeText(5548))
                    End If
                    ids.Append(DecodeText(5556) & GetOpportunityId(GetOpportunityItem(OpportunityList, i)).ToString() & DecodeText(5556))
                Next
            End If
            Dim query As String = DecodeText(5562) & DecodeText(5666) & ids.ToString() & DecodeText(5798) & DecodeText(5808) & _
                                  DecodeText(5826) & ids.ToString() & DecodeText(5798) & DecodeText(5808) & _
                                  DecodeText(5958) & ids.ToString() & DecodeText(5798) & DecodeText(5808) & _
                                  DecodeText(6082) & ids.ToString() & DecodeText(5798) & DecodeText(6230)
        Else
            ' Every argument after notes is passed on in order, and autogenFollowup is not
            ' forwarded because this branch runs only when it is False.
            activity = CreateActivityRecord(contactIds, regardingIds, userIds, _
                                startDate, dueDate, subject, _
                                notes, foNoSkipWeekend, foNextDays, foCount, _
                                attachFileName, scheduledForUserName, _
                                activityDelegate, useLastConnectedPC, _
                                followupNotes, priority, grantorDelegate, grantor, OpportunityList, attachFromAttachmentIdWithFileName)
        End If
        Return activity
    End Function


#End Region

End Module
End Namespace
