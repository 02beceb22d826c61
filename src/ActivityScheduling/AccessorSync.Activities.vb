Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ' ---------------- AccessorSync.ActivityCreation (activity template wrappers) ----------------

        ''' <summary>The template TryCreateActivity saved last; CreateActivityRecord returns it.</summary>
        Private _lastSavedTemplate As Act.Framework.Activities.ActivityTemplate

        ''' <summary>
        ''' Member access on an Object parameter is late bound and resolved at run time on whatever
        ''' object is passed, so a missing member fails only when it is reached.
        ''' </summary>
        Public Function GetActivityManager(ByVal framework As Object) As Object
            Return framework.Activities
        End Function
        ''' <summary>
        ''' Each call makes a new, empty template. TryCreateActivity fills it, and nothing is stored
        ''' until SaveTemplate runs.
        ''' </summary>
        Public Function CreateActivityTemplate(ByVal activityManager As Object) As Object
            Return activityManager.CreateActivityTemplate()
        End Function
        Public Function GetLength(ByVal text As Object) As Integer
            ' Len gives 0 for both Nothing and "". Callers use GetLength > 0 as their test for a
            ' non-empty value.
            Return Len(text)
        End Function
        Public Function FileExists(ByVal path As Object) As Boolean
            ' File.Exists returns False instead of throwing for an empty or malformed path. Such a
            ' path therefore goes to TryCreateActivity's shortcut branch, not to its error
            ' message.
            Return IO.File.Exists(CStr(path))
        End Function
        Public Function CreateAttachment(ByVal attachmentManager As Object, ByVal mate As Act.Framework.SupplementalFiles.AttachmentMate, ByVal path As Object, ByVal displayName As Object, ByVal flag As Boolean) As Object
            ' The mate, path, display name and flag pass through unchanged. TryCreateActivity
            ' passes mate 2 and flag False in both of its branches.
            Return attachmentManager.CreateAttachment(mate, CStr(path), CStr(displayName), flag)
        End Function
        Public Function GetAttachmentManager(ByVal framework As Object) As Object
            Return framework.SupplementalFileManager
        End Function
        Public Function GetFileName(ByVal path As Object) As Object
            Return IO.Path.GetFileName(CStr(path))
        End Function
        ''' <summary>The folder for files made on the way (the temp folder, as AccessorSync.ActivityLogging.vb uses).</summary>
        Public Function GetWorkFolder() As Object
            Return IO.Path.GetTempPath()
        End Function
        Public Function ReplaceText(ByVal text As Object, ByVal find As Object, ByVal replacement As Object) As Object
            ' Replace changes every occurrence. For "pdf.pdf" with find "pdf", both parts are
            ' replaced. An empty find text returns the input unchanged, so a file with no
            ' extension keeps its name.
            Return Replace(CStr(text), CStr(find), CStr(replacement))
        End Function
        ''' <summary>The file's extension without its dot.</summary>
        Public Function GetExtension(ByVal path As Object) As Object
            ' Mid from position 2 drops the leading dot: "report.pdf" gives ".pdf", then "pdf". A
            ' name with no extension gives "", and Mid of "" is "".
            Return Mid(IO.Path.GetExtension(CStr(path)), 2)
        End Function
        Public Function MidText(ByVal text As Object, ByVal start As Integer, ByVal length As Integer) As Object
            ' Positions start at 1. MidText(text, 1, 1) is the first character, and a start past
            ' the end gives "" rather than an error.
            Return Mid(CStr(text), start, length)
        End Function
        Public Function GetDirectoryName(ByVal path As Object) As Object
            Return IO.Path.GetDirectoryName(CStr(path))
        End Function
        Public Sub AddAttachment(ByVal template As Object, ByVal attachment As Object)
            template.Attachment = attachment
        End Sub
        Public Sub SetNotes(ByVal template As Object, ByVal notes As String)
            template.Details = notes
        End Sub
        Public Sub SetStartTime(ByVal template As Object, ByVal value As Date)
            template.StartDateTime = value
        End Sub
        Public Sub SetEndTime(ByVal template As Object, ByVal value As Date)
            template.EndDateTime = value
        End Sub
        Public Sub SetActivityType(ByVal template As Object, ByVal activityType As Object)
            ' Whatever subject holds is assigned as the type as it is. TryCreateActivity reads the
            ' property back and, when it is Nothing, falls back to a standard type.
            template.ActivityType = activityType
        End Sub
        Public Function GetActivityType(ByVal template As Object) As Object
            Return template.ActivityType
        End Function
        Public Function GetStandardActivityType(ByVal activityManager As Object, ByVal kind As Act.Framework.Activities.StandardActivityType) As Object
            Return activityManager.GetActivityType(kind)
        End Function
        Public Sub SetAutoFollowup(ByVal template As Object, ByVal value As Boolean)
            template.AutoFollowup = value
        End Sub
        Public Sub SetNoSkipWeekend(ByVal template As Object, ByVal value As Boolean)
            template.NoSkipWeekend = value
        End Sub
        Public Sub SetNextDays(ByVal template As Object, ByVal days As Integer)
            template.NextDays = days
        End Sub
        Public Function GetUserName(ByVal user As Object) As Object
            Return user.UserName
        End Function
        ''' <summary>The user of that user name (any case); throws when there is none.</summary>
        Public Function FindUser(ByVal userManager As Object, ByVal name As Object) As Object
            For Each user As Act.Framework.Users.User In GetAllUsers(userManager)
                ' The first user whose user name matches wins, in GetAllUsers order.
                ' TryCreateActivity relies on the throw below to move on to its next fallback.
                If String.Equals(user.UserName, CStr(name), StringComparison.OrdinalIgnoreCase) Then Return user
            Next
            Throw New ArgumentException("No user is named " & CStr(name) & ".")
        End Function
        Public Function GetUserManager(ByVal framework As Object) As Object
            Return framework.Users
        End Function
        Public Function ContainsText(ByVal text As Object, ByVal find As Object) As Boolean
            ' InStr counts from 1 and gives 0 when the text is absent. ContainsText("Ann;Bob",
            ' ";") finds position 4 and returns True.
            Return InStr(CStr(text), CStr(find)) > 0
        End Function
        Public Function SplitText(ByVal text As Object, ByVal separators As Char()) As Object
            ' Split keeps empty entries. "Ann;;Bob" split on ';' gives "Ann", "" and "Bob", so the
            ' empty middle entry is also tried as a contact.
            Return CStr(text).Split(separators)
        End Function
        ''' <summary>The user whose key (user ID) is this text, in any case; throws when there is none.</summary>
        Public Function FindUserByKey(ByVal key As Object) As Object
            ' Unlike FindUser, this fetches the user manager itself through GetFramework. The key
            ' must equal the text form of a user's ID, apart from case.
            For Each user As Act.Framework.Users.User In GetAllUsers(GetUserManager(GetFramework()))
                If String.Equals(user.ID.ToString(), CStr(key), StringComparison.OrdinalIgnoreCase) Then Return user
            Next
            Throw New ArgumentException("No user has the key " & CStr(key) & ".")
        End Function
        Public Function GetCurrentUser(ByVal framework As Object) As Object
            ' The current user is TryCreateActivity's last fallback for the owner name and for the
            ' contact added to a template that has none.
            Return framework.CurrentUser
        End Function
        Public Function GetAllUsers(ByVal userManager As Object) As Object
            ' Each call asks the manager again. Only the list kept in _cachedUsers stays as it was
            ' first read.
            Return userManager.GetAllUsers()
        End Function
        Public Function GetItem(ByVal list As Object, ByVal index As Integer) As Object
            ' Indexing is late bound through the list's default property. TryCreateActivity takes
            ' item 0 of GetContactsByID results, so an id that finds no contact can fail here
            ' inside its Try blocks.
            Return list(index)
        End Function
        Public Function GetContactsByID(ByVal contactManager As Object, ByVal sort As Object, ByVal ids As Guid()) As Object
            ' Every caller shown passes Nothing for sort and a Guid array. The result is read by
            ' position through GetItem.
            Return contactManager.GetContactsByID(sort, ids)
        End Function
        Public Function GetContactManager(ByVal framework As Object) As Object
            Return framework.Contacts
        End Function
        Public Function GetContactId(ByVal user As Object) As Object
            Return user.ContactID
        End Function
        Public Function LowerText(ByVal text As Object) As Object
            Return LCase(CStr(text))
        End Function
        Public Function TrimText(ByVal text As Object) As Object
            ' Names are compared as LowerText(TrimText(x)) on both sides, so " Ann " and "ann"
            ' count as equal.
            Return Trim(CStr(text))
        End Function
        Public Function GetDisplayName(ByVal user As Object) As Object
            Return user.DisplayName
        End Function
        Public Function GetUserId(ByVal user As Object) As Object
            Return user.ID
        End Function
        Public Function GetContactName(ByVal contact As Object) As Object
            Return contact.FullName
        End Function
        ''' <summary>The first contact FilterContacts finds; Nothing when it finds none.</summary>
        Public Function FindContactByField(ByVal fieldName As Object, ByVal value As Object, ByVal op As Act.Framework.Lookups.OperatorEnum) As Act.Framework.Contacts.Contact
            Dim found As Act.Framework.Contacts.ContactList = FilterContacts(fieldName, value, op)
            ' A Nothing result and an empty list both give Nothing. When several contacts match,
            ' only the first is used.
            If found Is Nothing OrElse found.Count = 0 Then Return Nothing
            Return found(0)
        End Function
        Public Function GetCount(ByVal list As Object) As Integer
            ' Count is read late bound, so a Nothing list throws here. TryCreateActivity wraps its
            ' lone GetCount calls on userIds and regardingIds in Try blocks for this reason.
            Return list.Count
        End Function
        Public Function GetId(ByVal item As Object) As Object
            Return item.ID
        End Function
        Public Sub AddContact(ByVal contacts As Object, ByVal contact As Object)
            ' TryCreateActivity passes the collection from GetTemplateContacts, so each contact is
            ' added before Save.
            contacts.Add(contact)
        End Sub
        Public Function GetTemplateContacts(ByVal template As Object) As Object
            Return template.Contacts
        End Function
        Public Function GetPriority(ByVal activityManager As Object, ByVal priorityName As Object) As Object
            ' The priority text is passed as given, with no trimming or change of case.
            Return activityManager.GetActivityPriority(CStr(priorityName))
        End Function
        ''' <summary>
        ''' The calendar grant of the user with this user ID to the current user (Nothing when none).
        ''' The host looks grantors up by the user's contact ID.
        ''' </summary>
        Public Function GetGrantor(ByVal calendarDelegateManager As Object, ByVal userId As Object) As Object
            For Each user As Act.Framework.Users.User In GetAllUsers(GetUserManager(GetFramework()))
                ' Equals compares user.ID with userId as passed, so the value should come from
                ' GetUserId. Every user is scanned on each call, and the loop stops at the first
                ' match.
                If user.ID.Equals(userId) Then Return calendarDelegateManager.GetCalendarDelegateGrantor(user.ContactID)
            Next
            Return Nothing
        End Function
        Public Function GetCalendarDelegateManager(ByVal framework As Object) As Object
            Return framework.CalendarDelegates
        End Function
        Public Sub SetScheduledBy(ByVal template As Object, ByVal grantor As Object)
            ' The grantor object itself is assigned, not an id. TryCreateActivity calls this only
            ' when an owner grantor was found.
            template.ScheduledBy = grantor
        End Sub
        Public Sub SetScheduledFor(ByVal template As Object, ByVal userId As Guid)
            template.ScheduledFor = userId
        End Sub
        Public Sub SetPriority(ByVal template As Object, ByVal priority As Object)
            template.Priority = priority
        End Sub
        Public Sub SetFollowupNotes(ByVal template As Object, ByVal notes As String)
            template.FollowupNotes = notes
        End Sub
        Public Sub SetUseLastConnectedPC(ByVal template As Object, ByVal value As Boolean)
            template.UseLastConnectedPC = value
        End Sub
        Public Sub SetUsers(ByVal template As Object, ByVal users As Object)
            template.Users = users
        End Sub
        Public Sub SetRegarding(ByVal template As Object, ByVal regarding As Object)
            template.RegardingItems = regarding
        End Sub
        Public Sub SetAttachFileName(ByVal template As Object, ByVal fileName As String)
            ' This is set even when fileName is "", which is TryCreateActivity's default.
            template.AttachFileName = fileName
        End Sub
        Public Function GetCollectionCount(ByVal collection As Object) As Integer
            ' TryCreateActivity uses this to test whether the template has any contact before
            ' Save.
            Return GetCount(collection)
        End Function
        Public Function GetGrantorContactId(ByVal grantor As Object) As Object
            ' The grantor's contact becomes the fallback contact for a template that has none.
            Return grantor.ContactID
        End Function
        Public Sub SaveTemplate(ByVal template As Object)
            ' Save runs first. If it throws, _lastSavedTemplate keeps the previously saved
            ' template, and TryCreateActivity returns False, so CreateActivityRecord never reads
            ' the field.
            template.Save()
            _lastSavedTemplate = CType(template, Act.Framework.Activities.ActivityTemplate)
        End Sub
        Public Function GetMessage(ByVal ex As Exception) As String
            ' GetMessage and GetStackTrace supply the two parts of TryCreateActivity's error
            ' message box.
            Return ex.Message
        End Function
        Public Function GetStackTrace(ByVal ex As Exception) As String
            Return ex.StackTrace
        End Function
        Public Function GetRegardingItem(ByVal list As Object, ByVal index As Integer) As Object
            ' GetRegardingItem, GetUserItem and GetOpportunityItem all index through GetItem.
            ' BuildActivity uses them to read ids from each kind of list.
            Return GetItem(list, index)
        End Function
        Public Function GetUserItem(ByVal list As Object, ByVal index As Integer) As Object
            Return GetItem(list, index)
        End Function
        Public Function GetOpportunityItem(ByVal list As Object, ByVal index As Integer) As Object
            Return GetItem(list, index)
        End Function
        Public Function GetOpportunityId(ByVal opportunity As Object) As Object
            Return GetId(opportunity)
        End Function
        ''' <summary>
        ''' TryCreateActivity's work (the arguments in the same order), returning the activity it
        ''' saved; Nothing when it failed.
        ''' </summary>
        Public Function CreateActivityRecord(ByVal contactIds As Object, ByVal regardingIds As Object, ByVal userIds As Object,
                                             ByVal startDate As DateTime, ByVal dueDate As DateTime, ByVal subject As Object,
                                             ByVal notes As Object, ByVal foNoSkipWeekend As Boolean, ByVal foNextDays As Boolean, ByVal foCount As Integer,
                                             ByVal attachFileName As String, ByVal scheduledForUserName As String,
                                             ByVal activityDelegate As String, ByVal useLastConnectedPC As Boolean,
                                             ByVal followupNotes As String, ByVal priority As String,
                                             ByVal grantorDelegate As Act.Framework.Users.User, ByVal grantor As Act.Framework.Users.User,
                                             ByVal opportunityList As Act.Framework.Opportunities.OpportunityList,
                                             ByVal attachFromAttachmentIdWithFileName As String) As Act.Framework.Activities.Activity
            ' Arguments go across by position. foNoSkipWeekend fills autogenFollowup, foNextDays
            ' fills autoNoSkipWeekend, foCount fills autoNextDays, and activityDelegate fills
            ' delegateFor.
            If Not TryCreateActivity(contactIds, regardingIds, userIds, startDate, dueDate, subject, notes, foNoSkipWeekend, foNextDays, foCount,
                                     attachFileName, scheduledForUserName, activityDelegate, useLastConnectedPC, followupNotes, priority,
                                     grantorDelegate, grantor, opportunityList, attachFromAttachmentIdWithFileName) Then Return Nothing
            ' A True result means SaveTemplate has just run in this call, so the shared field now
            ' holds the template this call saved.
            Return _lastSavedTemplate
        End Function

    End Module
End Namespace
