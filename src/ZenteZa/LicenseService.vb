Imports ZenteZa.Core
Imports ZenteZa.Tasks
Imports ZenteZa.Security
Imports System.ServiceProcess
Imports System.Diagnostics

Namespace ZenteZa
    ''' <summary>
    ''' ElbeRel License Service - Ana servis sınıfı.
    '''
    ''' Windows Service olarak çalışır.
    ''' AutoCAD DLL'lerine Named Pipe üzerinden lisans bilgisi sağlar.
    ''' Arkaplanda periyodik doğrulama (heartbeat) yapar.
    '''
    ''' BAŞLATMA AKIŞI:
    '''   1. Fingerprint üret
    '''   2. Cache yükle
    '''   3. Pipe server başlat (sıfır bekleme, anında)
    '''   4. Heartbeat başlat
    '''   5. Background thread'de tüm cache'li modüllerin durumunu logla (ağ beklemez)
    '''
    ''' CONSOLE MODE:
    '''   StartConsoleMode() - debug/test için console'dan başlat
    ''' </summary>
    Public Class LicenseService
        Inherits ServiceBase

        Private _pipeServer As PipeServer
        Private _heartbeat As HeartbeatTask
        Private _cache As LicenseCache
        Private _keygenClient As KeygenClient
        ''' <summary>
        ''' This is an empty string when generation fails, and it is passed unchanged to the pipe
        ''' server, the heartbeat and every validation call.
        ''' </summary>
        Private _fingerprint As String

        ''' <summary>
        ''' This must match the ServiceName given in ProjectInstaller.
        ''' </summary>
        Private Const SERVICE_NAME As String = "ZenteZa"
        ''' <summary>
        ''' The same name is used to register the event source and to write entries under it.
        ''' </summary>
        Private Const LOG_SOURCE As String = "ZenteZa"

        Public Sub New()
            Me.ServiceName = SERVICE_NAME
            Me.CanStop = True
            Me.CanPauseAndContinue = False
            ' AutoLog makes ServiceBase write its own start and stop entries to the Application
            ' log, alongside the entries from WriteLog.
            Me.AutoLog = True
        End Sub

        ''' <summary>
        ''' Servis başladığında çağrılır (Windows Service olarak).
        ''' </summary>
        Protected Overrides Sub OnStart(args As String())
            ' The cache and keygen client are built before the pipe server and heartbeat, because
            ' both receive these same instances plus the fingerprint.
            Try
                WriteLog("Servis başlatılıyor...")

                ' 1) Fingerprint üret
                Try
                    _fingerprint = FingerprintGenerator.Generate()
                    WriteLog($"Fingerprint üretildi: {_fingerprint.Substring(0, 8)}...")
                Catch ex As Exception
                    WriteLog($"Fingerprint hatası: {ex.Message}")
                    _fingerprint = "" ' Fingerprint yoksa bile servis çalışmalı
                End Try

                ' 2) Cache yükle (HMAC key olmadan)
                _cache = New LicenseCache("")
                ' Loading from disk first lets the pipe server answer with cached status straight
                ' away, before any network check.
                _cache.LoadFromDisk()
                WriteLog($"Cache yüklendi. Kayıtlı modül sayısı: {_cache.ModuleCount}")

                ' 3) Keygen client oluştur
                _keygenClient = New KeygenClient()

                ' 4) Pipe server başlat
                _pipeServer = New PipeServer(_cache, _keygenClient, _fingerprint)
                ' The pipe server starts before the heartbeat, so add-ins can connect at once.
                _pipeServer.Start()
                WriteLog("Pipe sunucusu başlatıldı.")

                ' 5) Heartbeat başlat
                _heartbeat = New HeartbeatTask(_cache, _keygenClient, _fingerprint)
                _heartbeat.Start()
                WriteLog("Heartbeat başlatıldı.")

                ' 6) Background thread'de tüm cache'li modüllerin durumunu logla (ağ beklemeden)
                Task.Run(Sub()
                             Try
                                 InitialValidation()
                             Catch ex As Exception
                                 WriteLog($"İlk doğrulama hatası: {ex.Message}")
                             End Try
                         End Sub)

                WriteLog("Servis başarıyla başlatıldı.")

            Catch ex As Exception
                WriteLog($"Servis başlatma hatası: {ex.Message}")
                ' Rethrowing makes ServiceBase report the start as failed, so the service stops
                ' instead of running with missing parts.
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Servis durdurulduğunda çağrılır.
        ''' </summary>
        Protected Overrides Sub OnStop()
            Try
                WriteLog("Servis durduruluyor...")

                ' The null-conditional calls cover a stop after OnStart threw before these objects
                ' were created. The two cache users are stopped before the final save.
                _heartbeat?.Stop()
                _pipeServer?.Stop()
                ' The cache is saved last, so updates made before the other parts stopped are
                ' written to disk.
                _cache?.SaveToDisk()

                WriteLog("Servis durduruldu.")
            Catch ex As Exception
                WriteLog($"Servis durdurma hatası: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Servis başladığında tüm cache'li modüllerin durumunu loglar.
        ''' </summary>
        Private Sub InitialValidation()
            ' Only cached values are logged here; nothing in this method contacts the license
            ' server.
            Dim modules As String() = _cache.GetAllModules()
            If modules.Length = 0 Then
                WriteLog("Cache boş — kayıtlı modül yok.")
                Return
            End If

            For Each moduleName In modules
                Try
                    Dim entry = _cache.GetEntry(moduleName)
                    ' A name listed by GetAllModules can still return no entry; such modules are
                    ' skipped without logging.
                    If entry Is Nothing Then Continue For

                    WriteLog($"[{moduleName}] Cache: Status={entry.Status}, LastCheck={entry.LastCheck:yyyy-MM-dd HH:mm}")
                Catch ex As Exception
                    WriteLog($"[{moduleName}] Cache okuma hatası: {ex.Message}")
                End Try
            Next
        End Sub

        ''' <summary>
        ''' Console test modu - servis değil, console uygulaması olarak çalıştırmak için.
        ''' </summary>
        Public Sub StartConsoleMode()
            ' OnStart does not read args, so Nothing is passed.
            OnStart(Nothing)
        End Sub

        ''' <summary>
        ''' Console test modunu durdur.
        ''' </summary>
        Public Sub StopConsoleMode()
            ' This takes the same path as a real service stop, including the final cache save.
            OnStop()
        End Sub

        ''' <summary>
        ''' Console debug: Cache içeriğini gösterir.
        ''' </summary>
        Public Sub DumpCache()
            If _cache Is Nothing Then
                Console.WriteLine("  Cache henüz yüklenmedi.")
                Return
            End If

            Dim modules = _cache.GetAllModules()
            ' Count here is the LINQ extension on the array and gives the same value as Length.
            If modules.Count = 0 Then
                Console.WriteLine("  Cache boş — kayıtlı modül yok.")
                Return
            End If

            For Each moduleName In modules
                Dim entry = _cache.GetEntry(moduleName)
                If entry IsNot Nothing Then
                    ' At most the first eight characters of the key are printed: key "ABCDEFGHIJ"
                    ' shows "ABCDEFGH...", a three-character key shows in full with "...", and an
                    ' empty key shows YOK.
                    Console.WriteLine($"  [{moduleName}] Status={entry.Status}, Key={If(Not String.IsNullOrEmpty(entry.LicenseKey), entry.LicenseKey.Substring(0, Math.Min(8, entry.LicenseKey.Length)) & "...", "YOK")}, LicenseId={If(entry.LicenseId, "")}, MachineId={If(entry.MachineId, "")}, LastSentModVer={If(entry.LastSentModVer, "")}, LastCheck={entry.LastCheck:yyyy-MM-dd HH:mm}")
                End If
            Next
        End Sub

        ''' <summary>
        ''' Console debug: Heartbeat'i manuel tetikler.
        ''' </summary>
        Public Sub ForceHeartbeat()
            ' If the cache or client has not been created yet, the NullReferenceException lands in
            ' the outer catch and is printed as a general error.
            Try
                Dim modules = _cache.GetAllModules()
                For Each moduleName In modules
                    Try
                        Dim entry = _cache.GetEntry(moduleName)
                        ' Modules with no stored key are skipped before any network call.
                        If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.LicenseKey) Then Continue For

                        ' Keygen'e doğrulama gönder
                        Dim result = _keygenClient.ValidateLicense(entry.LicenseKey, _fingerprint)
                        ' The cache is updated from the result whether or not the license is
                        ' valid.
                        _cache.UpdateFromValidation(moduleName, result)
                        Console.WriteLine($"  [{moduleName}] Doğrulama: {result.ErrorCode}")

                        ' Valid ise metadata da gönder (eksik modül versiyonları DLL versiyonuyla doldurulur)
                        If result.IsValid Then
                            Dim machineId = If(entry.MachineId, "")
                            Dim licenseId = If(entry.LicenseId, "")
                            Dim dllVer = If(entry.DllVer, "")
                            Dim acadVer = If(entry.AcadVer, "")
                            ' If() only replaces Nothing. With vCore Nothing and DllVer "1.2", the
                            ' vCore sent is "1.2", but an empty vCore stays empty.
                            Dim vCore = If(entry.vCore, dllVer)
                            Dim vBlk = If(entry.vBlk, dllVer)
                            Dim vStd = If(entry.vStd, dllVer)

                            ' DLL versiyonu yoksa gönderme
                            If String.IsNullOrEmpty(dllVer) Then
                                Console.WriteLine($"  [{moduleName}] Metadata atlandı — cache'de DLL versiyonu yok (AutoCAD'de komut çalıştırılmamış).")
                                Continue For
                            End If

                            Dim rawJson = _keygenClient.SendMetadataUpdate(moduleName, _fingerprint, acadVer, dllVer, vCore, vBlk, vStd, machineId, licenseId)
                            If Not String.IsNullOrEmpty(rawJson) Then
                                ' The response is searched for a machineId value, and the entry is
                                ' changed only when one is found. An empty reply leaves the old
                                ' MachineId in place.
                                Dim mid = PipeProtocol.ExtractValue(rawJson, "machineId")
                                If Not String.IsNullOrEmpty(mid) Then entry.MachineId = mid
                            End If
                            Console.WriteLine($"  [{moduleName}] Metadata gönderildi.")
                        End If
                    Catch ex As Exception
                        Console.WriteLine($"  [{moduleName}] Hata: {ex.Message}")
                    End Try
                Next
                ' Per-module errors are caught inside the loop, so one failing module stops
                ' neither the other modules nor this single save.
                _cache.SaveToDisk()
            Catch ex As Exception
                Console.WriteLine($"  Genel hata: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Console debug: Belirtilen modülün lisans bilgisini cache'den siler.
        ''' </summary>
        Public Sub ClearModuleKey(moduleName As String)
            If String.IsNullOrWhiteSpace(moduleName) Then
                Console.WriteLine("  Kullanım: clear <modül adı>  (örn: clear CapElk)")
                Return
            End If

            ' The trimmed name is used, so " CapElk " clears CapElk.
            _cache?.ClearKey(moduleName.Trim())
            _cache?.SaveToDisk()
            Console.WriteLine($"  [{moduleName.Trim()}] lisans bilgisi silindi.")
        End Sub

        ''' <summary>
        ''' Console debug: Belirtilen modülün lisans durumunu doğrular.
        ''' </summary>
        Public Sub CheckModuleLicense(moduleName As String)
            If String.IsNullOrWhiteSpace(moduleName) Then
                Console.WriteLine("  Kullanım: check <modül adı>  (örn: check CapElk)")
                Return
            End If

            Dim mod2 = moduleName.Trim()
            ' When no cache is loaded this yields Nothing, which is reported below as no stored
            ' key.
            Dim entry = _cache?.GetEntry(mod2)

            If entry Is Nothing OrElse String.IsNullOrWhiteSpace(entry.LicenseKey) Then
                Console.WriteLine($"  [{mod2}] Cache'de kayıtlı anahtar yok.")
                Return
            End If

            Console.WriteLine($"  [{mod2}] Doğrulanıyor...")
            Try
                Dim result = _keygenClient.ValidateLicense(entry.LicenseKey, _fingerprint)
                _cache.UpdateFromValidation(mod2, result)
                ' The cache is saved at once, so the new status survives a restart.
                _cache.SaveToDisk()
                Console.WriteLine($"  [{mod2}] Sonuç: Valid={result.IsValid}, Code={result.ErrorCode}")
            Catch ex As Exception
                Console.WriteLine($"  [{mod2}] Hata: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Console + Event Log'a yazar.
        ''' </summary>
        Private Sub WriteLog(message As String)
            ' The console line carries a timestamp, while the event log entry gets only the bare
            ' message, since log entries record their own time.
            Dim logEntry As String = $"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {message}"

            ' Console (debug)
            Try
                Console.WriteLine(logEntry)
            Catch
            End Try

            ' Windows Event Log
            Try
                ' SourceExists and CreateEventSource can throw without enough rights. Any failure
                ' here is swallowed, so logging never breaks the caller.
                If Not EventLog.SourceExists(LOG_SOURCE) Then
                    EventLog.CreateEventSource(LOG_SOURCE, "Application")
                End If
                EventLog.WriteEntry(LOG_SOURCE, message, EventLogEntryType.Information)
            Catch
                ' Event Log yazılamıyorsa sessiz geç
            End Try
        End Sub

    End Class
End Namespace
