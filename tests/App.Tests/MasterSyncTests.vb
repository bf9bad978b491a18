Imports AutoprovLibs
Imports AutoprovLibs.v2.Structures
Imports AutoprovLibs.v2.Structures.Sync
Imports HelpersObnorelPublic

' MasterSync on both sides, behind the licence: each test builds its own Lic. Rows live in the
' MariaDB database that config.ini names; each test starts from empty tables.
Public Class MasterSyncTests
    ''' <summary>
    ''' The same key salts the licence and serializes every request and response, so a payload
    ''' sealed with another key cannot be read.
    ''' </summary>
    Private Const Key As String = "shared-salt-key"
    ''' <summary>
    ''' Fixed instants one hour apart let the tests decide which rows count as newer.
    ''' </summary>
    Private Shared ReadOnly T0 As New DateTime(2026, 1, 1, 10, 0, 0)
    Private Shared ReadOnly T1 As DateTime = T0.AddHours(1)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor empties the four sync tables
    ''' before every test.
    ''' </summary>
    Public Sub New()
        HelpersAutoprov.Application.SetDbConnectionsII(False)
        For Each table In {"ninja_keys_license_codes", "ninja_keys_license_codes_params", "ninja_keys_license_codes_phoneids", "sync_phoneids_deletes"}
            ' Every delete runs on connection index 0, the same connection that the save and query
            ' helpers are then used against.
            SQL2.Execute(0, "DELETE FROM " & table)
        Next
    End Sub

    Private Shared Function License(isMaster As Boolean, ParamArray servers As ServerLicense.Lic.SyncServer()) As ServerLicense.Lic
        ' The serverGUID is "master" or "sync-1", and requests name it in TargetServer to be
        ' accepted.
        Dim lic As New ServerLicense.Lic With {.serverGUID = If(isMaster, "master", "sync-1"), .saltKey = Key, .autoprovURL = "http://127.0.0.1/"}
        lic.MasterSync = New ServerLicense.Lic.MasterSyncLicense With {.Enabled = True, .IsMasterSyncServer = isMaster, .SyncServers = servers.ToList()}
        Return lic
    End Function

    Private Shared Function Code(guid As String, licenseKey As String, scheme As String, time As DateTime) As DB.ninja_keys_license_codes
        Return New DB.ninja_keys_license_codes With {.GUID = guid, .LicenseKey = licenseKey, .SchemeGUID = scheme, .RoboTimeStamp = time}
    End Function

    Private Shared Sub SaveCode(guid As String, licenseKey As String, time As DateTime)
        Dim count = 0, added = 0
        ' Each call saves one row with scheme "S". The counters passed in are not read afterwards.
        HelpersAutoprov.Queries.Sync.SaveLicenseCodes(False, New List(Of DB.ninja_keys_license_codes) From {Code(guid, licenseKey, "S", time)}, count, 0, added)
    End Sub

    Private Shared Function Receive(lic As ServerLicense.Lic, request As SyncRequest, Optional key As String = Key) As SyncResponse
        ' The request is serialized with the chosen key and handed over as a stream, the way an
        ' HTTP body would arrive.
        Return MasterSync.ReceiveSyncRequest(lic, New IO.MemoryStream(Data.SerializeObject(request, True, key)))
    End Function

    Private Shared Function ErrorTypes(errors As List(Of [Error])) As ErrorType()
        ' An ordered array lets Assert.Equal check both which errors were reported and their
        ' order.
        Return errors.Select(Function(e) e.Type).ToArray()
    End Function

    <Fact>
    Public Sub ReceiveSyncRequest_SyncAll_AnswersTheRowsSinceTheTimeStamp()
        SaveCode("G0", "K0", T0)
        SaveCode("G1", "K1", T1)

        ' TimeStamp T1 returns G1, stamped exactly T1, and leaves out G0 at T0. So rows at the
        ' cutoff are included and older ones are not.
        Dim response = Receive(License(False), New SyncRequest With {.RequestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses, .TimeStamp = T1, .TargetServer = "sync-1"})

        Assert.Empty(response.Errors)
        Assert.Equal("G1", response.LicenseCodes.Single().GUID)
    End Sub

    <Fact>
    Public Sub ReceiveSyncRequest_SyncOne_AnswersThatKeysRows()
        ' The timestamps are swapped here, so only the licence key can pick G1.
        SaveCode("G0", "K0", T1)
        SaveCode("G1", "K1", T0)

        Dim response = Receive(License(False), New SyncRequest With {.RequestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncOneLicense, .LicenseKey = "K1", .TargetServer = "sync-1"})

        Assert.Empty(response.Errors)
        Assert.Equal("G1", response.LicenseCodes.Single().GUID)
    End Sub

    <Fact>
    Public Sub ReceiveSyncRequest_RefusesWhatItMustNotAnswer()
        SaveCode("G1", "K1", T1)
        ' Type 7 is answered as unknown, and "sync-2" is not the licence's "sync-1", so one
        ' request triggers several refusals.
        Dim request As New SyncRequest With {.RequestType = 7, .TimeStamp = T0, .TargetServer = "sync-2"}

        ' A non-master reports the wrong target before the unknown type.
        Assert.Equal({ErrorType.MasterSync_This_Server_is_NOT_The_Target_Server_of_this_request, ErrorType.MasterSync_Unknown_Request_Type}, ErrorTypes(Receive(License(False), request).Errors))
        ' A master refuses outright and reports only that it is the master.
        Assert.Equal({ErrorType.MasterSync_This_Server_IS_Master_Sync_Server}, ErrorTypes(Receive(License(True), request).Errors))
        request.TargetServer = "sync-1"
        request.RequestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses
        ' Once the target and type are valid, only the mismatched key remains wrong. It yields a
        ' deserialization error and no licence codes.
        Dim response = Receive(License(False), request, "another-key")
        Assert.Equal({ErrorType.MasterSync_Fatal_Error_When_deserializing_data}, ErrorTypes(response.Errors))
        Assert.Empty(response.LicenseCodes)
    End Sub

    <Fact>
    Public Sub SendSyncRequest_ToTheUnlicensedHost_RecordsAResponseError()
        ' The web host is not a sync server, so its answer is recorded as a URL response error.
        Dim result = MasterSync.SendSyncRequest(License(True), New Config(), 30, False, "master", "sync-1", HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses, T0, "", Key, HostTests.Url)

        Assert.Contains(ErrorType.URL_Response_Error, ErrorTypes(result.Errors))
    End Sub

    ' A sync server played by an HttpListener: it keeps the requests it reads and answers each with
    ' the given response.
    Private Shared Function Serve(answer As SyncResponse, requests As List(Of SyncRequest)) As Net.HttpListener
        Dim listener As New Net.HttpListener()
        ' The listener takes a port that was just freed, so parallel tests do not collide.
        listener.Prefixes.Add(FreeUrl())
        listener.Start()
        Threading.Tasks.Task.Run(
            Sub()
                While listener.IsListening
                    ' GetContext blocks until a request arrives. Each request gets one fixed
                    ' answer sealed with the shared Key.
                    Dim context = listener.GetContext()
                    ' The body is read using the request's declared length and decoded with the
                    ' shared Key, so the test can inspect what the master sent.
                    requests.Add(Data.DeserializeObject(Of SyncRequest)(InOut.StreamToByteArray(context.Request.InputStream, context.Request.ContentLength64), True, Key))
                    Dim bytes = Data.SerializeObject(answer, True, Key)
                    context.Response.ContentLength64 = bytes.Length
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length)
                    context.Response.Close()
                End While
            End Sub)
        Return listener
    End Function

    Private Shared Function FreeUrl() As String
        ' Binding port 0 lets the OS choose a free port. Releasing it leaves the port unused,
        ' which is also how the "down" server gets an address with nothing listening.
        Dim socket As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        socket.Start()
        Dim port = CType(socket.LocalEndpoint, Net.IPEndPoint).Port
        socket.Stop()
        ' HttpListener prefixes must end with a slash.
        Return String.Format("http://127.0.0.1:{0}/", port)
    End Function

    <Fact>
    Public Sub SyncLicenses_KeepsTheNewestCopyFromEachServerAndSavesIt()
        ' P0 exists before the sync so that answerB's delete record has a row to remove.
        Dim phoneIds = New List(Of DB.ninja_keys_license_codes_phoneids) From {New DB.ninja_keys_license_codes_phoneids With {.LicenseKey = "K0", .PhoneId = "P0", .RoboTimeStamp = T0}}
        HelpersAutoprov.Queries.Sync.SaveLicenseCodesPhoneIDs(phoneIds, 0, 0, 0)

        Dim answerA As New SyncResponse
        answerA.LicenseCodes.Add(Code("G1", "K1", "scheme-A", T0))
        answerA.LicenseCodesPhoneIDs.Add(New DB.ninja_keys_license_codes_phoneids With {.LicenseKey = "K1", .PhoneId = "P1", .RoboTimeStamp = T0})
        Dim answerB As New SyncResponse
        ' Both servers return G1. Server B's copy at T1 is newer than A's at T0, so scheme-B is
        ' expected to win.
        answerB.LicenseCodes.Add(Code("G1", "K1", "scheme-B", T1))
        answerB.PhoneIdsDeletes.Add(New DB.sync_phoneids_deletes With {.LicenseKey = "K0", .PhoneId = "P0", .RoboTimeStamp = T1})
        Dim requestsA As New List(Of SyncRequest), requestsB As New List(Of SyncRequest)
        Dim serverA = Serve(answerA, requestsA), serverB = Serve(answerB, requestsB)
        ' The Select index produces the GUIDs "sync-0" and "sync-1" in server order.
        Dim servers = {serverA, serverB}.Select(Function(s, i) New ServerLicense.Lic.SyncServer With {.Enabled = True, .SyncServerGUID = "sync-" & i, .SyncServerURL = s.Prefixes.Single()}).ToList()
        servers.Add(New ServerLicense.Lic.SyncServer With {.Enabled = True, .SyncServerGUID = "down", .SyncServerURL = FreeUrl()})
        ' The disabled server gets no result, so only three results are expected below.
        servers.Add(New ServerLicense.Lic.SyncServer With {.Enabled = False, .SyncServerGUID = "disabled", .SyncServerURL = FreeUrl()})
        Dim config As New Config
        ' The last sync was at T1 with a 15-minute timer, and requests are expected to ask from T1
        ' minus 15 minutes.
        config.ServerSyncs.Add(New Config.ServerSync With {.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync, .BgTaskTimerInMinutes = 15, .TimeStamp = T1})

        Dim results = MasterSync.SyncLicenses(License(True, servers.ToArray()), config, 30, HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses, "")
        serverA.Stop()
        serverB.Stop()

        ' Results follow the licence's server order, and the unreachable server still gets an
        ' entry.
        Assert.Equal({"sync-0", "sync-1", "down"}, results.Select(Function(r) r.TargetServer.GUID))
        Assert.Equal(T1.AddMinutes(-15), requestsA.Single().TimeStamp)
        Assert.Equal("sync-1", requestsB.Single().TargetServer)
        ' Each count reflects what that server's answer carried, for example A sent one phone ID
        ' and B one delete. The down server counts zero everywhere.
        Assert.Equal({1, 1, 0}, results.Select(Function(r) r.CountLicenseCodes))
        Assert.Equal({1, 0, 0}, results.Select(Function(r) r.CountLicenseCodesPhoneIDs))
        Assert.Equal({0, 1, 0}, results.Select(Function(r) r.CountLicenseCodesPhoneIDsDeletes))
        Assert.Contains(ErrorType.URL_Response_Error, ErrorTypes(results(2).Errors))

        Dim saved = HelpersAutoprov.Queries.Sync.GetLicenses("K1")
        Assert.Equal("scheme-B", saved.LicenseCodes.Single().SchemeGUID)
        Assert.Equal("P1", saved.LicenseCodesPhoneIDs.Single().PhoneId)
        Assert.Empty(HelpersAutoprov.Queries.Sync.GetLicenses("K0").LicenseCodesPhoneIDs)
        ' After a successful sync, the stored MasterSync timestamp moves past the previous T1.
        Assert.True(v2.Config.GetConfig(True, 0).ServerSyncs.Single().TimeStamp > T1)
    End Sub

    <Fact>
    Public Sub SyncLicenses_WhenTheRowsCanNotBeSaved_KeepsTheTimeStamp()
        Dim answer As New SyncResponse
        answer.LicenseCodes.Add(Code("G1", "K1", "S", T1))
        Dim server = Serve(answer, New List(Of SyncRequest))
        Dim config As New Config
        config.ServerSyncs.Add(New Config.ServerSync With {.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync, .BgTaskTimerInMinutes = 15, .TimeStamp = T1})
        ' The config is saved first so the later read has a stored timestamp to compare.
        v2.Config.SaveConfig(config)
        ' The database is down when the merged rows are saved.
        SQL2.ConnectionStrings(0) = "Server=127.0.0.1;Port=" & New Uri(FreeUrl()).Port

        Dim sync As Action = Sub() MasterSync.SyncLicenses(License(True, New ServerLicense.Lic.SyncServer With {.Enabled = True, .SyncServerGUID = "sync-1", .SyncServerURL = server.Prefixes.Single()}), config, 30, HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses, "")
        ' The answer is fetched over HTTP, but saving it throws, so the whole sync call fails.
        Assert.ThrowsAny(Of Exception)(sync)
        server.Stop()

        ' Because the save failed, the stored timestamp remains T1 and the next run asks for the
        ' same interval again.
        Assert.Equal(T1, v2.Config.GetConfig(True, 0).ServerSyncs.Single().TimeStamp)
    End Sub
End Class
