''' <summary>
''' The activity and history jobs of ActivityScheduling.AccessorSync, run on the host stand-in as the
''' plug-in joins it (RegisterFramework), each result read back from the stand-in's store.
''' </summary>
<Xunit.Collection("Framework")>
Public Class ActivityTests
    ''' <summary>
    ''' xUnit constructs the class anew for each test, so every test gets a newly built framework
    ''' and its own three users.
    ''' </summary>
    Private ReadOnly fw As New Act.Framework.ActFramework()
    Private ReadOnly meUser, ann, bob As Act.Framework.Users.User
    ''' <summary>
    ''' A fixed start, so the expected times below are written as literals or as offsets of it.
    ''' </summary>
    Private ReadOnly t0 As Date = #3/1/2024 9:00:00 AM#

    ''' <summary>
    ''' meUser stays the current user in every test, so wherever an owner or contact falls back to
    ''' the current user, the asserts expect meUser or its contact.
    ''' </summary>
    Public Sub New()
        meUser = NewUser("me", "Me Myself")
        ann = NewUser("ann", "Ann Archer")
        bob = NewUser("bob", "Bob Baker")
        fw.CurrentUser = meUser
        ActivityScheduling.AccessorSync.RegisterFramework(fw)
        ' The user list is cached once per process; each test starts as a fresh process would.
        GetType(ActivityScheduling.AccessorSync).GetField("_cachedUsers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The contact is saved with Update before its ID is put on the user, and ContactOf later finds
    ''' it again by that ID.
    ''' </summary>
    Private Function NewUser(ByVal name As String, ByVal display As String) As Act.Framework.Users.User
        Dim c As New Act.Framework.Contacts.Contact(fw) With {.FullName = display}
        c.Update()
        Dim u As New Act.Framework.Users.User With {.UserName = name, .DisplayName = display, .ContactID = c.ID}
        fw.Users.Add(u)
        Return u
    End Function

    Private Function ContactOf(ByVal u As Act.Framework.Users.User) As Act.Framework.Contacts.Contact
        Return fw.Contacts.GetContactsByID(Nothing, New Guid() {u.ContactID})(0)
    End Function

    ''' <summary>
    ''' Each test reads the record a call has just saved this way, so the tests rely on GetRecords
    ''' listing records in the order they were saved.
    ''' </summary>
    Private Function LastActivity() As Act.Framework.Activities.Activity
        Return fw.GetRecords(Of Act.Framework.Activities.Activity)().Last()
    End Function

    ''' <summary>
    ''' A unique existing file with some text, for the jobs that attach a file by its path.
    ''' </summary>
    Private Function TempFile() As String
        Dim p As String = IO.Path.Combine(IO.Path.GetTempPath(), "h4-" & Guid.NewGuid().ToString("N") & ".txt")
        IO.File.WriteAllText(p, "file body")
        Return p
    End Function

    <Xunit.Fact>
    Public Sub CreateActivityHistoryRecordsTheHistoryWithItsAttachmentAndLinks()
        ' The type is registered as "Phone Call" but the job is given "phone call", so the assert
        ' on its name expects a match by name in any case.
        fw.Histories.HistoryTypes.Add(New Act.Framework.Histories.HistoryType(5, "Phone Call"))
        Dim file As String = TempFile()
        Dim contacts = fw.Contacts.GetContactsByID(Nothing, New Guid() {ann.ContactID})
        Dim companies As New Act.Framework.Companies.CompanyList({New Act.Framework.Companies.Company(fw)})
        Dim groups As New Act.Framework.Groups.GroupList({New Act.Framework.Groups.Group(fw)})
        Dim opportunities As New Act.Framework.Opportunities.OpportunityList(fw, {New Act.Framework.Opportunities.Opportunity(fw)})

        Dim id As String = ActivityScheduling.AccessorSync.CreateActivityHistory(contacts, file, t0, "Called", "Left a message", "phone call", companies, groups, opportunities, 1800)

        ' Single also asserts that exactly one history was saved.
        Dim h = fw.GetRecords(Of Act.Framework.Histories.History)().Single()
        Xunit.Assert.Equal(h.ID.ToString(), id)
        ' Same rather than Equal: the history is expected to keep the very list objects passed in,
        ' here and for the companies, groups and opportunities below.
        Xunit.Assert.Same(contacts, h.Contacts)
        Xunit.Assert.Equal("Phone Call", h.HistoryType.Name)
        Xunit.Assert.Equal(("Called", "Left a message"), (h.Regarding, h.Details))
        ' The end is durationSeconds after the start: 09:00 with 1800 gives 09:30.
        Xunit.Assert.Equal((t0, #3/1/2024 9:30:00 AM#), (h.StartTime, h.EndTime))
        ' The attachment is expected to keep the full path, show only the file name and be mated
        ' to the history.
        Xunit.Assert.Equal((file, IO.Path.GetFileName(file), Act.Framework.SupplementalFiles.AttachmentMate.History), (h.Attachment.FileName, h.Attachment.DisplayName, h.Attachment.Mate))
        Xunit.Assert.Same(companies, h.Companies)
        Xunit.Assert.Same(groups, h.Groups)
        Xunit.Assert.Same(opportunities, h.Opportunities)
    End Sub

    <Xunit.Fact>
    Public Sub TryScheduleActivityAndScheduleActivitySaveTheActivity()
        fw.Activities.ActivityTypes.Add(New Act.Framework.Activities.ActivityType(7, "Call"))
        Dim annContact = ContactOf(ann)

        ' The type text "call" is expected to resolve to type 7, registered as "Call", so this
        ' matching ignores case too.
        Xunit.Assert.True(ActivityScheduling.AccessorSync.TryScheduleActivity(annContact, t0, t0.AddHours(1), "call", "Quarterly review", True, True, 15, "Bring figures", "", "", &HFF00FF00))
        Dim a = LastActivity()
        Xunit.Assert.Equal(annContact, a.Contacts.Single())
        Xunit.Assert.Equal(("Quarterly review", t0, t0.AddHours(1), "Bring figures"), (a.Regarding, a.StartDateTime, a.EndDateTime, a.Details))
        Xunit.Assert.Equal("Call", a.ActivityType.Name)
        Xunit.Assert.Equal((True, True, 15), (a.IsPrivate, a.IsAlarmed, a.AlarmLeadMinutes))
        ' The visible priority branch: an empty text gives Low.
        Xunit.Assert.Equal(Act.Framework.Activities.StandardActivityPriority.Low, a.Priority.Value)
        ' &HFF00FF00 is an opaque ARGB green (alpha FF, red 00, green FF, blue 00), expected back
        ' unchanged from ToArgb.
        Xunit.Assert.Equal(&HFF00FF00, a.Color.ToArgb())

        Dim recur As New Act.Framework.Activities.ActivityRecurSpec()
        ' This time the type goes by its ID 7, the details are only spaces and a recurrence spec
        ' is handed in.
        Dim id As Guid = ActivityScheduling.AccessorSync.ScheduleActivity(annContact, t0, t0.AddHours(2), 7, "Visit", "Room 4", False, False, 30, "   ", "", recur)
        a = LastActivity()
        Xunit.Assert.Equal(a.ID, id)
        Xunit.Assert.Equal(("Visit", "Room 4", t0.AddHours(2), 7), (a.Regarding, a.Location, a.EndDateTime, a.ActivityType.ID))
        ' No alarm asked for, and blank details are not set.
        Xunit.Assert.Equal((False, 0, CStr(Nothing)), (a.IsAlarmed, a.AlarmLeadMinutes, a.Details))
        ' The activity is expected to hold the very spec object, and the two calls together to
        ' have saved two activities.
        Xunit.Assert.Same(recur, a.RecurSpec)
        Xunit.Assert.Equal(2, fw.GetRecords(Of Act.Framework.Activities.Activity)().Count)
    End Sub

    <Xunit.Fact>
    Public Sub SchedulingUsesTheNamedUsersCalendarOnlyWhenHeGrantedIt()
        ' ann grants her calendar to the current user; bob grants nothing, which the third call
        ' relies on.
        fw.CalendarDelegates.Grant(ann, meUser)
        Dim c = ContactOf(bob)
        ' No user named: a plain template, on the current user's calendar.
        ActivityScheduling.AccessorSync.ScheduleActivity(c, t0, t0, Nothing, "a", "")
        Xunit.Assert.Equal(meUser.ID, LastActivity().ScheduledFor)
        ' Ann granted her calendar: found by display name in any case.
        ActivityScheduling.AccessorSync.ScheduleActivity(c, t0, t0, Nothing, "b", "", scheduledForUserName:="ANN ARCHER")
        Xunit.Assert.Equal(ann.ID, LastActivity().ScheduledFor)
        ' Bob is a user but granted nothing, so a plain template (the current user's) is used.
        ActivityScheduling.AccessorSync.TryScheduleActivity(c, t0, t0, Nothing, "c", scheduledForUserName:="bob")
        Xunit.Assert.Equal(meUser.ID, LastActivity().ScheduledFor)
    End Sub

    <Xunit.Fact>
    Public Sub TryLogActivityWithAttachmentAndForUserSaveTheActivity()
        Dim name As String = "agenda-" & Guid.NewGuid().ToString("N") & ".txt"
        Dim bytes As Byte() = {1, 2, 3}
        Dim companies As New Act.Framework.Companies.CompanyList({New Act.Framework.Companies.Company(fw)})
        Dim groups As New Act.Framework.Groups.GroupList({New Act.Framework.Groups.Group(fw)})
        Dim opportunity As New Act.Framework.Opportunities.Opportunity(fw)
        ' RecordID is Bob's ID in upper case, so the owner lookup by ID is expected to ignore
        ' case; the priority "high" is expected back named "High".
        Xunit.Assert.True(ActivityScheduling.AccessorSync.TryLogActivityWithAttachment(New List(Of Act.Framework.Contacts.Contact) From {ContactOf(ann)}, t0, t0.AddHours(1), "Lunch", "Cafe",
            Reminder:=True, ReminderInterval:=10, EventNotes:="Table for two", Priority:="high", Description:="Monthly", RecordID:=bob.ID.ToString().ToUpper(), FileAttachment:=bytes, Attachment:=name,
            companies:=companies, groups:=groups, opportunities:=New Act.Framework.Opportunities.OpportunityList(fw, {opportunity})))
        Dim a = LastActivity()
        Xunit.Assert.Equal(ContactOf(ann), a.Contacts.Single())
        ' The owner is the user whose ID is RecordID.
        Xunit.Assert.Equal(bob.ID, a.ScheduledFor)
        Xunit.Assert.Equal(("Lunch", "Cafe", t0.AddHours(1), "Table for two", "Monthly"), (a.Regarding, a.Location, a.EndDateTime, a.Details, a.Description))
        Xunit.Assert.Equal((True, 10, "High"), (a.IsAlarmed, a.AlarmLeadMinutes, a.Priority.Name))
        ' No colour is passed in this call, so Blue is what it is expected to get by default.
        Xunit.Assert.Equal(Drawing.Color.Blue, a.Color)
        ' The bytes are written to a file whose path becomes the attachment's FileName; the given
        ' name is its DisplayName and it is mated as Url.
        Xunit.Assert.Equal((name, Act.Framework.SupplementalFiles.AttachmentMate.Url), (a.Attachment.DisplayName, a.Attachment.Mate))
        Xunit.Assert.Equal(bytes, IO.File.ReadAllBytes(a.Attachment.FileName))
        Xunit.Assert.Same(companies, a.Companies)
        Xunit.Assert.Same(groups, a.Groups)
        ' The one opportunity of the list is expected as the only selection.
        Xunit.Assert.Same(opportunity, a.OpportunitySelection.Single())

        ' No RecordID or Priority this time, so the owner is expected to be the current user and
        ' the priority to be named Low.
        Xunit.Assert.True(ActivityScheduling.AccessorSync.TryLogActivityForUser(New List(Of Act.Framework.Contacts.Contact) From {ContactOf(bob)}, Nothing, Nothing, Nothing, t0, t0.AddHours(1), "Call back", "Phone",
            EventNotes:="About the offer", AppointmentColor:=&HFF112233))
        a = LastActivity()
        Xunit.Assert.Equal(ContactOf(bob), a.Contacts.Single())
        Xunit.Assert.Equal(meUser.ID, a.ScheduledFor)
        Xunit.Assert.Equal(("Call back", "Phone", "About the offer", "Low"), (a.Regarding, a.Location, a.Details, a.Priority.Name))
        Xunit.Assert.Equal(&HFF112233, a.Color.ToArgb())
    End Sub

    <Xunit.Fact>
    Public Sub TheAttachmentIsWrittenUnderAFreeNameWithoutForbiddenCharacters()
        ' stem is a unique path with no extension; stem.txt and stem_1.txt are taken beforehand so
        ' that the job has to go on to _2.
        Dim stem As String = IO.Path.Combine(IO.Path.GetTempPath(), "h4-" & Guid.NewGuid().ToString("N"))
        IO.File.WriteAllText(stem & ".txt", "taken")
        IO.File.WriteAllText(stem & "_1.txt", "taken")
        ' Worked case: the name is a space, stem's file name with *?: put after its second
        ' character, .txt and a space; trimmed and with *, ? and : removed it is stem's name plus
        ' .txt, which is taken, as is _1, so _2 is expected.
        ActivityScheduling.AccessorSync.TryLogActivityWithAttachment(New List(Of Act.Framework.Contacts.Contact), t0, t0, "s", "l",
            FileAttachment:=New Byte() {9}, Attachment:=" " & IO.Path.GetFileName(stem).Insert(2, "*?:") & ".txt ")
        Xunit.Assert.Equal(New Byte() {9}, IO.File.ReadAllBytes(stem & "_2.txt"))
        Xunit.Assert.EndsWith(IO.Path.GetFileName(stem) & "_2.txt", LastActivity().Attachment.FileName)
        ' The file already there under _1 must be left as it was.
        Xunit.Assert.Equal("taken", IO.File.ReadAllText(stem & "_1.txt"))
        ' A folder part in the name is dropped with its separator: the file stays in the temp folder.
        Windows.Forms.Application.Exit() ' closes the message box a failure shows
        Xunit.Assert.True(ActivityScheduling.AccessorSync.TryLogActivityWithAttachment(New List(Of Act.Framework.Contacts.Contact), t0, t0, "s", "l",
            FileAttachment:=New Byte() {7}, Attachment:=IO.Path.GetFileName(stem) & "\a.txt"))
        ' The name given, stem's file name then \a.txt, is expected to be saved as stem's file
        ' name then a.txt, straight in the temp folder.
        Xunit.Assert.Equal(New Byte() {7}, IO.File.ReadAllBytes(stem & "a.txt"))
    End Sub

    <Xunit.Fact>
    Public Sub TryCreateActivityAndBuildActivitySaveTheActivity()
        ' Both ann and bob grant to the current user, so either can be owner or delegate below.
        fw.Activities.ActivityTypes.Add(New Act.Framework.Activities.ActivityType(7, "Call"))
        fw.CalendarDelegates.Grant(ann, meUser)
        fw.CalendarDelegates.Grant(bob, meUser)
        Dim file As String = TempFile()
        Dim contacts As New List(Of Act.Framework.Contacts.Contact) From {ContactOf(bob)}
        Dim regarding As New List(Of Object) From {New Act.Framework.Companies.Company(fw)}
        Dim users As New List(Of Object) From {ann}

        ' Past the times come the type text, the details, auto follow-up, no-skip-weekend and next
        ' days, the attach name, the delegate by display name "Bob Baker", the owner "ann",
        ' use-last-connected-PC, follow-up notes and priority, as the asserts below pair them.
        Xunit.Assert.True(ActivityScheduling.AccessorSync.TryCreateActivity(contacts, regarding, users, t0, t0.AddDays(1), "call", "Call about renewal", True, True, 3,
            "renewal.txt", "Bob Baker", "ann", True, "Ask again", "high", attachFromAttachmentIdWithFileName:=file))
        Dim a = LastActivity()
        Xunit.Assert.Equal(ContactOf(bob), a.Contacts.Single())
        Xunit.Assert.Equal(("Call about renewal", t0, t0.AddDays(1), "Call"), (a.Details, a.StartDateTime, a.EndDateTime, a.ActivityType.Name))
        Xunit.Assert.Equal((True, True, 3), (a.AutoFollowup, a.NoSkipWeekend, a.NextDays))
        ' Owner ann (delegateFor) schedules through her grant; the delegate bob (scheduledForUserName) gets it.
        Xunit.Assert.Equal((ann.ID, bob.ID), (a.ScheduledBy.UserID, a.ScheduledFor))
        Xunit.Assert.Equal(("High", "Ask again", True, "renewal.txt"), (a.Priority.Name, a.FollowupNotes, a.UseLastConnectedPC, a.AttachFileName))
        Xunit.Assert.Same(users, a.Users)
        Xunit.Assert.Same(regarding, a.RegardingItems)
        ' The existing file given by attachFromAttachmentIdWithFileName is attached by its path,
        ' shown by its file name and mated with the value 2.
        Xunit.Assert.Equal((file, IO.Path.GetFileName(file), CType(2, Act.Framework.SupplementalFiles.AttachmentMate)), (a.Attachment.FileName, a.Attachment.DisplayName, a.Attachment.Mate))

        ' Without auto follow-up BuildActivity creates it the same way and returns the saved activity.
        Dim built = ActivityScheduling.AccessorSync.BuildActivity(contacts, Nothing, Nothing, t0, t0, "call", "Second call", False)
        ' Same: the returned object is expected to be the saved record itself.
        Xunit.Assert.Same(LastActivity(), built)
        Xunit.Assert.Equal(("Second call", "Call"), (built.Details, built.ActivityType.Name))
        Xunit.Assert.Equal(2, fw.GetRecords(Of Act.Framework.Activities.Activity)().Count)
    End Sub

    <Xunit.Fact>
    Public Sub TheOwnerIsFoundByUserNameThenByKeyThenIsTheCurrentUser()
        fw.CalendarDelegates.Grant(ann, meUser)
        fw.CalendarDelegates.Grant(bob, meUser)
        ' meUser grants to itself as well, so when no owner is found the current user also has a
        ' grant.
        fw.CalendarDelegates.Grant(meUser, meUser)
        ' Creates an activity naming only delegateFor and, optionally, grantorDelegate, and
        ' returns the user whose grant scheduled it.
        Dim ownerOf = Function(delegateFor As String, grantorDelegate As Act.Framework.Users.User) As Guid
                          ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, Nothing, "", delegateFor:=delegateFor, grantorDelegate:=grantorDelegate)
                          Return LastActivity().ScheduledBy.UserID
                      End Function
        ' Worked cases: "ANN" matches user name ann in any case, ann's ID as text matches by key,
        ' "nobody" falls back to the current user, and a grantorDelegate bob wins over the named
        ' ann.
        Xunit.Assert.Equal(ann.ID, ownerOf("ANN", Nothing))
        Xunit.Assert.Equal(ann.ID, ownerOf(ann.ID.ToString(), Nothing))
        Xunit.Assert.Equal(meUser.ID, ownerOf("nobody", Nothing))
        Xunit.Assert.Equal(bob.ID, ownerOf("ann", bob))
        ' An explicit grantor gives the owner grant, but no delegate: the calendar stays the current user's.
        ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, Nothing, "", scheduledForUserName:="ann", delegateFor:="ann", grantor:=bob)
        Xunit.Assert.Equal((bob.ID, meUser.ID), (LastActivity().ScheduledBy.UserID, LastActivity().ScheduledFor))
    End Sub

    <Xunit.Fact>
    Public Sub WithoutContactsTheOwnersOrTheCurrentUsersContactIsUsed()
        fw.Histories.HistoryTypes.Add(New Act.Framework.Histories.HistoryType(5, "Note"))
        Dim file As String = TempFile()
        ' A history with no contacts, or an empty list, gets the current user's contact.
        For Each none As Object In {Nothing, New List(Of Object)}
            ' The history type is given here as the ID 5 of the Note type added above.
            ActivityScheduling.AccessorSync.CreateActivityHistory(none, file, t0, "", "", 5, Nothing, Nothing, Nothing, 60)
            Xunit.Assert.Equal(ContactOf(meUser), fw.GetRecords(Of Act.Framework.Histories.History)().Last().Contacts(0))
        Next
        ' Logging for another user with no recipients still uses the session user's contact.
        ActivityScheduling.AccessorSync.TryLogActivityForUser(Nothing, Nothing, Nothing, Nothing, t0, t0, "s", "l", RecordID:=ann.ID.ToString())
        Xunit.Assert.Equal(ContactOf(meUser), LastActivity().Contacts.Single())
        ' A created activity gets the owner grantor's contact, else the current user's.
        fw.CalendarDelegates.Grant(ann, meUser)
        ' ann has granted to the current user and is found as owner, so her contact is expected.
        ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, Nothing, "", delegateFor:="ann")
        Xunit.Assert.Equal(ContactOf(ann), LastActivity().Contacts.Single())
        ' bob has granted nothing in this test, so no owner grantor is found and the current
        ' user's contact is expected.
        ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, Nothing, "", delegateFor:="bob")
        Xunit.Assert.Equal(ContactOf(meUser), LastActivity().Contacts.Single())
    End Sub

    <Xunit.Fact>
    Public Sub AnActivityTypeThatDoesNotResolveFallsBackToStandardType2()
        fw.Activities.ActivityTypes.Add(New Act.Framework.Activities.ActivityType(7, "Call"))
        ' A name that matches no type, an ID no type has, and Nothing each expect type ID 2, which
        ' this test never registers.
        For Each subject As Object In {"no such type", 99, Nothing}
            ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, subject, "")
            Xunit.Assert.Equal(2, LastActivity().ActivityType.ID)
        Next
        ' The integer 7 is expected to resolve to the type registered above.
        ActivityScheduling.AccessorSync.TryCreateActivity(Nothing, Nothing, Nothing, t0, t0, 7, "")
        Xunit.Assert.Equal("Call", LastActivity().ActivityType.Name)
    End Sub

    <Xunit.Fact>
    Public Sub FailuresReturnTheirValueAndSaveNothing()
        ' This path is never written, so the history job fails and is expected to return an error
        ' text naming the path instead of an ID.
        Dim missing As String = IO.Path.Combine(IO.Path.GetTempPath(), "h4-missing.txt")
        Dim text As String = ActivityScheduling.AccessorSync.CreateActivityHistory(Nothing, missing, t0, "", "", 5, Nothing, Nothing, Nothing, 60)
        Xunit.Assert.False(Guid.TryParse(text, Nothing))
        Xunit.Assert.Contains(missing, text)
        ' ScheduleActivity is expected to signal failure by returning Guid.Empty.
        Xunit.Assert.Equal(Guid.Empty, ActivityScheduling.AccessorSync.ScheduleActivity("not a contact", t0, t0, Nothing, "", ""))
        ' The others show the error in a message box, closed here at once.
        Windows.Forms.Application.Exit()
        Xunit.Assert.False(ActivityScheduling.AccessorSync.TryScheduleActivity("not a contact", t0, t0, Nothing, ""))
        Windows.Forms.Application.Exit()
        Xunit.Assert.False(ActivityScheduling.AccessorSync.TryLogActivityWithAttachment(Nothing, t0, t0, "s", "l"))
        Windows.Forms.Application.Exit()
        ' A list holding a string where a contact belongs is expected to make BuildActivity return
        ' Nothing.
        Xunit.Assert.Null(ActivityScheduling.AccessorSync.BuildActivity(New List(Of Object) From {"not a contact"}, Nothing, Nothing, t0, t0, Nothing, "", False))
        ' None of the failed calls may leave an activity or a history behind.
        Xunit.Assert.Empty(fw.GetRecords(Of Act.Framework.Activities.Activity)())
        Xunit.Assert.Empty(fw.GetRecords(Of Act.Framework.Histories.History)())
    End Sub
End Class
