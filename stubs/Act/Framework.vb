' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: the framework object and
' its in-memory record store. Only what the plug-in calls, doing plain in-memory work. The other
' files of this folder add the managers to the Partial class ActFramework.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Private ReadOnly _store As New List(Of Act.Framework.MutableEntities.MutableEntity)
        Private ReadOnly _users As New UserManager()
        Private ReadOnly _database As New DatabaseManager()
        Private ReadOnly _fields As New FieldManager()

        Public Property DatabaseName As String = ""
        ''' <summary>The SQL Server connection string of the database this framework has open.</summary>
        Public Property ConnectionString As String = ""
        Public Property ApplicationVersion As Object = New Version(12, 0)
        Public Property CurrentUser As Act.Framework.Users.User

        ''' <summary>The same user as CurrentUser.</summary>
        Public ReadOnly Property User As Act.Framework.Users.User
            Get
                Return CurrentUser
            End Get
        End Property

        Public ReadOnly Property AllUsers As Act.Framework.Users.User()
            Get
                Return _users.GetAllUsers()
            End Get
        End Property

        Public ReadOnly Property Users As UserManager
            Get
                Return _users
            End Get
        End Property

        Public ReadOnly Property Database As DatabaseManager
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Fields As FieldManager
            Get
                Return _fields
            End Get
        End Property

        ''' <summary>Every saved record of type T, in the order they were first saved.</summary>
        Public Function GetRecords(Of T As Act.Framework.MutableEntities.MutableEntity)() As List(Of T)
            Return _store.OfType(Of T)().ToList()
        End Function

        Friend Sub Store(ByVal entity As Act.Framework.MutableEntities.MutableEntity)
            If Not _store.Contains(entity) Then _store.Add(entity)
        End Sub
    End Class

    Partial Public Class UserManager
        Private ReadOnly _users As New List(Of Act.Framework.Users.User)

        Public Sub Add(ByVal user As Act.Framework.Users.User)
            _users.Add(user)
        End Sub

        Public Function GetAllUsers() As Act.Framework.Users.User()
            Return _users.ToArray()
        End Function
    End Class

    Partial Public Class DatabaseManager
        Public Event BeforeDatabaseLock As EventHandler(Of Act.Framework.Database.DatabaseLockInformation)

        ''' <summary>True between LockDatabase and UnlockDatabase.</summary>
        Public ReadOnly Property IsLocked As Boolean
            Get
                Return _locked
            End Get
        End Property
        Private _locked As Boolean

        Public Sub LockDatabase(ByVal reason As Act.Framework.Database.DatabaseLockReason)
            RaiseEvent BeforeDatabaseLock(Me, New Act.Framework.Database.DatabaseLockInformation())
            _locked = True
        End Sub

        Public Sub UnlockDatabase()
            _locked = False
        End Sub
    End Class

    ''' <summary>The field definitions of each record type.</summary>
    Partial Public Class FieldManager
        Private ReadOnly _fields As New List(Of Act.Framework.Database.FieldDescriptor)

        Public Function GetFields(ByVal recordType As Act.Framework.Database.RecordType) As Act.Framework.Database.FieldDescriptorCollection
            Return New Act.Framework.Database.FieldDescriptorCollection(_fields.Where(Function(f) f.RecordType = recordType))
        End Function

        ''' <summary>Adds a new field; a field of the same name and record type is an error.</summary>
        Public Sub Save(ByVal field As Act.Framework.Database.FieldDescriptor)
            If _fields.Contains(field) Then Return
            If _fields.Any(Function(f) f.RecordType = field.RecordType AndAlso String.Equals(f.Name, field.Name, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("A field named " & field.Name & " already exists.")
            End If
            _fields.Add(field)
        End Sub

        Public Sub Update(ByVal field As Act.Framework.Database.FieldDescriptor)
            If Not _fields.Contains(field) Then Throw New InvalidOperationException("The field " & field.Name & " does not exist.")
        End Sub

        ''' <summary>Removes a field, as another user of the database can while the plug-in works on it.</summary>
        Public Sub Delete(ByVal field As Act.Framework.Database.FieldDescriptor)
            _fields.Remove(field)
        End Sub
    End Class
End Namespace

Namespace Act.Framework.Users
    Partial Public Class User
        Public Property UserName As String
        Public Property DisplayName As String
        Public Property ContactID As Guid
        Public Property ID As Guid = Guid.NewGuid()
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    ''' <summary>A record: its field values by column name, saved into the framework's store.</summary>
    Partial Public MustInherit Class MutableEntity
        Private ReadOnly _values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _framework As Act.Framework.ActFramework

        Protected Sub New(ByVal framework As Act.Framework.ActFramework)
            _framework = framework
        End Sub

        Public Property ID As Guid = Guid.NewGuid()

        Public ReadOnly Property Framework As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        ''' <summary>A field's stored value by column name; Nothing when never set.</summary>
        Public Property Fields(ByVal columnName As String) As Object
            Get
                Dim v As Object = Nothing
                _values.TryGetValue(columnName, v)
                Return v
            End Get
            Set(ByVal value As Object)
                _values(columnName) = value
            End Set
        End Property

        ''' <summary>Saves the record into the framework's store.</summary>
        Public Overridable Sub Update()
            ' Update only adds the record, once, to this framework's in-memory list, and a second
            ' call on the same record adds nothing. It writes nothing to a database, unlike the
            ' real SDK, whose Update saves the record's changes to the database.
            _framework.Store(Me)
        End Sub
    End Class

    ''' <summary>The accessor of one field on records: reads and writes the record's value.</summary>
    Partial Public Class MutableEntityFieldDescriptor
        Inherits PropertyDescriptor

        Private ReadOnly _field As Act.Framework.Database.FieldDescriptor

        Public Sub New(ByVal field As Act.Framework.Database.FieldDescriptor)
            MyBase.New(field.Name, Nothing)
            _field = field
        End Sub

        Public ReadOnly Property Field As Act.Framework.Database.FieldDescriptor
            Get
                Return _field
            End Get
        End Property

        Public ReadOnly Property ColumnName As String
            Get
                Return _field.ColumnName
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return _field.TableName
            End Get
        End Property

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return _field.DisplayName
            End Get
        End Property

        Public ReadOnly Property FieldDataType As Act.Framework.Database.FieldDataType
            Get
                Return _field.FieldDataType
            End Get
        End Property

        Public ReadOnly Property ACTFieldType As Act.Framework.Database.FieldDataType
            Get
                Return _field.FieldDataType
            End Get
        End Property

        ''' <summary>The field's data type.</summary>
        Public ReadOnly Property GetField As Act.Framework.Database.FieldDataType
            Get
                Return _field.FieldDataType
            End Get
        End Property

        Public Overrides ReadOnly Property Attributes As AttributeCollection
            Get
                Return New AttributeCollection(_field.Attributes.ToArray())
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(MutableEntity)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(Object)
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return True
        End Function

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return DirectCast(component, MutableEntity).Fields(_field.ColumnName)
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
            SetValue(component, Nothing)
        End Sub

        ''' <summary>Writes the value; text longer than the field's length, or text that is not a whole number for an integer field (7), is refused.</summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            Dim max As Integer = _field.MaximumLength
            If TypeOf value Is String AndAlso max > 0 AndAlso CStr(value).Length > max Then
                Throw New ArgumentException("Value is too long for the field.")
            End If
            Dim n As Integer
            If TypeOf value Is String AndAlso CInt(_field.FieldDataType) = 7 AndAlso Not Integer.TryParse(CStr(value), n) Then
                Throw New FormatException("Cannot convert String to Integer.")
            End If
            DirectCast(component, MutableEntity).Fields(_field.ColumnName) = value
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return False
        End Function
    End Class
End Namespace

Namespace Act.Framework.Database
    Public Enum RecordType
        Contact = 0
        Company = 1
        Group = 2
        Opportunity = 3
    End Enum

    Public Enum FieldDataType
        [Boolean] = 0
        DecimalNumber = 8
        DoubleNumber = 9
    End Enum

    Public Class DatabaseLockInformation
        Inherits EventArgs
    End Class

    Public Enum DatabaseLockReason
        None = 0
    End Enum

    ''' <summary>A field definition: name, record type, data type and attributes.</summary>
    Partial Public Class FieldDescriptor
        Private ReadOnly _attributes As New List(Of Attribute)

        ''' <summary>The data type codes the plug-in reads and clears as text.</summary>
        Private Shared ReadOnly TextTypes As Integer() = {1, 2, 3, 4, 5, 6, 16, 17}

        ''' <summary>A new field; one of a text data type starts with a LengthAttribute (maximum 0: no limit).</summary>
        Public Sub New(ByVal name As String, ByVal recordType As RecordType, ByVal dataType As FieldDataType)
            Me.Name = name
            Me.DisplayName = name
            Me.RecordType = recordType
            Me.FieldDataType = dataType
            If TextTypes.Contains(CInt(dataType)) Then _attributes.Add(New LengthAttribute(0))
        End Sub

        Public ReadOnly Property Name As String
        Public Property DisplayName As String
        Public ReadOnly Property RecordType As RecordType
        Public ReadOnly Property FieldDataType As FieldDataType

        Public ReadOnly Property FieldName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property ColumnName As String
            Get
                Return Name
            End Get
        End Property

        Public ReadOnly Property TableName As String
            Get
                Return "TBL_" & RecordType.ToString().ToUpperInvariant()
            End Get
        End Property

        Public ReadOnly Property Attributes As List(Of Attribute)
            Get
                Return _attributes
            End Get
        End Property

        ''' <summary>The maximum length in characters from the LengthAttribute; 0 when none.</summary>
        Public ReadOnly Property MaximumLength As Integer
            Get
                Dim a As LengthAttribute = _attributes.OfType(Of LengthAttribute)().FirstOrDefault()
                Return If(a Is Nothing, 0, a.Maximum)
            End Get
        End Property

        ''' <summary>The stored length in bytes: two per character.</summary>
        Public ReadOnly Property Length As Integer
            Get
                Return MaximumLength * 2
            End Get
        End Property
    End Class

    Partial Public Class FieldDescriptorCollection
        Private ReadOnly _items As List(Of FieldDescriptor)

        Public Sub New(ByVal items As IEnumerable(Of FieldDescriptor))
            _items = items.ToList()
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As FieldDescriptor
            Get
                Return _items(index)
            End Get
        End Property

        ''' <summary>The field of that name; Nothing when there is none.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As FieldDescriptor
            Get
                Return _items.FirstOrDefault(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Partial Public Class LengthAttribute
        Inherits Attribute

        Public Sub New(ByVal maximum As Integer)
            Me.Maximum = maximum
        End Sub

        Public ReadOnly Property Maximum As Integer

        Public ReadOnly Property Length As Integer
            Get
                Return Maximum
            End Get
        End Property
    End Class
End Namespace
