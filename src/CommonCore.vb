Public Class CommonCore
    Public Shared Function GetRandom(ByVal low As Integer, ByVal high As Integer) As Integer
        Throw New NotImplementedException()
    End Function
End Class
