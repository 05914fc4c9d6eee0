Namespace AutoprovSharedLibs.Enums
    Public Class Services
        ''' <summary>
        ''' GetServiceType gives MasterSync only for a query containing master_sync.
        ''' </summary>
        Public Enum ServiceType
            Unknown
            MasterSync
        End Enum
    End Class
End Namespace
