' LicenseCache's rules for job 14 (the encrypted, signed file) and for the statuses the pipe answers with.
Public Class LicenseCacheTests

    ''' <summary>
    ''' A cache holding one module whose entry has been marked valid by a successful validation.
    ''' </summary>
    Private Shared Function ValidCache() As LicenseCache
        Dim cache As New LicenseCache("")
        cache.RegisterKey("ZzTestA", "key/made-up.sig")
        cache.UpdateFromValidation("ZzTestA", New KeygenClient.ValidationResult With {.IsValid = True, .LicenseId = "lic-1"})
        Return cache
    End Function

    ''' <summary>
    ''' A new cache that reads its entries back from the file written by SaveToDisk.
    ''' </summary>
    Private Shared Function Loaded() As LicenseCache
        Dim cache As New LicenseCache("")
        cache.LoadFromDisk()
        Return cache
    End Function

    ''' <summary>
    ''' Builds a rewrite that moves the file's savedAt to now plus the given hours, in round-trip
    ''' "O" format.
    ''' </summary>
    Private Shared Function SavedAt(hoursFromNow As Double) As Func(Of String, String)
        Return Function(json) Text.RegularExpressions.Regex.Replace(json, """savedAt"":""[^""]*""",
            """savedAt"":""" & DateTime.UtcNow.AddHours(hoursFromNow).ToString("O") & """")
    End Function

    <Fact>
    Public Sub SavedEntriesLoadBackUnlessTheFileWasChanged()
        Using New CleanState()
            ValidCache().SaveToDisk()
            Dim entry = Loaded().GetEntry("ZzTestA")
            Assert.Equal({"VALID", "key/made-up.sig", "lic-1"}, {entry.Status, entry.LicenseKey, entry.LicenseId})
            Assert.True(entry.IsValid)

            ' The content is changed without re-signing it, and the load then keeps no module at
            ' all.
            RewriteCacheFile(Function(json) json.Replace("lic-1", "lic-2"), resign:=False)
            Assert.Equal(0, Loaded().ModuleCount)
        End Using
    End Sub

    <Fact>
    Public Sub AFileFromTheFutureIsDeletedAndTheEntriesCleared()
        Using New CleanState()
            ValidCache().SaveToDisk()
            ' Moving savedAt one hour into the future, even with a fresh signature, makes the load
            ' drop every entry, including the ZzTestB registered before loading, and delete the
            ' file.
            RewriteCacheFile(SavedAt(1), resign:=True)
            Dim cache As New LicenseCache("")
            cache.RegisterKey("ZzTestB", "key/other.sig")
            cache.LoadFromDisk()
            Assert.Equal(0, cache.ModuleCount)
            Assert.False(File.Exists(CacheFile))
        End Using
    End Sub

    <Fact>
    Public Sub AFileOlderThanADayTurnsValidIntoStaleCache()
        Using New CleanState()
            ValidCache().SaveToDisk()
            ' With savedAt 25 hours old, the entry loads as STALE_CACHE and is not valid.
            RewriteCacheFile(SavedAt(-25), resign:=True)
            Dim entry = Loaded().GetEntry("ZzTestA")
            Assert.Equal("STALE_CACHE", entry.Status)
            Assert.False(entry.IsValid)
        End Using
    End Sub

    <Fact>
    Public Sub BuildResponseExpiresASuccessOlderThanADay()
        Dim cache = ValidCache()
        Dim entry = cache.GetEntry("ZzTestA")
        ' 24 hours is the boundary: a success 23 hours ago still answers VALID, and one 25 hours
        ' ago answers CACHE_EXPIRED.
        entry.LastSuccessfulValidation = DateTime.UtcNow.AddHours(-23)
        Assert.Equal("VALID", cache.BuildResponse("ZzTestA").Status)
        entry.LastSuccessfulValidation = DateTime.UtcNow.AddHours(-25)
        Dim reply = cache.BuildResponse("ZzTestA")
        Assert.Equal("CACHE_EXPIRED", reply.Status)
        Assert.False(reply.IsValid)
        Assert.Equal("Çevrimdışı önbellek süresi doldu", reply.ErrorMessage)
    End Sub

    <Fact>
    Public Sub StaleAndOfflineLimitsAtTheirBounds()
        Dim cache = ValidCache()
        Dim entry = cache.GetEntry("ZzTestA")
        ' An unknown module counts as stale but not as past the offline limit. A module that has
        ' only been registered counts as both.
        Assert.True(cache.IsStale("ZzTestUnknown", 60))
        Assert.False(cache.IsOfflineLimitExceeded("ZzTestUnknown", 60))
        ' LastCheck is set in local time here, while LastSuccessfulValidation below is set in UTC.
        entry.LastCheck = DateTime.Now.AddMinutes(-59)
        Assert.False(cache.IsStale("ZzTestA", 60))
        entry.LastCheck = DateTime.Now.AddMinutes(-61)
        Assert.True(cache.IsStale("ZzTestA", 60))
        entry.LastSuccessfulValidation = DateTime.UtcNow.AddMinutes(-1439)
        Assert.False(cache.IsOfflineLimitExceeded("ZzTestA", 1440))
        entry.LastSuccessfulValidation = DateTime.UtcNow.AddMinutes(-1441)
        Assert.True(cache.IsOfflineLimitExceeded("ZzTestA", 1440))
        cache.RegisterKey("ZzTestNew", "key/made-up.sig")
        Assert.True(cache.IsStale("ZzTestNew", 60))
        Assert.True(cache.IsOfflineLimitExceeded("ZzTestNew", 1440))
    End Sub

    <Fact>
    Public Sub UpdateFromValidationCountsDaysLeft()
        Dim cache As New LicenseCache("")
        ' An expiry 36 hours ahead gives 2 days, so part days round up. One 2.5 days past gives 0,
        ' not a negative number, and an empty expiry gives -1.
        For Each c In {(DateTime.Now.AddHours(36).ToString("O"), 2), (DateTime.Now.AddDays(-2.5).ToString("O"), 0), ("", -1)}
            cache.UpdateFromValidation("ZzTestDays", New KeygenClient.ValidationResult With {.IsValid = True, .Expiry = c.Item1})
            Assert.Equal(c.Item2, cache.GetEntry("ZzTestDays").DaysLeft)
        Next
    End Sub

End Class
