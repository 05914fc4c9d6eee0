Imports System.IO
Imports AutoprovLibs.ServerLicense
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Structures.DB
Imports AutoprovLibs.v2.Structures.Sync
Imports HelpersAutoprov.Enums
Imports HelpersObnorelPublic
Imports Xunit

''' <summary>
''' The master pulls its peers' licences. The licensed master and peers are built here.
''' One test database serves both sides: a peer answers from it, then it is set to the master's
''' own rows before the master saves into it.
''' </summary>
<Collection("database")>
Public Class MasterSyncTests

    ''' <summary>
    ''' Peers get the GUIDs "peer-1", "peer-2" and so on by position. A ProjectPeer answers only as
    ''' "peer-1", so its URL must come first.
    ''' </summary>
    Private Shared Function MasterLicence(ParamArray peerURLs As String()) As Lic
        Return New Lic With {.serverGUID = "master", .saltKey = Salt, .autoprovURL = "http://127.0.0.1/",
            .MasterSync = New LicMasterSync With {.Enabled = True, .IsMasterSyncServer = True,
                .SyncServers = peerURLs.Select(Function(u, i) New LicMasterSync.SyncServer With {
                    .Enabled = True, .SyncServerGUID = "peer-" & (i + 1), .SyncServerURL = u}).ToList()}}
    End Function

    Private Shared Function MsSyncConfig(ByVal timeStamp As DateTime) As Config
        Return New Config With {.ServerSyncs = New List(Of Config.ServerSync) From {New Config.ServerSync With {
            .Type = Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC, .IsBgTask = True, .BgTaskTimerInMinutes = 15, .TimeStamp = timeStamp}}}
    End Function

    ''' <summary>Peer "peer-1" answering from the test database, as ReceiveSyncRequest and StreamSyncResponse do.</summary>
    Private Shared Function ProjectPeer(ByVal thenMasterRows As Action) As LoopbackPeer
        ' The order matters because one database plays both sides. The peer's answer is read
        ' first, then Reset clears the tables and thenMasterRows puts in the master's own rows, so
        ' the master saves into a database holding only those rows.
        Return New LoopbackPeer(Function(body)
                                    Dim answer As SyncResponse = MasterSync.ReceiveSyncRequest(PeerTests.PeerLicence("peer-1"), New MemoryStream(body))
                                    TestDb.Reset()
                                    thenMasterRows()
                                    Return Data.SerializeObject(answer, True, Salt)
                                End Function)
    End Function

    Private Shared Function BuiltPeer(ParamArray codes As ninja_keys_license_codes()) As LoopbackPeer
        ' The request body is ignored. The answer is encrypted with Salt and carries only licence
        ' codes.
        Return New LoopbackPeer(Function(body) Data.SerializeObject(New SyncResponse With {.LicenseCodes = codes.ToList()}, True, Salt))
    End Function

    ''' <summary>
    ''' Rows of three tables as ordered strings in one list; sync_phoneids_deletes is left out.
    ''' </summary>
    Private Shared Function AllRows() As List(Of String)
        Return TestDb.Rows("SELECT * FROM ninja_keys_license_codes ORDER BY GUID").
            Concat(TestDb.Rows("SELECT * FROM ninja_keys_license_codes_params ORDER BY LicenseCodeGUID")).
            Concat(TestDb.Rows("SELECT * FROM ninja_keys_license_codes_phoneids ORDER BY LicenseKey, PhoneId")).ToList()
    End Function

    <Fact>
    Public Sub Master_PullsWhatChangedOnItsPeer_SavesIt_DeletesPhoneIds_AndStampsTheConfig()
        TestDb.Reset()
        InsertLicence("gA", "KEY-A", Newer)
        InsertLicence("gB", "KEY-B", Older)
        TestDb.Exec("INSERT INTO sync_phoneids_deletes VALUES ('KEY-M', 'phone-9', @p0)", Newer)
        Dim config As Config = MsSyncConfig(Newer.AddMinutes(15))
        Dim results As List(Of SyncResult)

        ' The master-only row KEY-M/phone-9 is what the pulled delete removes. That gives a delete
        ' count of 1 and leaves no KEY-M row in AllRows.
        Using peer As LoopbackPeer = ProjectPeer(Sub() TestDb.Exec("INSERT INTO ninja_keys_license_codes_phoneids VALUES ('KEY-M', 'phone-9', @p0)", Older))
            results = MasterSync.SyncLicenses(MasterLicence(peer.URL), config, 10, Sync.RequestType.TriggerByBgTask, "")
        End Using

        Dim result As SyncResult = Assert.Single(results)
        Assert.Empty(result.Errors)
        ' The expected rows are KEY-A's code, param and phone plus the KEY-M delete; gB, stamped
        ' Older, is not pulled.
        Assert.Equal({1, 1, 1, 1}, {result.CountLicenseCodes, result.CountLicenseCodesParams, result.CountLicenseCodesPhoneIDs, result.CountLicenseCodesPhoneIDsDeletes})
        Assert.Equal({"gA|KEY-A|2026-06-01 10:00:00", "gA|2026-06-01 10:00:00", "KEY-A|phone-1|2026-06-01 10:00:00"}, AllRows())
        ' The config is read again from config.xml with reload True, which shows the new timestamp
        ' was saved and not only changed in memory.
        Assert.Equal(result.TimeStampUpdatedTo, AutoprovLibs.v2.Config.GetConfig(True, 0).ServerSyncs.Single().TimeStamp)
    End Sub

    <Fact>
    Public Sub Master_PullsOneLicenceOnDemand()
        TestDb.Reset()
        InsertLicence("gA", "KEY-A", Newer)
        InsertLicence("gB", "KEY-B", Older)

        ' Sub() Return adds no master rows, so after the peer answers the database is empty and
        ' holds only KEY-B's rows once the master saves.
        Using peer As LoopbackPeer = ProjectPeer(Sub() Return)
            MasterSync.SyncLicenses(MasterLicence(peer.URL), MsSyncConfig(Newer), 10, Sync.RequestType.SpecificLicense, "KEY-B")
        End Using

        Assert.Equal({"gB|KEY-B|2025-01-01 10:00:00", "gB|2025-01-01 10:00:00", "KEY-B|phone-1|2025-01-01 10:00:00"}, AllRows())
    End Sub

    <Fact>
    Public Sub Merge_NewerStampWins_EqualStampKeepsTheFirstPeer_AndADownPeerIsRecorded()
        TestDb.Reset()
        ' Both peers send gNew and gTie. The second peer has gNew stamped Newer, and gTie is
        ' stamped Older by both.
        Dim first As LoopbackPeer = BuiltPeer(New ninja_keys_license_codes With {.GUID = "gNew", .LicenseKey = "first", .RoboTimeStamp = Older},
                                              New ninja_keys_license_codes With {.GUID = "gTie", .LicenseKey = "first", .RoboTimeStamp = Older})
        Dim second As LoopbackPeer = BuiltPeer(New ninja_keys_license_codes With {.GUID = "gNew", .LicenseKey = "second", .RoboTimeStamp = Newer},
                                               New ninja_keys_license_codes With {.GUID = "gTie", .LicenseKey = "second", .RoboTimeStamp = Older})
        Dim results As List(Of SyncResult)
        Using first
            Using second
                ' The middle URL is expected to be unreachable. Results follow the order of
                ' SyncServers, so it is results(1).
                results = MasterSync.SyncLicenses(MasterLicence(first.URL, "http://127.0.0.1:1/", second.URL), MsSyncConfig(Newer), 10, Sync.RequestType.TriggerByBgTask, "")
            End Using
        End Using

        Assert.Equal({"gNew|second|2026-06-01 10:00:00", "gTie|first|2025-01-01 10:00:00"}, TestDb.Rows("SELECT * FROM ninja_keys_license_codes ORDER BY GUID"))
        ' That one unreachable peer records two errors, in this order.
        Assert.Equal(New ErrorType() {ErrorType.WEBREQEST_OTHER_SERVER_ERROR, ErrorType.WEBREQEST_NO_RESPONSE_RECEIVED_BACK}, results(1).Errors.Select(Function(e) e.Type).ToArray())
        Assert.Empty(results(0).Errors)
        Assert.Empty(results(2).Errors)
    End Sub

    <Fact>
    Public Sub Config_WithoutMsSyncEntry_EachResultCarriesTheError()
        TestDb.Reset()
        Using peer As LoopbackPeer = BuiltPeer()
            ' New Config() has no BG_AUTOPROV_MS_SYNC entry, yet the peer still gets a result, and
            ' it carries only this error.
            Dim results As List(Of SyncResult) = MasterSync.SyncLicenses(MasterLicence(peer.URL), New Config(), 10, Sync.RequestType.TriggerByBgTask, "")
            Assert.Equal(ErrorType.CONFIG_MS_SERVERSYNC_NOT_DEFINED, Assert.Single(Assert.Single(results).Errors).Type)
        End Using
    End Sub
End Class
