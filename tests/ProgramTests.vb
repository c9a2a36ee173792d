' Jobs 1-3: the service under mono-service, the installer and console mode, started as users start them.
Public Class ProgramTests

    ''' <summary>
    ''' Swaps the console's input and output for in-memory ones, runs Main in console mode, and
    ''' restores both in Finally even if Main throws.
    ''' </summary>
    Private Shared Function RunConsole(input As String) As String
        Dim output As New StringWriter()
        Dim oldIn = Console.In, oldOut = Console.Out
        Console.SetIn(New StringReader(input))
        Console.SetOut(output)
        Try
            Program.Main({"--console"})
        Finally
            Console.SetIn(oldIn)
            Console.SetOut(oldOut)
        End Try
        Return output.ToString()
    End Function

    <Fact>
    Public Sub ConsoleModeAnswersItsCommandsUntilExit()
        Using New CleanState()
            ' The "check" with no module name prints the usage line instead of checking anything.
            Dim output = RunConsole("dump" & vbLf & "check" & vbLf & "exit" & vbLf & "dump" & vbLf)
            ' The dump after exit is never read: the dump line stands once.
            Assert.Single(output.Split(CChar(vbLf)), Function(line) line.TrimEnd() = "  Cache boş — kayıtlı modül yok.")
            Assert.Contains("  Kullanım: check <modül adı>", output)
            ' Printed when the service stops after exit.
            Assert.Contains("Servis durduruldu.", output)
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleCheckAndHeartbeatReportTheRefusalOfACachedUnsignedKey()
        Using New CleanState()
            Dim cache As New LicenseCache("")
            ' A key registered without validation is saved as PENDING. The dump shows only its
            ' first 8 characters followed by "...".
            cache.RegisterKey("ZzTestConsole", "key/made-up.sig")
            cache.SaveToDisk()
            Dim output = RunConsole("dump" & vbLf & "check ZzTestConsole" & vbLf & "heartbeat" & vbLf & "exit" & vbLf)
            Assert.Contains("[ZzTestConsole] Status=PENDING, Key=key/made...", output)
            Assert.Contains("[ZzTestConsole] Sonuç: Valid=False, Code=INVALID", output)
            Assert.Contains("[ZzTestConsole] Doğrulama: INVALID", output)
            Dim saved As New LicenseCache("")
            saved.LoadFromDisk()
            ' After the console check and heartbeat, the file on disk holds the refusal as
            ' SIGNATURE_INVALID.
            Assert.Equal("SIGNATURE_INVALID", saved.GetEntry("ZzTestConsole").Status)
        End Using
    End Sub

    <Fact>
    Public Sub InstallUtilInstallsAndUninstallsTheService()
        ' installutil.exe is looked for in the folder of the runtime's core library.
        Dim installUtil = Path.Combine(Path.GetDirectoryName(GetType(Object).Assembly.Location), "installutil.exe")
        ' Mono's installutil takes any argument that starts with "/" for a switch: the exe is named
        ' relative to its folder.
        For Each args In {"ZenteZa.exe", "/u ZenteZa.exe"}
            ' Installs, then uninstalls. Each run must exit with 0, and its output is the failure
            ' message if it does not.
            Using p = Process.Start(New ProcessStartInfo("mono", $"""{installUtil}"" {args}") With {
                    .UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = Path.GetDirectoryName(ExePath)})
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                Assert.True(p.ExitCode = 0, output)
            End Using
        Next
        ' The installer registers the service under the service's own name, with automatic start
        ' and the LocalSystem account.
        Dim installers = New ProjectInstaller().Installers
        Dim service = installers.OfType(Of ServiceProcess.ServiceInstaller)().Single()
        Assert.Equal(New LicenseService().ServiceName, service.ServiceName)
        Assert.Equal(ServiceProcess.ServiceStartMode.Automatic, service.StartType)
        Assert.Equal(ServiceProcess.ServiceAccount.LocalSystem, installers.OfType(Of ServiceProcess.ServiceProcessInstaller)().Single().Account)
    End Sub

    <Fact>
    Public Sub MonoServiceRunsItAndSigtermSavesTheCache()
        Using New CleanState()
            Dim lockFile = Path.Combine(Path.GetTempPath(), "ZenteZa-test.lock")
            File.Delete(lockFile)
            ' mono-service writes the process id to the lock file. While the service runs, ping
            ' answers and no cache file exists yet.
            Process.Start("mono-service", $"-l:{lockFile} ""{ExePath}""").WaitForExit()
            Assert.Equal("PONG", Exchange("{""action"":""ping""}")("status"))
            Assert.False(File.Exists(CacheFile))
            ' kill sends SIGTERM by default. The test then polls every 200 ms, for up to 30
            ' seconds, until the lock file is gone, and the cache file must then exist.
            Process.Start("kill", File.ReadAllText(lockFile).Trim()).WaitForExit()
            Dim deadline = DateTime.Now.AddSeconds(30)
            While File.Exists(lockFile) AndAlso DateTime.Now < deadline
                Threading.Thread.Sleep(200)
            End While
            Assert.False(File.Exists(lockFile))
            Assert.True(File.Exists(CacheFile))
        End Using
    End Sub

End Class
