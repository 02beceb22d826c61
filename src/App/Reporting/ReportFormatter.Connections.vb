Namespace App.Reporting
    Partial Module ReportFormatter
        ''' <summary>
        ''' The names already in use: the first column of the names query, read through
        ''' GetFirstColumnValues. Its only caller is ProvisionTemplate, which nothing calls.
        ''' </summary>
        Function GetExistingNames(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal flag As Boolean) As String()
            Return GetFirstColumnValues(connection, "")
        End Function

        ''' <summary>
        ''' Opens a connection built from its parts: the provider's connection string (the
        ''' login and other settings) with the extra settings after it, the credentials as the login's
        ''' password, then the server, the database, the application name, the connect timeout in
        ''' seconds and the size of the connection pool.
        ''' </summary>
        Function OpenConnection(ByVal connectionProvider As Object, ByVal credentials As String, ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal connectTimeout As Integer, ByVal maxPoolSize As Integer, ByVal extra As String) As System.Data.SqlClient.SqlConnection
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder(CStr(connectionProvider) & ";" & extra)
            builder.Password = credentials
            builder.DataSource = server
            builder.InitialCatalog = database
            builder.ApplicationName = applicationName
            builder.ConnectTimeout = connectTimeout
            builder.MaxPoolSize = maxPoolSize
            Dim connection As New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
            connection.Open()
            Return connection
        End Function
    End Module
End Namespace
