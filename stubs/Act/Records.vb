' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: contacts, companies, groups, opportunities and lookups.
' Only the members the plug-in calls, doing plain in-memory work.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property Contacts As ContactManager
            Get
                Return New ContactManager(Me)
            End Get
        End Property
        Public ReadOnly Property Lookups As ActFramework_Lookups_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property MetaData As ActFramework_MetaData_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Opportunities As ActFramework_Opportunities_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Details As ActFramework_Details_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' <summary>The contacts of the framework's store.</summary>
    Public Class ContactManager
        Private ReadOnly _fw As ActFramework

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
        End Sub

        ''' <summary>The saved contacts with these IDs, in the order of the IDs.</summary>
        Public Function GetContactsByID(ByVal sort As Object, ByVal ids As Guid()) As Act.Framework.Contacts.ContactList
            Dim all As List(Of Act.Framework.Contacts.Contact) = _fw.GetRecords(Of Act.Framework.Contacts.Contact)()
            Return New Act.Framework.Contacts.ContactList(ids.SelectMany(Function(id) all.Where(Function(c) c.ID = id)))
        End Function

        ''' <summary>The saved contacts linked to the company (account) with this ID.</summary>
        Public Function GetContactsByAccount(ByVal sort As Object, ByVal accountId As Guid) As Act.Framework.Contacts.ContactList
            Return New Act.Framework.Contacts.ContactList(_fw.GetRecords(Of Act.Framework.Contacts.Contact)().Where(Function(c) c.CompanyID = accountId))
        End Function
        Public Function GetContactFieldDescriptor(ByVal name As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Contacts.ContactFieldDescriptor
            Throw New NotImplementedException()
        End Function
        Public Function GetContactFieldDescriptors() As Act.Framework.Contacts.ContactFieldDescriptor()
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_Lookups_Unnamed
        Public Function GetCriteriaColumn(ByVal tableName As String, ByVal columnName As String, ByVal flag As Boolean) As Act.Framework.Lookups.CriteriaColumn
            Throw New NotImplementedException()
        End Function
        Public Function GetCriteriaColumn(ByVal descriptor As Object) As Act.Framework.Lookups.CriteriaColumn
            Throw New NotImplementedException()
        End Function
        Public Function LookupCompaniesReplace(ByVal criteria As Act.Framework.Lookups.Criteria()) As Act.Framework.Lookups.CompanyLookup
            Throw New NotImplementedException()
        End Function
        Public Function LookupContactsReplace(ByVal criteria As Act.Framework.Lookups.Criteria(), ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Lookups.ContactLookup
            Throw New NotImplementedException()
        End Function
        Public Function GetContactUDCriteriaColumn(ByVal descriptor As Act.Framework.Contacts.ContactFieldDescriptor) As Act.Framework.Lookups.CriteriaColumn
            Throw New NotImplementedException()
        End Function
        Public Function GetContactUDCriteriaColumn(ByVal tableName As String, ByVal fieldName As String, ByVal flag As Boolean) As Act.Framework.Lookups.CriteriaColumn
            Throw New NotImplementedException()
        End Function
        Public Function GetContactLookup(ByVal criteria As Act.Framework.Lookups.Criteria(), ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Lookups.ContactLookup
            Throw New NotImplementedException()
        End Function
        Public Function GetCriteriaColumns(ByVal entity As Act.Framework.MetaData.Entity) As Act.Framework.Lookups.CriteriaColumn()
            Throw New NotImplementedException()
        End Function
        Public Function LookupGroups(ByVal criteria As Act.Framework.Lookups.Criteria()) As Act.Framework.Lookups.GroupLookup
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_MetaData_Unnamed
        Public Function GetEntityInfo(ByVal tableName As Object) As Act.Framework.MetaData.Entity
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_Opportunities_Unnamed
        Public Function GetOpportunities(ByVal sort As Object) As Act.Framework.Opportunities.OpportunityList
            Throw New NotImplementedException()
        End Function
        Public Function GetProcesses() As Act.Framework.Opportunities.Process_Unnamed()
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_Details_Unnamed
        Public Function GetChildren(Of T)(ByVal name As String) As Object
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    ''' <summary>A read-only list of records: Count, index, enumeration.</summary>
    Public Class RecordList(Of T)
        Implements IEnumerable(Of T)
        Private ReadOnly _items As List(Of T)

        Public Sub New(ByVal items As IEnumerable(Of T))
            _items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As T
            Get
                Return _items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Contacts
    Partial Public Class Contact
        Public Property FullName As String
        Public ReadOnly Property NameParts As Contact_NameParts_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property RecordManager As Act.Framework.Users.User
    End Class

    Public Class Contact_NameParts_Unnamed
        Public Sub SetParts(ByVal fullName As String, ByVal firstName As String, ByVal middleName As String, ByVal lastName As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ContactList
        Inherits Act.Framework.MutableEntities.RecordList(Of Contact)
        Public Sub New(ByVal items As IEnumerable(Of Contact))
            MyBase.New(items)
        End Sub
    End Class

End Namespace

Namespace Act.Framework.Companies
    Partial Public Class Company
        Public Property RecordManager As Act.Framework.Users.User
    End Class

    Public Class CompanyList
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As Company
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace

Namespace Act.Framework.Groups
    Partial Public Class Group
        Public Property RecordManager As Act.Framework.Users.User
    End Class

    Public Class GroupList
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

End Namespace

Namespace Act.Framework.Opportunities
    Partial Public Class Opportunity
        Public Sub SetRecordManager(ByVal user As Act.Framework.Users.User, ByVal [when] As Date)
            Throw New NotImplementedException()
        End Sub
        Public Sub SetManager(ByVal user As Act.Framework.Users.User)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class OpportunityList
        Implements IEnumerable
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Product
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ProductId As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ConfigurationNamespace As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Price As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class Stage
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    ''' element type of ActFramework.Opportunities.GetProcesses(); never named by the project
    Public Class Process_Unnamed
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function GetStages() As Stage()
            Throw New NotImplementedException()
        End Function
    End Class

    Public Enum OpportunityStatus
        Open = 0
        Value1_Unnamed = 1
        Value2_Unnamed = 2
        Value3_Unnamed = 3
    End Enum

    Public Class OpportunityProduct
    End Class
End Namespace

Namespace Act.Framework.Lookups
    Public Class Criteria
        ' (logic, groupStart, groupEnd, column, operator, value); callers pass Byte or Boolean
        ' for the two group flags.
        Public Sub New(ByVal logic As LogicalOperator, ByVal groupStart As Boolean, ByVal groupEnd As Boolean, ByVal column As CriteriaColumn, ByVal op As OperatorEnum, ByVal value As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class CriteriaColumn
        Public ReadOnly Property Sources As CriteriaColumn_Sources_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FieldDescriptor As CriteriaColumn_FieldDescriptor_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property CriteriaColumnHeading As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ColumnName As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class CriteriaColumn_Sources_Unnamed
        Public ReadOnly Property PrimaryIndex As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class CriteriaColumn_FieldDescriptor_Unnamed
        Public ReadOnly Property Length As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Enum LogicalOperator
        [And]
        None
    End Enum

    Public Enum OperatorEnum
        EqualTo
        [Equals]
        Value3_Unnamed = 3
        Value100_Unnamed = 100
        Value101_Unnamed = 101
    End Enum

    Public Enum ValueEnum
        Null
        [True]
        [False]
        Empty
        Value100_Unnamed = 100
    End Enum

    Public Class CompanyLookup
        Public Function GetCompanies(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Companies.CompanyList
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ContactLookup
        Public Function GetContacts(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class GroupLookup
        Public Function GetGroups(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Groups.GroupList
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace Act.Framework.MetaData
    Public Class Entity
    End Class
End Namespace

Namespace Act.Shared.Collections
    Public Class SortCriteria
        Public Sub New(ByVal descriptor As PropertyDescriptor, ByVal direction As ListSortDirection)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

