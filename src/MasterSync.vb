' Pulls license data from peer servers onto a master server, and answers such pulls on the peer
' side. On the master, SyncLicenses calls SendSyncRequest for each enabled peer. SendSyncRequest
' posts a salt-key-serialized SyncRequest to the peer's srv.aspx?master_sync endpoint and decodes
' the reply. SyncLicenses then merges the replies so the newest RoboTimeStamp wins and writes the
' result to the database in one pass. On a peer, ReceiveSyncRequest decodes the posted request,
' checks that it targets this server and queries licenses, while StreamSyncResponse serializes a
' SyncResponse as binary output. Both ends must share the same saltKey and opposite
' IsMasterSyncServer settings, and the master's BG_AUTOPROV_MS_SYNC timestamp in config drives the
' incremental window.
Imports AutoprovLibs.ServerLicense.LicMasterSync
Imports AutoprovLibs.v2.Structures
Imports HelpersAutoprov.Enums
Imports HelpersObnorelPublic

Public Class MasterSync
    ''' <summary>
    ''' Does real work only on the master and returns one SyncResult per enabled peer. A server
    ''' whose MasterSync is missing or disabled, or that is not the master, gets an empty list.
    ''' licenseKey only matters for SpecificLicense requests and is forwarded unchanged to every
    ''' peer.
    ''' </summary>
    Public Shared Function SyncLicenses(ByVal xLicense As AutoprovLibs.ServerLicense.Lic, _
                                        ByVal config As AutoprovLibs.v2.Structures.Config, _
                                        ByVal requestTimeout As Integer, _
                                        ByVal requestType As HelpersAutoprov.Enums.Sync.RequestType, _
                                        ByVal licenseKey As String) _
                                       As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)

        Dim retVals As New List(Of AutoprovLibs.v2.Structures.Sync.SyncResult)
        ' OrElse matters here: when MasterSync is Nothing, the Enabled check is never evaluated.
        If xLicense.MasterSync Is Nothing OrElse xLicense.MasterSync.Enabled = False Then
            Return retVals
        End If
        ' The default window start lies far in the past. A SpecificLicense request, or a
        ' background request with no ServerSync entry, therefore asks peers for everything they
        ' match rather than a delta.
        Dim timeStamp As DateTime = New DateTime(1899, 12, 31)

        If requestType = HelpersAutoprov.Enums.Sync.RequestType.TriggerByBgTask Then
            Dim xServerSync As AutoprovLibs.v2.Structures.Config.ServerSync = _
                config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC)
            If xServerSync IsNot Nothing Then
                ' The window reaches back one timer interval before the last recorded run, so
                ' changes written on a peer around the previous run are fetched again rather than
                ' missed. For example, a last run at 10:00 with a 15-minute timer asks for changes
                ' since 09:45. The merge below keeps the newest RoboTimeStamp, so these
                ' overlapping records do no harm.
                timeStamp = xServerSync.TimeStamp.AddMinutes(-xServerSync.BgTaskTimerInMinutes)
            End If
        ElseIf requestType = HelpersAutoprov.Enums.Sync.RequestType.SpecificLicense Then
            ' timeStamp bleibt
        End If

        ' The same flag goes to SendSyncRequest as isGlobalIpTelServer and to SaveLicenseCodes.
        Dim useInternRequest As Boolean = xLicense.Licensing.UseInternRequest

        If xLicense.MasterSync.IsMasterSyncServer Then

            ' These four lists collect data across all peers, so a record reported by several
            ' peers is written only once, in its newest version, after the loop.
            Dim xLicenseCodes As New List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes)
            Dim xLicenseCodesParams As New List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params)
            Dim xLicenseCodesPhoneIDs As New List(Of AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids)
            Dim xPhoneIdsDeletes As New List(Of AutoprovLibs.v2.Structures.DB.sync_phoneids_deletes)

            ' Enabled peers are contacted one after another, so a slow peer delays the ones after
            ' it.
            For Each serverToSync As SyncServer In xLicense.MasterSync.SyncServers.FindAll(Function(x) x.Enabled)
                Dim syncResult As AutoprovLibs.v2.Structures.Sync.SyncResult = _
                    SendSyncRequest(xLicense _
                                    , config _
                                    , requestTimeout _
                                    , useInternRequest _
                                    , xLicense.serverGUID _
                                    , serverToSync.SyncServerGUID _
                                    , requestType _
                                    , timeStamp _
                                    , licenseKey _
                                    , xLicense.saltKey _
                                    , serverToSync.SyncServerURL)
                ' These per-peer counters count records this peer added to or replaced in the
                ' merged lists, not records it sent. A record that loses to a newer one already
                ' merged is not counted.
                Dim countLicenseCodes As Integer = 0
                Dim countLicenseCodesPhoneIDs As Integer = 0
                Dim countLicenseCodesParams As Integer = 0

                Dim countPhoneIdsDeletes As Integer = 0

                ' Merges by GUID: a newer RoboTimeStamp replaces the earlier entry, and an equal
                ' or older one is dropped. For example, if peer A sends GUID g stamped 09:00 and
                ' peer B sends g stamped 09:30, B's copy replaces A's and counts for B. If B's
                ' copy were also stamped 09:00, A's copy would stay.
                syncResult.MasterSyncResponse.LicenseCodes.ForEach(Sub(item)
                                                                       Dim existing As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes = _
                                                                           xLicenseCodes.Find(Function(x) x.GUID = item.GUID)
                                                                       If existing Is Nothing Then
                                                                           xLicenseCodes.Add(item)
                                                                           countLicenseCodes += 1
                                                                       Else
                                                                           If existing.RoboTimeStamp < item.RoboTimeStamp Then
                                                                               xLicenseCodes.Remove(existing)
                                                                               xLicenseCodes.Add(item)
                                                                               countLicenseCodes += 1
                                                                           End If
                                                                       End If
                                                                   End Sub)
                ' Phone IDs are keyed on the pair of LicenseKey and PhoneId, with the same
                ' newest-wins rule.
                syncResult.MasterSyncResponse.LicenseCodesPhoneIDs.ForEach(Sub(item)
                                                                               Dim existing As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_phoneids = _
                                                                                   xLicenseCodesPhoneIDs.Find(Function(x) x.LicenseKey = item.LicenseKey And x.PhoneId = item.PhoneId)
                                                                               If existing Is Nothing Then
                                                                                   xLicenseCodesPhoneIDs.Add(item)
                                                                                   countLicenseCodesPhoneIDs += 1
                                                                               Else
                                                                                   If existing.RoboTimeStamp < item.RoboTimeStamp Then
                                                                                       xLicenseCodesPhoneIDs.Remove(existing)
                                                                                       xLicenseCodesPhoneIDs.Add(item)
                                                                                       countLicenseCodesPhoneIDs += 1
                                                                                   End If
                                                                               End If
                                                                           End Sub)
                ' Params are keyed on LicenseCodeGUID alone, so only one params row per license
                ' code survives the merge.
                syncResult.MasterSyncResponse.LicenseCodesParams.ForEach(Sub(item)
                                                                             Dim existing As AutoprovLibs.v2.Structures.DB.ninja_keys_license_codes_params = _
                                                                                 xLicenseCodesParams.Find(Function(x) x.LicenseCodeGUID = item.LicenseCodeGUID)
                                                                             If existing Is Nothing Then
                                                                                 xLicenseCodesParams.Add(item)
                                                                                 countLicenseCodesParams += 1
                                                                             Else
                                                                                 If existing.RoboTimeStamp < item.RoboTimeStamp Then
                                                                                     xLicenseCodesParams.Remove(existing)
                                                                                     xLicenseCodesParams.Add(item)
                                                                                     countLicenseCodesParams += 1
                                                                                 End If
                                                                             End If
                                                                         End Sub)
                ' Deletes are appended with no de-duplication or timestamp comparison, and the
                ' count covers only this peer's deletes.
                xPhoneIdsDeletes.AddRange(syncResult.MasterSyncResponse.PhoneIdsDeletes)
                countPhoneIdsDeletes = syncResult.MasterSyncResponse.PhoneIdsDeletes.Count

                ' Records which server asked and which peer answered, so the caller can report
                ' results per peer.
                syncResult.RequesterServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With
                                             {
                                                 .GUID = xLicense.serverGUID _
                                                 , .URI = xLicense.autoprovURL
                                             }
                syncResult.TargetServer = New AutoprovLibs.v2.Structures.Sync.SyncResult.Server With
                                          {
                                              .GUID = serverToSync.SyncServerGUID _
                                              , .Description = serverToSync.Description _
                                              , .URI = serverToSync.SyncServerURL
                                          }
                retVals.Add(syncResult)

                syncResult.CountLicenseCodes = countLicenseCodes
                syncResult.CountLicenseCodesPhoneIDs = countLicenseCodesPhoneIDs
                syncResult.CountLicenseCodesParams = countLicenseCodesParams
                syncResult.CountLicenseCodesPhoneIDsDeletes = countPhoneIdsDeletes

                ' After every peer, the stored sync timestamp is set to Now and the config is
                ' saved, whether or not that peer's response carried errors. The next background
                ' run's window therefore starts from the moment the last peer was handled.
                Dim xServerSync As AutoprovLibs.v2.Structures.Config.ServerSync = _
                config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncTypes.BG_AUTOPROV_MS_SYNC)
                ' Without a BG_AUTOPROV_MS_SYNC entry nothing is saved, and each peer's result
                ' gets this config error.
                If xServerSync Is Nothing Then
                    syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.CONFIG_MS_SERVERSYNC_NOT_DEFINED))
                Else
                    Dim timeStampUpdate As DateTime = Now
                    xServerSync.TimeStamp = timeStampUpdate
                    Dim isSaved As Boolean = AutoprovLibs.v2.Config.SaveConfig(config)
                    If isSaved Then
                        ' TimeStampUpdatedTo is set only when the config save succeeded.
                        syncResult.TimeStampUpdatedTo = timeStampUpdate
                    Else
                        syncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.CONFIG_CAN_NOT_UPDATE_MS_SERVERSYNC_TIMESTAMP))
                    End If
                End If
            Next

            ' write to db
            Dim countSaveTotal As Integer = 0
            Dim countSaveLCcodes As Integer = 0
            Dim countSaveLCcodesParams As Integer = 0
            Dim countSaveLCcodesPhoneids As Integer = 0
            Dim countDeletePhoneIDs As Integer = 0

            ' Writes happen once, after all peers were merged, in this order: codes, params, phone
            ' IDs, then deletes. countSaveTotal is handed to each call in turn. With no enabled
            ' peers the lists are empty and these calls still run.
            HelpersAutoprov.Queries.Sync.SaveLicenseCodes(useInternRequest _
                                                          , xLicenseCodes _
                                                          , countSaveTotal _
                                                          , 0 _
                                                          , countSaveLCcodes)

            HelpersAutoprov.Queries.Sync.SaveLicenseCodesParams(xLicenseCodesParams _
                                                                , countSaveTotal _
                                                                , 0 _
                                                                , countSaveLCcodesParams)

            HelpersAutoprov.Queries.Sync.SaveLicenseCodesPhoneIDs(xLicenseCodesPhoneIDs _
                                                                  , countSaveTotal _
                                                                  , 0 _
                                                                  , countSaveLCcodesPhoneids)

            ' Deletes run last, after the phone IDs from the same sync have been saved.
            HelpersAutoprov.Queries.Sync.DeletePhoneIDs(xPhoneIdsDeletes _
                                                        , countSaveTotal _
                                                        , countDeletePhoneIDs)

        Else
        End If

        ' Non-master servers reach this point with the list still empty.
        Return retVals
    End Function

    ''' <summary>
    ''' Serializes the response with the salt key and writes it to the HTTP response as a binary
    ''' download named data.bin. SendSyncRequest on the master reads these bytes and decodes them
    ''' with its own salt key, so the keys on both servers must match.
    ''' </summary>
    Public Shared Sub StreamSyncResponse(ByVal syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse, ByVal saltKey As String)
        Dim result As Byte() = HelpersObnorelPublic.Data.SerializeObject(syncResponse, True, saltKey)
        HTTP.ResponseBYTE(result, "data.bin", HTTP.ResponseType.Binary, Nothing)
    End Sub

    ''' <summary>
    ''' Posts one SyncRequest to a peer and turns whatever comes back into a SyncResult. Failures
    ''' are not thrown; each one is recorded as an Error entry. MasterSyncResponse is filled only
    ''' when the peer answered without errors.
    ''' </summary>
    Public Shared Function SendSyncRequest(ByVal xlicense As AutoprovLibs.ServerLicense.Lic _
                                           , ByVal config As AutoprovLibs.v2.Structures.Config _
                                           , ByVal requestTimeout As Integer _
                                           , ByVal isGlobalIpTelServer As Boolean _
                                           , ByVal requestServerGUID As String _
                                           , ByVal targetServerGUID As String _
                                           , ByVal requestType As HelpersAutoprov.Enums.Sync.RequestType _
                                           , ByVal timeStamp As DateTime _
                                           , ByVal licenseKey As String _
                                           , ByVal saltKey As String _
                                           , ByVal targetServerBaseURL As String) _
    As AutoprovLibs.v2.Structures.Sync.SyncResult

        Dim xSyncResult As New AutoprovLibs.v2.Structures.Sync.SyncResult

        Try
            ' These guards mirror ReceiveSyncRequest with the roles reversed: only a master may
            ' send, and only a non-master may answer.
            If xlicense Is Nothing Then
                xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.NO_LICENSE_DEFINED_TO_EXECUTE_WEBAUTH))
                Return xSyncResult
            End If

            If xlicense.MasterSync.Enabled = False Then
                xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.MASTER_SYNC_IS_DISABLED))
                Return xSyncResult
            End If

            If xlicense.MasterSync.IsMasterSyncServer = False Then
                xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.MASTER_SYNC_IS_NOT_MASTER_SYNC_SERVER))
                Return xSyncResult
            End If
            ' TargetServer lets the peer reject a request meant for another server. As
            ' ReceiveSyncRequest shows, TimeStamp is used only for background requests and
            ' LicenseKey only for SpecificLicense requests.
            Dim xSyncRequest As New AutoprovLibs.v2.Structures.Sync.SyncRequest With {
                .RequestType = requestType,
                .TimeStamp = timeStamp,
                .LicenseKey = licenseKey,
                .RequestServer = requestServerGUID,
                .TargetServer = targetServerGUID
            }
            ' The peer decodes these bytes with its own saltKey, so unequal keys make
            ' deserialization fail on the peer.
            Dim selfPOSTData As Byte() = HelpersObnorelPublic.Data.SerializeObject(xSyncRequest, True, saltKey)

            ' The base URL must end with a slash; for example, base X/ gives
            ' X/srv.aspx?master_sync.
            Dim masterSyncURL As String = $"{targetServerBaseURL}srv.aspx?master_sync"

            ' ServicePointManager.SecurityProtocol is process-wide, so this setting limits every
            ' later outgoing connection in the process to TLS 1.1 or 1.2.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

            Dim request As System.Net.WebRequest = _
                System.Net.WebRequest.Create(masterSyncURL)

            request.Method = "POST"

            request.ContentType = "application/octet-stream"

            ' ContentLength must equal the number of bytes written to the request stream below, or
            ' the request fails.
            request.ContentLength = selfPOSTData.Length

            ' requestTimeout is in seconds; zero or a negative value keeps the WebRequest default.
            If requestTimeout > 0 Then
                ' 15 Sekunden setzen 15 * 1000
                request.Timeout = requestTimeout * 1000
            End If

            Dim responseBytes As Byte() = Nothing
            Dim response As System.Net.WebResponse = Nothing
            Try
                ' A peer that is down, a timeout or an error status throws here and is recorded.
                ' Execution goes on with response Nothing, so the no-response error below is added
                ' as well.
                Dim requestStream As IO.Stream = request.GetRequestStream()
                ' Write the data to the request stream.
                requestStream.Write(selfPOSTData, 0, selfPOSTData.Length)
                requestStream.Flush()
                ' Close the Stream object.
                requestStream.Close()
                response = request.GetResponse()
            Catch ex As Exception
                xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.WEBREQEST_OTHER_SERVER_ERROR, ex.Message))
            End Try
            ' vom server gesendete daten holen

            If Not response Is Nothing Then
                Dim responseStream As IO.Stream = response.GetResponseStream()
                Dim reader As New IO.BinaryReader(responseStream)
                ' Reads as many bytes as the response header announces; BinaryReader.ReadBytes
                ' returns fewer if the stream ends early.
                Dim streamLength As Integer = Convert.ToInt32(response.ContentLength)
                responseBytes = reader.ReadBytes(streamLength)
                ' clean up the streams.
                reader.Close()
                responseStream.Close()
                response.Close()
            End If
            ' An empty body is treated the same as no response at all.
            If Not responseBytes Is Nothing AndAlso responseBytes.Length > 0 Then
                Dim syncResponse As AutoprovLibs.v2.Structures.Sync.SyncResponse =
                        HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncResponse)(responseBytes, True, saltKey)
                If syncResponse Is Nothing Then
                    xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.WEBREQEST_COULD_NOT_CONVERT_RESPONSE_TO_SYNC_RESULT))
                Else
                    ' Errors reported by the peer replace the local list. That list is still empty
                    ' at this point, because a transport failure leaves no response bytes and
                    ' takes the else branch instead.
                    If syncResponse.Errors.Count > 0 Then
                        xSyncResult.Errors = syncResponse.Errors
                    Else
                        xSyncResult.MasterSyncResponse = syncResponse
                    End If
                End If
            Else
                xSyncResult.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.WEBREQEST_NO_RESPONSE_RECEIVED_BACK))
            End If

        Catch ex As Exception
        End Try

        ' Any exception outside the inner try, such as an invalid URL or a decode that throws, is
        ' swallowed. The result is then returned with whatever errors were collected up to that
        ' point.
        Return xSyncResult
    End Function

    ''' <summary>
    ''' Peer side of the exchange: decodes the master's posted request, validates it and returns the
    ''' matching license data as a SyncResponse, the type StreamSyncResponse writes out. Every
    ''' failure is reported as an Error entry in the returned response rather than thrown.
    ''' </summary>
    Public Shared Function ReceiveSyncRequest(ByVal xlicense As AutoprovLibs.ServerLicense.Lic _
                                             , ByVal inputStream As System.IO.Stream) _
                                             As AutoprovLibs.v2.Structures.Sync.SyncResponse

        Dim syncResponse As New AutoprovLibs.v2.Structures.Sync.SyncResponse

        Try

            If xlicense Is Nothing Then
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.NO_LICENSE_DEFINED_TO_EXECUTE_WEBAUTH))
                Return syncResponse
            End If

            If xlicense.MasterSync.Enabled = False Then
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.MASTER_SYNC_IS_DISABLED))
                Return syncResponse
            End If

            ' Only non-master servers answer, which is the counterpart of the master check in
            ' SendSyncRequest.
            If xlicense.MasterSync.IsMasterSyncServer = True Then
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.MASTER_SYNC_IS_MASTER_SYNC_SERVER))
                Return syncResponse
            End If

            ' inputStream.Length must be supported by the stream; if it is not, the exception
            ' falls to the outer catch and an empty response is returned.
            If inputStream Is Nothing OrElse inputStream.Length = 0 Then
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.NO_INPUT_STREAM))
                Return syncResponse
            End If

            ' httpPostBytes abrufen
            Dim httpPostBytes As Byte() = InOut.StreamToByteArray(inputStream, inputStream.Length)
            ' A read that yields no bytes is reported as its own error, separate from an empty
            ' stream.
            If httpPostBytes Is Nothing OrElse httpPostBytes.Length = 0 Then
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.INPUT_STREAM_DATA_0))
                Return syncResponse
            End If

            Try
                ' Set before decoding, so a response carrying only errors still names this server.
                ' On success, the object is replaced by the query's result below.
                syncResponse.ResponseServer = xlicense.serverGUID
                Dim syncRequest As AutoprovLibs.v2.Structures.Sync.SyncRequest = _
                    HelpersObnorelPublic.Data.DeserializeObject(Of AutoprovLibs.v2.Structures.Sync.SyncRequest)(httpPostBytes, True, xlicense.saltKey)
                ' Eigene serverGUID prüfen
                If syncRequest.TargetServer <> xlicense.serverGUID Then
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.TARGET_SERVER_GUID_ID_NOT_EQUALS_OWN_SERVER_ID))
                End If
                If syncRequest.RequestType <> HelpersAutoprov.Enums.Sync.RequestType.TriggerByBgTask _
                And syncRequest.RequestType <> HelpersAutoprov.Enums.Sync.RequestType.SpecificLicense Then
                    syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.REQUEST_TYPE_IS_UNKNOWN))
                End If
                If syncResponse.Errors.Count = 0 Then
                    ' Daten abrufen und ausgeben
                    If syncRequest.RequestType = HelpersAutoprov.Enums.Sync.RequestType.TriggerByBgTask Then
                        ' Background requests get everything changed since the master's window
                        ' start, while specific requests get only the given license key. In both
                        ' cases the query's response replaces the local object entirely.
                        syncResponse = HelpersAutoprov.Queries.Sync.GetLicenses(syncRequest.TimeStamp)
                    ElseIf syncRequest.RequestType = HelpersAutoprov.Enums.Sync.RequestType.SpecificLicense Then
                        syncResponse = HelpersAutoprov.Queries.Sync.GetLicenses(syncRequest.LicenseKey)
                    End If
                End If
            Catch ex As Exception
                ' Any exception from decoding or querying lands here. A wrong salt key and a
                ' failed query therefore both come back as this same error type.
                syncResponse.Errors.Add(New AutoprovLibs.v2.Structures.Sync.Error(AutoprovLibs.v2.Structures.Sync.ErrorType.SYNC_RESPONSE_COULD_NOT_BE_DESERIALIZED))
            End Try
            ' inputstream als httppost bytecode generieren und deserialisieren


        Catch ex As Exception

        End Try

        Return syncResponse
    End Function
End Class
