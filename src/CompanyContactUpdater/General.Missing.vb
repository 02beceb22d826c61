Namespace CompanyContactUpdater


    ''' Must be found before Microsoft.VisualBasic.Constants (project-level import), so it has to be
    ''' declared in namespace CompanyContactUpdater (or as a member of module General).
    Public Class Constants
        Public Const HOME As String = "probe"
        Public Const CELL As String = "probe"
        Public Const SPHON As String = "probe"
        Public Const FAX As String = "p"
        Public Const OTHER As String = "p"
    End Class

    Public Class GeneralFunctions
        Public Shared Function ConnectedToVPN() As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

    Partial Public Module General
        Friend Function GetNumeric(ByVal text As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Throw New NotImplementedException()
        End Function
        Friend Sub App_Ready()
            Throw New NotImplementedException()
        End Sub
        Friend Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef flags As Integer, ByVal reserved As Integer) As Boolean
        Friend Function WrapForStorage(ByVal text As Object) As Object
            Throw New NotImplementedException()
        End Function
        Friend Function UnwrapFromStorage(ByVal data As Object) As Object
            Throw New NotImplementedException()
        End Function
        Friend Function ReadStoredText(ByVal value As Object) As Object
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
