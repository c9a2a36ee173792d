' Serves license queries from ccdhost clients over a local named pipe called ZenteZa, handling one
' connection at a time on a background thread. Start launches ListenerLoop, which creates a fresh
' server instance for each connection, waits for a client and hands the stream to HandleClient.
' HandleClient reads one request, checks its HMAC unless the action is ping, dispatches through
' ProcessRequest to a per-action handler, signs and writes the response, then drains and
' disconnects. The handlers share the LicenseCache, which they change and persist with SaveToDisk,
' and they call KeygenClient for validation, machine activation, trials and metadata uploads. Stop
' ends the loop by clearing the flag and waking the blocked wait with a throwaway client
' connection.
Imports System.IO
Imports System.IO.Pipes
Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.Threading

Namespace ZenteZa.Core
''' <summary>
''' Named pipe sunucusu. ccdhost'lardan gelen lisans sorgularını karşılar.
''' İstek gelirse cache'ten yanıt verir, stale ise keygen doğrulaması yapar.
''' </summary>
Public Class PipeServer
    ''' <summary>
    ''' Used both by the handlers on the listener thread and by the Task.Run metadata uploads, which
    ''' change its entries and call SaveToDisk from a thread-pool thread.
    ''' </summary>
    Private ReadOnly _cache As LicenseCache
    Private ReadOnly _keygenClient As KeygenClient
    ''' <summary>
    ''' Fallback fingerprint passed to KeygenClient by every handler that sends one, used only when
    ''' the request carries no Fingerprint of its own.
    ''' </summary>
    Private ReadOnly _fingerprint As String
    Private _listenerThread As Thread
    ''' <summary>
    ''' Loop flag checked by ListenerLoop after each wait and after errors. Start sets it before the
    ''' thread exists so that the first loop test passes.
    ''' </summary>
    Private _running As Boolean = False
    Private _cts As CancellationTokenSource

    ''' <summary>
    ''' Only stores the dependencies; nothing listens until Start is called.
    ''' </summary>
    Public Sub New(cache As LicenseCache, keygenClient As KeygenClient, fingerprint As String)
        _cache = cache
        _keygenClient = keygenClient
        _fingerprint = fingerprint
    End Sub

    ''' <summary>Pipe dinlemeyi başlatır.</summary>
    Public Sub Start()
        _running = True
        _cts = New CancellationTokenSource()
        _listenerThread = New Thread(AddressOf ListenerLoop)
        ' IsBackground lets the process exit even if Stop is never called. The thread runs
        ' ListenerLoop until _running turns False or an ObjectDisposedException is caught.
        _listenerThread.IsBackground = True
        _listenerThread.Name = "PipeListener"
        _listenerThread.Start()
    End Sub

    ''' <summary>Pipe dinlemeyi durdurur.</summary>
    Public Sub [Stop]()
        _running = False
        _cts?.Cancel()

        ' Pipe'ı dinlemeyi bıraktır
        Try
            ' WaitForConnection in ListenerLoop blocks with no timeout, so a short-lived client
            ' connection to the same pipe name is what releases it. The loop then sees _running as
            ' False and exits. A failed Connect, such as no listener within the 500 ms timeout, is
            ' ignored.
            Using dummyClient = New NamedPipeClientStream(".", "ZenteZa", PipeDirection.InOut)
                dummyClient.Connect(500)
            End Using
        Catch
            ' Yok sayılır
        End Try

        ' Waits at most 3000 ms. If a request is still inside a slow KeygenClient call, Stop
        ' returns while the listener thread keeps running.
        _listenerThread?.Join(3000)
    End Sub

    ''' <summary>Ana dinleme döngüsü.</summary>
    Private Sub ListenerLoop()
        ' Each iteration serves exactly one client: a new server instance is created, awaited,
        ' handled synchronously and disposed in Finally. A second client can connect only after
        ' the next iteration creates a new instance, so it waits behind the full previous request,
        ' including any KeygenClient calls.
        While _running
            Dim pipeServer As NamedPipeServerStream = Nothing
            Try
                ' Mevcut hesaba okuma/yazma izni veren pipe oluştur
                ' (Windows dışında, örn. Mono/Linux, ACL desteklenmez: Nothing verilir)
                Dim pipeSecurity As PipeSecurity = Nothing
                ' Access rules are applied only on Windows NT; elsewhere pipeSecurity stays
                ' Nothing and default pipe security is used. The rule grants ReadWrite to the SID
                ' of the account running this process.
                If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                    pipeSecurity = New PipeSecurity()
                    Dim currentIdentity As WindowsIdentity = WindowsIdentity.GetCurrent()
                    pipeSecurity.AddAccessRule(New PipeAccessRule(
                        currentIdentity.User,
                        PipeAccessRights.ReadWrite,
                        AccessControlType.Allow))
                End If

                ' Byte transmission mode with 65536-byte input and output buffers.
                ' MaxAllowedServerInstances keeps creation from being refused while other
                ' instances with the same name still exist.
                pipeServer = New NamedPipeServerStream(
                    "ZenteZa",
                    PipeDirection.InOut,
                    NamedPipeServerStream.MaxAllowedServerInstances,
                    PipeTransmissionMode.Byte,
                    PipeOptions.None,
                    65536, 65536,
                    pipeSecurity)

                ' Blocking bir çağrı - bağlantı gelene kadar bekler
                pipeServer.WaitForConnection()

                ' Stop's throwaway connection arrives here. Checking the flag after the wait keeps
                ' that connection from being handled as a request.
                If Not _running Then
                    pipeServer.Dispose()
                    Exit While
                End If

                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Pipe bağlantısı geldi.")

                ' İstemciyi işle
                HandleClient(pipeServer)

            Catch ex As ObjectDisposedException
                ' A disposed pipe ends the loop permanently, whatever _running says.
                Exit While
            Catch ex As IOException
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Pipe IO hatası: {ex.Message}")
                ' A short pause before retrying keeps a persistent IO failure from spinning the
                ' loop; there is no pause once stopping.
                If _running Then Thread.Sleep(100)
            Catch ex As Exception
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Pipe hatası: {ex.Message}")
                ' All other failures retry after a longer 500 ms pause, including exceptions
                ' thrown while building PipeSecurity or reading WindowsIdentity.
                If _running Then Thread.Sleep(500)
            Finally
                Try
                    ' Runs on every path, including Exit While. Disposing again after the shutdown
                    ' branch has no effect, and errors are swallowed so cleanup cannot end the
                    ' loop.
                    pipeServer?.Dispose()
                Catch
                End Try
            End Try
        End While
    End Sub

    ''' <summary>Bağlı istemciyi işler.</summary>
    Private Sub HandleClient(pipeStream As NamedPipeServerStream)
        ' Every path, including early returns and exceptions, reaches Finally. Finally waits for
        ' the client to read everything written and then disconnects; without the drain, the
        ' client could lose the end of the response.
        Try
            ' İsteği oku
            Dim requestJson = PipeProtocol.ReadMessage(pipeStream)

            ' An empty or missing message gets no response at all; the client only sees the
            ' disconnect.
            If String.IsNullOrEmpty(requestJson) Then
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   Boş istek alındı.")
                Return
            End If

            Dim req = PipeProtocol.DeserializeRequest(requestJson)
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   İSTEK: action={req.Action}, module={req.ModuleName}")

            ' ── HMAC DOĞRULAMA ──
            Dim is_ping = (req.Action?.ToLowerInvariant() = "ping")
            ' Only ping skips authentication. Every other action, including unknown ones, must
            ' carry both Nonce and Hmac. The action is lower-cased first, so "PING" also
            ' qualifies, while a Nothing action does not.
            If Not is_ping Then
                If String.IsNullOrEmpty(req.Nonce) OrElse String.IsNullOrEmpty(req.Hmac) Then
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   ⛔ HMAC/Nonce eksik — istek reddedildi.")
                    Dim hmacResp As New PipeProtocol.PipeResponse With {
                        .Success = False,
                        .Status = "HMAC_MISSING",
                        .ErrorMessage = "Güvenlik doğrulaması başarısız."
                    }
                    PipeProtocol.WriteMessage(pipeStream, PipeProtocol.SerializeResponse(hmacResp))
                    Return
                End If

                ' The expected signature covers only Action, ModuleName and Nonce exactly as
                ' received, so a client must sign those same three values.
                Dim expected_hmac = PipeProtocol.ComputeRequestHmac(req.Action, req.ModuleName, req.Nonce)
                ' Uses ConstantTimeEquals rather than = so that the comparison time does not
                ' depend on how many leading characters match.
                If Not PipeProtocol.ConstantTimeEquals(expected_hmac, req.Hmac) Then
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   ⛔ HMAC geçersiz — sahte istemci!")
                    Dim hmacResp As New PipeProtocol.PipeResponse With {
                        .Success = False,
                        .Status = "HMAC_INVALID",
                        .ErrorMessage = "Güvenlik doğrulaması başarısız."
                    }
                    PipeProtocol.WriteMessage(pipeStream, PipeProtocol.SerializeResponse(hmacResp))
                    Return
                End If
            End If

            ' Handlers never write to the pipe themselves; the single response they return is
            ' signed and serialized here.
            Dim response = ProcessRequest(req)

            ' ── RESPONSE HMAC ──
            If Not String.IsNullOrEmpty(req.Nonce) Then
                ' Signing over Status, IsValid and the caller's own Nonce ties this answer to its
                ' request. A ping sent without a Nonce gets an unsigned response.
                response.Hmac = PipeProtocol.ComputeResponseHmac(response.Status, response.IsValid, req.Nonce)
            End If

            Dim responseJson = PipeProtocol.SerializeResponse(response)

            ' Yanıtı yaz
            PipeProtocol.WriteMessage(pipeStream, responseJson)

            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   YANIT: isValid={response.IsValid}, status={response.Status}")

        Catch ex As Exception
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   İstemci hatası: {ex.Message}")
        Finally
            Try
                ' IsConnected is false when the client has already gone, and then the drain and
                ' Disconnect are skipped. Any exception here is swallowed so that ListenerLoop can
                ' dispose the stream and continue.
                If pipeStream.IsConnected Then
                    pipeStream.WaitForPipeDrain()
                    pipeStream.Disconnect()
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>İsteği işler ve yanıt üretir.</summary>
    Private Function ProcessRequest(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' Action names match case-insensitively after ToLowerInvariant. A Nothing action matches
        ' no Case and falls through to UNKNOWN_ACTION.
        Dim action = req.Action?.ToLowerInvariant()
        Dim response As PipeProtocol.PipeResponse

        Select Case action
            Case "checklicense"
                response = HandleCheckLicense(req)
            Case "getstatus"
                response = HandleGetStatus(req)
            Case "registerkey"
                response = HandleRegisterKey(req)
            Case "clearkey"
                response = HandleClearKey(req)
            Case "createtrial"
                response = HandleCreateTrial(req)
            Case "ping"
                response = HandlePing()
            Case "activatemachineping"
                response = HandleActivateMachinePing(req)
            Case "sendmetadata"
                response = HandleSendMetadata(req)
            Case "senderrorreport"
                response = HandleSendErrorReport(req)
            ' Unknown actions have already passed the HMAC check, so only an authenticated client
            ' sees UNKNOWN_ACTION with its action name echoed back.
            Case Else
                response = New PipeProtocol.PipeResponse With {
                    .Success = False,
                    .Status = "UNKNOWN_ACTION",
                    .ErrorMessage = $"Bilinmeyen action: {req.Action}"
                }
        End Select

        Return response
    End Function

    ''' <summary>checkLicense isteği — cache yeterince tazeyse direkt cache, değilse keygen doğrulaması.</summary>
    Private Function HandleCheckLicense(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' A fresh cache entry is answered locally. A stale one goes through KeygenClient
        ' validation with offline grace handling. Both routes end with a response from
        ' _cache.BuildResponse. A missing ModuleName returns MISSING_MODULE before the cache is
        ' touched.
        Dim moduleName = req.ModuleName
        If String.IsNullOrEmpty(moduleName) Then
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "MISSING_MODULE"
            }
        End If

        ' Cache'de bu modül var mı ve yeterince taze mı?
        ' 180 saniye = 3 dakika TTL
        If Not _cache.IsStale(moduleName, 3) Then
            ' Cache yeterince taze, doğrudan dön
            ' Ancak AcadVer değişmişse (örn. -1 default'tan gerçek versiyona geçiş)
            ' cache'deki eski değeri güncelle — aksi halde polling stale olana kadar beklerdi
            If Not String.IsNullOrEmpty(req.ModVer) Then
                ' Even inside the fresh branch, a valid entry whose LastSentModVer differs from
                ' the request's ModVer gets its stored version fields updated immediately.
                ' Otherwise the new versions would stay unrecorded until the entry went stale.
                ' Empty request fields leave the stored values unchanged.
                Dim staleEntry = _cache.GetEntry(moduleName)
                If staleEntry IsNot Nothing AndAlso staleEntry.IsValid _
                    AndAlso staleEntry.LastSentModVer <> req.ModVer Then

                    ' Cache değerlerini yeni gelen request ile güncelle
                    If Not String.IsNullOrEmpty(req.ModVer) Then staleEntry.DllVer = req.ModVer
                    If Not String.IsNullOrEmpty(req.CoreVer) Then staleEntry.vCore = req.CoreVer
                    If Not String.IsNullOrEmpty(req.BlkVer) Then staleEntry.vBlk = req.BlkVer
                    If Not String.IsNullOrEmpty(req.StdVer) Then staleEntry.vStd = req.StdVer
                    If Not String.IsNullOrEmpty(req.AcadVer) Then staleEntry.AcadVer = req.AcadVer
                    ' Saved before the upload starts, so the new versions persist even if the
                    ' background send fails.
                    _cache.SaveToDisk()

                    ' Arka planda GAS metadata güncelle
                    Dim capturedModVer = req.ModVer
                    ' Values are copied into locals before Task.Run so the closure does not depend
                    ' on req. If with two arguments falls back only on Nothing, so an empty stored
                    ' vCore stays empty instead of taking ModVer.
                    Dim capturedFp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
                    Dim capturedMachineId = If(staleEntry.MachineId, "")
                    Dim capturedLicenseId = If(staleEntry.LicenseId, "")
                    Dim capturedAcadVer = If(staleEntry.AcadVer, "")
                    Dim capturedCoreVer = If(staleEntry.vCore, capturedModVer)
                    Dim capturedBlkVer = If(staleEntry.vBlk, capturedModVer)
                    Dim capturedStdVer = If(staleEntry.vStd, capturedModVer)

                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   [{moduleName}] Versiyon degisti: {staleEntry.LastSentModVer} → {capturedModVer}")

                    ' Fire-and-forget: cache'i bloke etmeden GAS'a metadata gönder
                    Task.Run(Sub()
                                 ' Fire-and-forget: the response is returned without waiting for
                                 ' this task. LastSentModVer is set only after SendMetadataUpdate
                                 ' returns without throwing. A failed upload therefore leaves the
                                 ' versions different, and the next request with that ModVer tries
                                 ' again.
                                 Try
                                     _keygenClient.SendMetadataUpdate(
                                         moduleName, capturedFp, capturedAcadVer,
                                         capturedModVer, capturedCoreVer, capturedBlkVer, capturedStdVer,
                                         capturedMachineId, capturedLicenseId)
                                     staleEntry.LastSentModVer = capturedModVer
                                     _cache.SaveToDisk()
                                     Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   AutoMetadata: {moduleName} v{capturedModVer} gönderildi.")
                                 Catch ex As Exception
                                     Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   AutoMetadata HATA: {ex.Message}")
                                 End Try
                             End Sub)
                End If
            End If
            ' Returns early, so the metadata block after return_cache_response never runs for a
            ' fresh entry. Each request starts at most one of the two background uploads.
            Return _cache.BuildResponse(moduleName)
        End If

        ' Cache stale — lisans key'i gerekli
        Dim licKey = _cache.GetEntry(moduleName)
        ' A stale entry without a key falls back to the key saved on disk and registers it in the
        ' cache. If there is neither, the cached state is returned and KeygenClient is not
        ' contacted.
        If licKey Is Nothing OrElse String.IsNullOrWhiteSpace(licKey.LicenseKey) Then
            ' Key cache'de yok — disk'ten al (SSIS senaryosu: key diskte var ama cache'te yok)
            Dim diskKey = ZenteZa.Security.StorageManager.LoadLicenseKey(moduleName)
            If Not String.IsNullOrWhiteSpace(diskKey) Then
                _cache.RegisterKey(moduleName, diskKey)
                licKey = _cache.GetEntry(moduleName)
            Else
                Return _cache.BuildResponse(moduleName)
            End If
        End If

        ' Offline grace period kontrolü
        Dim graceMinutes As Integer = 180 ' 3 saat

        ' Keygen'e doğrulama isteği gönder
        Dim fp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
        ' graceMinutes, 180, is passed to IsOfflineLimitExceeded below. Any exception thrown
        ' inside this Try is swallowed and the cached response is returned, so a thrown error
        ' neither increments nor resets the offline failure count.
        Try
            Dim result = _keygenClient.ValidateLicense(licKey.LicenseKey, fp)

            If Not result.IsValid Then
                ' İnternet yoksa grace period uygula
                If result.ErrorCode = "NO_INTERNET" OrElse result.ErrorCode = "API_ERROR" Then
                    ' Only NO_INTERNET and API_ERROR count as offline. Any other invalid code
                    ' skips the grace logic and goes straight to UpdateFromValidation.
                    _cache.IncrementOfflineFail(moduleName)
                    ' While inside the grace window, the entry is set to VALID; once the window is
                    ' exceeded, SetOfflineExpired marks it. Both routes jump past
                    ' UpdateFromValidation, so the offline result never overwrites the cache.
                    If Not _cache.IsOfflineLimitExceeded(moduleName, graceMinutes) Then
                        Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   [{moduleName}] İnternet yok — grace period aktif ({licKey.OfflineFailCount}. deneme)")
                        ' Grace period bitmeden son geçerli durumu koru
                        licKey.IsValid = True
                        licKey.Status = "VALID"
                        _cache.SaveToDisk()
                        ' Normal akışa devam et, cache'den yanıt dön
                        GoTo return_cache_response
                    Else
                        ' Grace period doldu
                        Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   [{moduleName}] Grace period doldu — lisans geçersiz")
                        _cache.SetOfflineExpired(moduleName)
                        _cache.SaveToDisk()
                        GoTo return_cache_response
                    End If
                End If
            End If

            ' Lisans geçerliyse anında doğrulama başarılı sayılır, grace period sıfırlanır
            _cache.UpdateFromValidation(moduleName, result)
            ' Only a valid result resets the offline failure count; an invalid result with another
            ' code leaves the count as it was.
            If result.IsValid Then
                _cache.ResetOfflineFail(moduleName)
            End If

            ' NO_MACHINE: Lisansın makine slotu yok (trial için normal ilk durum)
            ' Otomatik ActivateMachine dene, sonra yeniden doğrula
            If result.ErrorCode = "NO_MACHINE" AndAlso Not String.IsNullOrEmpty(result.LicenseId) Then
                ' NO_MACHINE with a known LicenseId triggers one automatic ActivateMachine, using
                ' the request's own version strings or empty ones. A second validation follows,
                ' and its result replaces the first in the cache. If activation fails, the
                ' NO_MACHINE result already stored stays in effect.
                Dim curDllVer = If(Not String.IsNullOrEmpty(req.ModVer), req.ModVer, "")
                Dim curCoreVer = If(Not String.IsNullOrEmpty(req.CoreVer), req.CoreVer, "")
                Dim curBlkVer = If(Not String.IsNullOrEmpty(req.BlkVer), req.BlkVer, "")
                Dim curStdVer = If(Not String.IsNullOrEmpty(req.StdVer), req.StdVer, "")
                Dim actResult = _keygenClient.ActivateMachine(
                    licKey.LicenseKey, result.LicenseId, moduleName, fp, "",
                    If(req.AcadVer, ""), curDllVer, curCoreVer, curBlkVer, curStdVer)
                If actResult.IsSuccess Then
                    result = _keygenClient.ValidateLicense(licKey.LicenseKey, fp)
                    _cache.UpdateFromValidation(moduleName, result)
                End If
            End If

            If Not result.IsValid Then
                ' ValidationCode is preferred over ErrorCode and passed to KeygenCodes.ToTurkish
                ' for the log text. This only logs; the cache was already updated above.
                Dim displayCode = If(Not String.IsNullOrEmpty(result.ValidationCode), result.ValidationCode, result.ErrorCode)
                Dim turkishReason = KeygenCodes.ToTurkish(displayCode)
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   [{moduleName}] Doğrulama başarısız: {displayCode} — {turkishReason}")
            End If
        Catch ex As Exception
            ' Ağ hatası — cache yanıtı dönülür, grace period cache'den yönetilir
        End Try

