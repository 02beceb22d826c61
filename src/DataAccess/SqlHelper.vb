Namespace DataAccess
    Public Class SqlHelper
        ''' <summary>
        ''' Opens a connection from the given connection string, waiting at most timeoutSeconds for the
        ''' server. The caller switches it to its database.
        ''' </summary>
        Public Shared Function OpenConnection(ByVal connectionString As String, ByVal timeoutSeconds As Integer) As System.Data.SqlClient.SqlConnection
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(connectionString)
            builder.ConnectTimeout = timeoutSeconds
            Dim connection As New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
            connection.Open()
            Return connection
        End Function
    End Class
End Namespace
