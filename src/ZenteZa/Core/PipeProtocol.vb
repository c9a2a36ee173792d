' Frames, parses, builds and signs the messages that pass over the named pipe. Reading goes
' through ReadMessage, which uses ReadExactly for the 4-byte length and then the body;
' DeserializeRequest then pulls each field with ExtractValue. ExtractValue and ExtractBool both
' find values with FindValueStart and SkipSpace, which scan the text and do not build a parse
' tree. Replies go the other way: SerializeResponse builds the JSON by hand and WriteMessage
' frames it. ComputeRequestHmac and ComputeResponseHmac sign only a few fields, with a key fetched
' from SecretManager on each call, and ConstantTimeEquals is there to compare their hex results.
Namespace ZenteZa.Core
''' <summary>
''' Named pipe mesaj protokolü. Bir mesaj = 4 byte uzunluk (BitConverter) + o kadar byte UTF-8 JSON.
''' İstekler ve yanıtlar düz (iç içe olmayan) JSON nesneleridir; istek ve yanıt HMAC-SHA256 ile
''' imzalanır (anahtar: SecretManager.GetPipeHmacKey()).
''' </summary>
Public Module PipeProtocol

    ''' <summary>İstemciden gelen istek. İstekte olmayan alan Nothing kalır.</summary>
    Public Class PipeRequest
        Public Property Action As String
        Public Property ModuleName As String
        Public Property LicenseKey As String
        Public Property Fingerprint As String
        ''' <summary>
        ''' Only action, module and nonce go into ComputeRequestHmac, so every other field here is
        ''' outside the signature.
        ''' </summary>
        Public Property Nonce As String
        Public Property Hmac As String
        Public Property AcadVer As String
        Public Property ModVer As String
        Public Property CoreVer As String
        Public Property BlkVer As String
        Public Property StdVer As String
        Public Property Email As String
        Public Property Password As String
        Public Property FullName As String
        Public Property LogContent As String
        Public Property ErrorMessage As String
    End Class

    ''' <summary>Servisin yanıtı. DaysLeft -1: bilinen bir bitiş tarihi yok.</summary>
    Public Class PipeResponse
        Public Property Success As Boolean = False
        Public Property IsValid As Boolean = False
        Public Property Status As String = ""
        Public Property ErrorMessage As String = ""
        Public Property LicenseType As String = ""
        Public Property DaysLeft As Integer = -1
        Public Property Expiry As String = ""
        Public Property CachedAt As String = ""
        Public Property LicenseKey As String = ""
        Public Property ServiceVersion As String = ""
        ''' <summary>
        ''' Set from ComputeResponseHmac over status, isValid and a nonce; the response has no nonce
        ''' field, so the receiver must supply the nonce it sent.
        ''' </summary>
        Public Property Hmac As String = ""
    End Class

    ' ══════════════════════════════════════════════
    ' ÇERÇEVELEME
    ' ══════════════════════════════════════════════

    ''' <summary>Bir mesaj okur; istemci mesaj tamamlanmadan kapatırsa Nothing döner.</summary>
    Public Function ReadMessage(stream As System.IO.Stream) As String
        ' The length comes from BitConverter in the platform's byte order, so both ends must use
        ' the same order. A length of 0 gives an empty array and so an empty string, not Nothing.
        Dim lenBytes = ReadExactly(stream, 4)
        If lenBytes Is Nothing Then Return Nothing
        Dim body = ReadExactly(stream, BitConverter.ToInt32(lenBytes, 0))
        If body Is Nothing Then Return Nothing
        Return System.Text.Encoding.UTF8.GetString(body)
    End Function

    ''' <summary>
    ''' Stream.Read may return fewer bytes than asked, so the loop keeps reading until count bytes
    ''' arrive. If Read returns 0 first, the stream has ended, and the partial message is dropped as
    ''' Nothing.
    ''' </summary>
    Private Function ReadExactly(stream As System.IO.Stream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset = 0
        While offset < count
            Dim n = stream.Read(buffer, offset, count - offset)
            If n <= 0 Then Return Nothing
            offset += n
        End While
        Return buffer
    End Function

    Public Sub WriteMessage(stream As System.IO.Stream, json As String)
        Dim body = System.Text.Encoding.UTF8.GetBytes(json)
        ' The prefix counts UTF-8 bytes, not characters: "ğ" is one character but two bytes, so
        ' its prefix is 2.
        stream.Write(BitConverter.GetBytes(body.Length), 0, 4)
        stream.Write(body, 0, body.Length)
        ' Flush pushes the whole frame out so the reader at the other end is not left waiting for
        ' buffered bytes.
        stream.Flush()
    End Sub

    ' ══════════════════════════════════════════════
    ' JSON
    ' ══════════════════════════════════════════════

    Public Function DeserializeRequest(json As String) As PipeRequest
        ' A key missing from the text leaves its property Nothing. The first match anywhere in the
        ' text is taken, even inside a nested object, and "module" maps to ModuleName.
        Return New PipeRequest With {
            .Action = ExtractValue(json, "action"),
            .ModuleName = ExtractValue(json, "module"),
            .LicenseKey = ExtractValue(json, "licenseKey"),
            .Fingerprint = ExtractValue(json, "fingerprint"),
            .Nonce = ExtractValue(json, "nonce"),
            .Hmac = ExtractValue(json, "hmac"),
            .AcadVer = ExtractValue(json, "acadVer"),
            .ModVer = ExtractValue(json, "modVer"),
            .CoreVer = ExtractValue(json, "coreVer"),
            .BlkVer = ExtractValue(json, "blkVer"),
            .StdVer = ExtractValue(json, "stdVer"),
            .Email = ExtractValue(json, "email"),
            .Password = ExtractValue(json, "password"),
            .FullName = ExtractValue(json, "fullName"),
            .LogContent = ExtractValue(json, "logContent"),
            .ErrorMessage = ExtractValue(json, "errorMessage")
        }
    End Function

    Public Function SerializeResponse(response As PipeResponse) As String
        Dim sb As New System.Text.StringBuilder("{")
        ' Every field is always written, in a fixed order. Booleans are bare true/false, DaysLeft
        ' is an unquoted number (so -1 stays -1), and each string goes through LicenseCache.Esc.
        sb.Append(String.Format("""success"":{0},""isValid"":{1},", If(response.Success, "true", "false"), If(response.IsValid, "true", "false")))
        sb.Append(String.Format("""status"":""{0}"",""errorMessage"":""{1}"",", LicenseCache.Esc(response.Status), LicenseCache.Esc(response.ErrorMessage)))
        sb.Append(String.Format("""licenseType"":""{0}"",""daysLeft"":{1},", LicenseCache.Esc(response.LicenseType), response.DaysLeft))
        sb.Append(String.Format("""expiry"":""{0}"",""cachedAt"":""{1}"",", LicenseCache.Esc(response.Expiry), LicenseCache.Esc(response.CachedAt)))
        sb.Append(String.Format("""licenseKey"":""{0}"",""serviceVersion"":""{1}"",", LicenseCache.Esc(response.LicenseKey), LicenseCache.Esc(response.ServiceVersion)))
        sb.Append(String.Format("""hmac"":""{0}""", LicenseCache.Esc(response.Hmac)))
        Return sb.Append("}").ToString()
    End Function

    ''' <summary>
    ''' Metindeki ilk "key" anahtarının değeri, hangi derinlikte olursa olsun. Metin değer
    ''' çözülmüş (unescape) döner, sayı ve true/false metni olduğu gibi; null ve olmayan anahtar Nothing.
    ''' </summary>
    Public Function ExtractValue(json As String, key As String) As String
        Dim i = FindValueStart(json, key)
        If i < 0 Then Return Nothing
        If json(i) = """"c Then
            Dim sb As New System.Text.StringBuilder()
            i += 1
            While i < json.Length AndAlso json(i) <> """"c
                If json(i) = "\"c AndAlso i + 1 < json.Length Then
                    i += 1
                    Select Case json(i)
                        Case "n"c : sb.Append(vbLf)
                        Case "r"c : sb.Append(vbCr)
                        Case "t"c : sb.Append(vbTab)
                        Case "b"c : sb.Append(ChrW(8))
                        Case "f"c : sb.Append(ChrW(12))
                        Case "u"c
                            sb.Append(ChrW(Convert.ToInt32(json.Substring(i + 1, 4), 16)))
                            i += 4
                        Case Else : sb.Append(json(i))
                    End Select
                Else
                    sb.Append(json(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End If
        ' A bare value ends at the first comma, closing brace, closing bracket, space, CR, LF or
        ' tab: "daysLeft":-1} gives "-1", and the token null gives Nothing.
        Dim endIdx = json.IndexOfAny(New Char() {","c, "}"c, "]"c, " "c, vbCr(0), vbLf(0), vbTab(0)}, i)
        If endIdx < 0 Then endIdx = json.Length
        Dim token = json.Substring(i, endIdx - i)
        Return If(token = "null", Nothing, token)
    End Function

    ''' <summary>Yalnızca değer yalın true ise True.</summary>
    Public Function ExtractBool(json As String, key As String) As Boolean
        Dim i = FindValueStart(json, key)
        ' Only the four characters at the value start are compared, so a quoted "true", True or 1
        ' all give False.
        Return i >= 0 AndAlso String.CompareOrdinal(json, i, "true", 0, 4) = 0
    End Function

    ''' <summary>İlk "key" + ':' eşleşmesinden sonra değerin başladığı yer; yoksa -1.</summary>
    Private Function FindValueStart(json As String, key As String) As Integer
        ' In {"module":"action","action":"ping"}, the first "action" is a value followed by a
        ' comma, so the search moves on to the second one, which is followed by a colon. A key
        ' followed by a colon and then only whitespace gives -1.
        If String.IsNullOrEmpty(json) Then Return -1
        Dim quoted = """" & key & """"
        Dim idx = json.IndexOf(quoted, StringComparison.Ordinal)
        While idx >= 0
            Dim i = SkipSpace(json, idx + quoted.Length)
            If i < json.Length AndAlso json(i) = ":"c Then
                i = SkipSpace(json, i + 1)
                Return If(i < json.Length, i, -1)
            End If
            idx = json.IndexOf(quoted, idx + 1, StringComparison.Ordinal)
        End While
        Return -1
    End Function

    ''' <summary>
    ''' Returns json.Length when only whitespace remains, which callers treat as no value.
    ''' </summary>
    Private Function SkipSpace(json As String, i As Integer) As Integer
        While i < json.Length AndAlso Char.IsWhiteSpace(json(i))
            i += 1
        End While
        Return i
    End Function

    ' ══════════════════════════════════════════════
    ' HMAC
    ' ══════════════════════════════════════════════

    Public Function ComputeRequestHmac(action As String, moduleName As String, nonce As String) As String
        ' Nothing becomes "", so an absent module and an empty module sign the same. For example,
        ' action getStatus with nonce n1 and no module signs "getStatus||n1".
        Return HmacHex(If(action, "") & "|" & If(moduleName, "") & "|" & If(nonce, ""))
    End Function

    Public Function ComputeResponseHmac(status As String, isValid As Boolean, nonce As String) As String
        ' isValid goes in as the lowercase text true or false, matching how SerializeResponse
        ' writes it.
        Return HmacHex(If(status, "") & "|" & If(isValid, "true", "false") & "|" & If(nonce, ""))
    End Function

    ''' <summary>
    ''' The key is fetched on every call. The 32-byte hash becomes 64 lowercase hex characters once
    ''' BitConverter's "AB-CD" dashes are removed.
    ''' </summary>
    Private Function HmacHex(message As String) As String
        Dim keyBytes = System.Text.Encoding.UTF8.GetBytes(SecretManager.GetPipeHmacKey())
        Using hmac As New System.Security.Cryptography.HMACSHA256(keyBytes)
            Dim hash = hmac.ComputeHash(System.Text.Encoding.UTF8.GetBytes(message))
            Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>Her karakteri karşılaştırır; ilk farkta durmaz.</summary>
    Public Function ConstantTimeEquals(a As String, b As String) As Boolean
        ' Nothing or a length difference returns at once. For equal lengths, every character pair
        ' is XORed into diff, so the loop always runs the full length wherever the first
        ' difference is.
        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return False
        Dim diff As Integer = 0
        For i = 0 To a.Length - 1
            diff = diff Or (AscW(a(i)) Xor AscW(b(i)))
        Next
        Return diff = 0
    End Function

End Module
End Namespace
