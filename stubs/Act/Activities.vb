' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: activities, histories, attachments and calendar delegates.
' Only the members the plug-in calls, doing plain in-memory work.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Private _histories As HistoryManager
        Private _attachments As AttachmentManager
        Private _calendarDelegates As CalendarDelegateManager
        Private _activities As ActivityManager

        Public ReadOnly Property Histories As HistoryManager
            Get
                If _histories Is Nothing Then _histories = New HistoryManager(Me)
                Return _histories
            End Get
        End Property
        Public ReadOnly Property SupplementalFileManager As AttachmentManager
            Get
                If _attachments Is Nothing Then _attachments = New AttachmentManager()
                Return _attachments
            End Get
        End Property
        Public ReadOnly Property CalendarDelegates As CalendarDelegateManager
            Get
                If _calendarDelegates Is Nothing Then _calendarDelegates = New CalendarDelegateManager(Me)
                Return _calendarDelegates
            End Get
        End Property
        Public ReadOnly Property Activities As ActivityManager
            Get
                If _activities Is Nothing Then _activities = New ActivityManager(Me)
                Return _activities
            End Get
        End Property
    End Class

    ''' <summary>The history types and the making of history records.</summary>
    Public Class HistoryManager
        Private ReadOnly _fw As ActFramework

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
        End Sub

        ''' <summary>The history types of the database.</summary>
        Public ReadOnly Property HistoryTypes As New List(Of Act.Framework.Histories.HistoryType)

        ''' <summary>The type whose ID or name (any case) is the key's text; Nothing when none is.</summary>
        Public Function GetHistoryType(ByVal key As Object) As Act.Framework.Histories.HistoryType
            Dim text As String = CStr(key)
            Return HistoryTypes.FirstOrDefault(Function(t) t.ID.ToString() = text OrElse String.Equals(t.Name, text, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new history, not yet saved (its Update saves it). Guid.Empty gives it a new ID.</summary>
        Public Function CreateHistory(ByVal contacts As Object, ByVal id As Guid, ByVal historyType As Act.Framework.Histories.HistoryType, ByVal flag As Boolean, ByVal startTime As Date, ByVal endTime As Date, ByVal regarding As Object, ByVal details As Object, ByVal attachment As Act.Framework.SupplementalFiles.Attachment) As Act.Framework.Histories.History
            Dim history As New Act.Framework.Histories.History(_fw) With {
                .Contacts = contacts, .HistoryType = historyType, .StartTime = startTime, .EndTime = endTime,
                .Regarding = CStr(regarding), .Details = CStr(details), .Attachment = attachment}
            If id <> Guid.Empty Then history.ID = id
            Return history
        End Function
    End Class

    ''' <summary>Makes attachments (supplemental files) of files on disk.</summary>
    Public Class AttachmentManager
        Public Function CreateAttachment(ByVal mate As Act.Framework.SupplementalFiles.AttachmentMate, ByVal path As String, ByVal displayName As String, ByVal flag As Boolean) As Act.Framework.SupplementalFiles.Attachment
            Return New Act.Framework.SupplementalFiles.Attachment(mate, path, displayName)
        End Function
    End Class

    ''' <summary>
    ''' Calendar delegation: a user (the grantor) lets another user (the delegate) work on the
    ''' grantor's calendar. Each user sees only the grantors who granted to him.
    ''' </summary>
    Public Class CalendarDelegateManager
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _grantors As New List(Of Act.Framework.CalendarDelegates.CalendarDelegateGrantor)

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
        End Sub

        ''' <summary>The grantor lets the delegate use the grantor's calendar.</summary>
        Public Sub Grant(ByVal grantor As Act.Framework.Users.User, ByVal [delegate] As Act.Framework.Users.User)
            _grantors.Add(New Act.Framework.CalendarDelegates.CalendarDelegateGrantor(grantor, [delegate].ID))
        End Sub

        ''' <summary>
        ''' The grant of the user with this contact ID to the current user; Nothing when that user
        ''' granted the current user nothing.
        ''' </summary>
        Public Function GetCalendarDelegateGrantor(ByVal contactId As Guid) As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
            Return _grantors.FirstOrDefault(Function(g) g.ContactID = contactId AndAlso _fw.CurrentUser IsNot Nothing AndAlso g.DelegateUserID = _fw.CurrentUser.ID)
        End Function
    End Class

    ''' <summary>Activity templates, activity types and priorities.</summary>
    Public Class ActivityManager
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _priorities As New List(Of Act.Framework.Activities.ActivityPriority)

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
            For Each p As Act.Framework.Activities.StandardActivityPriority In [Enum].GetValues(GetType(Act.Framework.Activities.StandardActivityPriority))
                _priorities.Add(New Act.Framework.Activities.ActivityPriority(p))
            Next
            For Each t As Act.Framework.Activities.StandardActivityType In [Enum].GetValues(GetType(Act.Framework.Activities.StandardActivityType))
                ActivityTypes.Add(New Act.Framework.Activities.ActivityType(CInt(t), t.ToString()))
            Next
        End Sub

        ''' <summary>The activity types of the database; the standard ones are there from the start.</summary>
        Public ReadOnly Property ActivityTypes As New List(Of Act.Framework.Activities.ActivityType)

        ''' <summary>
        ''' The activity type the key names: an ActivityType of this database, or the ID (a number or
        ''' StandardActivityType) or the name (any case) of one. Nothing when none matches.
        ''' </summary>
        Public Function GetActivityType(ByVal key As Object) As Act.Framework.Activities.ActivityType
            If key Is Nothing Then Return Nothing
            Dim text As String = If(TypeOf key Is [Enum], CInt(key).ToString(), key.ToString())
            Return ActivityTypes.FirstOrDefault(Function(t) t Is key OrElse t.ID.ToString() = text OrElse String.Equals(t.Name, text, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>A new template on the current user's calendar; nothing is saved before its Update/Save.</summary>
        Public Function CreateActivityTemplate() As Act.Framework.Activities.ActivityTemplate
            Dim template As New Act.Framework.Activities.ActivityTemplate(_fw)
            If _fw.CurrentUser IsNot Nothing Then template.ScheduledFor = _fw.CurrentUser.ID
            Return template
        End Function

        ''' <summary>A new template of this type and times on the calendar of the user with this ID.</summary>
        Public Function CreateActivityTemplate(ByVal activityType As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userId As Guid) As Act.Framework.Activities.ActivityTemplate
            Return New Act.Framework.Activities.ActivityTemplate(_fw) With {
                .ActivityType = activityType, .StartDateTime = startTime, .EndDateTime = endTime, .ScheduledFor = userId}
        End Function

        Public Function GetActivityPriority(ByVal priority As Act.Framework.Activities.StandardActivityPriority) As Act.Framework.Activities.ActivityPriority
            Return _priorities.First(Function(p) p.Value = priority)
        End Function

        ''' <summary>The priority of that name (any case); Nothing when there is none.</summary>
        Public Function GetActivityPriority(ByVal priorityName As String) As Act.Framework.Activities.ActivityPriority
            Return _priorities.FirstOrDefault(Function(p) String.Equals(p.Name, priorityName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The saved activities that overlap the window (ends included) and pass every filter, in the sort's order.</summary>
        Public Function GetActivities(ByVal sort As Act.Framework.Activities.ActivitySortCriteria, ByVal filters As Act.Framework.Activities.ActivityInFilterCriteria(), ByVal fromDate As Date, ByVal toDate As Date) As Act.Framework.Activities.ActivityList
            Dim found = _fw.GetRecords(Of Act.Framework.Activities.Activity)().Where(Function(a) a.EndDateTime >= fromDate AndAlso a.StartDateTime <= toDate AndAlso filters.All(Function(f) f.Passes(a)))
            Return New Act.Framework.Activities.ActivityList(found.ToArray(), sort.Descriptor, sort.Direction)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    ''' <summary>An activity record: what a saved template holds.</summary>
    Partial Public Class Activity
        Private _activityType As ActivityType

        Public ReadOnly Property Contacts As New List(Of Act.Framework.Contacts.Contact)
        Public Property Regarding As String
        Public Property StartDateTime As Date
        Public Property EndDateTime As Date
        ''' <summary>Set from an ActivityType, or an ID or name of one; holds Nothing when that names no type.</summary>
        Public Property ActivityType As Object
            Get
                Return _activityType
            End Get
            Set(ByVal value As Object)
                _activityType = Framework.Activities.GetActivityType(value)
            End Set
        End Property
        Public Property IsPrivate As Boolean
        Public Property IsAlarmed As Boolean
        Public Property AlarmLeadMinutes As Integer
        Public Property Details As String
        Public Property Description As String
        Public Property Priority As ActivityPriority
        Public Property Color As System.Drawing.Color
        Public Property Location As String
        Public Property RecurSpec As ActivityRecurSpec
        Public Property AllowConflicts As Boolean
        Public Property ConfirmDialog As Boolean
        Public Property Attachment As Act.Framework.SupplementalFiles.Attachment
        Public Property Companies As Act.Framework.Companies.CompanyList
        Public Property Groups As Act.Framework.Groups.GroupList
        Public ReadOnly Property OpportunitySelection As New OpportunitySelection
        ''' <summary>The ID of the user whose calendar holds the activity.</summary>
        Public Property ScheduledFor As Guid
        ''' <summary>The grant under which a delegate scheduled it.</summary>
        Public Property ScheduledBy As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
        Public Property AutoFollowup As Boolean
        Public Property NoSkipWeekend As Boolean
        Public Property NextDays As Integer
        Public Property FollowupNotes As String
        Public Property UseLastConnectedPC As Boolean
        ''' <summary>The users the activity is also for (the caller's list).</summary>
        Public Property Users As Object
        ''' <summary>The records the activity is about (the caller's list).</summary>
        Public Property RegardingItems As Object
        Public Property AttachFileName As String
    End Class

    ''' <summary>
    ''' A new activity being filled in. It is stored as an activity record by Update or Save. It takes
    ''' two vocabularies: StartTime/EndTime/Subject/Notes/Reminder/ReminderInterval/Save are the
    ''' same as StartDateTime/EndDateTime/Regarding/Details/IsAlarmed/AlarmLeadMinutes/Update.
    ''' </summary>
    Public Class ActivityTemplate
        Inherits Activity

        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub

        Public Property StartTime As Date
            Get
                Return StartDateTime
            End Get
            Set(ByVal value As Date)
                StartDateTime = value
            End Set
        End Property
        Public Property EndTime As Date
            Get
                Return EndDateTime
            End Get
            Set(ByVal value As Date)
                EndDateTime = value
            End Set
        End Property
        Public Property Subject As Object
            Get
                Return Regarding
            End Get
            Set(ByVal value As Object)
                Regarding = CStr(value)
            End Set
        End Property
        Public Property Notes As String
            Get
                Return Details
            End Get
            Set(ByVal value As String)
                Details = value
            End Set
        End Property
        Public Property Reminder As Boolean
            Get
                Return IsAlarmed
            End Get
            Set(ByVal value As Boolean)
                IsAlarmed = value
            End Set
        End Property
        Public Property ReminderInterval As Integer
            Get
                Return AlarmLeadMinutes
            End Get
            Set(ByVal value As Integer)
                AlarmLeadMinutes = value
            End Set
        End Property
        Public Sub Save()
            Update()
        End Sub
    End Class

    ''' <summary>The opportunities an activity is linked to; Add takes a list of them.</summary>
    Public Class OpportunitySelection
        Inherits List(Of Act.Framework.Opportunities.Opportunity)
        Public Overloads Sub Add(ByVal opportunities As IEnumerable)
            For Each o As Act.Framework.Opportunities.Opportunity In opportunities
                MyBase.Add(o)
            Next
        End Sub
    End Class

    Public Class ActivityType
        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.ID = id
            Me.Name = name
        End Sub
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String
    End Class

    Public Class ActivityPriority
        Public Sub New(ByVal value As StandardActivityPriority)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As StandardActivityPriority
        Public ReadOnly Property Name As String
            Get
                Return Value.ToString()
            End Get
        End Property
    End Class

    Public Enum StandardActivityPriority
        Low
        Medium
        High
    End Enum

    Public Enum StandardActivityType
        Value2_Unnamed = 2
    End Enum

    Public Class ActivityRecurSpec
    End Class

    Public Enum ActivityField
        Value40_Unnamed = 40
        Value46_Unnamed = 46
    End Enum

    ''' <summary>An activity field by number: 46 is the start (StartDateTime); the others are read from the activity's Fields under their number.</summary>
    Public Class ActivityFieldDescriptor
        Public Sub New(ByVal field As ActivityField)
            Me.Field = field
        End Sub

        Public ReadOnly Property Field As ActivityField

        Public Function GetValue(ByVal activity As Activity) As Object
            If CInt(Field) = 46 Then Return activity.StartDateTime
            Return activity.Fields(CInt(Field).ToString())
        End Function
    End Class

    Public Class ActivitySortCriteria
        Public Sub New(ByVal descriptor As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Me.Descriptor = descriptor
            Me.Direction = direction
        End Sub

        Public ReadOnly Property Descriptor As ActivityFieldDescriptor
        Public ReadOnly Property Direction As ListSortDirection
    End Class

    ''' <summary>Keeps the activities whose field value is one of the values (an unset field reads as 0).</summary>
    Public Class ActivityInFilterCriteria
        Private ReadOnly _descriptor As ActivityFieldDescriptor
        Private ReadOnly _values As Array

        Public Sub New(ByVal descriptor As ActivityFieldDescriptor, ByVal values As Array)
            _descriptor = descriptor
            _values = values
        End Sub

        Public Function Passes(ByVal activity As Activity) As Boolean
            Dim value As Object = _descriptor.GetValue(activity)
            Return _values.Cast(Of Object)().Any(Function(v) CBool(value = v))
        End Function
    End Class

    ''' <summary>Activities ordered on the sort field (blank entries first).</summary>
    Public Class ActivityList
        Private ReadOnly _items As List(Of Activity)

        ''' <summary>The activities in the descriptor's order; Nothing entries are left out.</summary>
        Public Sub New(ByVal activities As Activity(), ByVal sortDescriptor As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Dim key As Func(Of Activity, Object) = Function(a) sortDescriptor.GetValue(a)
            Dim present = activities.Where(Function(a) a IsNot Nothing)
            _items = If(direction = ListSortDirection.Descending, present.OrderByDescending(key, Comparer(Of Object).Default), present.OrderBy(key, Comparer(Of Object).Default)).ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Activity
            Get
                Return _items(index)
            End Get
        End Property
    End Class

End Namespace

Namespace Act.Framework.CalendarDelegates
    ''' <summary>A grant of one user's calendar (the grantor's) to a delegate user.</summary>
    Public Class CalendarDelegateGrantor
        Public Sub New(ByVal grantor As Act.Framework.Users.User, ByVal delegateUserId As Guid)
            UserID = grantor.ID
            ContactID = grantor.ContactID
            Me.DelegateUserID = delegateUserId
        End Sub
        ''' <summary>The grantor's user ID and own contact.</summary>
        Public ReadOnly Property UserID As Guid
        Public ReadOnly Property ContactID As Guid
        Public ReadOnly Property DelegateUserID As Guid
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    ''' <summary>A file attached to a record: the file's path and the name it is shown by.</summary>
    Public Class Attachment
        Public Sub New(ByVal mate As AttachmentMate, ByVal fileName As String, ByVal displayName As String)
            Me.Mate = mate
            Me.FileName = fileName
            Me.DisplayName = displayName
        End Sub
        Public ReadOnly Property ID As Guid = Guid.NewGuid()
        Public ReadOnly Property Mate As AttachmentMate
        Public ReadOnly Property FileName As String
        Public ReadOnly Property DisplayName As String
    End Class

    Public Enum AttachmentMate
        History
        Url
        Value2_Unnamed = 2
    End Enum
End Namespace

Namespace Act.Framework.Histories
    ''' <summary>A history record; Update (the record's) saves it.</summary>
    Partial Public Class History
        Public Property Contacts As Object
        Public Property HistoryType As HistoryType
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Regarding As String
        Public Property Details As String
        Public Property Attachment As Act.Framework.SupplementalFiles.Attachment
        Public Property Companies As Object
        Public Property Groups As Object
        Public Property Opportunities As Object
        Public Property RecordManagerID As Guid

        Public Sub SetCompanies(ByVal companies As Object)
            Me.Companies = companies
        End Sub
        Public Sub SetGroups(ByVal groups As Object)
            Me.Groups = groups
        End Sub
        Public Sub SetOpportunities(ByVal opportunities As Object)
            Me.Opportunities = opportunities
        End Sub
    End Class

    Public Class HistoryType
        Public Sub New(ByVal id As Integer, ByVal name As String)
            Me.ID = id
            Me.Name = name
        End Sub
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String
    End Class

End Namespace
