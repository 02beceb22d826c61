' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: activities, histories, attachments and calendar delegates.
' Only the members the plug-in calls, doing plain in-memory work.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property Histories As ActFramework_Histories_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property SupplementalFileManager As ActFramework_SupplementalFileManager_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property CalendarDelegates As ActFramework_CalendarDelegates_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Activities As ActFramework_Activities_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ActFramework_Histories_Unnamed
        Public Function GetHistoryType(ByVal key As Object) As Act.Framework.Histories.HistoryType
            Throw New NotImplementedException()
        End Function
        Public Function CreateHistory(ByVal contacts As Object, ByVal id As Guid, ByVal historyType As Act.Framework.Histories.HistoryType, ByVal flag As Boolean, ByVal startTime As Date, ByVal endTime As Date, ByVal regarding As Object, ByVal details As Object, ByVal attachment As Act.Framework.SupplementalFiles.Attachment) As Act.Framework.Histories.History
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_SupplementalFileManager_Unnamed
        Public Function CreateAttachment(ByVal mate As Act.Framework.SupplementalFiles.AttachmentMate, ByVal path As String, ByVal displayName As String, ByVal flag As Boolean) As Act.Framework.SupplementalFiles.Attachment
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_CalendarDelegates_Unnamed
        Public Function GetCalendarDelegateGrantor(ByVal contactId As Guid) As Act.Framework.CalendarDelegates.CalendarDelegateGrantor
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_Activities_Unnamed
        Public Function CreateActivityTemplate() As Act.Framework.Activities.ActivityTemplate
            Throw New NotImplementedException()
        End Function
        Public Function CreateActivityTemplate(ByVal activityType As Object, ByVal startTime As Date, ByVal endTime As Date, ByVal userId As Guid) As Act.Framework.Activities.ActivityTemplate
            Throw New NotImplementedException()
        End Function
        Public Function GetActivityPriority(ByVal priority As Act.Framework.Activities.StandardActivityPriority) As Act.Framework.Activities.ActivityPriority
            Throw New NotImplementedException()
        End Function
        Public Function GetActivityPriority(ByVal priorityName As String) As Act.Framework.Activities.ActivityPriority
            Throw New NotImplementedException()
        End Function
        Public Function GetActivities(ByVal sort As Act.Framework.Activities.ActivitySortCriteria, ByVal filters As Act.Framework.Activities.ActivityInFilterCriteria(), ByVal fromDate As Date, ByVal toDate As Date) As Act.Framework.Activities.ActivityList
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Activities
    Partial Public Class Activity
        Public Property StartDateTime As Date
        Public Property EndDateTime As Date
    End Class

    Public Class ActivityTemplate
        ' --- member set used in AccessorSync.vb ---
        Public ReadOnly Property Contacts As ActivityTemplate_Contacts_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Regarding As String
        Public Property StartDateTime As Date
        Public Property EndDateTime As Date
        Public Property ActivityType As Object
        Public Property IsPrivate As Boolean
        Public Property IsAlarmed As Boolean
        Public Property AlarmLeadMinutes As Integer
        Public Property Details As String
        Public Property Priority As ActivityPriority
        Public Property Color As System.Drawing.Color
        Public Sub Update()
            Throw New NotImplementedException()
        End Sub
        Public Property Location As String
        Public Property RecurSpec As ActivityRecurSpec
        Public ReadOnly Property ID As Guid
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        ' --- member set used in AccessorSync.2.vb ---
        Public Property StartTime As Date
        Public Property EndTime As Date
        Public Property Subject As Object
        Public Property AllowConflicts As Boolean
        Public Property ConfirmDialog As Boolean
        Public Property Description As String
        Public Property Reminder As Boolean
        Public Property ReminderInterval As Integer
        Public Property Notes As String
        Public Property Attachment As Act.Framework.SupplementalFiles.Attachment
        Public Property Companies As Act.Framework.Companies.CompanyList
        Public Property Groups As Act.Framework.Groups.GroupList
        Public ReadOnly Property OpportunitySelection As ActivityTemplate_OpportunitySelection_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Save()
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActivityTemplate_Contacts_Unnamed
        Public Sub Add(ByVal contact As Object)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ActivityTemplate_OpportunitySelection_Unnamed
        Public Sub Add(ByVal opportunities As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActivityPriority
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

    Public Class ActivityFieldDescriptor
        Public Sub New(ByVal field As ActivityField)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActivitySortCriteria
        Public Sub New(ByVal descriptor As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActivityInFilterCriteria
        Public Sub New(ByVal descriptor As ActivityFieldDescriptor, ByVal values As Array)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActivityList
        Public Sub New(ByVal activities As Activity(), ByVal sortDescriptor As ActivityFieldDescriptor, ByVal direction As ListSortDirection)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As Activity
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace

Namespace Act.Framework.CalendarDelegates
    Public Class CalendarDelegateGrantor
    End Class
End Namespace

Namespace Act.Framework.SupplementalFiles
    Public Class Attachment
        Public ReadOnly Property ID As Guid
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Enum AttachmentMate
        History
        Url
        Value2_Unnamed = 2
    End Enum
End Namespace

Namespace Act.Framework.Histories
    Partial Public Class History
        Public Sub SetCompanies(ByVal companies As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetGroups(ByVal groups As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetOpportunities(ByVal opportunities As Object)
            Throw New NotImplementedException()
        End Sub
        Public Sub Update()
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property ID As Guid
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property RecordManagerID As Guid
    End Class

    Public Class HistoryType
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace
