Public Class CommonCore
    Private Shared ReadOnly _random As New Random()

    ''' <summary>
    ''' A random whole number from low up to but not including high: the retry helpers sleep this many
    ''' milliseconds between attempts.
    ''' </summary>
    Public Shared Function GetRandom(ByVal low As Integer, ByVal high As Integer) As Integer
        Return _random.Next(low, high)
    End Function
End Class
