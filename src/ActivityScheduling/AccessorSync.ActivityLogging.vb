' Builds and saves Act activities from plain arguments through the shared Session object. Both
' functions find the owning user, create an activity template, add contacts and copy the
' scheduling fields onto it. They can also link companies, groups and opportunities before saving.
' Each returns True once Save completes; any exception that reaches the outer handler is shown in
' a message box and gives False. The first function can also write a byte array to a uniquely
' named temp file and attach it by path. The second allows a missing recipient list, falls back to
' the current user's own contact, and takes its color as an ARGB integer.
Imports System.IO

Namespace ActivityScheduling
Partial Module AccessorSync

#Region "Functions/Subs"

#Region "Create Activities"

#Region "Meeting"

    ''' <summary>
    ''' Saves an activity that can carry a file attachment. Recipients must be enumerable as Contact
    ''' objects, because a Nothing list throws inside the loop and the function returns False. The
    ''' strongly typed company, group and opportunity lists are linked only when they are non-empty.
    ''' </summary>
    Function TryLogActivityWithAttachment(ByVal Recipients As Object,
                                          ByVal StartTime As Date,
                                          ByVal EndTime As Date,
                                          ByVal Subject As Object,
                                          ByVal Location As Object,
                                          Optional ByVal AllowConflicts As Boolean = False,
                                          Optional ByVal Reminder As Boolean = False,
                                          Optional ByVal ReminderInterval As Integer = 0,
                                          Optional ByVal EventNotes As String = "",
                                          Optional ByVal ConfirmDialog As Boolean = False,
                                          Optional ByVal Priority As String = "Low",
                                          Optional ByVal Description As String = "",
                                          Optional ByVal RecordID As String = "",
                                          Optional ByVal FileAttachment As Byte() = Nothing,
                                          Optional ByVal Attachment As String = "",
                                          Optional ByVal AppointmentColor As Color = Nothing,
                                          Optional ByVal companies As Act.Framework.Companies.CompanyList = Nothing,
                                          Optional ByVal groups As Act.Framework.Groups.GroupList = Nothing,
                                          Optional ByVal opportunities As Act.Framework.Opportunities.OpportunityList = Nothing) As Boolean

        Dim recipient As Act.Framework.Contacts.Contact

        Try
            ' Color is a structure, so comparing with Nothing tests for the default empty color.
            ' An omitted color therefore becomes blue.
            If AppointmentColor = Nothing Then AppointmentColor = Color.Blue

            Dim user As Act.Framework.Users.User = Session.User
            Dim template As Act.Framework.Activities.ActivityTemplate

            ' Owner lookup compares the upper-cased string form of each user ID with RecordID. An
            ' empty or unmatched RecordID leaves the session's own user as owner.
            If RecordID <> "" Then
                For i As Integer = 0 To Session.AllUsers.Length - 1
                    If Session.AllUsers(i).ID.ToString.ToUpper = RecordID.ToUpper Then
                        user = Session.AllUsers(i)
                        Exit For
                    End If
                Next
            End If

            ' The template is created with the chosen owner's ID. The lines that follow then set
            ' the same start, end and subject again, along with the remaining fields.
            template = Session.Activities.CreateActivityTemplate(Subject, StartTime, EndTime, user.ID)

            For Each recipient In Recipients
                template.Contacts.Add(recipient)
            Next

            template.Location = Location
            template.StartTime = StartTime
            template.EndTime = EndTime
            template.Subject = Subject
            template.AllowConflicts = AllowConflicts
            template.ConfirmDialog = ConfirmDialog
            template.Priority = Session.Activities.GetActivityPriority(Priority)
            template.Description = Description
            ' ReminderInterval is applied only when Reminder is True. Otherwise the template keeps
            ' its own reminder settings.
            If Reminder Then
                template.Reminder = True
                template.ReminderInterval = ReminderInterval
            End If
            template.Notes = EventNotes
            template.Color = AppointmentColor

            If FileAttachment IsNot Nothing Then
                ' Strips characters Windows forbids in file names, the backslash too, so the file
                ' stays in the temp folder. The joined path can hold a doubled separator because
                ' GetTempPath already ends in one, so "\\" is collapsed back to "\".
                Dim newFileName As String = (Path.GetTempPath() & "\" & Attachment.Trim().Replace("\", "").Replace("/", "").Replace(":", "").Replace("*", "").Replace("?", "").Replace("""", "").Replace("<", "").Replace(">", "").Replace("|", "")).Replace("\\", "\")
                ' The text from the last dot is taken as the extension, so "report.docx" gives
                ' "report" and ".docx", and a clash becomes "report_1.docx", "report_2.docx" and so
                ' on.
                Dim extension As String = Path.GetExtension(newFileName)
                ' The base is the full path with the extension cut off by length. For example,
                ' "C:\Temp\report.docx" with ".docx" gives "C:\Temp\report". A name with no dot
                ' gets an empty extension and keeps the whole path as its base.
                Dim baseName As String = Mid(newFileName, 1, Len(newFileName) - Len(extension))
                Dim c As Integer = 0
                ' The loop tries numbered names up to 100000 times, and each attempt starts again
                ' from the unnumbered base. It stops at the first name not already on disk.
                While File.Exists(newFileName) And c < 100000
                    c += 1
                    newFileName = baseName & "_" & CStr(c) & extension
                End While
                ' The bytes are written to the temp folder and left there. The attachment created
                ' next refers to that path rather than to the bytes.
                File.WriteAllBytes(newFileName, FileAttachment)

                Dim supFile As Act.Framework.SupplementalFiles.Attachment = Session.SupplementalFileManager.CreateAttachment(Act.Framework.SupplementalFiles.AttachmentMate.Url, newFileName, Attachment, False)
                template.Attachment = supFile
            End If

            If companies IsNot Nothing AndAlso companies.Count > 0 Then
                template.Companies = companies
            End If
            If groups IsNot Nothing AndAlso groups.Count > 0 Then
                template.Groups = groups
            End If
            ' Errors from linking opportunities are swallowed, so the activity is still saved
            ' without them.
            Try
                If opportunities IsNot Nothing AndAlso opportunities.Count > 0 Then
                    template.OpportunitySelection.Add(opportunities)
                End If
            Catch ex As Exception
            End Try

            ' Nothing is stored before this call. An exception at any earlier step leaves no
            ' activity behind.
            template.Save()

            Return True
        Catch ex As Exception
            ' The error is reported through a modal message box that includes the stack trace.
            ' Callers only see the False result.
            MsgBox(ex.Message & ": " & ex.StackTrace)
            Return False
        End Try

    End Function

#End Region 'Meeting

#Region "Lookup"

    ''' <summary>
    ''' Saves an activity whose company, group and opportunity arguments are late-bound objects.
    ''' Each of them must expose Count when it is not Nothing; otherwise the outer handler returns
    ''' False. AppointmentColor is an ARGB integer.
    ''' </summary>
    Function TryLogActivityForUser(ByVal Recipients As Object,
                                   ByVal Companies As Object,
                                   ByVal Groups As Object,
                                   ByVal Opportunities As Object,
                                   ByVal StartTime As Date,
                                   ByVal EndTime As Date,
                                   ByVal Subject As Object,
                                   ByVal Location As Object,
                                   Optional ByVal AllowConflicts As Boolean = False,
                                   Optional ByVal Reminder As Boolean = False,
                                   Optional ByVal ReminderInterval As Integer = 0,
                                   Optional ByVal EventNotes As String = "",
                                   Optional ByVal ConfirmDialog As Boolean = False,
                                   Optional ByVal Priority As String = "Low",
                                   Optional ByVal Description As String = "",
                                   Optional ByVal RecordID As String = "",
                                   Optional ByVal AppointmentColor As Integer = -16777216) As Boolean

        Dim recipient As Act.Framework.Contacts.Contact

        Try
            Dim user As Act.Framework.Users.User = Session.User
            Dim template As Act.Framework.Activities.ActivityTemplate

            If RecordID <> "" Then
                For i As Integer = 0 To Session.AllUsers.Length - 1
                    If Session.AllUsers(i).ID.ToString.ToUpper = RecordID.ToUpper Then
                        user = Session.AllUsers(i)
                        Exit For
                    End If
                Next
            End If

            template = Session.Activities.CreateActivityTemplate(Subject, StartTime, EndTime, user.ID)

            ' Unlike the attachment version, a Nothing recipient list is allowed here and simply
            ' adds no contacts.
            If Recipients IsNot Nothing Then
                For Each recipient In Recipients
                    template.Contacts.Add(recipient)
                Next
            End If

            ' With no contacts, the activity is given the contact record of the session user, even
            ' when RecordID chose another owner. If that lookup fails, the error is ignored and
            ' the activity is saved with no contacts.
            If template.Contacts.Count = 0 Then
                Try
                    template.Contacts.Add(Session.Contacts.GetContactsByID(Nothing, New Guid() {Session.User.ContactID})(0))
                Catch ex As Exception
                End Try
            End If

            template.Location = Location
            template.StartTime = StartTime
            template.EndTime = EndTime
            template.Subject = Subject
            template.AllowConflicts = AllowConflicts
            template.ConfirmDialog = ConfirmDialog
            template.Priority = Session.Activities.GetActivityPriority(Priority)
            template.Description = Description
            If Reminder Then
                template.Reminder = True
                template.ReminderInterval = ReminderInterval
            End If
            template.Notes = EventNotes

            ' Count is resolved at run time, so a non-empty object is assigned as it stands. The
            ' template properties must accept whatever type is passed in.
            If Companies IsNot Nothing AndAlso Companies.Count > 0 Then
                template.Companies = Companies
            End If
            If Groups IsNot Nothing AndAlso Groups.Count > 0 Then
                template.Groups = Groups
            End If
            Try
                If Opportunities IsNot Nothing AndAlso Opportunities.Count > 0 Then
                    template.OpportunitySelection.Add(Opportunities)
                End If
            Catch ex As Exception
            End Try

            ' FromArgb takes the default -16777216, which is 0xFF000000, as alpha 255 with red,
            ' green and blue 0, giving opaque black. A failure here only leaves the template's own
            ' color.
            Try
                template.Color = Color.FromArgb(AppointmentColor)
            Catch ex As Exception
            End Try

            template.Save()

            Return True
        Catch ex As Exception
            MsgBox(ex.Message & ": " & ex.StackTrace)
            Return False
        End Try

    End Function

#End Region 'Lookup

#End Region 'Create Activities

#End Region 'Functions/Subs

End Module
End Namespace
