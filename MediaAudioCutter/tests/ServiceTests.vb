''' <summary>
''' The program's service calls against the services stand-in (stubs/dbsMediaAudioCutter), which
''' the run has listening on http_proxy with expiry 60 and its data folder named in DBS_DATA.
''' </summary>
Public Class ServiceTests

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system pick a free port. The port is read, then released for the server
        ' to bind.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    <Fact>
    Public Sub UploadIsFoundUntilItExpires()
        Dim mp3 As String = Path.GetTempFileName()
        File.WriteAllBytes(mp3, New Byte() {&HFF, &HFB, &H90, 0, 1, 2, 3, 13, 10})
        ' The DM built locally from the same file is what the service must hand back after the
        ' upload.
        Dim dm As String = DMCreation.CreateDMFile(mp3, "MP3")
        Dim expected As Byte() = File.ReadAllBytes(dm)
        File.Delete(dm)
        Dim id As String = DMCreation.UploadDMFile(mp3, "MP3")
        File.Delete(mp3)

        Dim rows As DataRowCollection = New dbsMediaAudioCutter.dbDMService().GetDMUploadByFileId(id).Tables(0).Rows
        Assert.Equal(1, rows.Count)
        Assert.Equal(id, CStr(rows(0)("file_id")))
        ' Compared byte for byte.
        Assert.Equal(expected, CType(rows(0)("dm_data"), Byte()))
        ' An unknown ID gives an empty table, not a fault.
        Assert.Equal(0, New dbsMediaAudioCutter.dbDMService().GetDMUploadByFileId(Guid.NewGuid().ToString()).Tables(0).Rows.Count)

        ' A second server over the same data folder with expiry 0 finds the upload expired.
        Dim data As String = Environment.GetEnvironmentVariable("DBS_DATA")
        Assert.False(String.IsNullOrEmpty(data), "DBS_DATA must name the data folder of the server on http_proxy.")
        ' The built server, found from the test output folder.
        Dim exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory,
            "../../../../../stubs/dbsMediaAudioCutter/bin/Debug/net48/dbsMediaAudioCutter.exe"))
        Dim port As Integer = FreePort()
        ' Same data folder with expiry 0. Upload returns a row only while its age in minutes is
        ' below the expiry, and no age is below 0, so this server finds nothing.
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} 0 ""{2}""", exe, port, data)) _
            With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            ' Its first line comes once it listens.
            Assert.StartsWith("dbsMediaAudioCutter on port", server.StandardOutput.ReadLine())
            Dim expired As New dbsMediaAudioCutter.dbDMService()
            ' Only this client goes to the second server. The default proxy still points at the
            ' first.
            expired.Proxy = New WebProxy("http://127.0.0.1:" & port)
            Assert.Equal(0, expired.GetDMUploadByFileId(id).Tables(0).Rows.Count)
        Finally
            server.Kill()
            ' Waiting for exit makes sure the process is gone before the test returns.
            server.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub ExpireTimeIsTheServers()
        ' The expiry the main server was started with.
        Assert.Equal(60, DMCreation.GetExpireTimeInMinute())
    End Sub

    <Fact>
    Public Sub RegistrationIsRefused()
        Dim service As New dbsMediaAudioCutter.dbRegistrationService()
        Dim result As dbsMediaAudioCutter.dsMediaAudioCutter_RegistrationResult =
            service.GetRegistrationResult(Guid.NewGuid().ToString(), "PPQAXXXXXXXXXXXXXXXX")
        Assert.Equal(1, result.mediaaudiocutter_registrationresult.Rows.Count)
        Dim row As dbsMediaAudioCutter.dsMediaAudioCutter_RegistrationResult.mediaaudiocutter_registrationresultRow =
            result.mediaaudiocutter_registrationresult.Item(0)
        Assert.False(row.is_registration_successful)
        Assert.Equal("", row.registration_code)
        Assert.NotEqual("", row.remarks)
        ' SendNewRegistration is answered with a SOAP fault, which the client raises as
        ' SoapException.
        Assert.Throws(Of Web.Services.Protocols.SoapException)(Sub() service.SendNewRegistration("someone@example.com"))
    End Sub

    <Fact>
    Public Sub ServerDownAsksForTheInternet()
        Dim saved As IWebProxy = WebRequest.DefaultWebProxy
        ' A proxy on a free port where no server was started, so both calls must fail with the
        ' connection message.
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & FreePort())
        Dim mp3 As String = Path.GetTempFileName()
        Try
            Assert.StartsWith("Please connect to the internet", Assert.Throws(Of Exception)(Sub() DMCreation.GetExpireTimeInMinute()).Message)
            Assert.StartsWith("Please connect to the internet", Assert.Throws(Of Exception)(Sub() DMCreation.UploadDMFile(mp3, "MP3")).Message)
        Finally
            ' Restored even when an assertion fails, so the other tests still reach the service.
            WebRequest.DefaultWebProxy = saved
            File.Delete(mp3)
        End Try
    End Sub
End Class
