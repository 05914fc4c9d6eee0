Imports System.IO

Namespace AutoprovLibs.v2

    ''' <summary>
    ''' The server config, kept as config.xml in the site folder.
    ''' </summary>
    Public Class Config
        ''' <summary>
        ''' Shared by GetConfig and SaveConfig for the whole AppDomain. It stays Nothing until the
        ''' first call to either one, and each caller then gets this same instance, so a change made
        ''' by one caller shows for all.
        ''' </summary>
        Private Shared pConfig As Structures.Config

        Private Shared ReadOnly Property FilePath As String
            Get
                ' BaseDirectory is the application's base folder, so the path does not depend on
                ' the process's current directory.
                Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "config.xml")
            End Get
        End Property

        ''' <summary>
        ''' Gives the stored config, read again when reload is True. Never Nothing: with no file,
        ''' a new config with an empty ServerSyncs list.
        ''' </summary>
        Public Shared Function GetConfig(ByVal reload As Boolean, ByVal dbIndex As Integer) As Structures.Config
            ' The file is read only on the first call or when reload is True. Every other call
            ' returns the cached object without touching the disk.
            If reload Or pConfig Is Nothing Then
                Dim c As Structures.Config = Nothing
                If File.Exists(FilePath) Then
                    ' The file is plain XML, not encrypted. DeserializeObject returns Nothing for
                    ' XML that does not parse, and the next line treats that the same as a missing
                    ' file.
                    c = HelpersObnorelPublic.Data.DeserializeObject(Of Structures.Config)(File.ReadAllBytes(FilePath), False, Nothing)
                End If
                ' Example: a missing config.xml and an unreadable config.xml both end here as a
                ' Config with an empty ServerSyncs list.
                If c Is Nothing Then c = New Structures.Config
                ' A default config is cached too, so the file is not looked at again until a call
                ' passes reload True.
                pConfig = c
            End If
            Return pConfig
        End Function

        Public Shared Function SaveConfig(ByVal config As Structures.Config) As Boolean
            Try
                ' The cache is replaced only after the write succeeds, so a failed write leaves
                ' pConfig as it was.
                File.WriteAllBytes(FilePath, HelpersObnorelPublic.Data.SerializeObject(config, False, Nothing))
                pConfig = config
                Return True
            Catch ex As Exception
                ' Any exception is reported only as False, whether from the file system or the
                ' serializer.
                Return False
            End Try
        End Function
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures

    Public Class Config
        ''' <summary>
        ''' A new Config starts with an empty list. The master sync tests expect that to give
        ''' CONFIG_MS_SERVERSYNC_NOT_DEFINED.
        ''' </summary>
        Public Property ServerSyncs As New List(Of ServerSync)

        Public Class Enums
            ''' <summary>
            ''' Each member name becomes part of an application-variable key ("AppVarName_Config_"
            ''' &amp; name), so renaming a member changes that key.
            ''' </summary>
            Public Enum InteractionType
                ProvisioningEvents
                Notifications
                ServerCmds
                ExtInventory
            End Enum
        End Class

        ''' <summary>
        ''' One configured sync. The tests expect a master sync to write
        ''' SyncResult.TimeStampUpdatedTo into the TimeStamp of the BG_AUTOPROV_MS_SYNC entry and
        ''' save it.
        ''' </summary>
        Public Class ServerSync
            Public Property Type As HelpersAutoprov.Enums.Sync.ServerSyncTypes
            Public Property IsBgTask As Boolean
            Public Property BgTaskTimerInMinutes As Integer
            Public Property TimeStamp As DateTime
            Public Property SaveXmlResults As Boolean
            Public Property XmlResultsFolder As String
        End Class
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures.Sync

    ''' <summary>
    ''' XmlSerializer writes these values by name, so renaming one changes what servers exchange
    ''' inside SyncResponse.Errors. The tests compare them by value.
    ''' </summary>
    Public Enum ErrorType
        NO_LICENSE_DEFINED_TO_EXECUTE_WEBAUTH
        MASTER_SYNC_IS_DISABLED
        MASTER_SYNC_IS_NOT_MASTER_SYNC_SERVER
        MASTER_SYNC_IS_MASTER_SYNC_SERVER
        NO_INPUT_STREAM
        INPUT_STREAM_DATA_0
        TARGET_SERVER_GUID_ID_NOT_EQUALS_OWN_SERVER_ID
        REQUEST_TYPE_IS_UNKNOWN
        SYNC_RESPONSE_COULD_NOT_BE_DESERIALIZED
        WEBREQEST_OTHER_SERVER_ERROR
        WEBREQEST_NO_RESPONSE_RECEIVED_BACK
        WEBREQEST_COULD_NOT_CONVERT_RESPONSE_TO_SYNC_RESULT
        CONFIG_MS_SERVERSYNC_NOT_DEFINED
        CONFIG_CAN_NOT_UPDATE_MS_SERVERSYNC_TIMESTAMP
    End Enum

    ''' <summary>
    ''' Brackets are needed because Error is a Visual Basic keyword.
    ''' </summary>
    Public Class [Error]
        Public Property Type As ErrorType
        Public Property Message As String

        ''' <summary>
        ''' XmlSerializer needs a parameterless constructor to rebuild Errors lists inside a
        ''' received SyncResponse.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal type As ErrorType, Optional ByVal message As String = Nothing)
            Me.Type = type
            Me.Message = message
        End Sub
    End Class

    ''' <summary>
    ''' The tests show which fields count for which request: TimeStamp for TriggerByBgTask,
    ''' LicenseKey for SpecificLicense, and TargetServer must equal the answering peer's serverGUID.
    ''' </summary>
    Public Class SyncRequest
        Public Property RequestType As HelpersAutoprov.Enums.Sync.RequestType
        Public Property TimeStamp As DateTime
        Public Property LicenseKey As String
        Public Property RequestServer As String
        Public Property TargetServer As String
    End Class

    Public Class SyncResponse
        Public Property ResponseServer As String
        ''' <summary>
        ''' The lists start empty rather than Nothing, so an answer with only errors, or with no
        ''' rows, can still be counted and looped over.
        ''' </summary>
        Public Property Errors As New List(Of [Error])
        Public Property LicenseCodes As New List(Of DB.ninja_keys_license_codes)
        Public Property LicenseCodesParams As New List(Of DB.ninja_keys_license_codes_params)
        Public Property LicenseCodesPhoneIDs As New List(Of DB.ninja_keys_license_codes_phoneids)
        Public Property PhoneIdsDeletes As New List(Of DB.sync_phoneids_deletes)
    End Class

    ''' <summary>
    ''' The master's outcome for one peer. The tests expect one result for each configured sync
    ''' server, in list order, including a peer that cannot be reached.
    ''' </summary>
    Public Class SyncResult
        Public Property RequesterServer As Server
        Public Property TargetServer As Server
        Public Property Errors As New List(Of [Error])
        Public Property MasterSyncResponse As New SyncResponse
        ''' <summary>
        ''' The tests expect the number of rows saved or deleted for each table; one pulled licence
        ''' gives 1 in each.
        ''' </summary>
        Public Property CountLicenseCodes As Integer
        Public Property CountLicenseCodesParams As Integer
        Public Property CountLicenseCodesPhoneIDs As Integer
        Public Property CountLicenseCodesPhoneIDsDeletes As Integer
        Public Property TimeStampUpdatedTo As DateTime

        Public Class Server
            Public Property GUID As String
            Public Property URI As String
            Public Property Description As String
        End Class
    End Class

End Namespace

Namespace AutoprovLibs.v2.Structures.DB
    ' One class a table of schema.sql, a property a column.

    Public Class ninja_keys_license_codes
        ''' <summary>
        ''' Property names must equal the column names, because Read and Save build their SQL and
        ''' map columns by reflecting over these properties.
        ''' </summary>
        Public Property GUID As String
        Public Property LicenseKey As String
        Public Property RoboTimeStamp As DateTime
    End Class

    Public Class ninja_keys_license_codes_params
        Public Property LicenseCodeGUID As String
        Public Property RoboTimeStamp As DateTime
    End Class

    Public Class ninja_keys_license_codes_phoneids
        Public Property LicenseKey As String
        Public Property PhoneId As String
        Public Property RoboTimeStamp As DateTime
    End Class

    Public Class sync_phoneids_deletes
        Public Property LicenseKey As String
        Public Property PhoneId As String
        Public Property RoboTimeStamp As DateTime
    End Class

End Namespace
