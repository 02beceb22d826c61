' Defines two Integer-backed enumerations: one for a connection kind and one for a user operation
' kind.
Namespace CompanyContactUpdater
    Public Enum ACTConnectionType As Integer
        NetWork = 0
        Internet = 1
    End Enum

    ''' <summary>
    ''' Each member has an explicit value, so reordering the members leaves its number unchanged.
    ''' </summary>
    Public Enum UserAction As Integer
        DeleteRecords = 0
        ExportToExcel = 1
        RemoteAdmin = 2
        HandheldSync = 3
        AccountingLink = 4
    End Enum
End Namespace
