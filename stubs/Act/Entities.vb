' Stand-in for the host CRM's SDK (Act.*): the record classes and the field accessors of each
' kind of record. The other files add the members their managers need (Partial classes).
Namespace Act.Framework.Contacts
    Partial Public Class Contact
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub

        ''' <summary>The ID of the company (account) the contact is linked to.</summary>
        Public Property CompanyID As Guid
    End Class

    Public Class ContactFieldDescriptor
        Inherits Act.Framework.MutableEntities.MutableEntityFieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Companies
    Partial Public Class Company
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
    End Class

    Public Class CompanyFieldDescriptor
        Inherits Act.Framework.MutableEntities.MutableEntityFieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Partial Public Class Group
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
    End Class

    Public Class GroupFieldDescriptor
        Inherits Act.Framework.MutableEntities.MutableEntityFieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Partial Public Class Opportunity
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Activities
    Partial Public Class Activity
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Histories
    Partial Public Class History
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
    End Class

    Public Class HistoryFieldDescriptor
        Inherits Act.Framework.MutableEntities.MutableEntityFieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Notes
    Partial Public Class Note
        Inherits Act.Framework.MutableEntities.MutableEntity
        Public Sub New(ByVal framework As Act.Framework.ActFramework)
            MyBase.New(framework)
        End Sub
        Public Property RecordManagerID As Guid
    End Class

    Public Class NoteFieldDescriptor
        Inherits Act.Framework.MutableEntities.MutableEntityFieldDescriptor
        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field)
        End Sub
    End Class
End Namespace
