Namespace Resources
    ''' <summary>The lookup of the project's hidden strings: it decodes nothing.</summary>
    Public Class ResourceLookup
        Public Shared Function GetString(ByVal id As Integer) As Object
            Return "[" & id & "]"
        End Function
    End Class
End Namespace
