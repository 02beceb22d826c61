' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: contacts, companies, groups, opportunities and lookups.
' Only the members the plug-in calls, doing plain in-memory work: lookups evaluate their criteria against the saved records.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Private _lookups As LookupManager
        Private ReadOnly _processes As New List(Of Act.Framework.Opportunities.OpportunityProcess)

        Public ReadOnly Property Contacts As ContactManager
            Get
                Return New ContactManager(Me)
            End Get
        End Property

        ''' <summary>The lookup manager; it keeps one criteria column per table and column.</summary>
        Public ReadOnly Property Lookups As LookupManager
            Get
                If _lookups Is Nothing Then _lookups = New LookupManager(Me)
                Return _lookups
            End Get
        End Property

        Public ReadOnly Property MetaData As MetaDataManager
            Get
                Return New MetaDataManager()
            End Get
        End Property

        Public ReadOnly Property Opportunities As OpportunityManager
            Get
                Return New OpportunityManager(Me, _processes)
            End Get
        End Property

        Public ReadOnly Property Details As DetailManager
            Get
                Return New DetailManager()
            End Get
        End Property

        ''' <summary>Every field definition of every record type.</summary>
        Public Function AllFields() As List(Of Act.Framework.Database.FieldDescriptor)
            Dim result As New List(Of Act.Framework.Database.FieldDescriptor)
            For Each rt As Integer In New Integer() {0, 1, 2, 3, 4}
                Dim fields As Act.Framework.Database.FieldDescriptorCollection = Me.Fields.GetFields(CType(rt, Act.Framework.Database.RecordType))
                For i As Integer = 0 To fields.Count - 1
                    result.Add(fields(i))
                Next
            Next
            Return result
        End Function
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

        ''' <summary>The accessor of the contact field with this name or display name; Nothing when there is none.</summary>
        Public Function GetContactFieldDescriptor(ByVal name As String, ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Contacts.ContactFieldDescriptor
            Return GetContactFieldDescriptors().FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(d.DisplayName, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetContactFieldDescriptors() As Act.Framework.Contacts.ContactFieldDescriptor()
            Dim fields As Act.Framework.Database.FieldDescriptorCollection = _fw.Fields.GetFields(Act.Framework.Database.RecordType.Contact)
            Dim result As New List(Of Act.Framework.Contacts.ContactFieldDescriptor)
            For i As Integer = 0 To fields.Count - 1
                result.Add(New Act.Framework.Contacts.ContactFieldDescriptor(fields(i)))
            Next
            Return result.ToArray()
        End Function
    End Class

    ''' <summary>Criteria columns and lookups of contacts, companies and groups.</summary>
    Public Class LookupManager
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _columns As New Dictionary(Of String, Act.Framework.Lookups.CriteriaColumn)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
        End Sub

        ''' <summary>
        ''' The column of the field with this table and column name. When no field defines it, create
        ''' True gives a column of that name all the same (a user-defined column), False gives Nothing.
        ''' </summary>
        Public Function GetCriteriaColumn(ByVal tableName As String, ByVal columnName As String, ByVal create As Boolean) As Act.Framework.Lookups.CriteriaColumn
            Dim field As Act.Framework.Database.FieldDescriptor = _fw.AllFields().FirstOrDefault(Function(f) String.Equals(f.TableName, tableName, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(f.ColumnName, columnName, StringComparison.OrdinalIgnoreCase))
            If field Is Nothing AndAlso Not create Then Return Nothing
            Return ColumnOf(tableName, columnName, field)
        End Function

        ''' <summary>The column of a record field accessor; Nothing for Nothing.</summary>
        Public Function GetCriteriaColumn(ByVal descriptor As Object) As Act.Framework.Lookups.CriteriaColumn
            If descriptor Is Nothing Then Return Nothing
            Dim field As Act.Framework.Database.FieldDescriptor = DirectCast(descriptor, Act.Framework.MutableEntities.MutableEntityFieldDescriptor).Field
            Return ColumnOf(field.TableName, field.ColumnName, field)
        End Function

        Public Function GetContactUDCriteriaColumn(ByVal descriptor As Act.Framework.Contacts.ContactFieldDescriptor) As Act.Framework.Lookups.CriteriaColumn
            Return GetCriteriaColumn(descriptor)
        End Function

        Public Function GetContactUDCriteriaColumn(ByVal tableName As String, ByVal fieldName As String, ByVal create As Boolean) As Act.Framework.Lookups.CriteriaColumn
            Return GetCriteriaColumn(tableName, fieldName, create)
        End Function

        ''' <summary>The columns of every field of the entity's table.</summary>
        Public Function GetCriteriaColumns(ByVal entity As Act.Framework.MetaData.Entity) As Act.Framework.Lookups.CriteriaColumn()
            Return _fw.AllFields().Where(Function(f) String.Equals(f.TableName, entity.TableName, StringComparison.OrdinalIgnoreCase)).Select(Function(f) ColumnOf(f.TableName, f.ColumnName, f)).ToArray()
        End Function

        Public Function LookupCompaniesReplace(ByVal criteria As Act.Framework.Lookups.Criteria()) As Act.Framework.Lookups.CompanyLookup
            Return New Act.Framework.Lookups.CompanyLookup(_fw, criteria)
        End Function

        Public Function LookupContactsReplace(ByVal criteria As Act.Framework.Lookups.Criteria(), ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Lookups.ContactLookup
            Return New Act.Framework.Lookups.ContactLookup(_fw, criteria)
        End Function

        Public Function GetContactLookup(ByVal criteria As Act.Framework.Lookups.Criteria(), ByVal flag1 As Boolean, ByVal flag2 As Boolean) As Act.Framework.Lookups.ContactLookup
            Return New Act.Framework.Lookups.ContactLookup(_fw, criteria)
        End Function

        Public Function LookupGroups(ByVal criteria As Act.Framework.Lookups.Criteria()) As Act.Framework.Lookups.GroupLookup
            Return New Act.Framework.Lookups.GroupLookup(_fw, criteria)
        End Function

        Private Function ColumnOf(ByVal tableName As String, ByVal columnName As String, ByVal field As Act.Framework.Database.FieldDescriptor) As Act.Framework.Lookups.CriteriaColumn
            Dim key As String = tableName & "." & columnName
            If Not _columns.ContainsKey(key) Then _columns(key) = New Act.Framework.Lookups.CriteriaColumn(tableName, columnName, field)
            Return _columns(key)
        End Function
    End Class

    Public Class MetaDataManager
        ''' <summary>The entity stored in this table.</summary>
        Public Function GetEntityInfo(ByVal tableName As Object) As Act.Framework.MetaData.Entity
            Return New Act.Framework.MetaData.Entity(CStr(tableName))
        End Function
    End Class

    ''' <summary>Opportunities and the sales processes they move through.</summary>
    Public Class OpportunityManager
        Private ReadOnly _fw As ActFramework
        Private ReadOnly _processes As List(Of Act.Framework.Opportunities.OpportunityProcess)

        Public Sub New(ByVal fw As ActFramework, ByVal processes As List(Of Act.Framework.Opportunities.OpportunityProcess))
            _fw = fw
            _processes = processes
        End Sub

        Public Function GetOpportunities(ByVal sort As Object) As Act.Framework.Opportunities.OpportunityList
            Return New Act.Framework.Opportunities.OpportunityList(_fw, _fw.GetRecords(Of Act.Framework.Opportunities.Opportunity)())
        End Function

        Public Function GetProcesses() As Act.Framework.Opportunities.OpportunityProcess()
            Return _processes.ToArray()
        End Function

        Public Sub AddProcess(ByVal process As Act.Framework.Opportunities.OpportunityProcess)
            _processes.Add(process)
        End Sub
    End Class

    Public Class DetailManager
        ''' <summary>A new, empty collection of child rows of type T (the name says which relation).</summary>
        Public Function GetChildren(Of T As New)(ByVal name As String) As Act.Framework.Opportunities.ChildList(Of T)
            Return New Act.Framework.Opportunities.ChildList(Of T)()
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
        Private _nameParts As ContactNameParts

        Public Property FullName As String

        Public ReadOnly Property NameParts As ContactNameParts
            Get
                If _nameParts Is Nothing Then _nameParts = New ContactNameParts()
                Return _nameParts
            End Get
        End Property

        Public Property RecordManager As Act.Framework.Users.User
    End Class

    ''' <summary>The parts of a contact's name.</summary>
    Public Class ContactNameParts
        Public Property FullName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String

        Public Sub SetParts(ByVal fullName As String, ByVal firstName As String, ByVal middleName As String, ByVal lastName As String)
            Me.FullName = fullName
            Me.FirstName = firstName
            Me.MiddleName = middleName
            Me.LastName = lastName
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
        Inherits Act.Framework.MutableEntities.RecordList(Of Company)
        Public Sub New(ByVal items As IEnumerable(Of Company))
            MyBase.New(items)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Groups
    Partial Public Class Group
        Public Property RecordManager As Act.Framework.Users.User
    End Class

    Public Class GroupList
        Inherits Act.Framework.MutableEntities.RecordList(Of Group)
        Public Sub New(ByVal items As IEnumerable(Of Group))
            MyBase.New(items)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Opportunities
    Partial Public Class Opportunity
        Private ReadOnly _products As New List(Of OpportunityProduct)

        Public Property Status As OpportunityStatus
        Public Property Stage As Stage
        Public Property ExpectedCloseDate As Date
        Public Property ProbabilityLocked As Boolean
        Public Property OpportunityReference As Double
        ''' <summary>The ID of the company the opportunity is for.</summary>
        Public Property CompanyID As Guid
        Public Property RecordManager As Act.Framework.Users.User
        Public ReadOnly Property AssignedTo As Act.Framework.Users.User

        ''' <summary>The product rows of the opportunity.</summary>
        Public ReadOnly Property Products As List(Of OpportunityProduct)
            Get
                Return _products
            End Get
        End Property

        Public Sub SetAssignedTo(ByVal user As Act.Framework.Users.User, ByVal assignedBy As Act.Framework.Users.User)
            _AssignedTo = user
        End Sub

        ''' <summary>Adds a row for the product, sold at this price.</summary>
        Public Sub AddOpportunityProduct(ByVal product As Product, ByVal price As Double)
            _products.Add(New OpportunityProduct With {.Name = product.Name, .ProductId = product.ProductId, .ConfigurationNamespace = product.ConfigurationNamespace, .Price = price})
        End Sub

        ''' <summary>Takes these product rows (OpportunityProduct items) into the opportunity.</summary>
        Public Sub ParameterEdit(ByVal items As Object(), ByVal parameters As Object)
            For Each item As Object In items
                _products.Add(DirectCast(item, OpportunityProduct))
            Next
        End Sub

        Public Sub SetRecordManager(ByVal user As Act.Framework.Users.User, ByVal [when] As Date)
            RecordManager = user
        End Sub

        Public Sub SetManager(ByVal user As Act.Framework.Users.User)
            RecordManager = user
        End Sub
    End Class

    Public Class OpportunityList
        Inherits Act.Framework.MutableEntities.RecordList(Of Opportunity)
        Private ReadOnly _fw As Act.Framework.ActFramework

        Public Sub New(ByVal fw As Act.Framework.ActFramework, ByVal items As IEnumerable(Of Opportunity))
            MyBase.New(items)
            _fw = fw
        End Sub

        ''' <summary>A new opportunity, not saved yet.</summary>
        Public Function AddNew() As Opportunity
            Return New Opportunity(_fw)
        End Function
    End Class

    ''' <summary>A product of the catalogue.</summary>
    Public Class Product
        Public Property Name As String
        Public Property ProductId As Guid
        Public Property ConfigurationNamespace As String
        Public Property Price As Double
    End Class

    ''' <summary>A product row of an opportunity.</summary>
    Public Class OpportunityProduct
        Public Property Name As String
        Public Property ProductId As Guid
        Public Property ConfigurationNamespace As String
        Public Property UnitCost As Double
        Public Property Price As Double
    End Class

    ''' <summary>Child rows: AddNew makes a row and keeps it.</summary>
    Public Class ChildList(Of T As New)
        Inherits List(Of T)

        Public Function AddNew() As T
            Dim row As New T()
            Add(row)
            Return row
        End Function
    End Class

    Public Class Stage
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
    End Class

    ''' <summary>A sales process: a name and its stages in order (element of Opportunities.GetProcesses()).</summary>
    Public Class OpportunityProcess
        Private ReadOnly _stages As Stage()

        Public Sub New(ByVal name As String, ByVal stages As Stage())
            Me.Name = name
            _stages = stages
        End Sub

        Public ReadOnly Property Name As String

        Public Function GetStages() As Stage()
            Return _stages
        End Function
    End Class

    Public Enum OpportunityStatus
        Open = 0
        Value1_Unnamed = 1
        Value2_Unnamed = 2
        Value3_Unnamed = 3
    End Enum
End Namespace

Namespace Act.Framework.Lookups
    ''' <summary>
    ''' One line of a lookup: (logic, groupStart, groupEnd, column, operator, value). The logical
    ''' operator joins the line to the next one; the group flags open a parenthesis before it and
    ''' close one after it.
    ''' </summary>
    Public Class Criteria
        Public Sub New(ByVal logic As LogicalOperator, ByVal groupStart As Boolean, ByVal groupEnd As Boolean, ByVal column As CriteriaColumn, ByVal op As OperatorEnum, ByVal value As Object)
            Me.LogicalOperator = logic
            Me.GroupStart = groupStart
            Me.GroupEnd = groupEnd
            Me.Column = column
            Me.Operator = op
            Me.Value = value
        End Sub

        Public Property LogicalOperator As LogicalOperator
        Public ReadOnly Property GroupStart As Boolean
        Public ReadOnly Property GroupEnd As Boolean
        Public ReadOnly Property Column As CriteriaColumn
        Public ReadOnly Property [Operator] As OperatorEnum
        Public ReadOnly Property Value As Object

        ''' <summary>Whether the record's value in the column passes this line.</summary>
        Friend Function Test(ByVal record As Act.Framework.MutableEntities.MutableEntity) As Boolean
            If Column Is Nothing Then Throw New InvalidOperationException("A criterion has no column.")
            Dim stored As Object = record.Fields(Column.ColumnName)
            Select Case [Operator]
                Case OperatorEnum.EqualTo
                    Return IsEqual(stored, Value)
                Case OperatorEnum.Contains
                    Return AsText(stored).IndexOf(AsText(Value), StringComparison.CurrentCultureIgnoreCase) >= 0
                Case OperatorEnum.ContainsData
                    Return Not IsBlank(stored)
                Case OperatorEnum.DoesNotContainData
                    Return IsBlank(stored)
                Case Else
                    Throw New NotSupportedException("The operator " & [Operator].ToString() & " is not supported.")
            End Select
        End Function

        Private Shared Function IsBlank(ByVal v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v).Trim() = "")
        End Function

        Private Shared Function AsText(ByVal v As Object) As String
            If TypeOf v Is ValueEnum Then
                Select Case DirectCast(v, ValueEnum)
                    Case ValueEnum.True : Return "True"
                    Case ValueEnum.False : Return "False"
                    Case Else : Return ""
                End Select
            End If
            Return If(IsBlank(v), "", Convert.ToString(v))
        End Function

        ''' <summary>Equality of a stored value and a criteria value: as yes/no, date, number or text (ignoring case).</summary>
        Private Shared Function IsEqual(ByVal stored As Object, ByVal value As Object) As Boolean
            If TypeOf value Is ValueEnum Then
                Select Case DirectCast(value, ValueEnum)
                    Case ValueEnum.True : Return Not IsBlank(stored) AndAlso CBool(stored)
                    Case ValueEnum.False : Return IsBlank(stored) OrElse Not CBool(stored)
                    Case Else : Return IsBlank(stored)
                End Select
            End If
            If IsBlank(stored) OrElse IsBlank(value) Then Return IsBlank(stored) AndAlso IsBlank(value)
            If TypeOf stored Is Date Then
                Dim d As Date
                If TypeOf value Is Date Then
                    d = CDate(value)
                ElseIf Not Date.TryParse(AsText(value), d) Then
                    Return False
                End If
                Return If(d.TimeOfDay = TimeSpan.Zero, CDate(stored).Date = d, CDate(stored) = d)
            End If
            If Not TypeOf stored Is String AndAlso IsNumeric(stored) AndAlso IsNumeric(value) Then Return CDec(stored) = CDec(value)
            Return String.Equals(AsText(stored), AsText(value), StringComparison.CurrentCultureIgnoreCase)
        End Function

        ''' <summary>The records that pass the criteria (Nothing lines are skipped), And before Or, in parentheses first; then sorted.</summary>
        Friend Shared Function Run(Of T As Act.Framework.MutableEntities.MutableEntity)(ByVal records As IEnumerable(Of T), ByVal criteria As Criteria(), ByVal sort As Act.Shared.Collections.SortCriteria()) As IEnumerable(Of T)
            Dim lines As List(Of Criteria) = criteria.Where(Function(c) c IsNot Nothing).ToList()
            Dim found As List(Of T) = records.Where(Function(r) Matches(r, lines)).ToList()
            If sort Is Nothing OrElse sort.Length = 0 Then Return found
            Return found.OrderBy(Function(r) CType(r, Act.Framework.MutableEntities.MutableEntity), New Act.Shared.Collections.SortComparer(sort)).ToList()
        End Function

        Private Shared Function Matches(ByVal record As Act.Framework.MutableEntities.MutableEntity, ByVal lines As List(Of Criteria)) As Boolean
            If lines.Count = 0 Then Return True
            Dim tokens As New List(Of Object)
            For k As Integer = 0 To lines.Count - 1
                If lines(k).GroupStart Then tokens.Add("(")
                tokens.Add(lines(k).Test(record))
                If lines(k).GroupEnd Then tokens.Add(")")
                If k < lines.Count - 1 Then
                    Select Case lines(k).LogicalOperator
                        Case LogicalOperator.And : tokens.Add("AND")
                        Case LogicalOperator.Or : tokens.Add("OR")
                        Case Else : Throw New InvalidOperationException("No logical operator joins criterion " & k & " to the next one.")
                    End Select
                End If
            Next
            Dim position As Integer = 0
            Dim result As Boolean = ParseOr(tokens, position)
            If position <> tokens.Count Then Throw New InvalidOperationException("The parentheses of the criteria do not match.")
            Return result
        End Function

        Private Shared Function ParseOr(ByVal tokens As List(Of Object), ByRef position As Integer) As Boolean
            Dim result As Boolean = ParseAnd(tokens, position)
            While position < tokens.Count AndAlso Equals(tokens(position), "OR")
                position += 1
                result = ParseAnd(tokens, position) Or result
            End While
            Return result
        End Function

        Private Shared Function ParseAnd(ByVal tokens As List(Of Object), ByRef position As Integer) As Boolean
            Dim result As Boolean = ParseOne(tokens, position)
            While position < tokens.Count AndAlso Equals(tokens(position), "AND")
                position += 1
                result = ParseOne(tokens, position) And result
            End While
            Return result
        End Function

        Private Shared Function ParseOne(ByVal tokens As List(Of Object), ByRef position As Integer) As Boolean
            If position >= tokens.Count Then Throw New InvalidOperationException("The parentheses of the criteria do not match.")
            Dim token As Object = tokens(position)
            position += 1
            If TypeOf token Is Boolean Then Return CBool(token)
            If Not Equals(token, "(") Then Throw New InvalidOperationException("The parentheses of the criteria do not match.")
            Dim result As Boolean = ParseOr(tokens, position)
            If position >= tokens.Count OrElse Not Equals(tokens(position), ")") Then Throw New InvalidOperationException("The parentheses of the criteria do not match.")
            position += 1
            Return result
        End Function
    End Class

    ''' <summary>A column lookups can test: a table and column, with the field that defines it (Nothing for a user-defined column).</summary>
    Public Class CriteriaColumn
        Private ReadOnly _field As Act.Framework.Database.FieldDescriptor

        Public Sub New(ByVal tableName As String, ByVal columnName As String, ByVal field As Act.Framework.Database.FieldDescriptor)
            Me.TableName = tableName
            Me.ColumnName = columnName
            _field = field
            Me.FieldDescriptor = New CriteriaColumnField(If(field Is Nothing, 0, field.MaximumLength))
        End Sub

        Public ReadOnly Property TableName As String
        Public ReadOnly Property ColumnName As String
        Public ReadOnly Property Sources As New CriteriaColumnSources()
        Public ReadOnly Property FieldDescriptor As CriteriaColumnField

        ''' <summary>The field's display name; the column name for a user-defined column.</summary>
        Public ReadOnly Property CriteriaColumnHeading As String
            Get
                Return If(_field Is Nothing, ColumnName, _field.DisplayName)
            End Get
        End Property
    End Class

    Public Class CriteriaColumnSources
        ''' <summary>How many leading characters of a value the column's primary index holds; 0 when it has none.</summary>
        Public Property PrimaryIndex As Integer
    End Class

    Public Class CriteriaColumnField
        Public Sub New(ByVal length As Integer)
            Me.Length = length
        End Sub

        ''' <summary>The field's length in characters; 0 when not limited.</summary>
        Public ReadOnly Property Length As Integer
    End Class

    Public Enum LogicalOperator
        [And] = 0
        [Or] = 1
        None = 2
    End Enum

    Public Enum OperatorEnum
        EqualTo = 0
        [Equals] = 0
        Contains = 3
        ContainsData = 100
        DoesNotContainData = 101
    End Enum

    Public Enum ValueEnum
        [False] = 0
        [True] = 1
        Empty = 2
        Null = 100
    End Enum

    Public Class CompanyLookup
        Private ReadOnly _fw As Act.Framework.ActFramework
        Private ReadOnly _criteria As Criteria()

        Public Sub New(ByVal fw As Act.Framework.ActFramework, ByVal criteria As Criteria())
            _fw = fw
            _criteria = criteria
        End Sub

        Public Function GetCompanies(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Companies.CompanyList
            Return New Act.Framework.Companies.CompanyList(Criteria.Run(_fw.GetRecords(Of Act.Framework.Companies.Company)(), _criteria, sort))
        End Function
    End Class

    Public Class ContactLookup
        Private ReadOnly _fw As Act.Framework.ActFramework
        Private ReadOnly _criteria As Criteria()

        Public Sub New(ByVal fw As Act.Framework.ActFramework, ByVal criteria As Criteria())
            _fw = fw
            _criteria = criteria
        End Sub

        Public Function GetContacts(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Contacts.ContactList
            Return New Act.Framework.Contacts.ContactList(Criteria.Run(_fw.GetRecords(Of Act.Framework.Contacts.Contact)(), _criteria, sort))
        End Function
    End Class

    Public Class GroupLookup
        Private ReadOnly _fw As Act.Framework.ActFramework
        Private ReadOnly _criteria As Criteria()

        Public Sub New(ByVal fw As Act.Framework.ActFramework, ByVal criteria As Criteria())
            _fw = fw
            _criteria = criteria
        End Sub

        Public Function GetGroups(ByVal sort As Act.Shared.Collections.SortCriteria()) As Act.Framework.Groups.GroupList
            Return New Act.Framework.Groups.GroupList(Criteria.Run(_fw.GetRecords(Of Act.Framework.Groups.Group)(), _criteria, sort))
        End Function
    End Class
End Namespace

Namespace Act.Framework.MetaData
    Public Class Entity
        Public Sub New(ByVal tableName As String)
            Me.TableName = tableName
        End Sub

        Public ReadOnly Property TableName As String
    End Class
End Namespace

Namespace Act.Shared.Collections
    ''' <summary>Sort on the value a field accessor reads, ascending or descending.</summary>
    Public Class SortCriteria
        Public Sub New(ByVal descriptor As PropertyDescriptor, ByVal direction As ListSortDirection)
            Me.Descriptor = descriptor
            Me.Direction = direction
        End Sub

        Public ReadOnly Property Descriptor As PropertyDescriptor
        Public ReadOnly Property Direction As ListSortDirection
    End Class

    ''' <summary>Orders records by each sort criterion in turn; blank values first, text ignoring case.</summary>
    Friend Class SortComparer
        Implements IComparer(Of Act.Framework.MutableEntities.MutableEntity)
        Private ReadOnly _sort As SortCriteria()

        Public Sub New(ByVal sort As SortCriteria())
            _sort = sort
        End Sub

        Public Function Compare(ByVal x As Act.Framework.MutableEntities.MutableEntity, ByVal y As Act.Framework.MutableEntities.MutableEntity) As Integer Implements IComparer(Of Act.Framework.MutableEntities.MutableEntity).Compare
            For Each s As SortCriteria In _sort
                Dim result As Integer = CompareValues(s.Descriptor.GetValue(x), s.Descriptor.GetValue(y))
                If result <> 0 Then Return If(s.Direction = ListSortDirection.Descending, -result, result)
            Next
            Return 0
        End Function

        Private Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            If a Is Nothing OrElse b Is Nothing Then Return If(a Is Nothing, 0, 1) - If(b Is Nothing, 0, 1)
            If TypeOf a Is String OrElse a.GetType() IsNot b.GetType() Then Return String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.CurrentCultureIgnoreCase)
            Return DirectCast(a, IComparable).CompareTo(b)
        End Function
    End Class
End Namespace
