Namespace App.Reporting
    Partial Module ReportFormatter
        Function GetExistingNames(ByVal connection As System.Data.SqlClient.SqlConnection, ByVal flag As Boolean) As String()
            Throw New NotImplementedException()
        End Function
        Function OpenConnection(ByVal connectionProvider As Object, ByVal credentials As String, ByVal server As String, ByVal database As String, ByVal applicationName As String, ByVal timeout1 As Integer, ByVal timeout2 As Integer, ByVal extra As String) As System.Data.SqlClient.SqlConnection
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
