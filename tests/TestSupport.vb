' Helpers shared by the tests: the cache file and registry kept clean, the service started as
' the program starts it, and a pipe client that talks to it as an add-in does.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module TestSupport

    Friend ReadOnly CacheFile As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeRel", "license_cache.dat")
    Friend ReadOnly ExePath As String = GetType(LicenseService).Assembly.Location
    Private ReadOnly Json As New JavaScriptSerializer()

    ''' <summary>Sends a request signed with a fresh nonce and checks the reply's signature.</summary>
    Function Send(ParamArray pairs As String()) As Dictionary(Of String, Object)
        Dim fields As New Dictionary(Of String, Object)
        For i = 0 To pairs.Length - 1 Step 2
            fields(pairs(i)) = pairs(i + 1)
        Next
        Dim nonce = Guid.NewGuid().ToString("N")
        fields("nonce") = nonce
        fields("hmac") = PipeProtocol.ComputeRequestHmac(
            CStr(fields("action")), If(fields.ContainsKey("module"), CStr(fields("module")), Nothing), nonce)
        Dim reply = Exchange(Json.Serialize(fields))
        Assert.Equal(PipeProtocol.ComputeResponseHmac(CStr(reply("status")), CBool(reply("isValid")), nonce), reply("hmac"))
        Return reply
    End Function

    ''' <summary>
    ''' One framed message to the pipe "ZenteZa" and its reply. Under Mono a connection queued while
    ''' the server replaces its pipe instance is reset unread; such a request is sent again.
    ''' </summary>
    Function Exchange(requestJson As String) As Dictionary(Of String, Object)
        For attempt = 1 To 5
            Try
                Using client As New Pipes.NamedPipeClientStream(".", "ZenteZa", Pipes.PipeDirection.InOut)
                    client.Connect(10000)
                    PipeProtocol.WriteMessage(client, requestJson)
                    Return Json.Deserialize(Of Dictionary(Of String, Object))(PipeProtocol.ReadMessage(client))
                End Using
            Catch ex As IOException When attempt < 5
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    Function ReadJson(Of T)(text As String) As T
        Return Json.Deserialize(Of T)(text)
    End Function

    ''' <summary>Decrypts the cache file, edits its JSON and writes it back, re-signed or not.</summary>
    Sub RewriteCacheFile(edit As Func(Of String, String), resign As Boolean)
        Dim bytes = File.ReadAllBytes(CacheFile)
        Dim hmacLen = BitConverter.ToInt32(bytes, 0)
        Dim hmac = bytes.Skip(4).Take(hmacLen).ToArray()
        Dim entropy = Encoding.UTF8.GetBytes("ElbeRelLicSvc.2025!")
        Dim text = edit(Encoding.UTF8.GetString(ProtectedData.Unprotect(
            bytes.Skip(4 + hmacLen).ToArray(), entropy, DataProtectionScope.LocalMachine)))
        If resign Then
            Using h As New HMACSHA256(SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes("ElbeRelCacheHMAC.2025!default")))
                hmac = h.ComputeHash(Encoding.UTF8.GetBytes(text))
            End Using
        End If
        Dim encrypted = ProtectedData.Protect(Encoding.UTF8.GetBytes(text), entropy, DataProtectionScope.LocalMachine)
        File.WriteAllBytes(CacheFile, BitConverter.GetBytes(hmac.Length).Concat(hmac).Concat(encrypted).ToArray())
    End Sub

End Module

''' <summary>
''' Moves a real cache file aside for the test and puts it back afterwards; registry keys of the
''' test modules (named ZzTest…) are deleted.
''' </summary>
Public Class CleanState
    Implements IDisposable

    Private ReadOnly _backup As String = CacheFile & ".testbak"

    Public Sub New()
        If File.Exists(CacheFile) AndAlso Not File.Exists(_backup) Then File.Move(CacheFile, _backup)
        File.Delete(CacheFile)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        File.Delete(CacheFile)
        If File.Exists(_backup) Then File.Move(_backup, CacheFile)
        Using root = Registry.CurrentUser.OpenSubKey("Software\ElbeRel", True)
            For Each name In If(root?.GetSubKeyNames(), New String() {})
                If name.StartsWith("ZzTest", StringComparison.OrdinalIgnoreCase) Then root.DeleteSubKeyTree(name)
            Next
        End Using
    End Sub
End Class

''' <summary>
''' The service started in this process, as console mode starts it, over the cache an earlier run
''' left: ZzTestFresh checked just now and ZzTestStale four minutes ago, both valid with licence
''' id lic-1.
''' </summary>
Public Class RunningService
    Inherits CleanState

    Public ReadOnly Service As New LicenseService()

    Public Sub New()
        Dim saved As New LicenseCache("")
        For Each c In {("ZzTestFresh", 0), ("ZzTestStale", -4)}
            saved.RegisterKey(c.Item1, "key/made-up.sig")
            saved.UpdateFromValidation(c.Item1, New KeygenClient.ValidationResult With {.IsValid = True, .LicenseId = "lic-1"})
            saved.GetEntry(c.Item1).LastCheck = DateTime.Now.AddMinutes(c.Item2)
        Next
        saved.SaveToDisk()
        Service.StartConsoleMode()
    End Sub

    Public Overrides Sub Dispose()
        Service.StopConsoleMode()
        MyBase.Dispose()
    End Sub
End Class
