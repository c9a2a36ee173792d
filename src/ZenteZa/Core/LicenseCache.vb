Imports System.Collections.Concurrent

Namespace ZenteZa.Core
''' <summary>
''' Holds each module's licence state in mutable CacheEntry objects. Callers change them through the
''' methods below. SaveToDisk and LoadFromDisk copy the whole set to and from one encrypted file.
''' </summary>
Public Class LicenseCache

    ''' <summary>
    ''' Lookups ignore case, so "Core" and "core" share one entry. The dictionary makes adding and
    ''' finding entries thread-safe, but the fields of a CacheEntry are changed without any lock.
    ''' </summary>
    Private ReadOnly _entries As New ConcurrentDictionary(Of String, CacheEntry)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Only SaveToDisk and LoadFromDisk take this lock, which keeps them from running at the same
    ''' time. The in-memory methods never take it.
    ''' </summary>
    Private ReadOnly _lock As New Object()

    ' ══════════════════════════════════════════════
    ' DİSK CACHE SABİTLER VE ANAHTARLAR
    ' ══════════════════════════════════════════════
    Private Shared ReadOnly CACHE_DIR As String = _
        System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "ElbeRel")
    ''' <summary>
    ''' The file sits under the machine-wide common application data folder, so every user on the
    ''' machine shares it. This matches the LocalMachine scope used for DPAPI.
    ''' </summary>
    Private Shared ReadOnly CACHE_FILE As String = _
        System.IO.Path.Combine(CACHE_DIR, "license_cache.dat")

    ''' <summary>
    ''' Used twice: BuildResponse measures each entry's time since its last successful validation
    ''' against it, and LoadFromDisk measures the age of the whole file (savedAt) against it.
    ''' </summary>
    Private Const MAX_CACHE_AGE_HOURS As Integer = 24
    ''' <summary>
    ''' The same entropy must be passed to Protect and Unprotect. If it differs, Unprotect throws
    ''' and LoadFromDisk falls into its catch and loads nothing.
    ''' </summary>
    Private Shared ReadOnly DPAPI_ENTROPY As Byte() = _
        System.Text.Encoding.UTF8.GetBytes("ElbeRelLicSvc.2025!")
    ''' <summary>
    ''' Set once in the constructor. A file written by an instance built with a different
    ''' fingerprint fails the HMAC check on load and is ignored.
    ''' </summary>
    Private ReadOnly _hmacKey As Byte()

    ' ══════════════════════════════════════════════
    ' KURUCU — Fingerprint ile HMAC anahtarı üret
    ' ══════════════════════════════════════════════

    Public Sub New(Optional fingerprint As String = "")
        ' A null or empty fingerprint falls back to a fixed suffix, so every instance built
        ' without one derives the same key.
        Dim keySource As String = "ElbeRelCacheHMAC.2025!" & If(String.IsNullOrEmpty(fingerprint), "default", fingerprint)
        Using sha256 = System.Security.Cryptography.SHA256.Create()
            ' SHA-256 of the UTF-8 text gives a 32-byte key, which ComputeHmac feeds to
            ' HMACSHA256.
            _hmacKey = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(keySource))
        End Using
    End Sub

    ' ══════════════════════════════════════════════
    ' BELLEK İŞLEMLERİ
    ' ══════════════════════════════════════════════

    Public ReadOnly Property ModuleCount As Integer
        Get
            ' Counts entries that ClearKey has reset, because ClearKey blanks an entry but never
            ' removes it.
            Return _entries.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the live object, not a copy, so a caller's changes go straight into the cache. An
    ''' unknown module gives Nothing.
    ''' </summary>
    Public Function GetEntry(moduleName As String) As CacheEntry
        Dim entry As CacheEntry = Nothing
        _entries.TryGetValue(moduleName, entry)
        Return entry
    End Function

    Public Function GetAllModules() As String()
        ' Returns a snapshot of the names at the time of the call. Later adds do not appear in it.
        Return _entries.Keys.ToArray()
    End Function

    ''' <summary>
    ''' Setting LastCheck to MinValue makes IsStale return True at once, which forces a fresh
    ''' validation. IsValid, type and expiry keep their old values until UpdateFromValidation runs.
    ''' </summary>
    Public Sub RegisterKey(moduleName As String, licenseKey As String)
        Dim entry = _entries.GetOrAdd(moduleName, Function(k) New CacheEntry With {.ModuleName = k})
        entry.LicenseKey = licenseKey
        entry.Status = "PENDING"
        entry.LastCheck = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Does nothing for an unknown module. LastCheck, OfflineFailCount and LastSuccessfulValidation
    ''' are left untouched.
    ''' </summary>
    Public Sub ClearKey(moduleName As String)
        Dim entry As CacheEntry = Nothing
        If _entries.TryGetValue(moduleName, entry) Then
            entry.LicenseKey = ""
            entry.Status = "NO_LICENSE"
            entry.IsValid = False
            entry.LicenseType = ""
            entry.Expiry = DateTime.MinValue
            entry.DaysLeft = -1
            entry.LicenseId = ""
            entry.LastSentModVer = ""
        End If
    End Sub

    ''' <summary>
    ''' Does nothing for an unknown module. Only the validity flag and status change; expiry and key
    ''' are kept.
    ''' </summary>
    Public Sub SetOfflineExpired(moduleName As String)
        Dim entry As CacheEntry = Nothing
        If _entries.TryGetValue(moduleName, entry) Then
            entry.IsValid = False
            entry.Status  = "OFFLINE_EXPIRED"
        End If
    End Sub

    ''' <summary>
    ''' Creates the entry if it is missing. The status becomes VALID on success; otherwise it takes
    ''' the validation code, or the error code if the validation code is empty.
    ''' </summary>
    Public Sub UpdateFromValidation(moduleName As String, result As KeygenClient.ValidationResult)
        Dim entry = _entries.GetOrAdd(moduleName, Function(k) New CacheEntry With {.ModuleName = k})
        entry.IsValid = result.IsValid
        entry.Status = If(result.IsValid, "VALID",
            If(Not String.IsNullOrEmpty(result.ValidationCode), result.ValidationCode, result.ErrorCode))
        entry.LicenseId = result.LicenseId
        entry.LastCheck = DateTime.Now
        
        ' Only a successful result resets the offline counter and stamps the UTC time.
        ' BuildResponse and IsOfflineLimitExceeded measure from that stamp.
        If result.IsValid Then
            entry.OfflineFailCount = 0
            entry.LastSuccessfulValidation = DateTime.UtcNow
        End If
        
        If Not String.IsNullOrEmpty(result.Expiry) Then
            Dim exp As DateTime
            If DateTime.TryParse(result.Expiry, exp) Then
                entry.Expiry = exp
                ' Partial days round up. An expiry 36 hours away gives TotalDays 1.5, so DaysLeft
                ' is 2. An expiry 2.5 days past gives -2, which the next line clamps to 0. An
                ' unparseable expiry leaves the old Expiry and DaysLeft in place.
                entry.DaysLeft = CInt(Math.Ceiling((exp - DateTime.Now).TotalDays))
                If entry.DaysLeft < 0 Then entry.DaysLeft = 0
            End If
        Else
            ' -1 means the result carried no expiry, as opposed to 0, which means it has expired.
            entry.DaysLeft = -1
        End If
    End Sub

    ''' <summary>
    ''' Marks the module as a valid trial from local data alone. The entry counts as freshly
    ''' validated for the 24-hour rule in BuildResponse.
    ''' </summary>
    Public Sub UpdateFromTrial(moduleName As String, licenseKey As String, expiry As String)
        Dim entry = _entries.GetOrAdd(moduleName, Function(k) New CacheEntry With {.ModuleName = k})
        entry.LicenseKey = licenseKey
        entry.Status = "VALID"
        entry.LicenseType = "trial"
        entry.IsValid = True
        entry.LastCheck = DateTime.Now
        entry.LastSuccessfulValidation = DateTime.UtcNow
        Dim exp As DateTime
        If Not String.IsNullOrEmpty(expiry) AndAlso DateTime.TryParse(expiry, exp) Then
            entry.Expiry = exp
            entry.DaysLeft = CInt(Math.Ceiling((exp - DateTime.Now).TotalDays))
        End If
    End Sub

    ''' <summary>
    ''' An unknown module, or one never checked, is always stale. For example, with maxAgeMinutes
    ''' 60, a check made 61 minutes ago is stale and one made exactly 60 minutes ago is not.
    ''' </summary>
    Public Function IsStale(moduleName As String, maxAgeMinutes As Integer) As Boolean
        Dim entry As CacheEntry = Nothing
        If Not _entries.TryGetValue(moduleName, entry) Then Return True
        If entry.LastCheck = DateTime.MinValue Then Return True
        Return (DateTime.Now - entry.LastCheck).TotalMinutes > maxAgeMinutes
    End Function

    ''' <summary>
    ''' An unknown module still gets Success = True with status NO_LICENSE. Success reports that the
    ''' reply was built, not that a licence exists.
    ''' </summary>
    Public Function BuildResponse(moduleName As String) As PipeProtocol.PipeResponse
        Dim resp As New PipeProtocol.PipeResponse()
        resp.ServiceVersion = GetServiceVersion()
        Dim entry As CacheEntry = Nothing
        If Not _entries.TryGetValue(moduleName, entry) Then
            resp.IsValid = False
            resp.Success = True
            resp.Status = "NO_LICENSE"
            Return resp
        End If
        ' ── Zaman-tabanlı cache geçerliliği kontrolü ──
        ' Çevrimdışı lisansın 24 saatten uzun süredir doğrulanmamışsa
        ' cache'teki IsValid = True'yu güvenilmez kabul et.
        If entry.IsValid AndAlso entry.LastSuccessfulValidation <> DateTime.MinValue Then
            ' Invalidating here changes the stored entry itself, so it stays CACHE_EXPIRED until a
            ' later successful validation. For example, a success 25 hours ago gives 25 > 24 and
            ' expires it. Entries never validated (MinValue) skip this check.
            Dim hoursSinceValidation = (DateTime.UtcNow - entry.LastSuccessfulValidation).TotalHours
            If hoursSinceValidation > MAX_CACHE_AGE_HOURS Then
                entry.IsValid = False
                entry.Status = "CACHE_EXPIRED"
            End If
        End If

        resp.IsValid = entry.IsValid
        resp.Success = True
        resp.Status = entry.Status
        ' Only invalid replies carry a message, built from the status code by
        ' KeygenCodes.ToTurkish.
        If Not entry.IsValid Then resp.ErrorMessage = KeygenCodes.ToTurkish(entry.Status)
        resp.LicenseType = entry.LicenseType
        resp.DaysLeft = entry.DaysLeft
        ' Round-trip format. A module that was never checked sends the formatted MinValue.
        resp.CachedAt = entry.LastCheck.ToString("O")
        resp.LicenseKey = If(entry.LicenseKey, "")
        ' Expiry is sent only once one has been recorded; otherwise the reply keeps its default
        ' value.
        If entry.Expiry <> DateTime.MinValue Then resp.Expiry = entry.Expiry.ToString("O")
        Return resp
    End Function

    ' ══════════════════════════════════════════════
    ' DİSK ÜZERİNDE CACHE - DPAPI + HMAC + ZAMAN LİMİTİ
    ' ══════════════════════════════════════════════

    ' Cache'i DPAPI ile sifreleyip + HMAC imzalayarak diske kaydeder.
    ' Dosya yapisi: [4 byte uzunluk: HMAC boyutu][HMAC bytes][DPAPI encrypted JSON]
    Public Sub SaveToDisk()
        ' The JSON is written by hand in a flat layout, one object per module with no nested
        ' braces. ParseCacheJson relies on that layout to find where each record ends.
        SyncLock _lock
            Try
                If Not System.IO.Directory.Exists(CACHE_DIR) Then
                    System.IO.Directory.CreateDirectory(CACHE_DIR)
                End If

                ' 1. Modülleri JSON olarak serileştir
                Dim sb As New System.Text.StringBuilder()
                ' savedAt is UTC in round-trip format. LoadFromDisk reads it back to work out the
                ' file's age and to detect a clock rollback.
                sb.Append("{""savedAt"":""" & DateTime.UtcNow.ToString("O") & """,""modules"":[")
                Dim first As Boolean = True
                ' Enumerating a ConcurrentDictionary does not throw if other threads change it
                ' meanwhile, so the save can run alongside the in-memory updates.
                For Each kvp In _entries
                    If Not first Then sb.Append(",")
                    first = False
                    Dim e = kvp.Value
                    sb.Append("{")
                    ' Strings go through Esc so quotes and backslashes cannot break the JSON.
                    ' Numbers and the bool are written unquoted.
                    sb.Append(String.Format("""name"":""{0}"",""key"":""{1}"",", Esc(e.ModuleName), Esc(e.LicenseKey)))
                    sb.Append(String.Format("""status"":""{0}"",""type"":""{1}"",", Esc(e.Status), Esc(e.LicenseType)))
                    ' Expiry and LastCheck come from DateTime.Now-based values and are written as
                    ' local round-trip strings. LastSuccessfulValidation, two lines down, is UTC.
                    sb.Append(String.Format("""expiry"":""{0:O}"",""lastCheck"":""{1:O}"",", e.Expiry, e.LastCheck))
                    sb.Append(String.Format("""licenseId"":""{0}"",""machineId"":""{1}"",""daysLeft"":{2},", Esc(e.LicenseId), Esc(e.MachineId), e.DaysLeft))
                    sb.Append(String.Format("""isValid"":{0},", If(e.IsValid, "true", "false")))
                    sb.Append(String.Format("""offlineFail"":{0},", e.OfflineFailCount))
                    sb.Append(String.Format("""lastSuccessVal"":""{0:O}"",", e.LastSuccessfulValidation))
                    sb.Append(String.Format("""acadVer"":""{0}"",""dllVer"":""{1}"",", Esc(e.AcadVer), Esc(e.DllVer)))
                    sb.Append(String.Format("""vCore"":""{0}"",""vElk"":""{1}"",", Esc(e.vCore), Esc(e.vElk)))
                    sb.Append(String.Format("""vBlk"":""{0}"",""vStd"":""{1}"",", Esc(e.vBlk), Esc(e.vStd)))
                    sb.Append(String.Format("""lastSentModVer"":""{0}""", Esc(e.LastSentModVer)))
                    sb.Append("}")
                Next
                sb.Append("]}")

                ' The HMAC covers the plaintext JSON, not the ciphertext. Loading must therefore
                ' decrypt first and verify afterwards.
                Dim jsonStr = sb.ToString()

                ' 2. HMAC imzala
                Dim hmac = ComputeHmac(jsonStr)

                ' 3. DPAPI sifrele (sadece bu makinede cozum)
                Dim encrypted = System.Security.Cryptography.ProtectedData.Protect(
                    System.Text.Encoding.UTF8.GetBytes(jsonStr),
                    DPAPI_ENTROPY,
                    System.Security.Cryptography.DataProtectionScope.LocalMachine)

                ' 4. Dosyaya yaz: [4 byte HMAC boyutu][HMAC][DPAPI sifreli JSON]
                Using fs As New System.IO.FileStream(CACHE_FILE, System.IO.FileMode.Create, System.IO.FileAccess.Write)
                    ' HMACSHA256 gives 32 bytes, so the prefix holds 32 in the machine's byte
                    ' order and the file is 4 + 32 bytes followed by the DPAPI blob. LoadFromDisk
                    ' reads the prefix with BitConverter.ToInt32 at offset 0.
                    Dim hmacLenBytes = BitConverter.GetBytes(hmac.Length)
                    fs.Write(hmacLenBytes, 0, 4)
                    fs.Write(hmac, 0, hmac.Length)
                    ' FileMode.Create replaces any earlier file, so each save overwrites the whole
                    ' cache.
                    fs.Write(encrypted, 0, encrypted.Length)
                End Using

            Catch
                ' Sessizce devam et (cache kaybetmek graceful degradation)
            End Try
        End SyncLock
    End Sub

    ' Sifreli cache'i okur, DPAPI ile cozer, HMAC dogrular, zaman limitini kontrol eder.
    ' Manipülasyon sezilirse dosyayı imha eder ve geçersiz kılar.
    Public Sub LoadFromDisk()
        ' The steps run in order: size checks, decrypt, verify the HMAC, merge the entries into
        ' memory, then the clock checks. Loaded entries replace same-named ones; entries not in
        ' the file stay.
        SyncLock _lock
            Try
                If Not System.IO.File.Exists(CACHE_FILE) Then Return

                Dim fileBytes = System.IO.File.ReadAllBytes(CACHE_FILE)
                ' A file shorter than 8 bytes cannot hold the length prefix plus content, so it is
                ' ignored without a message.
                If fileBytes.Length < 8 Then Return

                ' 1. HMAC uzunluğu ve değeri ayrıştır
                Dim hmacLen = BitConverter.ToInt32(fileBytes, 0)
                ' The length must be between 1 and 128 and fit inside the file. For example, a
                ' 32-byte HMAC needs at least 36 bytes. A failure here leaves memory untouched.
                If hmacLen <= 0 OrElse hmacLen > 128 OrElse fileBytes.Length < 4 + hmacLen Then
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Cache formatı geçersiz — yok sayılıyor.")
                    Return
                End If

                ' A VB upper bound of hmacLen - 1 gives an array of exactly hmacLen bytes.
                Dim hmacData(hmacLen - 1) As Byte
                Array.Copy(fileBytes, 4, hmacData, 0, hmacLen)

                ' 2. Kriptolu veriyi çöz
                Dim encLen = fileBytes.Length - 4 - hmacLen
                Dim encData(encLen - 1) As Byte
                Array.Copy(fileBytes, 4 + hmacLen, encData, 0, encLen)

                ' Unprotect throws on a different machine, with other entropy, or when the bytes
                ' were changed. The outer catch logs the error and nothing is loaded.
                Dim decrypted = System.Security.Cryptography.ProtectedData.Unprotect(
                    encData, DPAPI_ENTROPY, System.Security.Cryptography.DataProtectionScope.LocalMachine)

                Dim jsonStr = System.Text.Encoding.UTF8.GetString(decrypted)

                ' 3. HMAC doğrulaması yap
                Dim expectedHmac = ComputeHmac(jsonStr)
                ' On a mismatch nothing is merged and the file stays on disk.
                If Not HmacEqual(hmacData, expectedHmac) Then
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Cache HMAC doğrulaması başarısız — yok sayılıyor.")
                    Return
                End If

                ' 4. JSON'ı parse et ve yükle
                ParseCacheJson(jsonStr)

                ' 5. Zaman-tabanlı cache geçerliliği kontrolü
                ' - savedAt'ı karşılaştır, cache'i okuduktan sonraki süreyi hesapla.
                Dim savedAtStr = PipeProtocol.ExtractValue(jsonStr, "savedAt")
                ' If savedAt is missing or unparseable, both the rollback check and the age check
                ' are skipped.
                If Not String.IsNullOrEmpty(savedAtStr) Then
                    Dim savedAt As DateTime
                    If DateTime.TryParse(savedAtStr, savedAt) Then
                        ' TryParse turns the UTC string into local time; ToUniversalTime turns it
                        ' back so both sides are UTC. For example, saved at 10:00Z with the clock
                        ' now at 09:00Z gives -1 hour.
                        Dim elapsed = DateTime.UtcNow - savedAt.ToUniversalTime()
                        ' The rollback branch below allows -0.05 hours, which is 3 minutes. At -1
                        ' hour the file is deleted and every entry is cleared, including ones that
                        ' were in memory before the load.
                        Dim elapsedHours = elapsed.TotalHours

                        ' Gelecek tarihli kayıt (saat geriye alınmış olabilir)
                        If elapsedHours < -0.05 Then
                            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] [!] Zaman manipülasyonu (saat geriye alma) tespit edildi! Fark: {elapsedHours} saat. Cache imha ediliyor.")
                            Try
                                If IO.File.Exists(CACHE_FILE) Then IO.File.Delete(CACHE_FILE)
                            Catch
                            End Try
                            _entries.Clear()
                            Return
                        End If

                        ' Every entry becomes invalid. Only VALID changes to STALE_CACHE; any
                        ' other status code is kept so its reason stays visible.
                        If elapsedHours > MAX_CACHE_AGE_HOURS Then
                            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Cache {MAX_CACHE_AGE_HOURS} saatten eski — IsValid alanları sıfırlandı.")
                            ' Tüm çevrimdışı lisansları geçersiz say
                            For Each kvp In _entries
                                kvp.Value.IsValid = False
                                If kvp.Value.Status = "VALID" Then kvp.Value.Status = "STALE_CACHE"
                            Next
                        End If
                    End If
                End If

                ' 6. Zaman anomali kontrolü 
                ' Modül kaydı = bugün 09:00, şimdi = bugün 08:30 ise, manipülasyon var.
                For Each kvp In _entries
                    ' A second check, per entry, against each module's own local LastCheck. For
                    ' example, with LastCheck at 09:00, a clock of 08:54 is flagged and 08:56 is
                    ' not.
                    Dim e = kvp.Value
                    If e.LastCheck <> DateTime.MinValue Then
                        If DateTime.Now < e.LastCheck.AddMinutes(-5) Then
                            Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] [!] Modül {e.ModuleName} için zaman anomalisi tespit edildi. Lisans geçersiz kılınıyor.")
                            e.IsValid = False
                            e.Status = "TIME_ANOMALY"
                        End If
                    End If
                Next

            Catch ex As Exception
                ' Any exception ends the load here after logging. Entries merged before the
                ' failure stay in memory.
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] Cache yükleme hatası: {ex.Message}")
            End Try
        End SyncLock
    End Sub

    ' Cache JSON'ı parse ederek bellekteki _entries'i doldurur
    Private Sub ParseCacheJson(json As String)
        ' Each record runs from the text {"name": to the first closing brace after it. This works
        ' because SaveToDisk writes flat objects.
        Try
            Dim idx As Integer = 0
            While True
                Dim startIdx = json.IndexOf("{""name"":", idx)
                If startIdx < 0 Then Exit While
                Dim endIdx = json.IndexOf("}"c, startIdx)
                If endIdx < 0 Then Exit While
                
                Dim segment = json.Substring(startIdx, endIdx - startIdx + 1)
                Dim e As New CacheEntry()
                e.ModuleName       = PipeProtocol.ExtractValue(segment, "name")
                e.LicenseKey       = PipeProtocol.ExtractValue(segment, "key")
                e.Status            = PipeProtocol.ExtractValue(segment, "status")
                e.LicenseType       = PipeProtocol.ExtractValue(segment, "type")
                e.LicenseId         = PipeProtocol.ExtractValue(segment, "licenseId")
                e.IsValid           = PipeProtocol.ExtractBool(segment, "isValid")
                e.MachineId         = PipeProtocol.ExtractValue(segment, "machineId")
                e.AcadVer      = PipeProtocol.ExtractValue(segment, "acadVer")
                e.DllVer       = PipeProtocol.ExtractValue(segment, "dllVer")
                e.vCore        = PipeProtocol.ExtractValue(segment, "vCore")
                e.vElk         = PipeProtocol.ExtractValue(segment, "vElk")
                e.vBlk         = PipeProtocol.ExtractValue(segment, "vBlk")
                e.vStd         = PipeProtocol.ExtractValue(segment, "vStd")
                Dim expValExp = PipeProtocol.ExtractValue(segment, "expiry")
                ' Round-trip strings parse back to the same instant. A saved MinValue comes back
                ' as MinValue, which keeps "unset" meaning the same after a reload.
                If Not String.IsNullOrEmpty(expValExp) Then DateTime.TryParse(expValExp, e.Expiry)
                Dim lastChk = PipeProtocol.ExtractValue(segment, "lastCheck")
                If Not String.IsNullOrEmpty(lastChk) Then DateTime.TryParse(lastChk, e.LastCheck)
                Dim daysLeftVal = PipeProtocol.ExtractValue(segment, "daysLeft")
                If Not String.IsNullOrEmpty(daysLeftVal) Then Integer.TryParse(daysLeftVal, e.DaysLeft)
                Dim offlineFail = PipeProtocol.ExtractValue(segment, "offlineFail")
                If Not String.IsNullOrEmpty(offlineFail) Then Integer.TryParse(offlineFail, e.OfflineFailCount)
                Dim lastSuccess = PipeProtocol.ExtractValue(segment, "lastSuccessVal")
                Dim lastSuccessDate As DateTime
                If Not String.IsNullOrEmpty(lastSuccess) AndAlso DateTime.TryParse(lastSuccess, lastSuccessDate) Then
                    ' Normalised to UTC because BuildResponse and IsOfflineLimitExceeded compare
                    ' it with DateTime.UtcNow. Expiry and LastCheck stay local and are compared
                    ' with DateTime.Now.
                    e.LastSuccessfulValidation = lastSuccessDate.ToUniversalTime()
                End If
                e.LastSentModVer = PipeProtocol.ExtractValue(segment, "lastSentModVer")
                
                ' Records without a name are dropped. A name already present, in any case, is
                ' overwritten.
                If Not String.IsNullOrEmpty(e.ModuleName) Then _entries(e.ModuleName) = e
                
                ' The next search starts after this record's closing brace.
                idx = endIdx + 1
            End While
        Catch
            ' JSON parse hatası
        End Try
    End Sub

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped, so an added escape is never escaped
    ''' again. For example, a\b"c becomes a\\b\"c. Null and empty both become "".
    ''' </summary>
    Friend Shared Function Esc(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Return s.Replace("\", "\\").Replace("""", "\""")
    End Function

    Private Shared Function GetServiceVersion() As String
        Try
            ' Major.Minor.Build of this assembly, such as 1.4.2. Any failure reports 0.0.0.
            Return System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
        Catch
            Return "0.0.0"
        End Try
    End Function

    Public Sub IncrementOfflineFail(moduleName As String)
        ' Creates the entry if it is missing, so a count can start before any key is registered.
        Dim entry = _entries.GetOrAdd(moduleName, Function(k) New CacheEntry With {.ModuleName = k})
        entry.OfflineFailCount += 1
    End Sub

    Public Sub ResetOfflineFail(moduleName As String)
        ' Also stamps LastSuccessfulValidation, so a reset counts as a fresh validation for
        ' BuildResponse and IsOfflineLimitExceeded.
        Dim entry = _entries.GetOrAdd(moduleName, Function(k) New CacheEntry With {.ModuleName = k})
        entry.OfflineFailCount = 0
        entry.LastSuccessfulValidation = DateTime.UtcNow
    End Sub

    Public Function IsOfflineLimitExceeded(moduleName As String, maxMinutes As Integer) As Boolean
        Dim entry As CacheEntry = Nothing
        ' An unknown module reports False, but a known module that was never validated reports
        ' True. For example, with maxMinutes 1440 and a last success 25 hours ago, 1500 > 1440
        ' gives True.
        If Not _entries.TryGetValue(moduleName, entry) Then Return False
        If entry.LastSuccessfulValidation = DateTime.MinValue Then Return True
        Return (DateTime.UtcNow - entry.LastSuccessfulValidation).TotalMinutes > maxMinutes
    End Function

    ' ══════════════════════════════════════════════
    ' HMAC YARDIMCI FONKSİYONLARI
    ' ══════════════════════════════════════════════

    Private Function ComputeHmac(json As String) As Byte()
        ' A new HMACSHA256 is made for each call with the instance key. The output is always 32
        ' bytes.
        Using hmac As New System.Security.Cryptography.HMACSHA256(_hmacKey)
            Return hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(json))
        End Using
    End Function

    ' Timing-safe comparison 
    Private Shared Function HmacEqual(a As Byte(), b As Byte()) As Boolean
        ' Unequal lengths return at once. Otherwise every byte is XORed and the differences ORed
        ' together, so the loop always runs the full length wherever the first mismatch is.
        If a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i = 0 To a.Length - 1
            diff = diff Or (a(i) Xor b(i))
        Next
        Return diff = 0
    End Function

    ' ══════════════════════════════════════════════
    ' CACHE GİRİŞ TABLOSU
    ' ══════════════════════════════════════════════
    Public Class CacheEntry
        Public Property ModuleName As String = ""
        Public Property LicenseKey As String = ""
        ''' <summary>
        ''' Statuses set in this class are PENDING, VALID, NO_LICENSE, OFFLINE_EXPIRED,
        ''' CACHE_EXPIRED, STALE_CACHE and TIME_ANOMALY. Other values are codes taken from
        ''' validation results.
        ''' </summary>
        Public Property Status As String = "NO_LICENSE"
        Public Property LicenseType As String = ""
        ''' <summary>
        ''' Expiry and LastCheck are local times. MinValue means unset, and BuildResponse, IsStale
        ''' and LoadFromDisk each test for it.
        ''' </summary>
        Public Property Expiry As DateTime = DateTime.MinValue
        Public Property LastCheck As DateTime = DateTime.MinValue
        Public Property LicenseId As String = ""
        Public Property MachineId As String = ""
        ''' <summary>
        ''' -1 means no expiry is known; 0 means expired.
        ''' </summary>
        Public Property DaysLeft As Integer = -1
        Public Property IsValid As Boolean = False
        Public Property AcadVer As String = ""
        Public Property DllVer As String = ""
        Public Property vCore As String = ""
        Public Property vElk As String = ""
        Public Property vBlk As String = ""
        Public Property vStd As String = ""
        Public Property OfflineFailCount As Integer = 0
        ''' <summary>
        ''' UTC, unlike the other timestamps. MinValue means never validated, which
        ''' IsOfflineLimitExceeded treats as over the limit.
        ''' </summary>
        Public Property LastSuccessfulValidation As DateTime = DateTime.MinValue
        Public Property LastSentModVer As String = ""
    End Class

End Class
End Namespace
