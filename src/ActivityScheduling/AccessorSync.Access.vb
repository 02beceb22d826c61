Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ' ---------------- AccessorSync.17.vb (accessor sync) ----------------
        Public Function PrimaryManager(ByVal host As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function SecondManager(ByVal host As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ThirdManager(ByVal host As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function FourthManager(ByVal host As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function AllAccessors(ByVal manager As Object) As Object
            Throw New NotImplementedException()
        End Function
        ''' same parameter list as Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateGet
        Public Function GetLateMember(ByVal instance As Object, ByVal type As Type, ByVal memberName As String, ByVal arguments As Object(), ByVal argumentNames As String(), ByVal typeArguments As Type(), ByVal copyBack As Boolean()) As Object
            Throw New NotImplementedException()
        End Function
        ''' same parameter list as Microsoft.VisualBasic.CompilerServices.NewLateBinding.LateCall
        Public Function CallLateMember(ByVal instance As Object, ByVal type As Type, ByVal memberName As String, ByVal arguments As Object(), ByVal argumentNames As String(), ByVal typeArguments As Type(), ByVal copyBack As Boolean(), ByVal ignoreReturn As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Public Function NormalizeText(ByVal text As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function CleanText(ByVal text As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function ToText(ByVal value As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function AccessorValue(ByVal accessor As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function AccessorKind(ByVal accessor As Object) As Object
            Throw New NotImplementedException()
        End Function
        Public Function AccessTypeOf(ByVal contact As Act.Framework.Contacts.Contact) As Act.Framework.Contacts.AccessType
            Throw New NotImplementedException()
        End Function
        Public Function ContactTypeOf(ByVal contact As Act.Framework.Contacts.Contact) As Act.Framework.Contacts.ContactType
            Throw New NotImplementedException()
        End Function
        Public Function ErrorText(ByVal ex As Exception) As String
            Throw New NotImplementedException()
        End Function
        Public Function ErrorDetail(ByVal ex As Exception) As String
            Throw New NotImplementedException()
        End Function

    End Module
End Namespace
