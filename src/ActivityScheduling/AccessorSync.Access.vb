Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ''' <summary>
        ''' The host managers SyncContactAccessors reads and stores accessors through: contacts,
        ''' companies, groups, opportunities. The host keeps one accessor manager for every kind of
        ''' record, so the four are the same.
        ''' </summary>
        Public Function PrimaryManager(ByVal host As Object) As Object
            Return DirectCast(host, Act.Framework.ActFramework).Accessors
        End Function
        Public Function SecondManager(ByVal host As Object) As Object
            Return PrimaryManager(host)
        End Function
        Public Function ThirdManager(ByVal host As Object) As Object
            Return PrimaryManager(host)
        End Function
        Public Function FourthManager(ByVal host As Object) As Object
            Return PrimaryManager(host)
        End Function
        ''' <summary>Every accessor the manager knows, as an array.</summary>
        Public Function AllAccessors(ByVal manager As Object) As Object
            Return DirectCast(manager, Act.Framework.AccessorManager).ToArray()
        End Function
        ''' <summary>The same as CompanyContactUpdater.General.NormalizeText.</summary>
        Public Function NormalizeText(ByVal text As Object) As Object
            Return CompanyContactUpdater.General.NormalizeText(text)
        End Function
        ''' <summary>The text without surrounding spaces.</summary>
        Public Function CleanText(ByVal text As Object) As Object
            Return Trim(CStr(text))
        End Function
        ''' <summary>A value as text; "" for Nothing.</summary>
        Public Function ToText(ByVal value As Object) As Object
            Return If(value Is Nothing, "", value.ToString())
        End Function
        ''' <summary>The accessor's name.</summary>
        Public Function AccessorValue(ByVal accessor As Object) As Object
            Return DirectCast(accessor, Act.Framework.Contacts.Accessor).Name
        End Function
        ''' <summary>Whether the accessor is a user or a team.</summary>
        Public Function AccessorKind(ByVal accessor As Object) As Object
            Return DirectCast(accessor, Act.Framework.Contacts.Accessor).Kind
        End Function
        Public Function AccessTypeOf(ByVal contact As Act.Framework.Contacts.Contact) As Act.Framework.Contacts.AccessType
            Return contact.AccessType
        End Function
        Public Function ContactTypeOf(ByVal contact As Act.Framework.Contacts.Contact) As Act.Framework.Contacts.ContactType
            Return contact.ContactType
        End Function
        Public Function ErrorText(ByVal ex As Exception) As String
            Return ex.Message
        End Function
        Public Function ErrorDetail(ByVal ex As Exception) As String
            Return ex.StackTrace
        End Function

    End Module
End Namespace
