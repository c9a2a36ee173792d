' The on-device licence key check that every validation (jobs 6 and 7, console check and heartbeat)
' runs first, and the Turkish texts of its codes.
Public Class LicenseKeyTests

    ''' <summary>
    ''' Turns pairs of hex digits into bytes: "72" gives one byte of value 0x72.
    ''' </summary>
    Private Shared Function Hex(text As String) As Byte()
        Return Enumerable.Range(0, text.Length \ 2).Select(Function(i) Convert.ToByte(text.Substring(i * 2, 2), 16)).ToArray()
    End Function

    <Fact>
    Public Sub Ed25519VerifiesRfc8032TestTwoAndRejectsAnyChangedBit()
        Dim publicKey = Hex("3d4017c3e843895a92b70aa74d1b7ebc9c982ccf2ec4968cc0cd55f12af4660c")
        Dim message = Hex("72")
        Dim signature = Hex("92a009a9f0d4cab8720e820b5f642540a2b27b5416503f8fb3762223ebdb69da085ac1e43e15996e458f3613d0f11d8c387b2eaeb4302aeeb00d291612bb0c00")
        Assert.True(CapCore.Security.Crypto.Ed25519.Verify(signature, message, publicKey))
        ' Changing the message byte from 0x72 to 0x73 must fail.
        Assert.False(CapCore.Security.Crypto.Ed25519.Verify(signature, {CByte(&H73)}, publicKey))
        ' Flipping the low bit of byte 0 (in the R half of the 64-byte signature) and of byte 40
        ' (in the S half) must each fail.
        For Each index In {0, 40}
            Dim changed = CType(signature.Clone(), Byte())
            changed(index) = changed(index) Xor CByte(1)
            Assert.False(CapCore.Security.Crypto.Ed25519.Verify(changed, message, publicKey))
        Next
    End Sub

    <Fact>
    Public Sub ParseNamesWhatIsWrongWithAKey()
        ' Each malformed key gives its own ParseError: whitespace only counts as EMPTY, text
        ' without the key/ prefix is NOT_SIGNED, and a key with no dot-separated signature is
        ' NO_SIGNATURE.
        For Each c In {(" ", "EMPTY"), ("ABCD-1234", "NOT_SIGNED"), ("key/abc", "NO_SIGNATURE"),
                       ("key/abc.!!!", "BAD_ENCODING"), ("key/eyJsaWNlbnNlIjp7fX0.AAAA", "SIGNATURE_INVALID")}
            Dim parsed = CapCore.Security.KeygenSignedKey.Parse(c.Item1)
            Assert.False(parsed.IsSignatureValid)
            Assert.Equal(c.Item2, parsed.ParseError)
        Next
    End Sub

    <Fact>
    Public Sub ValidateLicenseRefusesABadSignatureBeforeAnyNetworkCall()
        ' The API URL points at an .invalid host, so a network call could not succeed. Getting
        ' SIGNATURE_INVALID anyway shows the check runs before any call.
        Environment.SetEnvironmentVariable("KEYGEN_API_URL", "http://nonexistent.invalid")
        Try
            Dim result = New KeygenClient().ValidateLicense("key/eyJsaWNlbnNlIjp7fX0.AAAA", "fp")
            Assert.False(result.IsValid)
            Assert.Equal("INVALID", result.ErrorCode)
            Assert.Equal("SIGNATURE_INVALID", result.ValidationCode)
            ' An empty key is refused with EMPTY_KEY before the signature check.
            Assert.Equal("EMPTY_KEY", New KeygenClient().ValidateLicense("", "fp").ErrorCode)
        Finally
            Environment.SetEnvironmentVariable("KEYGEN_API_URL", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub ToTurkishIgnoresCaseAndSpacesAndKeepsUnknownCodes()
        ' Known codes are matched after trimming and ignoring case. Unknown codes come back
        ' unchanged, spaces included, and Nothing gives "".
        Assert.Equal("Lisans süresi dolmuş", KeygenCodes.ToTurkish(" expired "))
        Assert.Equal("Lisans geçersiz", KeygenCodes.ToTurkish("Invalid"))
        Assert.Equal(" foo_bar ", KeygenCodes.ToTurkish(" foo_bar "))
        Assert.Equal("", KeygenCodes.ToTurkish(Nothing))
    End Sub

End Class
