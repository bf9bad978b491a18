' Hooks ASP.NET application events to turn off caching for pages and static assets, set up
' application-wide state on each page or handler request, reset a per-session database index, and
' clear license state when the application object is disposed. Page and handler requests also
' start recurring background jobs driven by the runtime cache: DoBgTask inserts an entry that
' expires after a given number of seconds, and its removal callback does the job and calls
' DoBgTask again, forming a loop. Which jobs start depends on the license's master sync section
' and the MasterSync entry in the configuration. ExecuteCMD runs an external process and logs what
' it printed.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web


Public Class [Global]
    Inherits System.Web.HttpApplication
    ''' <summary>
    ''' Set to a user-facing message when BeginRequest finds the database unreachable; nothing in
    ''' this class clears it again.
    ''' </summary>
    Private pApplicationErrorString As String = ""

    ''' <summary>
    ''' Each member names one recurring job: DoBgTask builds the cache key from its name and picks
    ''' the removal callback by it.
    ''' </summary>
    Private Enum BgTasks
        MasterSync_Licenses
        MasterSync_PingBack
        Ping_Interface
    End Enum

    Private Sub Global_PostRequestHandlerExecute(sender As Object, e As EventArgs) Handles Me.PostRequestHandlerExecute
        Try
            ' GetExtension returns the extension with its dot, such as ".aspx", or an empty string
            ' for a path without one, which matches none of the checks below.
            Dim sExt As String = IO.Path.GetExtension(Web.HttpContext.Current.Request.Path)
            If sExt.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".xml", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".js", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".css", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".jpg", StringComparison.InvariantCultureIgnoreCase) Or
                sExt.EndsWith(".png", StringComparison.InvariantCultureIgnoreCase) Then

                ' Together these settings stop browsers and proxies from storing the response and
                ' mark it as already expired, so clients fetch these types again instead of
                ' reusing a copy; any failure here is swallowed so the response still goes out.
                Response.Cache.SetCacheability(HttpCacheability.NoCache)
                Response.Cache.SetExpires(DateTime.Now.AddMinutes(-1))
                Response.Cache.SetNoStore()
                Response.Cache.SetNoServerCaching()
                Response.Cache.SetAllowResponseInBrowserHistory(False)
                Response.Cache.SetValidUntilExpires(False)
                Response.Cache.SetRevalidation(HttpCacheRevalidation.AllCaches)
            End If
        Catch
        End Try
    End Sub

    Private Sub Global_BeginRequest(sender As Object, e As EventArgs) Handles Me.BeginRequest
        'Atentie, trebuie sa existe acest SUB global deoarece el contine cod de initiere (crearea obiectului global App) care se ruleaza
        'la startul aplicatiei. Daca il stergi, o sa dispara variabilele de application din config.aspx

        Dim xRequest As HttpRequest = Web.HttpContext.Current.Request
        Dim path As String = xRequest.Path
        Dim xQuery As String = HelpersObnorelPublic.HTTP.RemoveQueryParam(xRequest.Url.Query, "sessionid")
        Dim requestedPage As String = path & xQuery 'pentru ca daca e o chestie cu request cu sessionid in query, sa fie inclus in requestedPage
        Dim cleanPath As String = xRequest.Url.GetLeftPart(UriPartial.Path)

        Dim ext As String = IO.Path.GetExtension(path)
        ' Initialization runs only for .aspx and .ashx requests and runs on every such request,
        ' not once; the cache-key check in DoBgTask is what keeps repeated runs from stacking
        ' timers.
        If ext.EndsWith(".aspx", StringComparison.InvariantCultureIgnoreCase) Or
        ext.EndsWith(".ashx", StringComparison.InvariantCultureIgnoreCase) Then

            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_NinjaToolsHelper", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("AppVarName_License", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("AppAllowCloseDbConnection", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackup", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_AutoBackupTimer", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_PollCounterTimer", False)
            HelpersAutoprov.Application.SetApplicationGlobalVariable("Application_Context", False)
            HelpersAutoprov.Application.SetDbConnectionsII(False) 'initializeaza arrayul cu toate conexiunile la db-uri, dar nu le testeaza (adica nu verifica in db daca exista tabel cu licente)
            ' The configuration is loaded here with False as its first argument, where the cache
            ' callbacks pass True, and is then stored under four interaction types.
            Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(False, 0)
            HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.GV_Config, False)
            HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.GV_Config_ReadOnlyDataBase, False)
            HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.GV_Config_QuarantineDatabase, False)
            HelpersAutoprov.Application.v2.SetApplicationGlobalVariable(config, AutoprovLibs.v2.Structures.Config.Enums.InteractionType.GV_Config_DomainsDatabase, False)
            ' A failed check only records the message; initialization continues and the license
            ' lookup below still runs.
            If HelpersObnorelPublic.SQL2.DbIsAccessible() = False Then
                pApplicationErrorString = "Data base is not accessible!<br>Please start the autoprovisioning editor to difine database connection or chech the config.ini file!"
            End If

            Dim xLicense As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
            ' Background jobs start only when the license has an enabled master sync section and
            ' the configuration holds a MasterSync server sync flagged as a background task.
            If xLicense.MasterSync IsNot Nothing And config.ServerSyncs IsNot Nothing Then
                If xLicense.MasterSync.Enabled Then

                    Dim xServerSync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync)
                    If Not (xServerSync Is Nothing) Then
                        If xServerSync.IsBgTask Then
                            ' The Exception is built only to carry a log message and is never
                            ' thrown.
                            Dim ex As New Exception("START MASTER SYNC")
                            HelpersAutoprov.Log.Global(ex, "NO ERRORS: ManageMasterSync()")
                            If xLicense.MasterSync.IsMasterSyncServer Then
                                ' The interval is configured in minutes, so a value of 5 schedules
                                ' the job every 300 seconds.
                                DoBgTask(BgTasks.MasterSync_Licenses, xServerSync.BgTaskTimerInMinutes * 60, "")
                            Else
                                ' A server that is not the master pings back at the configured
                                ' interval and also pings its own interface every 60 seconds.
                                DoBgTask(BgTasks.MasterSync_PingBack, xServerSync.BgTaskTimerInMinutes * 60, "")
                                DoBgTask(BgTasks.Ping_Interface, 60, "")
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    Private Sub Global_AcquireRequestState(sender As Object, e As EventArgs) Handles Me.AcquireRequestState
        Try
            ' Every request that reaches this event resets the session's database index to 0; the
            ' Try absorbs the error raised when the request has no session state.
            Session("SessDbConnectionIndex") = 0
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Global_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        ' The lock keeps other writers of application state out while both license-related entries
        ' are cleared.
        Application.Lock()
        Application("Application_NinjaToolsHelper") = Nothing
        Application("AppVarName_License") = Nothing
        Application.UnLock()
    End Sub

