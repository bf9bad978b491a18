' Requests to the running web host (started by test.sh); APP_URL names it.
Public Class HostTests
    ''' <summary>
    ''' When APP_URL is unset, the two-argument If falls back to the local default address; other
    ''' test classes reuse this URL as a host that is not a sync server.
    ''' </summary>
    Public Shared ReadOnly Url As String = If(Environment.GetEnvironmentVariable("APP_URL"), "http://127.0.0.1:8080/")

    Private Shared Function GetPage(page As String, Optional agent As String = Nothing, Optional authorization As String = Nothing) As Net.WebResponse
        Dim request = CType(Net.WebRequest.Create(Url & page), Net.HttpWebRequest)
        ' The caller's user agent is sent so that the test can find its own request in the shared
        ' log.
        request.UserAgent = agent
        If authorization IsNot Nothing Then request.Headers.Add("Authorization", authorization)
        Return request.GetResponse()
    End Function

    <Fact>
    Public Sub Index_LogsTheRequestWithCredentialsMasked()
        ' A fresh GUID makes the agent unique per run, so older log entries cannot satisfy the
        ' assertions.
        Dim agent = "agent-" & Guid.NewGuid().ToString()
        Using response = GetPage("index.aspx", agent, "Basic c2VjcmV0LXRva2Vu")
            Assert.Contains("id=""form1""", New IO.StreamReader(response.GetResponseStream()).ReadToEnd())
        End Using

        ' The log is read from the App project's App_Data folder, five levels above the test
        ' output directory.
        Dim log = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../App/App_Data/logs/Global.log"))
        ' If the agent was never logged, IndexOf gives -1 and Substring throws, which fails the
        ' test. Otherwise only this request's entry and later text are searched.
        Dim entry = log.Substring(log.IndexOf(agent))
        Assert.Contains("Authorization" & vbTab & "***", entry)
        ' The whole log is searched, not just this entry, so the raw credential must not appear
        ' anywhere.
        Assert.DoesNotContain("c2VjcmV0LXRva2Vu", log)
    End Sub

    <Fact>
    Public Sub ResetLicense_IsAnsweredWithNoCacheHeaders()
        Using response = GetPage("svc.aspx?reset_license")
            Assert.Contains("no-cache", response.Headers("Cache-Control"))
            Assert.Contains("no-store", response.Headers("Cache-Control"))
        End Using
    End Sub
End Class
