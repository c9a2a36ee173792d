' Jobs 9-12: requests that the service forwards to the proxy, here the stand-in in stubs/ProxyStub.
Public Class ProxyTests
    Implements IClassFixture(Of RunningService), IClassFixture(Of ProxyTests.StandIn), IDisposable

    ''' <summary>The stand-in started as the README starts it, with the service's shared secret.</summary>
    Public Class StandIn
        Implements IDisposable

        ''' <summary>
        ''' The port is chosen once per fixture and is used both on the stub's command line and in
        ''' the two URLs the service reads.
        ''' </summary>
        Public ReadOnly Port As Integer = FreePort()
        ''' <summary>
        ''' The "N" format gives 32 hex digits without hyphens, so each fixture gets its own data
        ''' folder, which Dispose deletes.
        ''' </summary>
        Public ReadOnly DataDir As String = Path.Combine(Path.GetTempPath(), "ZenteZa-proxy-" & Guid.NewGuid().ToString("N"))
        Private ReadOnly _process As Process

        Public Sub New()
            Dim exe = Path.Combine(Path.GetDirectoryName(ExePath), "ProxyStub.exe")
            ' The stub runs under mono with its port, its data folder and the key from
            ' SecretManager.GetGasHmacKey as arguments.
            _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {Port} ""{DataDir}"" ""{SecretManager.GetGasHmacKey()}""") With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            ' Reading the redirected output asynchronously keeps the child from blocking once the
            ' pipe buffer fills.
            _process.BeginOutputReadLine()
            ' The stub is polled by TCP connects every 200 ms. After 30 s the When filter stops
            ' catching, so the SocketException escapes and constructing the fixture fails.
            Dim deadline = DateTime.Now.AddSeconds(30)
            Do
                Try
                    Using New Net.Sockets.TcpClient("127.0.0.1", Port)
                    End Using
                    Exit Do
                Catch ex As Net.Sockets.SocketException When DateTime.Now < deadline
                    Threading.Thread.Sleep(200)
                End Try
            Loop
        End Sub

        ''' <summary>The stand-in's metadata record, waited for: some are sent in the background.</summary>
        Public Function MetadataRecord(id As String) As Dictionary(Of String, Object)
            Dim file = Path.Combine(DataDir, "metadata.json")
            Dim deadline = DateTime.Now.AddSeconds(20)
            ' The file is polled until it contains the id or 20 s pass. After the deadline it is
            ' read anyway, so a missing record throws on the lookup below. Records are keyed
            ' "fingerprint|module".
            While Not (IO.File.Exists(file) AndAlso IO.File.ReadAllText(file).Contains(id)) AndAlso DateTime.Now < deadline
                Threading.Thread.Sleep(100)
            End While
            Return ReadJson(Of Dictionary(Of String, Dictionary(Of String, Object)))(IO.File.ReadAllText(file))(id)
        End Function

        Public Function LastErrorReport() As Dictionary(Of String, Object)
            ' The last line is the newest report. If no report was written, the file is missing
            ' and this throws.
            Dim lines = File.ReadAllLines(Path.Combine(DataDir, "error_reports.jsonl"))
            Return ReadJson(Of Dictionary(Of String, Object))(lines.Last())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _process.Kill()
            Directory.Delete(DataDir, True)
        End Sub
    End Class

    Private ReadOnly _stub As StandIn

    ''' <summary>
    ''' xUnit passes the shared fixture in, and the constructor runs for each test. Both URLs
    ''' therefore point at the same stub before every test: /exec for the trial proxy and the root
    ''' for the licence server.
    ''' </summary>
    Public Sub New(stub As StandIn)
        _stub = stub
        Environment.SetEnvironmentVariable("TRIAL_PROXY_URL", $"http://127.0.0.1:{stub.Port}/exec")
        Environment.SetEnvironmentVariable("KEYGEN_API_URL", $"http://127.0.0.1:{stub.Port}")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing both variables after each test also undoes the overrides in
        ' UnreachableServersGiveTheirErrorStatuses.
        Environment.SetEnvironmentVariable("TRIAL_PROXY_URL", Nothing)
        Environment.SetEnvironmentVariable("KEYGEN_API_URL", Nothing)
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 makes the OS pick a free loopback port, which is read back and released.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    <Fact>
    Public Sub CreateTrialIsRefusedByTheLicenceServer()
        Assert.Equal("MISSING_MODULE", Send("action", "createTrial")("status"))
        Dim reply = Send("action", "createTrial", "module", "ZzTestTrial", "email", "a@example.com", "fullName", "Ad Soyad")
        Assert.False(CBool(reply("success")))
        Assert.Equal("TRIAL_REFUSED", reply("status"))
        Assert.StartsWith("Deneme lisansı oluşturulamadı", CStr(reply("errorMessage")))
        ' A refused trial leaves no licence key saved for the module.
        Assert.Null(ZenteZa.Security.StorageManager.LoadLicenseKey("ZzTestTrial"))
    End Sub

    <Fact>
    Public Sub SendMetadataReachesTheProxyAndKeepsTheMachineId()
        ' The module first gets a saved key and a checkLicense call. The last assert needs the
        ' cache entry's MachineId to equal the one the proxy received.
        ZenteZa.Security.StorageManager.SaveLicenseKey("ZzTestMeta", "key/made-up.sig")
        Send("action", "checkLicense", "module", "ZzTestMeta")
        Dim reply = Send("action", "sendMetadata", "module", "ZzTestMeta", "fingerprint", "fp-test",
                         "acadVer", "2025", "modVer", "1.2.3", "coreVer", "1.0", "blkVer", "2.0", "stdVer", "3.0")
        Assert.Equal("METADATA_SENT", reply("status"))
        Dim record = _stub.MetadataRecord("fp-test|ZzTestMeta")
        ' The key names differ in case (acadVer against ModVer and the others), and the lookups
        ' must match them exactly.
        Assert.Equal({"2025", "1.2.3", "1.0", "2.0", "3.0"},
                     {record("acadVer"), record("ModVer"), record("CoreVer"), record("BlkVer"), record("StdVer")})
        ' A fresh LicenseCache loaded from disk shows what the service itself saved.
        Dim saved As New LicenseCache("")
        saved.LoadFromDisk()
        Assert.Equal(record("machineId"), saved.GetEntry("ZzTestMeta").MachineId)
    End Sub

    <Fact>
    Public Sub CheckLicenseSendsMetadataWhenTheAddInsVersionChanges()
        ' ZzTestFresh is seeded by RunningService as valid with licence id lic-1. The record
        ' arrives in the background, so MetadataRecord waits for it.
        Dim reply = Send("action", "checkLicense", "module", "ZzTestFresh", "fingerprint", "fp-auto", "modVer", "2.0.0", "acadVer", "2026")
        Assert.Equal("VALID", reply("status"))
        Dim record = _stub.MetadataRecord("fp-auto|ZzTestFresh")
        Assert.Equal({"2.0.0", "2026", "lic-1"}, {record("ModVer"), record("acadVer"), record("licenseId")})
    End Sub

    <Fact>
    Public Sub SendErrorReportCarriesTheLogFromTheRequestOrTheLogFile()
        ' The log mixes CRLF, LF, a tab, quotes and non-ASCII text. It must arrive verbatim after
        ' the "--- LOG ---" header.
        Dim log = "satır 1" & vbCrLf & "satır 2" & vbLf & vbTab & "C:\yol ""alıntı"""
        Assert.Equal("ERROR_REPORT_SENT", Send("action", "sendErrorReport", "errorMessage", "boom", "logContent", log)("status"))
        Dim report = _stub.LastErrorReport()
        Assert.Equal(vbLf & "--- LOG ---" & vbLf & log, report("logContent"))
        Assert.Equal("boom", report("errorMessage"))

        ' When the request has no logContent, the log file beside the service assembly is sent
        ' instead.
        Dim logFile = Path.Combine(Path.GetDirectoryName(ExePath), "ccdhost_error.log")
        ' A crash can leave a run of NULs at the end of the log file.
        File.WriteAllText(logFile, "dosyadaki hata kaydı" & New String(ChrW(0), 3))
        ' Finally removes the log file even when an assert fails, so later tests never see it.
        Try
            Assert.Equal("ERROR_REPORT_SENT", Send("action", "sendErrorReport")("status"))
            Assert.Equal(vbLf & "--- LOG ---" & vbLf & "dosyadaki hata kaydı" & New String(ChrW(0), 3), _stub.LastErrorReport()("logContent"))
        Finally
            File.Delete(logFile)
        End Try
    End Sub

    <Fact>
    Public Sub ActivateMachinePingIsRefusedByTheLicenceServer()
        ' ZzTestFresh has a licence id, so the ping reaches the server. Its refusal yields
        ' PING_FAILED with an empty message, while ZzTestNoId has no id and no ping.
        Dim reply = Send("action", "activateMachinePing", "module", "ZzTestFresh")
        Assert.False(CBool(reply("success")))
        Assert.Equal("PING_FAILED", reply("status"))
        Assert.Equal("", reply("errorMessage"))
        Assert.Equal("NO_LICENSE_ID", Send("action", "activateMachinePing", "module", "ZzTestNoId")("status"))
    End Sub

    <Fact>
    Public Sub UnreachableServersGiveTheirErrorStatuses()
        ' A freshly freed port has nothing listening, so connections to the proxy are refused.
        Environment.SetEnvironmentVariable("TRIAL_PROXY_URL", $"http://127.0.0.1:{FreePort()}/exec")
        Assert.Equal("METADATA_ERROR", Send("action", "sendMetadata", "module", "ZzTestMeta")("status"))
        Assert.Equal("ERROR_REPORT_FAILED", Send("action", "sendErrorReport", "logContent", "x")("status"))
        ' The .invalid top-level domain never resolves, which yields NO_INTERNET.
        Environment.SetEnvironmentVariable("KEYGEN_API_URL", "http://nonexistent.invalid")
        Assert.Equal("NO_INTERNET", Send("action", "createTrial", "module", "ZzTestTrial")("status"))
    End Sub

End Class
