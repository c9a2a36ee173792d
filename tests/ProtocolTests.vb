' PipeProtocol's rules that every pipe job rests on.
Public Class ProtocolTests

    <Fact>
    Public Sub ExtractValueReadsAKeygenShapedNestedReply()
        ' The module reply nests keys two levels deep and has spaces around one colon, so the
        ' asserts show that ExtractValue finds a key at any depth and accepts whitespace before
        ' the value. The string "id" also occurs as a value, but the key's value "lic-1" is the
        ' one returned.
        Dim json = "{""meta"":{""valid"":true,""code"" : ""VALID""},""data"":{""id"":""lic-1"",""type"":""id"",""attributes"":{""expiry"":null,""uses"":3}}}"
        Assert.True(PipeProtocol.ExtractBool(json, "valid"))
        Assert.Equal("VALID", PipeProtocol.ExtractValue(json, "code"))
        Assert.Equal("lic-1", PipeProtocol.ExtractValue(json, "id"))
        ' An unquoted number comes back as its text, "3".
        Assert.Equal("3", PipeProtocol.ExtractValue(json, "uses"))
        ' A JSON null reads as Nothing, the same as the absent key on the next line.
        Assert.Null(PipeProtocol.ExtractValue(json, "expiry"))
        Assert.Null(PipeProtocol.ExtractValue(json, "missing"))
        ' Only a bare true counts: the quoted string "true" makes ExtractBool return False.
        Assert.False(PipeProtocol.ExtractBool("{""valid"":""true""}", "valid"))
    End Sub

    <Fact>
    Public Sub EscapedQuoteAndBackslashSurviveSerializeResponse()
        ' In VB a doubled quote is one quote, so the text holds backslashes, quotes and non-ASCII
        ' letters, all of which must be escaped and unescaped to read back equal.
        Dim text = "C:\yol\""alıntı"" \\ son"
        Dim json = PipeProtocol.SerializeResponse(New PipeProtocol.PipeResponse With {.ErrorMessage = text, .Status = "X"})
        Assert.Equal(text, PipeProtocol.ExtractValue(json, "errorMessage"))
        ' DaysLeft was never set, and the reply still carries it, as -1.
        Assert.Equal("-1", PipeProtocol.ExtractValue(json, "daysLeft"))
        Assert.Equal("X", PipeProtocol.DeserializeRequest("{""action"":""X""}").Action)
        ' A field the request lacks comes back as Nothing.
        Assert.Null(PipeProtocol.DeserializeRequest("{""action"":""X""}").ErrorMessage)
    End Sub

    <Fact>
    Public Sub ReadMessageGivesNothingWhenTheStreamEndsEarly()
        Dim buffer As New MemoryStream()
        PipeProtocol.WriteMessage(buffer, "{""action"":""ping""}")
        Dim whole = buffer.ToArray()
        Assert.Equal("{""action"":""ping""}", PipeProtocol.ReadMessage(New MemoryStream(whole)))
        ' Dropping the last byte cuts the body short, and ReadMessage gives Nothing rather than a
        ' partial string.
        Assert.Null(PipeProtocol.ReadMessage(New MemoryStream(whole.Take(whole.Length - 1).ToArray())))
        Assert.Null(PipeProtocol.ReadMessage(New MemoryStream(whole.Take(2).ToArray())))
    End Sub

    <Fact>
    Public Sub RequestHmacChangesWithEachField()
        Dim baseline = PipeProtocol.ComputeRequestHmac("checkLicense", "CapElk", "n1")
        Assert.Matches("^[0-9a-f]{64}$", baseline)
        ' Each of action, module and nonce feeds the HMAC, so changing any one of them changes the
        ' digest.
        Assert.NotEqual(baseline, PipeProtocol.ComputeRequestHmac("getStatus", "CapElk", "n1"))
        Assert.NotEqual(baseline, PipeProtocol.ComputeRequestHmac("checkLicense", "CapTes", "n1"))
        Assert.NotEqual(baseline, PipeProtocol.ComputeRequestHmac("checkLicense", "CapElk", "n2"))
        Assert.True(PipeProtocol.ConstantTimeEquals(baseline, PipeProtocol.ComputeRequestHmac("checkLicense", "CapElk", "n1")))
        ' A length mismatch gives False, and Nothing on the next line also gives False rather than
        ' throwing.
        Assert.False(PipeProtocol.ConstantTimeEquals(baseline, baseline.Substring(1)))
        Assert.False(PipeProtocol.ConstantTimeEquals(Nothing, baseline))
    End Sub

End Class