#Region "BG CACHE TASK"
    Private Sub DoBgTask(bgTask As BgTasks, seconds As Integer, bgTaskExtension As String)
        'se va executa odata la $seconds, atentie ca nu are nici o legatura cu taskurile din masterSync
        Dim bgTaskKey As String = "BG_TASK_"
        ' For MasterSync_PingBack with an empty extension the key is
        ' "BG_TASK_MasterSync_PingBack"; every call in this class passes an empty extension.
        bgTaskKey &= [Enum].GetName(GetType(BgTasks), bgTask)
        ' A nonempty extension is appended after an ampersand, so one task type could run under
        ' several independent keys.
        If bgTaskExtension > "" Then
            bgTaskKey &= "&" & bgTaskExtension
        End If
        ' If the key is still cached, that task's timer is already running and nothing is done.
        If HttpRuntime.Cache(bgTaskKey) Is Nothing Then
            Dim mfItemRemovedCallBack As System.Web.Caching.CacheItemRemovedCallback = Nothing
            Select Case bgTask
                Case BgTasks.MasterSync_Licenses
                    mfItemRemovedCallBack = New System.Web.Caching.CacheItemRemovedCallback(AddressOf CacheItemRemoved_MasterSyncLicenses)
                Case BgTasks.MasterSync_PingBack
                    mfItemRemovedCallBack = New System.Web.Caching.CacheItemRemovedCallback(AddressOf CacheItemRemoved_MasterSyncPingBack)
                Case BgTasks.Ping_Interface
                    mfItemRemovedCallBack = New System.Web.Caching.CacheItemRemovedCallback(AddressOf CacheItemRemoved_Ping_Interface)
            End Select

            ' The stored value is just the interval. Absolute expiry at now plus the given seconds
            ' with no sliding expiration makes the entry expire once per interval, and
            ' NotRemovable keeps it from being evicted early under memory pressure; the callback
            ' ignores the removal reason, so any removal runs the job.
            HttpRuntime.Cache.Insert(bgTaskKey, seconds, Nothing, DateTime.Now.AddSeconds(seconds), System.Web.Caching.Cache.NoSlidingExpiration, System.Web.Caching.CacheItemPriority.NotRemovable, mfItemRemovedCallBack)
        End If


    End Sub

    ''' <summary>
    ''' Runs when the license-sync entry leaves the cache, outside any request, so
    ''' HttpContext.Current is first set from the context kept in application state. A fresh config
    ''' is read each time; if it lacks a MasterSync entry marked as a background task, DoBgTask is
    ''' not called and the loop stops until a later page request starts it again.
    ''' </summary>
    Private Sub CacheItemRemoved_MasterSyncLicenses(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
        ' This item is removed from the cache after the 'Sync Remote' time interval (in seconds).    
        Web.HttpContext.Current = Application("Application_Context")

        Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(True, 0)
        If Not (config Is Nothing) Then
            If Not (config.ServerSyncs Is Nothing) Then
                Dim xServerSync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync)
                If Not (xServerSync Is Nothing) Then

                    If xServerSync.IsBgTask Then
                        ' The job finishes before the next timer is inserted, so a long sync
                        ' pushes the following run back by its own duration.
                        MasterSync_Licenses(config)
                        DoBgTask(BgTasks.MasterSync_Licenses, xServerSync.BgTaskTimerInMinutes * 60, "")
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub MasterSync_Licenses(config As AutoprovLibs.v2.Structures.Config)
        Dim ex As New Exception("Callback MasterSync_Licenses()")
        HelpersAutoprov.Log.Global(ex, "NO ERRORS: MasterSync_Licenses()")

        Try
            Dim xLicense As AutoprovLibs.ServerLicense.Lic = Application("AppVarName_License")
            ' Connection index 0 matches the index AcquireRequestState gives each session.
            Dim iDbConnection As Integer = 0

            Dim syncResults As List(Of AutoprovLibs.v2.Structures.Sync.SyncResult) = MasterSync.SyncLicenses(xLicense, config, iDbConnection, HelpersAutoprov.Enums.Sync.RequestType.MasterSync_SyncAllLicenses, "")
            ' Looked up again because only the config is passed in; SaveXmlResults and
            ' XmlResultsFolder decide whether and where the results are written.
            Dim serverSync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync)
            If serverSync.SaveXmlResults Then
                Dim sDump As String = HelpersObnorelPublic.XML.Converts.IndentXML(HelpersObnorelPublic.Data.GenericToXML(syncResults, "SyncResults"))
                ' The file name carries the local time down to the second in yyyyMMdd_HHmmss form,
                ' so each run writes its own file.
                Dim fileName As String = IO.Path.Combine(serverSync.XmlResultsFolder, String.Format("sync_result_{0:yyyyMMdd_HHmmss}.xml", Now))
                Dim dirInfo As New IO.DirectoryInfo(serverSync.XmlResultsFolder)
                If dirInfo.Exists = False Then
                    dirInfo.Create()
                End If
                Dim xException As Exception = Nothing
                ' Write failures come back through the ByRef exception argument and are logged
                ' here.
                HelpersObnorelPublic.InOut.WriteTextData(fileName, sDump, xException)
                If xException IsNot Nothing Then HelpersAutoprov.Log.Global(xException, "ERRORS: MasterSync_Licenses()")
            End If
        Catch exError As Exception
            ' Catching here lets the calling callback still reschedule the next run after a failed
            ' sync.
            HelpersAutoprov.Log.Global(exError, "ERRORS: MasterSync_Licenses()")
        End Try
    End Sub

    ''' <summary>
    ''' Same loop as the license callback, but the job it runs is the ping to the master server.
    ''' </summary>
    Private Sub CacheItemRemoved_MasterSyncPingBack(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
        ' This item is removed from the cache after the 'Sync Remote' time interval (in seconds).    
        Web.HttpContext.Current = Application("Application_Context")

        Dim config As AutoprovLibs.v2.Structures.Config = AutoprovLibs.v2.Config.GetConfig(True, 0)
        If Not (config Is Nothing) Then
            If Not (config.ServerSyncs Is Nothing) Then
                Dim xServerSync As AutoprovLibs.v2.Structures.Config.ServerSync = config.ServerSyncs.Find(Function(x) x.Type = HelpersAutoprov.Enums.Sync.ServerSyncType.MasterSync)
                If Not (xServerSync Is Nothing) Then

                    If xServerSync.IsBgTask Then
                        MasterSync_PingBack(config)
                        DoBgTask(BgTasks.MasterSync_PingBack, xServerSync.BgTaskTimerInMinutes * 60, "")
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub MasterSync_PingBack(config As AutoprovLibs.v2.Structures.Config)
        Dim ex As New Exception("Callback MasterSync_PingBack()")
        HelpersAutoprov.Log.Global(ex, "NO ERRORS: MasterSync_PingBack()")

        ' The license is read through the helper here, while MasterSync_Licenses reads application
        ' state directly.
        Dim xLicense As AutoprovLibs.ServerLicense.Lic = HelpersAutoprov.Application.GetApplicationGlobalVariable("AppVarName_License")
        If xLicense.MasterSync IsNot Nothing Then
            ' The ping is sent only from a non-master server with master sync enabled, and only to
            ' the first listed sync server.
            If xLicense.MasterSync.Enabled And Not xLicense.MasterSync.IsMasterSyncServer Then
                If xLicense.MasterSync.SyncServers IsNot Nothing Then
                    If xLicense.MasterSync.SyncServers IsNot Nothing AndAlso xLicense.MasterSync.SyncServers.Count > 0 Then
                        Dim syncServerURL As String = xLicense.MasterSync.SyncServers(0).SyncServerURL
                        If Not String.IsNullOrEmpty(syncServerURL) Then
                            ' A base URL without a trailing slash gets one, so appending
                            ' "svc.aspx?ping" always yields a path under that base.
                            If syncServerURL.EndsWith("/") = False Then
                                syncServerURL = syncServerURL & "/"
                            End If
                            syncServerURL = syncServerURL & "svc.aspx?ping"
                            Dim xStatus As Net.HttpStatusCode = Net.HttpStatusCode.OK
                            HelpersObnorelPublic.HTTP.ReadFromURL(xStatus, syncServerURL, 30)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Declared without the callback's three parameters; VB's relaxed delegate conversion still
    ''' lets AddressOf bind it to CacheItemRemovedCallback. Unlike the other callbacks it leaves
    ''' HttpContext.Current unset and checks only that a license exists, so the 60-second loop keeps
    ''' going while application state holds one.
    ''' </summary>
    Private Sub CacheItemRemoved_Ping_Interface()
        ' This item is removed from the cache after the 'Sync Remote' time interval (in seconds).    
        Dim xLicense As AutoprovLibs.ServerLicense.Lic = Application("AppVarName_License")
        If Not (xLicense Is Nothing) Then
            Ping_Interface(xLicense)
            DoBgTask(BgTasks.Ping_Interface, 60, "")
        End If
    End Sub

    Private Sub Ping_Interface(xLicense As AutoprovLibs.ServerLicense.Lic)
        ' This server pings its own interface, so it keeps itself awake.
        Dim interfaceURL As String = xLicense.autoprovURL
        ' An empty interface URL skips the ping, but the caller still reschedules it.
        If Not String.IsNullOrEmpty(interfaceURL) Then
            If interfaceURL.EndsWith("/") = False Then
                interfaceURL = interfaceURL & "/"
            End If
            Dim xStatus As Net.HttpStatusCode = Net.HttpStatusCode.OK
            HelpersObnorelPublic.HTTP.ReadFromURL(xStatus, interfaceURL & "svc.aspx?ping", 30)
        End If
    End Sub


#End Region

    ''' <summary>
    ''' Returns the result of Start; hasErrorOnStandardOutput is assigned only when the run
    ''' completes without an exception, and otherwise keeps the caller's value.
    ''' </summary>
    Private Function ExecuteCMD(processPath As String, processArgs As String, ByRef hasErrorOnStandardOutput As Boolean) As Boolean
        Dim bRes As Boolean = False

        Try
            Dim p As New Process
            Dim psi As New ProcessStartInfo

            psi.FileName = processPath
            psi.Arguments = processArgs
            psi.UseShellExecute = False
            psi.RedirectStandardInput = True
            psi.RedirectStandardOutput = True
            psi.RedirectStandardError = True

            p.StartInfo = psi
            ' bRes is set only here, so an exception before or inside Start returns False, and one
            ' raised afterwards returns True.
            bRes = p.Start

            Dim StdOutput As System.IO.StreamReader = p.StandardOutput
            ' Standard error is read in the background while standard output is read to the end
            ' before waiting, so a child that fills either pipe cannot block while this method
            ' waits for it to exit.
            Dim StdErrorRead As Threading.Tasks.Task(Of String) = p.StandardError.ReadToEndAsync
            Dim strStdOutput As String = StdOutput.ReadToEnd

            StdOutput.Dispose()
            StdOutput.Close()

            Dim StdError As System.IO.StreamReader = p.StandardError
            Dim strStdError As String = StdErrorRead.Result

            StdError.Dispose()
            StdError.Close()

            ' Waiting comes after both streams are drained, so by this point the process has
            ' closed its output.
            p.WaitForExit()
            p.Dispose()
            p.Close()

            ' Only standard output is searched for "error"; text on standard error does not set
            ' the flag.
            hasErrorOnStandardOutput = HelpersObnorelPublic.Common.StringsContains(strStdOutput, "error")

            Dim sb As New System.Text.StringBuilder
            sb.AppendLine()
            sb.AppendLine("Standard output:")
            sb.AppendLine(strStdOutput)
            sb.AppendLine("Standard error:")
            sb.AppendLine(If(String.IsNullOrEmpty(strStdError), "NULL", strStdError))

            ' The collected output is logged as an Exception's message; nothing is thrown.
            Dim ex As New Exception(sb.ToString)
            HelpersAutoprov.Log.AppPools(ex)

        Catch ex As Exception
            ' A failure anywhere in starting, reading or waiting is logged to the same log as a
            ' normal run.
            HelpersAutoprov.Log.AppPools(ex)
        End Try
        ExecuteCMD = bRes
    End Function
End Class
