' Stand-in for the licence component, which cannot be had here. It always refuses:
' IsActivated is False whatever is set or called, so the plug-in's licence check stays in force.
Namespace CompanyContactUpdater
    Public Class QLicenseManager
        Private Shared ReadOnly _instance As New QLicenseManager()

        Public Shared ReadOnly Property GetInstance As QLicenseManager
            Get
                Return _instance
            End Get
        End Property

        Public Sub Initialize()
        End Sub

        Public ReadOnly Property IsActivated As Boolean
            Get
                Return False
            End Get
        End Property
    End Class
End Namespace
