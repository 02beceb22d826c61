Namespace DataAccess
    Public Class SqlHelper
        Public Shared Function OpenConnection(ByVal connectionString As String, ByVal timeoutSeconds As Integer) As System.Data.SqlClient.SqlConnection
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
