' Stand-in for the host CRM's SDK (Act.*), which cannot be had here: field attributes, pick lists, templates and phones.
' Only the members the plug-in calls, doing plain in-memory work.
Imports System.ComponentModel

Namespace Act.Framework
    Partial Public Class ActFramework
        Public ReadOnly Property PickLists As ActFramework_PickLists_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Templates As ActFramework_Templates_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Phones As ActFramework_Phones_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FieldInfo As ActFramework_FieldInfo_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class ActFramework_PickLists_Unnamed
        Public Function GetPickList(ByVal pickListId As Object) As Act.Framework.PickLists.PickList_Unnamed
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ActFramework_Templates_Unnamed
        Public Sub Add(ByVal template As Object)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActFramework_Phones_Unnamed
        Public Sub TokenizePhoneNumber(ByVal phone As Act.Framework.Database.PhoneTemplate)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class ActFramework_FieldInfo_Unnamed
        Public Function GetFieldDescriptors(ByVal recordType As Act.Framework.Database.RecordType, ByVal access As Act.Framework.Database.FieldDescriptorAccess) As Act.Framework.Database.FieldDescriptorCollection
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace Act.Framework.Database



    Public Enum FieldDescriptorAccess
        Value1_Unnamed = 1
    End Enum





    Public Class PickListAttribute
        Inherits Attribute
        Public ReadOnly Property PickListID As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class


    Public Class MaskAttribute
        Inherits Attribute
        Public Sub New(ByVal mask As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Mask As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class DecimalPrecisionAttribute
        Inherits Attribute
        Public Sub New(ByVal first As Integer, ByVal second As Integer)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Maximum As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Minimum As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class DefaultValueAttribute
        Inherits Attribute
        Public Sub New(ByVal value As String)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Value As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class StringSizeAttribute
        Inherits Attribute
        Public ReadOnly Property Size As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PhoneTemplate
        Public Sub New(ByVal text As String, ByVal recordType As RecordType)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class AddressTemplate
        Public Sub New(ByVal name As String, ByVal recordType As RecordType)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace Act.Framework.PickLists
    Public Class PickList_Unnamed
        Public ReadOnly Property Name As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Items As PickListItemCollection
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PickListItemCollection
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Default Public ReadOnly Property Item(ByVal index As Integer) As PickListItem_Unnamed
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class PickListItem_Unnamed
        Public ReadOnly Property Value As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
