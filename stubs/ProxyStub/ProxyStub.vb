' STAND-IN, not the real servers. A small working replacement for the two servers the service talks
' to and that can't be had here: the Apps Script proxy (trial, machine activation, metadata, error
' reports) and the Keygen API's validate-key. It is a licence server, so it refuses every licence:
' trials, machine activations and key validations are always refused. Metadata and error reports are
' really kept, in files of the data folder.
'
' Usage: mono ProxyStub.exe <port> <data folder> <shared secret>
'   proxy:  POST http://127.0.0.1:<port>/exec              (TRIAL_PROXY_URL)
'   Keygen: POST http://127.0.0.1:<port>/v1/accounts/<account>/licenses/actions/validate-key
'           (KEYGEN_API_URL = http://127.0.0.1:<port>)
Module ProxyStub

    Private _dataDir As String
    Private _secret As String
    Private ReadOnly Json As New JavaScriptSerializer()
    Private ReadOnly SignedTail As New System.Text.RegularExpressions.Regex(
        "^(.*),""ts"":""(\d+)"",""sig"":""([0-9a-f]+)""\}\s*$", System.Text.RegularExpressions.RegexOptions.Singleline)
    Private ReadOnly ValidateKeyPath As New System.Text.RegularExpressions.Regex(
        "^/v1/accounts/[^/]+/licenses/actions/validate-key$")

    Sub Main(args As String())
        If args.Length < 3 Then
            Console.Error.WriteLine("Usage: ProxyStub.exe <port> <data folder> <shared secret>")
            Environment.Exit(2)
        End If
        _dataDir = args(1)
        _secret = args(2)
        IO.Directory.CreateDirectory(_dataDir)

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"ProxyStub: http://127.0.0.1:{args(0)}/ (data: {_dataDir})")
        While True
            Dim ctx = listener.GetContext()
            Dim reply As String
            Dim status = 200
            Try
                Dim body As String
                Using reader As New IO.StreamReader(ctx.Request.InputStream, Text.Encoding.UTF8)
                    body = reader.ReadToEnd()
                End Using
                Dim path = ctx.Request.Url.AbsolutePath
                If ctx.Request.HttpMethod <> "POST" Then
                    status = 405 : reply = ErrorReply("METHOD_NOT_ALLOWED")
                ElseIf path = "/exec" Then
                    reply = HandleProxy(body)
                ElseIf ValidateKeyPath.IsMatch(path) Then
                    reply = Json.Serialize(New Dictionary(Of String, Object) From {
                        {"meta", New Dictionary(Of String, Object) From {
                            {"valid", False}, {"code", "NOT_FOUND"},
                            {"detail", "Lisans bulunamadı: bu sunucu hiçbir lisans tutmaz."}}}})
                Else
                    status = 404 : reply = ErrorReply("NOT_FOUND")
                End If
            Catch ex As Exception
                status = 500 : reply = ErrorReply("SERVER_ERROR", ex.Message)
            End Try
            Console.WriteLine($"{ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} -> {reply}")
            Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json"
            ctx.Response.ContentLength64 = bytes.Length
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>The proxy: signature check, then the request's action.</summary>
    Private Function HandleProxy(body As String) As String
        ' The client signs its JSON before adding ts and sig: the signed text is the body with its
        ' trailing ,"ts":"…","sig":"…"} replaced by }, followed by the ts digits.
        Dim m = SignedTail.Match(body)
        If Not m.Success OrElse m.Groups(3).Value <> HmacHex(m.Groups(1).Value & "}" & m.Groups(2).Value) Then
            Return ErrorReply("BAD_SIGNATURE")
        End If

        ' JSON.parse, as the Apps Script parses, rejects raw control characters inside strings;
        ' JavaScriptSerializer would let them through.
        If HasRawControlCharInString(body) Then Return ErrorReply("BAD_JSON", "JSON.parse: dizgede kaçışsız kontrol karakteri.")
        Dim req = Json.Deserialize(Of Dictionary(Of String, Object))(body)
        Dim action = If(req.ContainsKey("action"), CStr(req("action")), Nothing)
        Select Case action
            Case Nothing
                Return ErrorReply("TRIAL_REFUSED", "Deneme lisansı oluşturulamadı: bu sunucu lisans vermez.")
            Case "activateMachine"
                Return ErrorReply("ACTIVATION_REFUSED", "Makine aktive edilemedi: bu sunucu lisans vermez.")
            Case "updateMetadata"
                Return UpdateMetadata(req)
            Case "errorReport"
                Dim report As New Dictionary(Of String, Object) From {{"receivedAt", DateTime.UtcNow.ToString("O")}}
                For Each field In {"hostname", "user", "errorType", "errorMessage", "source", "logContent"}
                    report(field) = If(req.ContainsKey(field), req(field), "")
                Next
                IO.File.AppendAllText(IO.Path.Combine(_dataDir, "error_reports.jsonl"), Json.Serialize(report) & vbLf)
                Return Json.Serialize(New Dictionary(Of String, Object) From {{"success", True}})
            Case Else
                Return ErrorReply("UNKNOWN_ACTION")
        End Select
    End Function

    ''' <summary>
    ''' The record for the request's fingerprint and module takes the fields sent; it keeps its
    ''' machineId, and gets a new one when it has none.
    ''' </summary>
    Private Function UpdateMetadata(req As Dictionary(Of String, Object)) As String
        Dim file = IO.Path.Combine(_dataDir, "metadata.json")
        Dim records = If(IO.File.Exists(file),
            Json.Deserialize(Of Dictionary(Of String, Dictionary(Of String, Object)))(IO.File.ReadAllText(file)),
            New Dictionary(Of String, Dictionary(Of String, Object))())
        Dim id = $"{req("fingerprint")}|{req("module")}"
        If Not records.ContainsKey(id) Then records(id) = New Dictionary(Of String, Object)()
        Dim record = records(id)
        For Each kvp In req
            If kvp.Key = "action" OrElse kvp.Key = "ts" OrElse kvp.Key = "sig" Then Continue For
            If kvp.Key = "machineId" AndAlso String.IsNullOrEmpty(CStr(kvp.Value)) Then Continue For
            record(kvp.Key) = kvp.Value
        Next
        If Not record.ContainsKey("machineId") Then record("machineId") = Guid.NewGuid().ToString()
        IO.File.WriteAllText(file, Json.Serialize(records))
        Return Json.Serialize(New Dictionary(Of String, Object) From {{"success", True}, {"machineId", record("machineId")}})
    End Function

    Private Function ErrorReply(errorCode As String, Optional detail As String = Nothing) As String
        Dim d As New Dictionary(Of String, Object) From {{"success", False}, {"error", errorCode}}
        If detail IsNot Nothing Then d("detail") = detail
        Return Json.Serialize(d)
    End Function

    Private Function HasRawControlCharInString(body As String) As Boolean
        Dim inString = False
        For i = 0 To body.Length - 1
            If inString AndAlso body(i) = "\"c Then
                i += 1
            ElseIf body(i) = """"c Then
                inString = Not inString
            ElseIf inString AndAlso AscW(body(i)) < 32 Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Function HmacHex(message As String) As String
        Using hmac As New Security.Cryptography.HMACSHA256(Text.Encoding.UTF8.GetBytes(_secret))
            Return BitConverter.ToString(hmac.ComputeHash(Text.Encoding.UTF8.GetBytes(message))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

End Module
