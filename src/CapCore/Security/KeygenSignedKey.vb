' Turns a license key string into a KeygenSignedKey result and checks its Ed25519 signature before
' reading anything from its contents. Parse is the only way to build an instance. It stops at the
' first failed step, puts a short code in ParseError and leaves the remaining properties at their
' defaults. Callers should therefore check ParseError or IsSignatureValid before using the id and
' expiry values. The ids are read by a small text scanner rather than a JSON library, and
' MatchesModule compares the product id against a fixed module table.
Option Strict On
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text
Imports CapCore.Security.Crypto

Namespace CapCore.Security
''' <summary>
''' Parses and verifies a 'key/{b64url(payload)}.{b64url(signature)}' license
''' key.
''' 
''' Verification, zero runtime HTTP calls:
'''   1. Decode both halves from base64url.
'''   2. Ed25519 verify(signature, message="key/" + payload, publicKey=embedded).
'''      The public key is a module-level constant — an attacker cannot forge
'''      a valid signature, so tampering with the payload is detectable on-device.
'''   3. Extract product.id, policy.id, license.id and license.expiry from the
'''      (now trustworthy) payload.
''' 
''' When the expiry field is missing, treat as no-expiry.
''' </summary>
Public NotInheritable Class KeygenSignedKey

    ' -----------------------------------------------------------------------
    '  Embedded Ed25519 public key (hex, uppercase or lowercase both accepted).
    ' -----------------------------------------------------------------------
    Private Const PUBLIC_KEY_HEX As String =
        "4ef967cd7a1972571ac9394075625505c54ab91b5cb35c3295d4e2dc4b66d821"

    ' -----------------------------------------------------------------------
    '  InternalModule -> Keygen product UUID
    ' -----------------------------------------------------------------------
    Private Shared ReadOnly MODULE_PRODUCTS As New Dictionary(Of String, String)(
        StringComparer.OrdinalIgnoreCase) From {
        {"CapMim", "PRODUCT_ID_CAPMIM"},
        {"CapTes", "PRODUCT_ID_CAPTES"},
        {"CapKal", "PRODUCT_ID_CAPKAL"},
        {"CapElk", "PRODUCT_ID_CAPELK"}
    }

    ''' <summary>
    ''' These defaults are what a caller sees after any early return from Parse, so a failed parse
    ''' always reads as unsigned, unexpired and with empty ids.
    ''' </summary>
    Public Property IsSignatureValid As Boolean = False
    Public Property Expiry As DateTime? = Nothing
    Public Property IsExpired As Boolean = False
    Public Property ProductId As String = ""
    Public Property PolicyId As String = ""
    Public Property LicenseId As String = ""
    ''' <summary>"" on parse success. Otherwise an error code.</summary>
    Public Property ParseError As String = ""

    ''' <summary>
    ''' Being private, the constructor leaves Parse as the only way to obtain an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ' -----------------------------------------------------------------------
    '  Static helpers
    ' -----------------------------------------------------------------------
    Public Shared Function ProductIdForModule(moduleName As String) As String
        If String.IsNullOrEmpty(moduleName) Then Return ""
        Dim out As String = ""
        ' The lookup ignores case, and on a miss it sets out to Nothing, which the next line turns
        ' into "".
        MODULE_PRODUCTS.TryGetValue(moduleName, out)
        Return If(out, "")
    End Function

    Public Function MatchesModule(moduleName As String) As Boolean
        Dim expected As String = ProductIdForModule(moduleName)
        ' A module with no entry in the table accepts any key, whatever its ProductId.
        If String.IsNullOrEmpty(expected) Then Return True
        Return String.Equals(expected, ProductId, StringComparison.OrdinalIgnoreCase)
    End Function

    ' -----------------------------------------------------------------------
    '  Main parse — verifies Ed25519 detached signature, REJECTS on mismatch
    ' -----------------------------------------------------------------------
    Public Shared Function Parse(licenseKey As String) As KeygenSignedKey
        Dim info As New KeygenSignedKey()

        If String.IsNullOrWhiteSpace(licenseKey) Then
            info.ParseError = "EMPTY"
            Return info
        End If

        Dim trimmed As String = licenseKey.Trim()
        If Not trimmed.StartsWith("key/", StringComparison.Ordinal) Then
            info.ParseError = "NOT_SIGNED"
            Return info
        End If

        ' The last dot is used as the split point because base64url text never contains a dot. A
        ' value below 4 can only be -1, meaning there is no dot at all.
        Dim dotIdx As Integer = trimmed.LastIndexOf("."c)
        If dotIdx < 4 Then
            info.ParseError = "NO_SIGNATURE"
            Return info
        End If

        ' For "key/abc.def", the dot is at index 7, so signingData is "key/abc", payloadStr is
        ' "abc" and the signature text is "def".
        Dim signingData As String = trimmed.Substring(0, dotIdx)
        Dim payloadStr As String = trimmed.Substring(4, dotIdx - 4)
        Dim signatureB64Url As String = trimmed.Substring(dotIdx + 1)

        ' ----- Decode --------------------------------------------------------
        Dim signature As Byte()
        Dim payloadBytes As Byte()
        ' Any exception from either decode, such as invalid characters or an impossible length, is
        ' reported as BAD_ENCODING.
        Try
            signature = FromBase64Url(signatureB64Url)
            payloadBytes = FromBase64Url(payloadStr)
        Catch
            info.ParseError = "BAD_ENCODING"
            Return info
        End Try

        ' ----- Verify Ed25519 — FAIL CLOSED ---------------------------------
        Dim publicKey() As Byte = HexToBytes(PUBLIC_KEY_HEX)
        ' The signed message is the still-encoded text including the "key/" prefix, not the
        ' decoded payload bytes.
        Dim messageBytes() As Byte = Encoding.UTF8.GetBytes(signingData)

        info.IsSignatureValid = Ed25519.Verify(signature, messageBytes, publicKey)
        If Not info.IsSignatureValid Then
            info.ParseError = "SIGNATURE_INVALID"
            Return info
        End If

        ' ----- Extract fields — signature has been verified by here ---------
        Dim payloadJson As String = Encoding.UTF8.GetString(payloadBytes)
        ' Each field that cannot be found comes back as "" rather than failing the parse.
        info.ProductId = ExtractNested(payloadJson, "product", "id")
        info.PolicyId = ExtractNested(payloadJson, "policy", "id")
        info.LicenseId = ExtractNested(payloadJson, "license", "id")

        Dim expiryStr As String = ExtractNested(payloadJson, "license", "expiry")
        If Not String.IsNullOrEmpty(expiryStr) Then
            Dim expiryDt As DateTime
            Dim styles As DateTimeStyles =
                DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal
            ' With these styles, a timestamp without an offset is taken as UTC and one with an
            ' offset is converted to UTC. If the text cannot be parsed, Expiry stays Nothing and
            ' IsExpired stays False, which is the same as having no expiry.
            If DateTime.TryParse(expiryStr, CultureInfo.InvariantCulture, styles, expiryDt) Then
                info.Expiry = expiryDt
                ' An expiry exactly equal to the current time already counts as expired.
                info.IsExpired = expiryDt <= DateTime.UtcNow
            End If
        End If

        Return info
    End Function

    ' -----------------------------------------------------------------------
    '  Encoding helpers
    ' -----------------------------------------------------------------------
    Private Shared Function FromBase64Url(s As String) As Byte()
        Dim b64 As String = s.Replace("-"c, "+"c).Replace("_"c, "/"c)
        ' The missing padding is restored from the length. For example, 22 characters give
        ' remainder 2 and become 24 with "==". Remainder 1 gets no padding, so FromBase64String
        ' throws and Parse reports BAD_ENCODING.
        Select Case b64.Length Mod 4
            Case 2 : b64 &= "=="
            Case 3 : b64 &= "="
        End Select
        Return Convert.FromBase64String(b64)
    End Function

    Private Shared Function HexToBytes(hex As String) As Byte()
        ' A 64-character string gives 32 bytes, and an odd trailing character is ignored. ToByte
        ' with base 16 accepts both letter cases.
        Dim n As Integer = hex.Length \ 2
        Dim out(n - 1) As Byte
        For i As Integer = 0 To n - 1
            out(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next
        Return out
    End Function

    ' -----------------------------------------------------------------------
    '  Tiny JSON nested extractor.
    ' -----------------------------------------------------------------------
    Private Shared Function ExtractNested(json As String,
                                          parent As String,
                                          child As String) As String
        Try
            ' The search is purely textual. It takes the first quoted occurrence of the parent
            ' name, then the first quoted child name anywhere after it, without checking object
            ' nesting.
            Dim parentIdx As Integer = json.IndexOf("""" & parent & """",
                                                    StringComparison.Ordinal)
            If parentIdx < 0 Then Return ""

            Dim searchKey As String = """" & child & """"
            Dim keyIdx As Integer = json.IndexOf(searchKey, parentIdx, StringComparison.Ordinal)
            If keyIdx < 0 Then Return ""

            Dim colonIdx As Integer = json.IndexOf(":"c, keyIdx + searchKey.Length)
            If colonIdx < 0 Then Return ""

            Dim valStart As Integer = colonIdx + 1
            ' Only plain spaces are skipped here, not tabs or newlines.
            While valStart < json.Length AndAlso json(valStart) = " "c
                valStart += 1
            End While
            If valStart >= json.Length Then Return ""

            If json(valStart) = """"c Then
                ' The value ends at the next quote, and escape sequences are not interpreted.
                Dim closeQuote As Integer = json.IndexOf(""""c, valStart + 1)
                If closeQuote < 0 Then Return ""
                Return json.Substring(valStart + 1, closeQuote - valStart - 1)
            End If

            ' An unquoted value runs to the next comma or closing brace. For example, "expiry":
            ' null yields "null", which DateTime.TryParse then rejects.
            Dim endIdx As Integer = json.IndexOfAny(New Char() {","c, "}"c}, valStart)
            If endIdx < 0 Then endIdx = json.Length
            Return json.Substring(valStart, endIdx - valStart).Trim()
        Catch
            ' Any unexpected failure while scanning is treated the same as a missing field.
            Return ""
        End Try
    End Function

End Class
End Namespace
