Namespace CompanyContactUpdater
    Public Class frmUpdateLinkedContacts
        Inherits System.Windows.Forms.Form
        Public Property TrialMode As Boolean
        Public Property Expired As Boolean
    End Class
End Namespace
