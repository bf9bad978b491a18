' Runs a license sync between servers: the master side posts a serialized request to each enabled
' sync server, merges the rows they send back, writes them to the database and then moves the
' stored MasterSync timestamp. The answering side decodes that request and builds the reply that
' StreamSyncResponse writes to the HTTP output. SyncLicenses drives the master side and calls
' SendSyncRequest once per target. Rows from every server are merged in memory before any save
' call runs, and the timestamp is moved only after the saves. Both directions pass the license's
' saltKey to the serializer.
Imports Microsoft.VisualBasic
Imports System.IO
Imports AutoprovLibs

Public Class MasterSync

    ''' <summary>
    ''' Returns one SyncResult per enabled sync server. It returns an empty list when MasterSync is
    ''' missing or disabled, or when this server is not the master sync server.
    ''' </summary>
    Public Shared Function SyncLicenses(xLicense As ServerLicense.Lic, config As v2.Structures.Config, requestTimeout As Integer, requestType As HelpersAutoprov.Enums.Sync.RequestType, licenseKey As String) As List(Of v2.Structures.Sync.SyncResult)

        Dim result As New List(Of v2.Structures.Sync.SyncResult)

        If xLicense.MasterSync IsNot Nothing AndAlso xLicense.MasterSync.Enabled Then

            ' This fixed early lower bound is what gets sent for SyncOneLicense, and for
            ' SyncAllLicenses when no MasterSync section exists in the config, so nothing is
            ' excluded by date.
            Dim licensesDateFrom = New DateTime(1899, 12, 31)
            If requestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses Then

                Dim ss = config.ServerSyncs.Find(
                    Function(x)
                        Return x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync
                    End Function)
                If ss IsNot Nothing Then
                    ' The window reaches back one timer interval before the last stored run. For
                    ' example, a TimeStamp of 10:00 with BgTaskTimerInMinutes of 15 asks for
                    ' changes since 09:45.
                    licensesDateFrom = ss.TimeStamp.AddMinutes(-ss.BgTaskTimerInMinutes)
                End If
            ElseIf requestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncOneLicense Then
            End If

            ' The same flag goes to every SendSyncRequest call and to SaveLicenseCodes.
            Dim internal As Boolean = xLicense.Licensing.UseInternRequest
            If xLicense.MasterSync.IsMasterSyncServer Then

                ' These lists hold the merged rows from all servers. License codes are keyed by
                ' GUID, params by LicenseCodeGUID, and phone IDs by the LicenseKey and PhoneId
                ' pair.
                Dim licenseCodes As New List(Of v2.Structures.DB.ninja_keys_license_codes)
                Dim licenseCodesParams As New List(Of v2.Structures.DB.ninja_keys_license_codes_params)
                Dim licenseCodesPhoneIDs As New List(Of v2.Structures.DB.ninja_keys_license_codes_phoneids)

                ' Deletes are only appended, never merged, so the same phone ID can appear once
                ' per server that reported it.
                Dim pidsDel As New List(Of v2.Structures.DB.sync_phoneids_deletes)
                For Each sync_server In xLicense.MasterSync.SyncServers.FindAll(
                    Function(x)
                        Return x.Enabled
                    End Function)

                    ' SendSyncRequest catches its own exceptions and reports failures through the
                    ' result's Errors list.
                    Dim r = SendSyncRequest(xLicense, config, requestTimeout, internal, xLicense.serverGUID, sync_server.SyncServerGUID, requestType, licensesDateFrom, licenseKey, xLicense.saltKey, sync_server.SyncServerURL)

                    ' Per-server counters count rows that this server added to or replaced in the
                    ' merged set, not the rows it sent.
                    Dim logLicenseCodes = 0
                    Dim logLicenseCodesPhoneIDs = 0
                    Dim logLicenseCodesParams = 0
                    Dim logPhoneIDsDels = 0

                    r.MasterSyncResponse.LicenseCodes.ForEach(
                        Sub(item)

                            Dim existingItem = licenseCodes.Find(
                                Function(x)
                                    Return x.GUID = item.GUID
                                End Function)

                            If existingItem Is Nothing Then

                                licenseCodes.Add(item)
                                logLicenseCodes += 1
                            Else

                                ' The newest RoboTimeStamp wins, and on a tie the row from the
                                ' earlier server stays. For example, with an existing value of 5,
                                ' an incoming 7 replaces it and counts, while an incoming 5 is
                                ' dropped and not counted.
                                If existingItem.RoboTimeStamp < item.RoboTimeStamp Then

                                    licenseCodes.Remove(existingItem)
                                    licenseCodes.Add(item)
                                    logLicenseCodes += 1
                                End If
                            End If
                        End Sub)

                    r.MasterSyncResponse.LicenseCodesPhoneIDs.ForEach(
                        Sub(item)

                            Dim existingItem = licenseCodesPhoneIDs.Find(
                                Function(x)
                                    Return x.LicenseKey = item.LicenseKey And x.PhoneId = item.PhoneId
                                End Function)

                            If existingItem Is Nothing Then

                                licenseCodesPhoneIDs.Add(item)
                                logLicenseCodesPhoneIDs += 1
                            Else

                                ' Same newest-wins rule as for license codes, applied to the
                                ' LicenseKey and PhoneId pair.
                                If existingItem.RoboTimeStamp < item.RoboTimeStamp Then

                                    licenseCodesPhoneIDs.Remove(existingItem)
                                    licenseCodesPhoneIDs.Add(item)
                                    logLicenseCodesPhoneIDs += 1
                                End If
                            End If
                        End Sub)

                    r.MasterSyncResponse.LicenseCodesParams.ForEach(
                        Sub(item)

                            Dim existingItem = licenseCodesParams.Find(
                                Function(x)
                                    Return x.LicenseCodeGUID = item.LicenseCodeGUID
                                End Function)

                            If existingItem Is Nothing Then

                                licenseCodesParams.Add(item)
                                logLicenseCodesParams += 1
                            Else

                                ' Same newest-wins rule, keyed by LicenseCodeGUID, so each license
                                ' code keeps a single params row.
                                If existingItem.RoboTimeStamp < item.RoboTimeStamp Then

                                    licenseCodesParams.Remove(existingItem)
                                    licenseCodesParams.Add(item)
                                    logLicenseCodesParams += 1
                                End If
                            End If
                        End Sub)

                    pidsDel.AddRange(r.MasterSyncResponse.PhoneIdsDeletes)
                    ' This is the raw count received from this server, including deletes other
                    ' servers also sent.
                    logPhoneIDsDels = r.MasterSyncResponse.PhoneIdsDeletes.Count

                    ' Requester and target details are attached only for reporting in the returned
                    ' result.
                    r.RequesterServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = xLicense.serverGUID, .URI = xLicense.autoprovURL}
                    r.TargetServer = New v2.Structures.Sync.SyncResult.Server() With {.GUID = sync_server.SyncServerGUID, .Description = sync_server.Description, .URI = sync_server.SyncServerURL}
                    result.Add(r)

                    r.CountLicenseCodes = logLicenseCodes
                    r.CountLicenseCodesPhoneIDs = logLicenseCodesPhoneIDs
                    r.CountLicenseCodesParams = logLicenseCodesParams
                    r.CountLicenseCodesPhoneIDsDeletes = logPhoneIDsDels
                Next

                Dim logCount = 0
                Dim logAddedLicenseCodes = 0
                Dim logAddedLicenseCodesParams = 0
                Dim logAddedLicenseCodesPhoneIDs = 0
                Dim logDelPhoneIDs = 0

                ' The saves run once, after every server has answered, in the order codes, params,
                ' phone IDs, then deletes. A server that returned nothing adds no rows but does
                ' not stop the others from being saved.
                HelpersAutoprov.Queries.Sync.SaveLicenseCodes(internal, licenseCodes, logCount, 0, logAddedLicenseCodes)
                HelpersAutoprov.Queries.Sync.SaveLicenseCodesParams(licenseCodesParams, logCount, 0, logAddedLicenseCodesParams)
                HelpersAutoprov.Queries.Sync.SaveLicenseCodesPhoneIDs(licenseCodesPhoneIDs, logCount, 0, logAddedLicenseCodesPhoneIDs)
                HelpersAutoprov.Queries.Sync.DeletePhoneIDs(pidsDel, logCount, logDelPhoneIDs)

                ' The MasterSync section is looked up again for each result, so a missing section
                ' is reported on every result.
                For Each r In result
                    Dim ss = config.ServerSyncs.Find(
                        Function(x)
                            Return x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync
                        End Function)
                    If ss Is Nothing Then
                        r.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_Requester_Server_Sync_Config_Section_NOT_FOUND, ""))
                    Else

                        Dim rt = DateAndTime.Now
                        ' The MasterSync timestamp is moved to now and saved once per answering
                        ' server, after the merged rows are written above.
                        ss.TimeStamp = rt

                        ' SaveConfig's Boolean decides whether this result records the new
                        ' timestamp or a config-save error. An earlier result's save may already
                        ' have written the same section.
                        If v2.Config.SaveConfig(config) Then
                            r.TimeStampUpdatedTo = rt
                        Else
                            r.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_CanNOT_Save_config_autoprov_xml, ""))
                        End If
                    End If
                Next
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Serializes the reply with the same flag and salt key that SendSyncRequest uses to decode it,
    ''' and sends it as a binary download named data.bin.
    ''' </summary>
    Public Shared Sub StreamSyncResponse(syncResponse As v2.Structures.Sync.SyncResponse, saltKey As String)

        Dim serialized = HelpersObnorelPublic.Data.SerializeObject(syncResponse, True, saltKey)
        HelpersObnorelPublic.HTTP.ResponseBYTE(serialized, "data.bin", HelpersObnorelPublic.HTTP.ResponseType.APPLICATION_Stream, Nothing)
    End Sub

    ''' <summary>
    ''' Every failure is recorded in Errors instead of being thrown. MasterSyncResponse is set only
    ''' when the reply decodes and carries no errors of its own. The three guards each return a
    ''' result holding a single error.
    ''' </summary>
    Public Shared Function SendSyncRequest(xlicense As ServerLicense.Lic, config As v2.Structures.Config, requestTimeout As Integer, isMelvaRexServer As Boolean, requestServerGUID As String, targetServerGUID As String, requestType As HelpersAutoprov.Enums.Sync.RequestType, timeStamp As DateTime, licenseKey As String, saltKey As String, targetServerBaseURL As String) As v2.Structures.Sync.SyncResult

        Dim result As New v2.Structures.Sync.SyncResult
        Try

            If xlicense Is Nothing Then
                result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Missing_xLicense_Object, ""))
                Return result
            End If

            If xlicense.MasterSync.Enabled = False Then
                result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_IS_Disabled, ""))
                Return result
            End If

            If xlicense.MasterSync.IsMasterSyncServer = False Then
                result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_This_Server_is_NOT_Master_Sync_Server, ""))
                Return result
            End If

            Dim syncRequest As New v2.Structures.Sync.SyncRequest With {.RequestType = requestType, .TimeStamp = timeStamp, .LicenseKey = licenseKey, .RequestServer = requestServerGUID, .TargetServer = targetServerGUID}
            Dim tosend = HelpersObnorelPublic.Data.SerializeObject(syncRequest, True, saltKey)

            ' The base URL is concatenated directly, so it must already end with a path separator
            ' for svc.aspx to land in the right folder.
            Dim url = String.Format("{0}svc.aspx?master_sync", targetServerBaseURL)
            ' ServicePointManager is process-wide, so this TLS setting also applies to every later
            ' request made in the process.
            System.Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls11 Or Net.SecurityProtocolType.Tls12

            Dim request = System.Net.WebRequest.Create(url)
            request.Method = "POST"
            request.ContentType = "application/octet-stream"
            request.ContentLength = tosend.Length
            ' The timeout is given in seconds and converted to milliseconds, so 30 becomes 30000.
            ' Zero or a negative value keeps the WebRequest default.
            If requestTimeout > 0 Then request.Timeout = requestTimeout * 1000

            ' If sending fails, toread stays Nothing, so the same call also records
            ' Request_Returned_NO_data below. A failed server therefore yields two errors.
            Dim toread() As Byte = Nothing
            Dim response As System.Net.WebResponse = Nothing
            Try
                ' A server that is down fails here, so it is recorded as a response error too.
                Dim requestStream As Stream = request.GetRequestStream()

                requestStream.Write(tosend, 0, tosend.Length)
                requestStream.Flush()
                requestStream.Close()

                response = request.GetResponse()
            Catch ex As Exception
                result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.URL_Response_Error, ex.Message))
            End Try

            If response IsNot Nothing Then

                Try
                    Dim dataStream As Stream = response.GetResponseStream()

                    Dim binary_reader As New BinaryReader(dataStream)
                    ' Reads as many bytes as the response's ContentLength announces, or the whole
                    ' body when none is announced (-1, as for a chunked reply).
                    Dim response_length As Integer = Convert.ToInt32(response.ContentLength)
                    If response_length < 0 Then
                        Dim body As New MemoryStream
                        dataStream.CopyTo(body)
                        toread = body.ToArray()
                    Else
                        ' BinaryReader.ReadBytes returns fewer bytes than asked if the stream ends
                        ' early, and the deserializer then receives the shorter array.
                        toread = binary_reader.ReadBytes(response_length)
                    End If

                    binary_reader.Close()
                    dataStream.Close()
                Finally
                    response.Close()
                End Try
            End If

            ' An empty body is treated like a missing one, because there is nothing to
            ' deserialize.
            If toread IsNot Nothing AndAlso toread.Length > 0 Then

                Dim mastersyncresponse = HelpersObnorelPublic.Data.DeserializeObject(Of v2.Structures.Sync.SyncResponse)(toread, True, saltKey)
                ' A Nothing result is taken to mean the bytes could not be read with this salt key
                ' or type.
                If mastersyncresponse Is Nothing Then
                    result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_Returned_Unknown_data, ""))
                Else

                    ' Errors reported by the answering server replace this result's list rather
                    ' than being appended to it.
                    If mastersyncresponse.Errors.Count > 0 Then

                        result.Errors = mastersyncresponse.Errors
                    Else

                        result.MasterSyncResponse = mastersyncresponse
                    End If
                End If
            Else

                result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Request_Returned_NO_data, ""))
            End If
        Catch ex As Exception
            result.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.URL_Response_Error, ex.Message))
        End Try

        Return result
    End Function

    ''' <summary>
    ''' This is the answering side. It refuses to run on the master server itself, checks the
    ''' request, then replaces the reply with the query result. The outer catch swallows anything
    ''' unexpected and returns whatever the reply holds at that point.
    ''' </summary>
    Public Shared Function ReceiveSyncRequest(xlicense As ServerLicense.Lic, inputStream As System.IO.Stream) As v2.Structures.Sync.SyncResponse

        Dim response As New v2.Structures.Sync.SyncResponse
        Try

            If xlicense Is Nothing Then
                response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.Missing_xLicense_Object, ""))
                Return response
            End If

            If xlicense.MasterSync.IsMasterSyncServer Then
                response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_This_Server_IS_Master_Sync_Server, ""))
                Return response
            End If

            ' Reading Length needs a seekable stream. A non-seekable one throws, the outer catch
            ' swallows it, and an error-free empty reply is returned.
            If inputStream Is Nothing OrElse inputStream.Length = 0 Then
                response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_Receive_InputStream_NOT_SET, ""))
                Return response
            End If

            Dim byteArrayStream = HelpersObnorelPublic.InOut.StreamToByteArray(inputStream, inputStream.Length)

            If byteArrayStream Is Nothing OrElse byteArrayStream.Length = 0 Then
                response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_Receive_InputStream_was_Empty, ""))
                Return response
            Else

                Try

                    response.ResponseServer = xlicense.serverGUID
                    Dim syncRequest = HelpersObnorelPublic.Data.DeserializeObject(Of v2.Structures.Sync.SyncRequest)(byteArrayStream, True, xlicense.saltKey)

                    ' Both checks run before either can return, so a wrong target and an unknown
                    ' type are reported together.
                    If syncRequest.TargetServer <> xlicense.serverGUID Then
                        response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_This_Server_is_NOT_The_Target_Server_of_this_request, ""))
                    End If

                    If syncRequest.RequestType <> HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses And syncRequest.RequestType <> HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncOneLicense Then
                        response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_Unknown_Request_Type, ""))
                    End If

                    ' The database is queried only when both checks passed. Otherwise the reply
                    ' carries just the collected errors.
                    If response.Errors.Count = 0 Then

                        If syncRequest.RequestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses Then

                            ' The reply object is replaced by the query's own SyncResponse, so
                            ' nothing set on the earlier object is kept.
                            response = HelpersAutoprov.Queries.Sync.GetLicenses(syncRequest.TimeStamp)
                        ElseIf syncRequest.RequestType = HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncOneLicense Then

                            response = HelpersAutoprov.Queries.Sync.GetLicenses(syncRequest.LicenseKey)
                        End If
                    End If
                Catch ex As Exception
                    ' Any exception from decoding or querying is reported as this one error type,
                    ' and the exception message is dropped.
                    response.Errors.Add(New v2.Structures.Sync.Error(v2.Structures.Sync.ErrorType.MasterSync_Fatal_Error_When_deserializing_data, ""))
                End Try
            End If
        Catch ex As Exception
        End Try

        Return response
    End Function

End Class