' All routes of the stale path meet here: grace kept, grace expired, validation finished, or
' exception swallowed.
return_cache_response:
        ' Cache'den yanıt dön
        Dim response = _cache.BuildResponse(moduleName)

        ' ccdhost'un gönderdiği acadVer/modVer'i cache'e kaydet (polling bu bilgiyi çağıracak)
        Dim entry = _cache.GetEntry(moduleName)
        ' BuildResponse has already run, so the changes below are not part of this request's
        ' response. Non-empty request versions that differ from the stored ones are written to the
        ' entry, with a single SaveToDisk only if something changed.
        If entry IsNot Nothing Then
            Dim metaChanged = False
            If Not String.IsNullOrEmpty(req.AcadVer) AndAlso entry.AcadVer <> req.AcadVer Then
                entry.AcadVer = req.AcadVer
                metaChanged = True
            End If
            If Not String.IsNullOrEmpty(req.ModVer) AndAlso entry.DllVer <> req.ModVer Then
                entry.DllVer = req.ModVer
                metaChanged = True
            End If
            If Not String.IsNullOrEmpty(req.CoreVer) AndAlso entry.vCore <> req.CoreVer Then
                entry.vCore = req.CoreVer
                metaChanged = True
            End If
            If Not String.IsNullOrEmpty(req.BlkVer) AndAlso entry.vBlk <> req.BlkVer Then
                entry.vBlk = req.BlkVer
                metaChanged = True
            End If
            If Not String.IsNullOrEmpty(req.StdVer) AndAlso entry.vStd <> req.StdVer Then
                entry.vStd = req.StdVer
                metaChanged = True
            End If
            If metaChanged Then _cache.SaveToDisk()
        End If

        ' Lisans aktifken ve versiyon değişmişse — otomatik metadata gönderimi
        If response.IsValid AndAlso Not String.IsNullOrEmpty(req.ModVer) Then
            ' Runs the same upload as the fresh path, but only when the response above reports
            ' IsValid and the entry's LastSentModVer differs from the request's ModVer. Snapshots
            ' are taken on this thread, while the task changes currentEntry directly.
            Dim modVerSnapshot = req.ModVer
            Dim currentEntry = _cache.GetEntry(moduleName)
            If currentEntry IsNot Nothing AndAlso currentEntry.LastSentModVer <> modVerSnapshot Then
                Dim fpAuto = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
                Dim machineIdAuto = If(currentEntry.MachineId, "")
                Dim licenseIdAuto = If(currentEntry.LicenseId, "")
                Dim acadVerAuto = If(currentEntry.AcadVer, "")
                Dim coreVerAuto = If(currentEntry.vCore, modVerSnapshot)
                Dim blkVerAuto = If(currentEntry.vBlk, modVerSnapshot)
                Dim stdVerAuto = If(currentEntry.vStd, modVerSnapshot)

                Task.Run(Sub()
                             Try
                                 Dim uploadResult = _keygenClient.SendMetadataUpdate(
                                     moduleName, fpAuto, acadVerAuto, modVerSnapshot,
                                     coreVerAuto, blkVerAuto, stdVerAuto,
                                     machineIdAuto, licenseIdAuto)
                                 ' Unlike the fresh-path task, this one also stores a machineId
                                 ' taken from the upload reply with PipeProtocol.ExtractValue.
                                 currentEntry.LastSentModVer = modVerSnapshot
                                 If Not String.IsNullOrEmpty(uploadResult) Then
                                     Dim refreshedMid = PipeProtocol.ExtractValue(uploadResult, "machineId")
                                     If Not String.IsNullOrEmpty(refreshedMid) Then
                                         currentEntry.MachineId = refreshedMid
                                     End If
                                 End If
                                 ' Saved even when no machineId came back, because LastSentModVer
                                 ' has changed.
                                 _cache.SaveToDisk()
                                 Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   AutoMetadata: {moduleName} v{modVerSnapshot} gönderildi.")
                             Catch ex As Exception
                                 Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   AutoMetadata HATA: {ex.Message}")
                             End Try
                         End Sub)
            End If
        End If

        Return response
    End Function

    ''' <summary>getStatus isteği — direkt cache yanıtı.</summary>
    Private Function HandleGetStatus(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' With a module, this returns the same answer as a fresh cache hit, but with no staleness
        ' check and no KeygenClient call. Without a module, it returns a service-level OK with the
        ' assembly version as three components.
        If Not String.IsNullOrEmpty(req.ModuleName) Then
            Return _cache.BuildResponse(req.ModuleName)
        End If

        Return New PipeProtocol.PipeResponse With {
            .Success = True,
            .Status = "OK",
            .ServiceVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
        }
    End Function

    ''' <summary>registerKey isteği.</summary>
    Private Function HandleRegisterKey(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' The key is validated before anything is stored. It reaches disk and cache only when the
        ' result is valid or NO_MACHINE. Otherwise the KeygenClient error code and message are
        ' returned and nothing is stored.
        If String.IsNullOrEmpty(req.ModuleName) OrElse String.IsNullOrEmpty(req.LicenseKey) Then
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "MISSING_PARAMS",
                .ErrorMessage = "ModuleName ve LicenseKey gerekli."
            }
        End If

        ' Keygen'de doğrula
        Dim fp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
        Dim result = _keygenClient.ValidateLicense(req.LicenseKey, fp)

        If result.IsValid OrElse result.ErrorCode = "NO_MACHINE" Then
            ' Activation reuses the version metadata of any previous cache entry for the module,
            ' or empty strings if there is none. Its result is not checked; the follow-up
            ' validation decides. The key is stored even if that validation is still invalid, and
            ' the cache then holds that result.
            If result.ErrorCode = "NO_MACHINE" AndAlso Not String.IsNullOrEmpty(result.LicenseId) Then
                ' Önceki cache'deki modül meta verisiyle makine kaydı yap
                Dim prevEntry = _cache.GetEntry(req.ModuleName)
                Dim acadVer = If(prevEntry?.AcadVer, "")
                Dim dllVer = If(prevEntry?.DllVer, "")
                Dim coreVer = If(prevEntry?.vCore, "")
                Dim blkVer = If(prevEntry?.vBlk, "")
                Dim stdVer = If(prevEntry?.vStd, "")
                _keygenClient.ActivateMachine(req.LicenseKey, result.LicenseId, req.ModuleName, fp, "",
                    acadVer, dllVer, coreVer, blkVer, stdVer)
                ' Makine kaydından sonra yeniden doğrula (gerçek geçerlilik)
                result = _keygenClient.ValidateLicense(req.LicenseKey, fp)
            End If

            ' Lisans key'i diske kaydet (lisansın kaynağı burası!)
            ZenteZa.Security.StorageManager.SaveLicenseKey(req.ModuleName, req.LicenseKey)

            ' Cache'e anahtarı kaydet
            _cache.RegisterKey(req.ModuleName, req.LicenseKey)

            ' Cache'ı doğrulama sonucuyla güncelle
            _cache.UpdateFromValidation(req.ModuleName, result)
            ' One SaveToDisk after RegisterKey and UpdateFromValidation persists both changes
            ' together.
            _cache.SaveToDisk()

            Return _cache.BuildResponse(req.ModuleName)
        End If

        ' Success and IsValid are both False. Status carries the raw KeygenClient ErrorCode rather
        ' than a fixed code.
        Return New PipeProtocol.PipeResponse With {
            .Success = False,
            .IsValid = False,
            .Status = result.ErrorCode,
            .ErrorMessage = result.ErrorMessage
        }
    End Function

    ''' <summary>clearKey isteği.</summary>
    Private Function HandleClearKey(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' Clears the disk copy first, then the cache entry, then persists the cache. CLEARED is
        ' returned unless one of these calls throws; none of their results are checked.
        If String.IsNullOrEmpty(req.ModuleName) Then
            Return New PipeProtocol.PipeResponse With {.Success = False, .Status = "MISSING_MODULE"}
        End If

        ' Diskten lisans key'i sil
        ZenteZa.Security.StorageManager.ClearLicenseKey(req.ModuleName)

        ' Cache'i temizle
        _cache.ClearKey(req.ModuleName)

        ' Diske kaydet
        _cache.SaveToDisk()

        Return New PipeProtocol.PipeResponse With {
            .Success = True,
            .Status = "CLEARED"
        }
    End Function

    ''' <summary>createTrial isteği.</summary>
    Private Function HandleCreateTrial(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        If String.IsNullOrEmpty(req.ModuleName) Then
            Return New PipeProtocol.PipeResponse With {.Success = False, .Status = "MISSING_MODULE"}
        End If

        ' Email, Password and FullName are passed straight from the request to CreateTrialLicense
        ' without being inspected here.
        Dim fp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
        Dim trialResult = _keygenClient.CreateTrialLicense(req.ModuleName, fp, req.AcadVer, req.ModVer, req.Email, req.Password, req.FullName)

        If trialResult.IsSuccess Then
            ' Lisansı diske yaz ve cache'e kaydet
            ZenteZa.Security.StorageManager.SaveLicenseKey(req.ModuleName, trialResult.LicenseKey)
            ' As in HandleRegisterKey, the key goes to disk before the cache is updated and
            ' persisted. The response, however, is built here rather than by BuildResponse.
            _cache.UpdateFromTrial(req.ModuleName, trialResult.LicenseKey, trialResult.Expiry)
            _cache.SaveToDisk()

            ' Expiry'den gerçek kalan günü hesapla
            Dim actualDaysLeft = 7 ' varsayılan (expiry parse edilemezse)
            ' DaysLeft is -1 when Expiry is empty and 7 when Expiry cannot be parsed. Otherwise it
            ' is the remaining days rounded up and floored at 0. For example, 2.1 days left gives
            ' Ceiling 3, while 1.5 days past gives -1.5, Ceiling -1, clamped to 0.
            If String.IsNullOrEmpty(trialResult.Expiry) Then
                actualDaysLeft = -1 ' expiry boşsa sınırsız (süresiz trial/lisans)
            Else
                Dim expiryDt As DateTime
                If DateTime.TryParse(trialResult.Expiry, expiryDt) Then
                    ' The difference is taken against local time. TryParse with default styles
                    ' converts an Expiry carrying a UTC marker or offset to local time first.
                    actualDaysLeft = CInt(Math.Ceiling((expiryDt - DateTime.Now).TotalDays))
                    If actualDaysLeft < 0 Then actualDaysLeft = 0
                End If
            End If

            ' Reused from CreateTrialLicense selects JOINED instead of TRIAL; all other fields are
            ' the same.
            Return New PipeProtocol.PipeResponse With {
                .Success = True,
                .IsValid = True,
                .Status = If(trialResult.Reused, "JOINED", "TRIAL"),
                .LicenseType = "trial",
                .Expiry = trialResult.Expiry,
                .DaysLeft = actualDaysLeft
            }
        Else
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = trialResult.ErrorCode,
                .ErrorMessage = trialResult.ErrorMessage
            }
        End If
    End Function

    ''' <summary>ping isteği — basit bağlantı kontrolü.</summary>
    Private Function HandlePing() As PipeProtocol.PipeResponse
        ' Needs no HMAC and touches neither the cache nor KeygenClient. It only shows that the
        ' listener loop is answering and reports the assembly version.
        Return New PipeProtocol.PipeResponse With {
            .Success = True,
            .Status = "PONG",
            .ServiceVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
        }
    End Function

    ''' <summary>
    ''' activateMachinePing — ActivateMachine endpoint'ine sessizce ping gönderir,
    ''' dönen machineId'yi cache'e kaydeder.
    ''' </summary>
    Private Function HandleActivateMachinePing(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' The whole handler is wrapped so that a throwing KeygenClient call becomes a PING_ERROR
        ' response. In HandleClient's catch, the client would get no answer at all.
        Try
            Dim moduleName = req.ModuleName
            If String.IsNullOrEmpty(moduleName) Then
                Return New PipeProtocol.PipeResponse With {
                    .Success = False,
                    .Status = "MISSING_MODULE"
                }
            End If

            ' Cache'den lisans bilgisini al
            Dim entry = _cache.GetEntry(moduleName)
            ' Requires an entry whose LicenseId is already cached; nothing is loaded from disk or
            ' from KeygenClient to fill it.
            If entry Is Nothing OrElse String.IsNullOrEmpty(entry.LicenseId) Then
                Return New PipeProtocol.PipeResponse With {
                    .Success = False,
                    .Status = "NO_LICENSE_ID",
                    .ErrorMessage = "Cache'te licenseId bulunamadı."
                }
            End If

            Dim fp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)

            ' machineId: cache'de varsa gönder
            Dim machineId = If(entry.MachineId, "")
            ' Every input except the fingerprint comes from the cached entry, with empty strings
            ' for missing values.
            Dim acadVer = If(entry.AcadVer, "")
            Dim dllVer = If(entry.DllVer, "")
            Dim coreVer = If(entry.vCore, "")
            Dim blkVer = If(entry.vBlk, "")
            Dim stdVer = If(entry.vStd, "")

            Dim result = _keygenClient.ActivateMachine(
                entry.LicenseKey, entry.LicenseId, moduleName, fp,
                machineId, acadVer, dllVer, coreVer, blkVer, stdVer)

            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   ActivateMachinePing: module={moduleName}, success={result.IsSuccess}, code={result.ErrorCode}, msg={If(result.ErrorMessage, "")}")

            ' Keygen yeni bir machineId atayabilir
            If result.IsSuccess AndAlso Not String.IsNullOrEmpty(result.MachineId) Then
                ' A MachineId returned on success replaces the cached one and is persisted; a
                ' failed call leaves the entry unchanged.
                entry.MachineId = result.MachineId
                _cache.SaveToDisk()
            End If

            ' PING_SENT or PING_FAILED follows IsSuccess, and the KeygenClient message is passed
            ' through in both cases.
            Return New PipeProtocol.PipeResponse With {
                .Success = result.IsSuccess,
                .Status = If(result.IsSuccess, "PING_SENT", "PING_FAILED"),
                .ErrorMessage = result.ErrorMessage
            }
        Catch ex As Exception
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   ActivateMachinePing hatası: {ex.Message}")
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "PING_ERROR",
                .ErrorMessage = ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' sendMetadata — ccdhost'tan gelen acadVer/modVer bilgisini GAS metadata endpoint'ine iletir.
    ''' machineId ve licenseId cache'den okunur (varsa).
    ''' </summary>
    Private Function HandleSendMetadata(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' Unlike the automatic uploads in HandleCheckLicense, this sends exactly what the request
        ' carries, including Nothing or empty versions. It never updates LastSentModVer.
        Try
            Dim moduleName = req.ModuleName
            If String.IsNullOrEmpty(moduleName) Then
                Return New PipeProtocol.PipeResponse With {.Success = False, .Status = "MISSING_MODULE"}
            End If

            Dim fp = If(Not String.IsNullOrEmpty(req.Fingerprint), req.Fingerprint, _fingerprint)
            Dim acadVer = req.AcadVer
            Dim modVer = req.ModVer
            Dim coreVer = req.CoreVer
            Dim blkVer = req.BlkVer
            Dim stdVer = req.StdVer

            ' Cache'den machineId ve licenseId al (varsa)
            Dim entry = _cache.GetEntry(moduleName)
            ' An unknown module still uploads, with empty machineId and licenseId.
            Dim machineId = If(entry?.MachineId, "")
            Dim licenseId = If(entry?.LicenseId, "")

            Dim rawJson = _keygenClient.SendMetadataUpdate(
                moduleName, fp, acadVer, modVer, coreVer, blkVer, stdVer,
                machineId, licenseId)

            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   SendMetadata: module={moduleName}")

            ' The reply is checked as raw text. success must appear as "success":true with zero or
            ' one space after the colon; any other spelling counts as failure.
            If Not String.IsNullOrEmpty(rawJson) Then
                ' GAS kendi success/error alanlarını döndürür — bunları çözümle
                Dim gasSuccess As Boolean = rawJson.Contains("""success"":true") OrElse rawJson.Contains("""success"": true")
                ' error and detail are read before the branch but used only on failure, falling
                ' back to METADATA_FAILED and a fixed message when absent.
                Dim gasError As String = PipeProtocol.ExtractValue(rawJson, "error")
                Dim gasDetail As String = PipeProtocol.ExtractValue(rawJson, "detail")

                If gasSuccess Then
                    Dim returnedMid = PipeProtocol.ExtractValue(rawJson, "machineId")
                    ' A returned machineId is kept only when a cache entry already exists; this
                    ' upload never creates one.
                    If Not String.IsNullOrEmpty(returnedMid) AndAlso entry IsNot Nothing Then
                        entry.MachineId = returnedMid
                        _cache.SaveToDisk()
                    End If
                    Return New PipeProtocol.PipeResponse With {
                        .Success = True,
                        .Status = "METADATA_SENT",
                        .ErrorMessage = ""
                    }
                Else
                    Return New PipeProtocol.PipeResponse With {
                        .Success = False,
                        .Status = If(Not String.IsNullOrEmpty(gasError), gasError, "METADATA_FAILED"),
                        .ErrorMessage = If(Not String.IsNullOrEmpty(gasDetail), gasDetail, "GAS Proxy hatası.")
                    }
                End If
            End If

            ' Reached when SendMetadataUpdate returns Nothing or an empty string.
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "NO_GAS_RESPONSE",
                .ErrorMessage = "GAS Proxy yanıt vermedi."
            }
        Catch ex As Exception
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   SendMetadata hatası: {ex.Message}")
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "METADATA_ERROR",
                .ErrorMessage = ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' sendErrorReport — ccdhost'tan gelen hata raporunu GAS Proxy'ye iletir.
    ''' </summary>
    Private Function HandleSendErrorReport(req As PipeProtocol.PipeRequest) As PipeProtocol.PipeResponse
        ' Collects log text and the machine and user names, then forwards them to
        ' KeygenClient.SendErrorReport. Any exception becomes ERROR_REPORT_ERROR instead of an
        ' unanswered request.
        Try
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   SendErrorReport: hata raporu alındı")

            ' Log icerigini oku — request'ten veya dosyadan
            Dim logContent = If(req.LogContent, "")
            ' Log text from the request takes priority; otherwise ccdhost_error.log next to the
            ' executing assembly is read. Files under 10000 bytes are sent whole, and larger ones
            ' keep only their last 5000 characters with a "..." prefix. For example, a
            ' 12000-character file is cut from index 7000. Any read error leaves the text empty.
            If String.IsNullOrEmpty(logContent) Then
                ' Request'te log yoksa dosyadan oku
                Try
                    Dim logPath = System.IO.Path.Combine(
                        System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location),
                        "ccdhost_error.log")
                    If System.IO.File.Exists(logPath) Then
                        Dim fileSize = New System.IO.FileInfo(logPath).Length
                        If fileSize < 10000 Then
                            logContent = System.IO.File.ReadAllText(logPath)
                        Else
                            Dim all = System.IO.File.ReadAllText(logPath)
                            logContent = "..." & all.Substring(all.Length - 5000)
                        End If
                    End If
                Catch
                End Try
            End If

            ' Sistem bilgisi topla
            Dim machineName = ""
            ' Each lookup is guarded separately, so a failure leaves only that value empty instead
            ' of stopping the report.
            Try
                machineName = Environment.MachineName
            Catch
            End Try

            Dim userName = ""
            Try
                userName = Environment.UserName
            Catch
            End Try

            ' GAS proxy'ye gonder
            Dim success = _keygenClient.SendErrorReport(
                machineName,
                userName,
                "PipeErrorReport",
                If(req.ErrorMessage, "Manuel hata raporu"),
                "",
                logContent,
                "manual"
            )

            ' SendErrorReport returns only success or failure, so ERROR_REPORT_FAILED carries a
            ' fixed message and no detail.
            If success Then
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   SendErrorReport: başarıyla gönderildi")
                Return New PipeProtocol.PipeResponse With {
                    .Success = True,
                    .Status = "ERROR_REPORT_SENT"
                }
            Else
                Return New PipeProtocol.PipeResponse With {
                    .Success = False,
                    .Status = "ERROR_REPORT_FAILED",
                    .ErrorMessage = "GAS Proxy'ye gönderilemedi."
                }
            End If
        Catch ex As Exception
            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   SendErrorReport hatası: {ex.Message}")
            Return New PipeProtocol.PipeResponse With {
                .Success = False,
                .Status = "ERROR_REPORT_ERROR",
                .ErrorMessage = ex.Message
            }
        End Try
    End Function
End Class
End Namespace
