' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: field attributes, pick lists, templates and phones.
' Only the members the plug-in calls, doing plain in-memory work.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Private ReadOnly _pickLists As New PickListManager()
        Private ReadOnly _templates As New TemplateManager()
        Private ReadOnly _phones As New PhoneManager()
        Private ReadOnly _fieldInfo As New FieldInfoManager(Me)

        Public ReadOnly Property PickLists As PickListManager
            Get
                Return _pickLists
            End Get
        End Property
        Public ReadOnly Property Templates As TemplateManager
            Get
                Return _templates
            End Get
        End Property
        Public ReadOnly Property Phones As PhoneManager
            Get
                Return _phones
            End Get
        End Property
        Public ReadOnly Property FieldInfo As FieldInfoManager
            Get
                Return _fieldInfo
            End Get
        End Property
    End Class

    ''' <summary>The pick lists of the database.</summary>
    Public Class PickListManager
        Inherits List(Of Act.Framework.PickLists.PickList)

        ''' <summary>The pick list with this ID; Nothing when there is none.</summary>
        Public Function GetPickList(ByVal pickListId As Object) As Act.Framework.PickLists.PickList
            Return Find(Function(p) p.ID.Equals(pickListId))
        End Function
    End Class

    ''' <summary>The phone and address templates added to the database, in the order added.</summary>
    Public Class TemplateManager
        Inherits List(Of Object)

        ''' <summary>Adds a template; an address template of a name the record type already has is an error.</summary>
        Public Shadows Sub Add(ByVal template As Object)
            Dim address As Act.Framework.Database.AddressTemplate = TryCast(template, Act.Framework.Database.AddressTemplate)
            If address IsNot Nothing AndAlso OfType(Of Act.Framework.Database.AddressTemplate)().Any(Function(t) t.RecordType = address.RecordType AndAlso t.Name = address.Name) Then
                Throw New InvalidOperationException("A template named " & address.Name & " already exists.")
            End If
            MyBase.Add(template)
        End Sub
    End Class

    Public Class PhoneManager
        ''' <summary>Splits the template's text into its groups of digits.</summary>
        Public Sub TokenizePhoneNumber(ByVal phone As Act.Framework.Database.PhoneTemplate)
            phone.Tokens = System.Text.RegularExpressions.Regex.Matches(phone.Text, "\d+").Cast(Of System.Text.RegularExpressions.Match)().Select(Function(m) m.Value).ToArray()
        End Sub
    End Class

    ''' <summary>The field definitions as the database describes them.</summary>
    Public Class FieldInfoManager
        Private ReadOnly _fw As ActFramework

        Public Sub New(ByVal fw As ActFramework)
            _fw = fw
        End Sub

        ''' <summary>The fields of a record type; refused while the database is locked for a change.</summary>
        Public Function GetFieldDescriptors(ByVal recordType As Act.Framework.Database.RecordType, ByVal access As Act.Framework.Database.FieldDescriptorAccess) As Act.Framework.Database.FieldDescriptorCollection
            If _fw.Database.IsLocked Then Throw New InvalidOperationException("The database is locked.")
            Return _fw.Fields.GetFields(recordType)
        End Function
    End Class
End Namespace

Namespace Act.Framework.Database

    Public Enum FieldDescriptorAccess
        Value1_Unnamed = 1
    End Enum

    Public Class PickListAttribute
        Inherits Attribute
        Public Sub New(ByVal pickListId As Object)
            Me.PickListID = pickListId
        End Sub
        Public ReadOnly Property PickListID As Object
    End Class

    Public Class MaskAttribute
        Inherits Attribute
        Public Sub New(ByVal mask As String)
            Me.Mask = mask
        End Sub
        Public ReadOnly Property Mask As String
    End Class

    ''' <summary>A decimal field's precision (Maximum) and scale (Minimum).</summary>
    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Public Sub New(ByVal maximum As Integer, ByVal minimum As Integer)
            Me.Maximum = maximum
            Me.Minimum = minimum
        End Sub
        Public ReadOnly Property Maximum As Integer
        Public ReadOnly Property Minimum As Integer
    End Class

    Public Class DefaultValueAttribute
        Inherits Attribute
        Public Sub New(ByVal value As String)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
    End Class

    ''' <summary>The size in characters of a text field's storage.</summary>
    Public Class StringSizeAttribute
        Inherits Attribute
        Public Sub New(ByVal size As Integer)
            Me.Size = size
        End Sub
        Public ReadOnly Property Size As Integer
    End Class

    Public Class PhoneTemplate
        Public Sub New(ByVal text As String, ByVal recordType As RecordType)
            Me.Text = text
            Me.RecordType = recordType
        End Sub
        Public ReadOnly Property Text As String
        Public ReadOnly Property RecordType As RecordType
        ''' <summary>The groups of digits, once tokenized by the phone manager.</summary>
        Public Property Tokens As String()
    End Class

    Public Class AddressTemplate
        Public Sub New(ByVal name As String, ByVal recordType As RecordType)
            Me.Name = name
            Me.RecordType = recordType
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property RecordType As RecordType
    End Class
End Namespace

Namespace Act.Framework.MutableEntities
    Partial Public Class MutableEntityFieldDescriptor
        ''' <summary>The field's automatic case mode ("None" unless set).</summary>
        Public Property AutoCaseMode As Object = "None"
        Public Property EncryptionEnabled As Boolean
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickList
        Public Sub New(ByVal name As String, ByVal ParamArray values As Object())
            Me.Name = name
            Items = New PickListItemCollection()
            For Each v As Object In values
                Items.Add(New PickListItem(v))
            Next
        End Sub
        Public ReadOnly Property ID As Guid = Guid.NewGuid()
        Public ReadOnly Property Name As String
        Public ReadOnly Property Items As PickListItemCollection
    End Class

    Public Class PickListItemCollection
        Inherits List(Of PickListItem)
    End Class

    Public Class PickListItem
        Public Sub New(ByVal value As Object)
            Me.Value = value
        End Sub
        Public ReadOnly Property Value As Object
    End Class
End Namespace
