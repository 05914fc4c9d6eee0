Imports System.IO
Imports System.Net
Imports AutoprovLibs.ServerLicense
Imports AutoprovLibs.v2.Structures.Sync
Imports HelpersAutoprov.Enums
Imports HelpersObnorelPublic
Imports Xunit

''' <summary>
''' A peer answers its master. The licensed peer is built here; the site's own licence refuses.
''' </summary>
<Collection("database")>
Public Class PeerTests

    Public Shared Function PeerLicence(ByVal guid As String) As Lic
        ' With IsMasterSyncServer False this licence is a peer, and it answers only requests whose
        ' TargetServer equals guid.
        Return New Lic With {.serverGUID = guid, .saltKey = Salt,
                             .MasterSync = New LicMasterSync With {.Enabled = True, .IsMasterSyncServer = False}}
    End Function

    Private Shared Function Ask(ByVal lic As Lic, ByVal request As SyncRequest, Optional ByVal saltKey As String = Salt) As SyncResponse
        ' Passing a saltKey other than Salt makes a body that the peer cannot decrypt.
        Dim body As New MemoryStream(Data.SerializeObject(request, True, saltKey))
        Dim answer As SyncResponse = MasterSync.ReceiveSyncRequest(lic, body)
        ' As StreamSyncResponse sends it and SendSyncRequest reads it.
        Return Data.DeserializeObject(Of SyncResponse)(Data.SerializeObject(answer, True, Salt), True, Salt)
    End Function

    <Fact>
    Public Sub Peer_AnswersByTimeAndByLicenceKey()
        TestDb.Reset()
        For Each row In {New With {.Guid = "gA", .Key = "KEY-A", .Stamp = Newer}, New With {.Guid = "gB", .Key = "KEY-B", .Stamp = Older}}
            TestDb.InsertLicence(row.Guid, row.Key, row.Stamp)
            TestDb.Exec("INSERT INTO sync_phoneids_deletes VALUES (@p0, 'phone-9', @p1)", row.Key, row.Stamp)
        Next
        Dim peer As Lic = PeerLicence("peer-1")

        ' A TimeStamp of Newer returns only gA's rows, because gB is stamped Older and the filter
        ' is >=.
        Dim byTime As SyncResponse = Ask(peer, New SyncRequest With {.RequestType = Sync.RequestType.TriggerByBgTask,
                                                                     .TimeStamp = Newer, .TargetServer = "peer-1"})
        ' By key, KEY-B's rows come back whatever their stamp, even though it is Older.
        Dim byKey As SyncResponse = Ask(peer, New SyncRequest With {.RequestType = Sync.RequestType.SpecificLicense,
                                                                    .LicenseKey = "KEY-B", .TargetServer = "peer-1"})

        For Each expected In {New With {.Answer = byTime, .Guid = "gA", .Key = "KEY-A", .Stamp = Newer},
                              New With {.Answer = byKey, .Guid = "gB", .Key = "KEY-B", .Stamp = Older}}
            Dim answer As SyncResponse = expected.Answer
            Assert.Empty(answer.Errors)
            Dim code = Assert.Single(answer.LicenseCodes)
            Assert.Equal({expected.Guid, expected.Key}, {code.GUID, code.LicenseKey})
            Assert.Equal(expected.Stamp, code.RoboTimeStamp)
            Dim param = Assert.Single(answer.LicenseCodesParams)
            Assert.Equal(expected.Guid, param.LicenseCodeGUID)
            Assert.Equal(expected.Stamp, param.RoboTimeStamp)
            Dim phone = Assert.Single(answer.LicenseCodesPhoneIDs)
            Assert.Equal({expected.Key, "phone-1"}, {phone.LicenseKey, phone.PhoneId})
            Dim delete = Assert.Single(answer.PhoneIdsDeletes)
            Assert.Equal({expected.Key, "phone-9"}, {delete.LicenseKey, delete.PhoneId})
        Next
    End Sub

    <Fact>
    Public Sub Peer_RefusesEachBadRequest_WithItsError()
        Dim request As New SyncRequest With {.RequestType = Sync.RequestType.TriggerByBgTask, .TargetServer = "peer-1"}
        Dim disabled As Lic = PeerLicence("peer-1")
        disabled.MasterSync.Enabled = False
        Dim master As Lic = PeerLicence("peer-1")
        master.MasterSync.IsMasterSyncServer = True

        ' With no licence, the peer refuses before it reads the body.
        Assert.Equal(ErrorType.NO_LICENSE_DEFINED_TO_EXECUTE_WEBAUTH, Assert.Single(Ask(Nothing, request).Errors).Type)
        Assert.Equal(ErrorType.MASTER_SYNC_IS_DISABLED, Assert.Single(Ask(disabled, request).Errors).Type)
        Assert.Equal(ErrorType.MASTER_SYNC_IS_MASTER_SYNC_SERVER, Assert.Single(Ask(master, request).Errors).Type)
        ' An empty stream is refused before any attempt to decrypt.
        Assert.Equal(ErrorType.NO_INPUT_STREAM,
                     Assert.Single(MasterSync.ReceiveSyncRequest(PeerLicence("peer-1"), New MemoryStream()).Errors).Type)
        ' A peer whose GUID is peer-2 receives a request addressed to peer-1.
        Assert.Equal(ErrorType.TARGET_SERVER_GUID_ID_NOT_EQUALS_OWN_SERVER_ID, Assert.Single(Ask(PeerLicence("peer-2"), request).Errors).Type)
        ' LicensedDevices is a member of RequestType, but the peer still answers it as unknown.
        request.RequestType = Sync.RequestType.LicensedDevices
        Assert.Equal(ErrorType.REQUEST_TYPE_IS_UNKNOWN, Assert.Single(Ask(PeerLicence("peer-1"), request).Errors).Type)
        ' The body is encrypted with a different salt, so the peer cannot decrypt the request.
        Assert.Equal(ErrorType.SYNC_RESPONSE_COULD_NOT_BE_DESERIALIZED,
                     Assert.Single(Ask(PeerLicence("peer-1"), request, "other-salt").Errors).Type)
    End Sub

    <Fact>
    Public Sub SrvAspx_WithoutMasterSync_RendersItsPage()
        ' Without master_sync in the query, GetServiceType gives Unknown and srv.aspx renders its
        ' ordinary page.
        Dim html As String = New WebClient().DownloadString(SiteTests.SiteUrl & "srv.aspx")
        Assert.Contains("<form method=""post"" action=""srv.aspx"" id=""form1"">", html)
    End Sub
End Class
