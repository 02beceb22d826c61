Namespace Host
    ''' <summary>Keeps the host application that loaded the plug-in.</summary>
    Public Class ApplicationHost
        ''' <summary>
        ''' Shared, so the whole process keeps one host. It stays Nothing until SetApplication runs.
        ''' </summary>
        Private Shared _application As Act.UI.ActApplication

        Public Shared Sub SetApplication(ByVal app As Act.UI.ActApplication)
            _application = app
        End Sub

        Public Shared Function GetApplicationInstance() As Act.UI.ActApplication
            ' Returns Nothing if SetApplication has not yet been called.
            Return _application
        End Function
    End Class
End Namespace
