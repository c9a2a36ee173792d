' Starts the service either under the service host or, with --console, as an interactive loop. The
' loop reads one command per line from the console and passes it to the service until "exit" or
' the end of input, then stops the service.
Namespace ZenteZa
    ''' <summary>
    ''' Giriş noktası. "--console" ile console (debug) modunda çalışır; aksi halde servis olarak
    ''' (Windows'ta servis yöneticisi, Mono'da mono-service) başlatılır.
    ''' </summary>
    Module Program

        Sub Main(args As String())
            If args IsNot Nothing AndAlso args.Contains("--console") Then
                RunConsole()
            Else
                System.ServiceProcess.ServiceBase.Run(New LicenseService())
            End If
        End Sub

        Private Sub RunConsole()
            Dim service As New LicenseService()
            service.StartConsoleMode()
            PrintCommands()
            Do
                Dim line = Console.ReadLine()
                If line Is Nothing Then Exit Do
                ' Splitting into at most 2 parts keeps everything after the first space as the
                ' argument, so "check A B" passes "A B".
                Dim parts = line.Trim().Split(New Char() {" "c}, 2)
                Dim arg = If(parts.Length > 1, parts(1), "")
                ' An empty line or an unknown word falls through to Case Else and prints the
                ' command list again.
                Select Case parts(0).ToLowerInvariant()
                    Case "exit" : Exit Do
                    Case "dump" : service.DumpCache()
                    Case "heartbeat" : service.ForceHeartbeat()
                    Case "check" : service.CheckModuleLicense(arg)
                    Case "clear" : service.ClearModuleKey(arg)
                    Case Else : PrintCommands()
                End Select
            Loop
            ' Runs after both "exit" and end of input, so the service is stopped in either case.
            service.StopConsoleMode()
        End Sub

        Private Sub PrintCommands()
            Console.WriteLine("Komutlar:")
            Console.WriteLine("  dump             - cache içeriğini göster")
            Console.WriteLine("  heartbeat        - heartbeat'i elle tetikle")
            Console.WriteLine("  check <modül>    - modülün lisansını doğrula")
            Console.WriteLine("  clear <modül>    - modülün lisans bilgisini sil")
            Console.WriteLine("  exit             - çıkış")
        End Sub

    End Module
End Namespace
