' Jobs 4-8 and 13: an add-in's requests through the pipe "ZenteZa" to the running service.
Public Class PipeTests
    Implements IClassFixture(Of RunningService)

    ''' <summary>
    ''' Three components of the assembly version, compared with the serviceVersion each reply
    ''' carries.
    ''' </summary>
    Private ReadOnly Version As String = GetType(LicenseService).Assembly.GetName().Version.ToString(3)

    <Fact>
    Public Sub PingAnswersPongWithoutHmac()
        ' Exchange sends the raw JSON with no nonce or hmac, and ping still answers.
        Dim reply = Exchange("{""action"":""ping""}")
        Assert.Equal("PONG", reply("status"))
        Assert.Equal(Version, reply("serviceVersion"))
    End Sub

    <Fact>
    Public Sub GetStatusAnswersOkOrTheModulesCachedStatus()
        ' With no module, getStatus answers OK. With a module the cache does not know, it answers
        ' NO_LICENSE.
        Dim reply = Send("action", "getStatus")
        Assert.Equal("OK", reply("status"))
        Assert.Equal(Version, reply("serviceVersion"))
        Assert.Equal("NO_LICENSE", Send("action", "getStatus", "module", "ZzTestUnknown")("status"))
    End Sub

    <Fact>
    Public Sub CheckLicenseWithoutAnyKeyAnswersNoLicense()
        Dim reply = Send("action", "checkLicense", "module", "ZzTestNone")
        Assert.Equal("NO_LICENSE", reply("status"))
        Assert.False(CBool(reply("isValid")))
    End Sub

    <Fact>
    Public Sub CheckLicenseAnswersAFreshCacheAtOnceAndValidatesAStaleOne()
        ' The fresh module is answered from the cache. The stale one is validated again, and its
        ' key's signature fails.
        Assert.Equal("VALID", Send("action", "checkLicense", "module", "ZzTestFresh")("status"))
        Assert.Equal("SIGNATURE_INVALID", Send("action", "checkLicense", "module", "ZzTestStale")("status"))
    End Sub

    <Fact>
    Public Sub CheckLicenseValidatesTheRegistryKeyAndStoresTheVersions()
        ' The key is stored first, so checkLicense must read it from storage rather than from the
        ' cache.
        Assert.True(ZenteZa.Security.StorageManager.SaveLicenseKey("ZzTestReg", "key/made-up.sig"))
        Dim reply = Send("action", "checkLicense", "module", "ZzTestReg",
                         "acadVer", "2025", "modVer", "1.2.3", "coreVer", "1.0", "blkVer", "2.0", "stdVer", "3.0")
        Assert.False(CBool(reply("isValid")))
        Assert.Equal("SIGNATURE_INVALID", reply("status"))
        Assert.Equal("Lisans imzası geçersiz", reply("errorMessage"))
        Assert.Equal("key/made-up.sig", reply("licenseKey"))
        Dim saved As New LicenseCache("")
        saved.LoadFromDisk()
        Dim entry = saved.GetEntry("ZzTestReg")
        ' The versions sent are kept on the cache entry on disk: modVer as DllVer, coreVer as
        ' vCore, blkVer as vBlk and stdVer as vStd.
        Assert.Equal({"2025", "1.2.3", "1.0", "2.0", "3.0"}, {entry.AcadVer, entry.DllVer, entry.vCore, entry.vBlk, entry.vStd})
    End Sub

    <Fact>
    Public Sub RegisterKeyRefusesAMissingOrUnsignedKey()
        ' Without licenseKey the request stops at MISSING_PARAMS. An unsigned key is refused as
        ' INVALID and is not stored.
        Assert.Equal("MISSING_PARAMS", Send("action", "registerKey", "module", "ZzTestRegister")("status"))
        Dim reply = Send("action", "registerKey", "module", "ZzTestRegister", "licenseKey", "key/made-up.sig")
        Assert.False(CBool(reply("success")))
        Assert.Equal("INVALID", reply("status"))
        Assert.Null(ZenteZa.Security.StorageManager.LoadLicenseKey("ZzTestRegister"))
    End Sub

    <Fact>
    Public Sub ClearKeyRemovesTheKeyFromRegistryAndCache()
        ZenteZa.Security.StorageManager.SaveLicenseKey("ZzTestClear", "key/made-up.sig")
        ' The checkLicense call pulls the stored key into the cache, so clearKey has to remove it
        ' from both places.
        Assert.Equal("key/made-up.sig", Send("action", "checkLicense", "module", "ZzTestClear")("licenseKey"))
        Assert.Equal("CLEARED", Send("action", "clearKey", "module", "ZzTestClear")("status"))
        Assert.Null(ZenteZa.Security.StorageManager.LoadLicenseKey("ZzTestClear"))
        Assert.Equal("", Send("action", "getStatus", "module", "ZzTestClear")("licenseKey"))
        Dim saved As New LicenseCache("")
        saved.LoadFromDisk()
        Assert.Equal("", saved.GetEntry("ZzTestClear").LicenseKey)
    End Sub

    <Fact>
    Public Sub RequestsOtherThanPingNeedAValidHmac()
        Assert.Equal("HMAC_MISSING", Exchange("{""action"":""getStatus""}")("status"))
        ' The HMAC is computed with a different nonce than the n1 sent, so it does not match. The
        ' request before it, with no nonce or hmac, gets HMAC_MISSING instead.
        Dim wrongHmac = PipeProtocol.ComputeRequestHmac("getStatus", "", "another-nonce")
        Assert.Equal("HMAC_INVALID", Exchange("{""action"":""getStatus"",""nonce"":""n1"",""hmac"":""" & wrongHmac & """}")("status"))
        ' Send's request gets past the HMAC check and reaches action dispatch, which answers
        ' UNKNOWN_ACTION.
        Assert.Equal("UNKNOWN_ACTION", Send("action", "noSuchAction")("status"))
    End Sub

End Class
