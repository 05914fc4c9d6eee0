' STAND-IN for the server licence. The product's licence check is not part of this project, and
' this stand-in always refuses: every Lic it makes is unlicensed, with master sync present and
' disabled (Enabled = False, no peers). No file, setting, start or date makes it licensed; only
' code that builds a Lic itself (a test) can hand a licensed one to MasterSync.
Namespace AutoprovLibs.ServerLicense

    Public Class Lic
        Public Property serverGUID As String
        Public Property saltKey As String
        Public Property autoprovURL As String
        Public Property Licensing As New LicLicensing
        Public Property MasterSync As New LicMasterSync
    End Class

    Public Class LicLicensing
        Public Property UseInternRequest As Boolean
    End Class

    Public Class LicMasterSync
        Public Property Enabled As Boolean = False
        Public Property IsMasterSyncServer As Boolean
        Public Property SyncServers As New List(Of SyncServer)

        Public Class SyncServer
            Public Property Enabled As Boolean
            Public Property SyncServerGUID As String
            Public Property SyncServerURL As String
            Public Property Description As String
        End Class
    End Class

End Namespace
