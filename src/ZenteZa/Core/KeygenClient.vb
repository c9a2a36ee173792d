Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text

Namespace ZenteZa.Core

    ''' <summary>
    ''' Keygen.sh REST API ve Apps Script proxy ile online lisans operasyonlari:
    '''   1. Key dogrulama        → POST /licenses/actions/validate-key
    '''   2. Deneme lisansi       → proxy (HMAC imzali)
    '''   3. Makine aktivasyonu   → proxy (action=activateMachine)
    '''   4. Metadata / hata raporu → proxy (action=updateMetadata / errorReport)
    ''' </summary>
    Public Class KeygenClient

        ' ── Sabitler ──
        Private Const ACCOUNT_SLUG As String = "YOUR_ACCOUNT_SLUG"

        ' ── HMAC Anahtarı (SecretManager üzerinden) ──
        Private Shared ReadOnly Property HMAC_SECRET As String
            Get
                Return SecretManager.GetGasHmacKey()
            End Get
        End Property

        ''' <summary>
        ''' HMAC-SHA256 imzalı payload oluşturur (ts ve sig alanları eklenir).
        ''' </summary>
        Private Shared Function SignPayload(payload As String) As String
            ' Whole seconds since the Unix epoch in UTC. CLng rounds the fractional seconds to the
            ' nearest whole number rather than truncating, so 12.6 s becomes 13.
            Dim ts As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
            ' The signed text is the payload exactly as the caller built it, with the timestamp
            ' digits appended and no separator. For example, {"a":"b"} with ts 1234 signs
            ' {"a":"b"}1234. The ts and sig fields added below are therefore not part of the
            ' signed bytes.
            Dim message As String = payload & ts.ToString()

            Dim keyBytes As Byte() = Encoding.UTF8.GetBytes(HMAC_SECRET)
            Dim msgBytes As Byte() = Encoding.UTF8.GetBytes(message)
            Dim sig As String

            ' The hash is HMAC-SHA256 keyed with the UTF-8 bytes of HMAC_SECRET. Its 32 bytes
            ' become 64 lowercase hex characters, which is why the StringBuilder starts at
            ' capacity 64.
            Using hmac = New HMACSHA256(keyBytes)
                Dim hash = hmac.ComputeHash(msgBytes)
                Dim sb As New StringBuilder(64)
                For Each b In hash
                    sb.Append(b.ToString("x2"))
                Next
                sig = sb.ToString()
            End Using

            ' The signature is spliced into the caller's JSON object. Trailing whitespace and one
            ' closing brace are removed, the two fields are added, and the brace is restored. For
            ' example, {"x":"1"} becomes {"x":"1","ts":"1234","sig":"…"}. ts travels as a quoted
            ' string even though it was signed as bare digits.
            Dim trimmed As String = payload.TrimEnd()
            If trimmed.EndsWith("}") Then trimmed = trimmed.Substring(0, trimmed.Length - 1)
            Return trimmed & ",""ts"":""" & ts.ToString() & """,""sig"":""" & sig & """}"
        End Function

        ''' <summary>Apps Script Web App'e HMAC imzalı JSON POST gönderir, redirect'i takip eder.</summary>
        Private Function PostToGas(url As String, payload As String) As String
            ' Signing happens once, before any network work, so the timestamp records when the
            ' call started rather than when the redirect is followed.
            Dim signedPayload = SignPayload(payload)

            ' ServicePointManager is process-wide, so this setting also applies to every other
            ' HttpWebRequest the process makes afterwards.
            System.Net.ServicePointManager.SecurityProtocol = _
                System.Net.SecurityProtocolType.Tls12 Or System.Net.SecurityProtocolType.Tls11

            ' Step 1: POST to GAS web app (get 302 redirect URL)
            Dim req = DirectCast(WebRequest.Create(url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = "application/json"
            req.Timeout = PROXY_TIMEOUT_SEC * 1000
            ' Automatic redirects are off so the first response's status and Location header can
            ' be inspected here. The second request is then issued by hand as a GET.
            req.AllowAutoRedirect = False

            Dim bytes = Encoding.UTF8.GetBytes(signedPayload)
            ' ContentLength must be the byte count of the UTF-8 body, not its character count.
            ' Non-ASCII text such as Turkish names makes the two differ.
            req.ContentLength = bytes.Length
            Using ws = req.GetRequestStream()
                ws.Write(bytes, 0, bytes.Length)
            End Using

            ' Step 2: Read response — if 302, follow redirect with GET (GAS yeniden POST'ı reddeder)
            Using resp = DirectCast(req.GetResponse(), HttpWebResponse)
                ' In HttpStatusCode, Found and Redirect are both 302, and MovedPermanently is 301.
                ' Because redirects are not followed automatically, these statuses arrive here
                ' instead of being followed, while 4xx and 5xx responses surface as a WebException
                ' from GetResponse.
                If resp.StatusCode = HttpStatusCode.Found OrElse resp.StatusCode = HttpStatusCode.Redirect OrElse resp.StatusCode = HttpStatusCode.MovedPermanently Then
                    Dim redirectUrl = resp.Headers("Location")
                    ' If a redirect has no Location header, execution falls through to the OK
                    ' check. That check fails for a 3xx, so the method returns an empty string.
                    If Not String.IsNullOrEmpty(redirectUrl) Then
                        ' HTTP 302: tarayıcı POST'u GET'e dönüştürür — aynısını yap
                        Dim req2 = DirectCast(WebRequest.Create(redirectUrl), HttpWebRequest)
                        ' The follow-up GET carries no body and no signature. Whatever the proxy
                        ' sends back at the redirect target is returned as the reply, and any
                        ' further redirects from it are followed automatically.
                        req2.Method = "GET"
                        req2.Timeout = PROXY_TIMEOUT_SEC * 1000
                        req2.AllowAutoRedirect = True
                        Using resp2 = DirectCast(req2.GetResponse(), HttpWebResponse)
                            Using reader2 = New StreamReader(resp2.GetResponseStream(), Encoding.UTF8)
                                Return reader2.ReadToEnd()
                            End Using
                        End Using
                    End If
                End If

                If resp.StatusCode = HttpStatusCode.OK Then
                    Using reader = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                        Return reader.ReadToEnd()
                    End Using
                End If
            End Using
            ' Any status other than a followed redirect or 200 yields an empty string rather than
            ' an exception. SendErrorReport turns that into False, and SendMetadataUpdate returns
            ' it as is.
            Return ""
        End Function

        Private Const JSON_API As String = "application/vnd.api+json"
        ''' <summary>
        ''' Passed to PostJson for the Keygen validation call, where it becomes 15000 ms for both
        ''' the request timeout and the stream read/write timeout.
        ''' </summary>
        Private Const TIMEOUT_SEC As Integer = 15
        Private Const PROXY_TIMEOUT_SEC As Integer = 30

        ' ── URL'ler ──
        ''' <summary>Keygen API kökü: KEYGEN_API_URL ortam değişkeni, yoksa https://api.keygen.sh.</summary>
        Private Shared ReadOnly Property KEYGEN_API_URL As String
            Get
                Return If(Environment.GetEnvironmentVariable("KEYGEN_API_URL"), "https://api.keygen.sh")
            End Get
        End Property
        Private Shared ReadOnly Property API_VALIDATE_KEY As String
            Get
                Return $"{KEYGEN_API_URL}/v1/accounts/{ACCOUNT_SLUG}/licenses/actions/validate-key"
            End Get
        End Property
        ''' <summary>
        ''' One endpoint serves every proxy call. The three later calls tell the proxy apart by
        ''' their "action" field, while the trial request sends no action field at all. The
        ''' TRIAL_PROXY_URL environment variable replaces the default address.
        ''' </summary>
        Private Shared ReadOnly Property TRIAL_PROXY_URL As String
            Get
                Return If(Environment.GetEnvironmentVariable("TRIAL_PROXY_URL"), "https://script.google.com/macros/s/YOUR_DEPLOYMENT_ID/exec")
            End Get
        End Property

        ' ════════════════════════════════════════════
        '  S O N U Ç   S I N I F L A R I
        ' ════════════════════════════════════════════

        Public Class ValidationResult
            ''' <summary>
            ''' Every early return in ValidateLicense leaves this False. Only ParseValidation can
            ''' set it True.
            ''' </summary>
            Public Property IsValid As Boolean = False
            Public Property ErrorCode As String = ""     ' OK, INVALID, EXPIRED, SUSPENDED, NO_MACHINE, API_ERROR, NO_INTERNET, EMPTY_KEY, PARSE_ERROR
            Public Property ErrorMessage As String = ""
            Public Property ValidationCode As String = "" ' Keygen'in döndürdüğü detaylı kod
            Public Property LicenseId As String = ""
            Public Property Expiry As String = ""
        End Class

        Public Class TrialCreationResult
            ''' <summary>
            ''' Stays False on every failure path. ErrorCode is then the proxy's "error" value or
            ''' PROXY_ERROR.
            ''' </summary>
            Public Property IsSuccess As Boolean = False
            Public Property LicenseKey As String = ""
            Public Property LicenseId As String = ""
            Public Property Expiry As String = ""
            Public Property ErrorCode As String = ""
            Public Property ErrorMessage As String = ""
            Public Property Reused As Boolean = False   ' Mevcut lisans döndürüldü mü?
        End Class

        Public Class MachineActivationResult
            Public Property IsSuccess As Boolean = False
            Public Property ErrorCode As String = ""
            Public Property ErrorMessage As String = ""
            Public Property MachineId As String = ""
        End Class

        ' ════════════════════════════════════════════
        '  K E Y    D O Ğ R U L A
        ' ════════════════════════════════════════════

        ''' <summary>
        ''' Key dogrula — once yerel imza dogrula, ardindan
        ''' Keygen.sh API'ye sorgula. Basarisiz imza ⇒
        ''' Keygen'e hic gitmeden reddedilir.
        ''' </summary>
        Public Function ValidateLicense(licenseKey As String, fingerprint As String) As ValidationResult
            ' The checks run in a fixed order: empty key, then local signature, then connectivity,
            ' then the Keygen call. A key whose signature fails never causes network traffic.
            Dim result As New ValidationResult()

            If String.IsNullOrWhiteSpace(licenseKey) Then
                result.ErrorCode = "EMPTY_KEY"
                Return result
            End If

            ' Yerel imza doğrulaması (CapCore.Security.KeygenSignedKey)
            Dim signed = CapCore.Security.KeygenSignedKey.Parse(licenseKey)
            ' The parser's ParseError text is carried into ErrorMessage, so the caller sees why
            ' the signature was rejected.
            If Not signed.IsSignatureValid Then
                result.IsValid = False
                result.ErrorCode = "INVALID"
                result.ValidationCode = "SIGNATURE_INVALID"
                result.ErrorMessage = "Lisans imzası doğrulanamadı (" & signed.ParseError & ")."
                Return result
            End If

            ' İnternet kontrolü (API çağrısı için)
            If Not IsInternetAvailable() Then
                ' An offline result still carries the LicenseId read from the locally verified
                ' key, while IsValid stays False.
                result.LicenseId = signed.LicenseId
                result.ErrorCode = "NO_INTERNET"
                Return result
            End If

            ' Keygen API'ye sor
            Dim json As String = "{" &
                """meta"":{" &
                """key"":""" & Esc(licenseKey) & """," &
                """scope"":{""fingerprint"":""" & Esc(fingerprint) & """}" &
                "}" &
                "}"

            ' The request body is {"meta":{"key":…,"scope":{"fingerprint":…}}}. Scoping by
            ' fingerprint makes Keygen judge the key for this machine, which is where the
            ' machine-related codes mapped in ParseValidation come from.
            Try
                Dim resp = PostJson(API_VALIDATE_KEY, json, JSON_API, TIMEOUT_SEC)
                ParseValidation(resp, result)
            Catch ex As WebException
                ' Keygen error statuses throw a WebException, but their JSON body is still parsed
                ' by HandleWebEx, so a rejected key can report INVALID instead of API_ERROR.
                HandleWebEx(ex, result)
            Catch ex As Exception
                result.ErrorCode = "API_ERROR"
                result.ErrorMessage = ex.Message
            End Try

            Return result
        End Function

        ' ════════════════════════════════════════════
        '  D E N E M E   L İ S A N S I   O L U Ş T U R
        ' ════════════════════════════════════════════

        ''' <summary>
        ''' Apps Script proxy üzerinden deneme lisansı oluşturur.
        ''' Mevcut lisans döndürüldüyse Reused=True olur.
        ''' </summary>
        Public Function CreateTrialLicense(moduleName As String, fingerprint As String, Optional acadVer As String = "", Optional dllVer As String = "", Optional email As String = "", Optional password As String = "", Optional fullName As String = "") As TrialCreationResult
            Dim result As New TrialCreationResult()

            ' Connectivity is checked before any machine data is gathered or signed.
            If Not IsInternetAvailable() Then
                result.ErrorCode = "NO_INTERNET"
                Return result
            End If

            ' Makine bilgilerini topla
            Dim hostname As String = ""
            ' Each environment read sits in its own Try, so one failing property keeps its default
            ' ("" or 0) without stopping the request.
            Try : hostname = Environment.MachineName : Catch : End Try
            Dim platform As String = ""
            Try : platform = Environment.OSVersion.ToString() : Catch : End Try
            Dim cores As Integer = 0
            Try : cores = Environment.ProcessorCount : Catch : End Try
            Dim user As String = ""
            Try : user = Environment.UserName : Catch : End Try

            ' Esc turns Nothing or an empty string into "", so omitted optional arguments are sent
            ' as empty strings. cores is written as an unquoted JSON number, and the timestamp
            ' uses the round-trip "O" format in UTC.
            Dim json As String = "{" &
                """fingerprint"":""" & Esc(fingerprint) & """," &
                """module"":""" & Esc(moduleName) & """," &
                """email"":""" & Esc(email) & """," &
                """password"":""" & Esc(password) & """," &
                """name"":""" & Esc(fullName) & """," &
                """hostname"":""" & Esc(hostname) & """," &
                """platform"":""" & Esc(platform) & """," &
                """cores"":" & cores.ToString() & "," &
                """user"":""" & Esc(user) & """," &
                """acadVer"":""" & Esc(acadVer) & """," &
                """dllVer"":""" & Esc(dllVer) & """," &
                """lastUpdate"":""" & Esc(DateTime.UtcNow.ToString("O")) & """" &
                "}"

            Try
                Dim resp = PostToGas(TRIAL_PROXY_URL, json)
                ' Key, licence id and expiry are read only when the proxy reports success. Reused
                ' is read from the same reply.
                If ContainsBool(resp, "success", True) Then
                    result.IsSuccess = True
                    result.LicenseKey = ExtractStr(resp, "key")
                    result.LicenseId = ExtractStr(resp, "licenseId")
                    result.Expiry = ExtractStr(resp, "expiry")
                    result.Reused = ContainsBool(resp, "reused", True)
                Else
                    result.ErrorCode = ExtractStr(resp, "error")
                    result.ErrorMessage = ExtractStr(resp, "detail")
                    ' PROXY_ERROR is the fallback when the reply has no "error" value.
                    If String.IsNullOrEmpty(result.ErrorCode) Then result.ErrorCode = "PROXY_ERROR"
                End If
            Catch ex As Exception
                ' Network failures, timeouts and error statuses from either request in PostToGas
                ' all end here.
                result.ErrorCode = "PROXY_ERROR"
                result.ErrorMessage = ex.Message
            End Try

            Return result
        End Function

        ' ════════════════════════════════════════════
        '  M A K İ N E   A K T İ F L E Ş T İ R
        '  Mevcut lisansa makine bilgilerini ekler.
        '  POST action=activateMachine → proxy
        ' ════════════════════════════════════════════

        Public Function ActivateMachine(licenseKey As String, licenseId As String, moduleName As String, fingerprint As String, Optional machineId As String = "", Optional acadVer As String = "", Optional modVer As String = "", Optional coreVer As String = "", Optional blkVer As String = "", Optional stdVer As String = "") As MachineActivationResult
            Dim result As New MachineActivationResult()

            If Not IsInternetAvailable() Then
                result.ErrorCode = "NO_INTERNET"
                Return result
            End If

            ' Makine bilgilerini topla
            Dim hostname As String = ""
            ' Only hostname and user name are gathered here. The version strings come from the
            ' caller and are sent under capitalised keys (CoreVer, BlkVer, StdVer, ModVer,
            ' LastUpdate).
            Try : hostname = Environment.MachineName : Catch : End Try
            Dim user As String = ""
            Try : user = Environment.UserName : Catch : End Try

            Dim json As String = "{" &
                """action"":""activateMachine""," &
                """fingerprint"":""" & Esc(fingerprint) & """," &
                """licenseId"":""" & Esc(licenseId) & """," &
                """module"":""" & Esc(moduleName) & """," &
                """machineId"":""" & Esc(machineId) & """," &
                """hostname"":""" & Esc(hostname) & """," &
                """user"":""" & Esc(user) & """," &
                """acadVer"":""" & Esc(acadVer) & """," &
                """CoreVer"":""" & Esc(coreVer) & """," &
                """BlkVer"":""" & Esc(blkVer) & """," &
                """StdVer"":""" & Esc(stdVer) & """," &
                """ModVer"":""" & Esc(modVer) & """," &
                """LastUpdate"":""" & Esc(DateTime.UtcNow.ToString("O")) & """" &
                "}"

            Try
                Dim resp = PostToGas(TRIAL_PROXY_URL, json)
                ' Only the success flag is inspected. A reply without it returns IsSuccess False
                ' with ErrorCode and ErrorMessage left empty.
                If ContainsBool(resp, "success", True) Then
                    result.IsSuccess = True
                    result.MachineId = ExtractStr(resp, "machineId")
                End If
            Catch ex As Exception
                ' Only exceptions produce PROXY_ERROR in this method.
                result.ErrorCode = "PROXY_ERROR"
                result.ErrorMessage = ex.Message
            End Try

            Return result
        End Function

        ' ════════════════════════════════════════════
        '  M E T A D A T A   G Ö N D E R
        '  POST action=updateMetadata → proxy
        ' ════════════════════════════════════════════

        ''' <summary>
        ''' Proxy'ye metadata güncellemesi gönderir.
        ''' LastUpdate alanı UTC ISO format.
        ''' </summary>
        Public Function SendMetadataUpdate(moduleName As String, fingerprint As String, Optional acadVer As String = "", Optional modVer As String = "", Optional coreVer As String = "", Optional blkVer As String = "", Optional stdVer As String = "", Optional machineId As String = "", Optional licenseId As String = "") As String
            Try
                ' Unlike the other calls, this method signals failure by throwing. The offline
                ' exception is raised inside the Try, so it too reaches the wrapping Catch and
                ' gains the "Metadata" prefix with the original as InnerException.
                If Not IsInternetAvailable() Then Throw New Exception("İnternet bağlantısı yok.")

                Dim hostname As String = ""
                Try : hostname = Environment.MachineName : Catch : End Try
                Dim user As String = ""
                Try : user = Environment.UserName : Catch : End Try

                Dim json As String = "{" &
                    """action"":""updateMetadata""," &
                    """fingerprint"":""" & Esc(fingerprint) & """," &
                    """module"":""" & Esc(moduleName) & """," &
                    """machineId"":""" & Esc(machineId) & """," &
                    """licenseId"":""" & Esc(licenseId) & """," &
                    """hostname"":""" & Esc(hostname) & """," &
                    """user"":""" & Esc(user) & """," &
                    """acadVer"":""" & Esc(acadVer) & """," &
                    """CoreVer"":""" & Esc(coreVer) & """," &
                    """BlkVer"":""" & Esc(blkVer) & """," &
                    """StdVer"":""" & Esc(stdVer) & """," &
                    """ModVer"":""" & Esc(modVer) & """," &
                    """LastUpdate"":""" & Esc(DateTime.UtcNow.ToString("O")) & """" &
                    "}"

                Dim resp = PostToGas(TRIAL_PROXY_URL, json)
                ' Only the first 200 characters of the reply are written to the console, stamped
                ' with local time. An empty reply prints a placeholder instead.
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}]   GAS Proxy yanıtı: {(If(String.IsNullOrEmpty(resp), "(boş)", resp.Substring(0, Math.Min(resp.Length, 200))))}")
                Return If(resp, "")
            Catch ex As Exception
                ' Every failure, offline included, surfaces as one exception type whose
                ' InnerException holds the cause.
                Throw New Exception($"Metadata gönderilemedi: {ex.Message}", ex)
            End Try
        End Function

        ' ════════════════════════════════════════════
        '  H A T A   R A P O R U   G Ö N D E R
        '  POST action=errorReport → proxy
        ' ════════════════════════════════════════════

        ''' <summary>
        ''' Proxy'ye hata raporu gönderir. Başarılıysa True döner.
        ''' </summary>
        Public Function SendErrorReport(hostname As String, userName As String, errorType As String, errorMessage As String, Optional stackTrace As String = "", Optional logContent As String = "", Optional source As String = "auto") As Boolean
            ' This method never throws. Being offline, any exception and an unrecognised reply all
            ' return False.
            Try
                If Not IsInternetAvailable() Then Return False

                ' Uzun alanları kırp
                Dim safeStack = If(String.IsNullOrEmpty(stackTrace), "", If(stackTrace.Length > 2000, stackTrace.Substring(0, 2000), stackTrace))
                ' Limits are 2000 characters for the stack trace and the log and 500 for the
                ' message, applied before escaping. A 2500-character log therefore sends its first
                ' 2000 characters, and escaping can make the sent text longer still.
                Dim safeLog = If(String.IsNullOrEmpty(logContent), "", If(logContent.Length > 2000, logContent.Substring(0, 2000), logContent))
                Dim safeMsg = If(String.IsNullOrEmpty(errorMessage), "", If(errorMessage.Length > 500, errorMessage.Substring(0, 500), errorMessage))

                ' Stack trace and log share the single logContent field. The log is appended after
                ' a newline, "--- LOG ---" and another newline only when it is non-empty. With an
                ' empty stack and log "x", the value is "\n--- LOG ---\nx".
                Dim json As String = "{" &
                    """action"":""errorReport""," &
                    """hostname"":""" & Esc(hostname) & """," &
                    """user"":""" & Esc(userName) & """," &
                    """errorType"":""" & Esc(errorType) & """," &
                    """errorMessage"":""" & Esc(safeMsg) & """," &
                    """source"":""" & Esc(source) & """," &
                    """logContent"":""" & Esc(safeStack & (If(String.IsNullOrEmpty(safeLog), "", vbLf & "--- LOG ---" & vbLf & safeLog))) & """" &
                    "}"

                Dim resp = PostToGas(TRIAL_PROXY_URL, json)
                ' Success is a plain substring test for "success":true with no space. A reply
                ' formatted as "success": true counts as False.
                Return Not String.IsNullOrEmpty(resp) AndAlso resp.Contains("""success"":true")
            Catch
                Return False
            End Try
        End Function

        ' ════════════════════════════════════════════
        '  Y A R D I M C I   M E T O D L A R
        ' ════════════════════════════════════════════

        Private Function PostJson(url As String, payload As String, contentType As String, timeoutSec As Integer) As String
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

            ' Unlike PostToGas, redirects keep the default behaviour, and the same media type is
            ' sent as both Content-Type and Accept.
            Dim req = DirectCast(WebRequest.Create(url), HttpWebRequest)
            req.Method = "POST"
            req.ContentType = contentType
            req.Accept = contentType
            req.Timeout = timeoutSec * 1000
            req.ReadWriteTimeout = timeoutSec * 1000

            Dim bytes = Encoding.UTF8.GetBytes(payload)
            req.ContentLength = bytes.Length

            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using

            ' Non-2xx responses throw a WebException from GetResponse, so only success bodies are
            ' returned here. Error bodies are read through the exception in HandleWebEx.
            Using resp = DirectCast(req.GetResponse(), HttpWebResponse)
                Using reader = New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Return reader.ReadToEnd()
                End Using
            End Using
        End Function

        Friend Shared Function GetWmiValue(query As String, propName As String) As String
            Try
                Using s = New Management.ManagementObjectSearcher(query)
                    For Each o In s.Get()
                        If o(propName) IsNot Nothing Then Return o(propName).ToString().Trim()
                    Next
                End Using
            Catch
            End Try
            Return ""
        End Function

        Private Function GetTotalMemoryGB() As String
            Try
                Dim total As ULong = 0
                Using s = New Management.ManagementObjectSearcher("SELECT TotalPhysicalMemory FROM Win32_ComputerSystem")
                    For Each o In s.Get()
                        total = Convert.ToUInt64(o("TotalPhysicalMemory"))
                        Exit For
                    Next
                End Using
                Return Math.Round(CDbl(total) / 1073741824, 1).ToString() & " GB"
            Catch
                Return ""
            End Try
        End Function

        Private Function GetTotalDiskGB() As String
            Try
                Dim total As ULong = 0
                Using s = New Management.ManagementObjectSearcher("SELECT Size FROM Win32_DiskDrive WHERE Index = 0")
                    For Each o In s.Get()
                        total = Convert.ToUInt64(o("Size"))
                        Exit For
                    Next
                End Using
                Return Math.Round(CDbl(total) / 1073741824, 0).ToString() & " GB"
            Catch
                Return ""
            End Try
        End Function

        Private Sub ParseValidation(body As String, result As ValidationResult)
            ' An empty body gives PARSE_ERROR with IsValid still False. This path is also reached
            ' through HandleWebEx when an error response has no body.
            If String.IsNullOrEmpty(body) Then result.ErrorCode = "PARSE_ERROR" : Return

            ' The valid flag decides IsValid and the first ErrorCode. The checks below then
            ' overwrite ErrorCode from Keygen's own code, whichever value valid had.
            If ContainsBool(body, "valid", True) Then
                result.IsValid = True
                result.ErrorCode = "OK"
            Else
                result.IsValid = False
                result.ErrorCode = "INVALID"
            End If

            result.ValidationCode = ExtractStr(body, "code")
            result.LicenseId = ExtractId(body)
            result.Expiry = ExtractStr(body, "expiry")

            Dim code = result.ValidationCode
            ' For example, a body with valid false and code EXPIRED ends with IsValid False and
            ' ErrorCode EXPIRED. Codes outside these three groups leave OK or INVALID in place.
            If code = "EXPIRED" Then result.ErrorCode = "EXPIRED" : Return
            If code = "SUSPENDED" Then result.ErrorCode = "SUSPENDED" : Return
            If code = "FINGERPRINT_SCOPE_MISMATCH" OrElse code = "NO_MACHINES" OrElse code = "NO_MACHINE" Then
                ' fingerprint farklı veya machine kayıtlı değil → deneme/machine aktivasyon gerekli
                result.ErrorCode = "NO_MACHINE"
                Return
            End If
        End Sub

        Private Sub HandleWebEx(ex As WebException, result As ValidationResult)
            ' API_ERROR is the default and survives only when there is no response body to parse,
            ' or when reading it fails before ParseValidation runs.
            result.ErrorCode = "API_ERROR"
            Try
                Dim r = DirectCast(ex.Response, HttpWebResponse)
                If r IsNot Nothing Then
                    Using s = New StreamReader(r.GetResponseStream())
                        ' Parsing the error body lets Keygen's own code replace API_ERROR, for
                        ' example INVALID or NO_MACHINE for a rejected key.
                        ParseValidation(s.ReadToEnd(), result)
                    End Using
                Else
                    ' Timeouts, DNS failures and refused connections carry no response, so only
                    ' the exception text is kept.
                    result.ErrorMessage = ex.Message
                End If
            Catch
                result.ErrorMessage = ex.Message
            End Try
        End Sub

        Private Function IsInternetAvailable() As Boolean
            ' Two stages are used: a local adapter check first, then a DNS lookup of the Keygen
            ' host. Success means only that the name resolved. No connection is made, and the
            ' proxy host is not looked up.
            Try
                If Not NetworkInterface.GetIsNetworkAvailable() Then Return False
                Dim entry = Dns.GetHostEntry(New Uri(KEYGEN_API_URL).Host)
                Return entry.AddressList.Length > 0
            Catch
                ' Any resolution failure counts as offline, so callers return NO_INTERNET or False
                ' instead of attempting the request.
                Return False
            End Try
        End Function

        Private Function Esc(s As String) As String
            If String.IsNullOrEmpty(s) Then Return ""
            ' Backslashes are doubled before quotes are escaped. Reversing the order would double
            ' the backslash just added in front of each quote. For example, C:\x"y becomes
            ' C:\\x\"y. Carriage return, line feed and tab become \r, \n and \t, and any other
            ' control character below U+0020 (such as the NULs a crash leaves in a log) a \u escape.
            Return RegularExpressions.Regex.Replace(s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t"), "[\x00-\x1F]", Function(m) "\u" & AscW(m.Value).ToString("x4"))
        End Function

        ' ── JSON yardımcıları (PipeProtocol üzerinden) ──

        Private Function ExtractStr(json As String, key As String) As String
            Return PipeProtocol.ExtractValue(json, key)
        End Function

        Private Function ContainsBool(json As String, key As String, value As Boolean) As Boolean
            ' Every call site passes True, so this reduces to whether PipeProtocol.ExtractBool
            ' reports true for the key.
            Return PipeProtocol.ExtractBool(json, key) = value
        End Function

        ' Keygen JSON API response formatı:
        ' {"data":{"type":"validations","id":"xyz-123","attributes":...}}
        Private Function ExtractId(json As String) As String
            Return PipeProtocol.ExtractValue(json, "id")
        End Function

    End Class

End Namespace
