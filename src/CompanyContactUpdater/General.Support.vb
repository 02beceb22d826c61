Namespace CompanyContactUpdater


    ''' <summary>
    ''' The phone-type markers IsEmptyValue treats as an empty phone value. Each is the constant's own
    ''' name cut to the width IsEmptyValue compares (3, 4 and 8 leading characters, 1 character for
    ''' FAX and OTHER).
    ''' </summary>
    ' Must be found before Microsoft.VisualBasic.Constants (project-level import), so it has to be
    ' declared in namespace CompanyContactUpdater (or as a member of module General).
    Public Class Constants
        Public Const HOME As String = "HOM"
        Public Const CELL As String = "CELL"
        Public Const SPHON As String = "SPHON"
        Public Const FAX As String = "F"
        Public Const OTHER As String = "O"
    End Class

    Public Class GeneralFunctions
        ''' <summary>
        ''' True when a network interface of a VPN kind (point-to-point or tunnel) is up.
        ''' </summary>
        Public Shared Function ConnectedToVPN() As Boolean
            For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = System.Net.NetworkInformation.OperationalStatus.Up AndAlso _
                (nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Ppp OrElse _
                 nic.NetworkInterfaceType = System.Net.NetworkInformation.NetworkInterfaceType.Tunnel) Then
                    Return True
                End If
            Next
            Return False
        End Function
    End Class

    Partial Public Module General
        ''' <summary>
        ''' The digits of the text, in order, read as one number; 0 when the text has none.
        ''' </summary>
        Friend Function GetNumeric(ByVal text As Object, ByVal flag1 As Boolean, ByVal flag2 As Boolean, ByVal flag3 As Boolean) As Object
            Dim digits As New System.Text.StringBuilder()
            For Each c As Char In CStr(text)
                If Char.IsDigit(c) Then digits.Append(c)
            Next
            If digits.Length = 0 Then Return 0D
            Return CDec(digits.ToString())
        End Function

        ''' <summary>
        ''' Lets the application handle its pending window messages before a blocking call.
        ''' </summary>
        Friend Sub App_Ready()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>
        ''' The Windows Internet API's connection state. The DLL exists only on Windows; elsewhere the
        ''' call fails.
        ''' </summary>
        Friend Declare Function InternetGetConnectedState Lib "wininet.dll" (ByRef flags As Integer, ByVal reserved As Integer) As Boolean

        ''' <summary>
        ''' Protects the text for storage with the current user's data protection key (UTF-8 bytes in,
        ''' protected bytes out). Only UnwrapFromStorage, run as the same user, reads it back.
        ''' </summary>
        Friend Function WrapForStorage(ByVal text As Object) As Object
            Return System.Security.Cryptography.ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(CStr(text)), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
        End Function

        ''' <summary>
        ''' The text that WrapForStorage protected.
        ''' </summary>
        Friend Function UnwrapFromStorage(ByVal data As Object) As Object
            Return System.Text.Encoding.UTF8.GetString(System.Security.Cryptography.ProtectedData.Unprotect(CType(data, Byte()), Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
        End Function

        ''' <summary>
        ''' A stored cell as text; an empty cell (Nothing or DBNull) gives "".
        ''' </summary>
        Friend Function ReadStoredText(ByVal value As Object) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return ""
            Return CStr(value)
        End Function
    End Module
End Namespace
