Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace ZenteZa.Core
    ''' <summary>
    ''' HMAC key'leri ve diğer secret'ları güvenli şekilde depolar.
    '''
    ''' İLK ÇALIŞTIRMADA:
    '''   - Seed değeri key olarak kullanılır
    '''   - DPAPI (Windows Data Protection API) ile şifrelenir
    '''   - %AppData%\ElbeRel\Host\.secrets\ altında gizli dosyada saklanır
    '''
    ''' SONRAKI ÇALIŞTIRMALARDA:
    '''   - Dosya DPAPI ile şifresi çözülür
    '''   - Key bellekte tutulur
    '''
    ''' DPAPI, key'i sadece aynı Windows kullanıcı hesabında decrypt edebilir.
    '''
    ''' KULLANIM:
    '''   Dim key As String = SecretManager.GetPipeHmacKey()
    '''   Dim key As String = SecretManager.GetGasHmacKey()
    ''' </summary>
    Public Class SecretManager

        ''' <summary>
        ''' Each key is kept in its own file under SecretsDir. If a name here changes, LoadOrCreate
        ''' will not find the old file and will write a fresh one from the seed.
        ''' </summary>
        Private Const PIPE_KEY_FILE As String = "pipe.key"
        Private Const GAS_KEY_FILE As String = "gas.key"

        ' Seed değerleri: İLK çalıştırmada key olarak bu değerler kaydedilir.
        ' Sonrasında key DPAPI dosyasından okunur.
        Private Const PIPE_SEED As String = "PIPE_HMAC_KEY_PLACEHOLDER"
        ''' <summary>
        ''' When no readable key file exists, LoadOrCreate protects this seed, writes it to the file
        ''' and returns it as the key, so the stored key equals the seed.
        ''' </summary>
        Private Const GAS_SEED As String = "GAS_HMAC_KEY_PLACEHOLDER"

        ' DPAPI Entropy: Ek güvenlik katmanı (aynı Windows user'da ise yine çözülür ama
        ' aynı kullanıcının başka uygulamaları key'i okuyamaz çünkü bu entropy'i bilmiyor)
        Private Shared ReadOnly PipeEntropy As Byte() = Encoding.UTF8.GetBytes("ElbeRel.Pipe.HMAC.2026")
        ''' <summary>
        ''' Protect and Unprotect must get the same entropy bytes. If these bytes change, existing
        ''' files throw on decryption and LoadOrCreate writes them again from the seed.
        ''' </summary>
        Private Shared ReadOnly GasEntropy As Byte() = Encoding.UTF8.GetBytes("ElbeRel.GAS.HMAC.2026")

        ' Bellekte cached
        Private Shared _pipeKey As String = Nothing
        ''' <summary>
        ''' Nothing means the key has not been loaded yet. Once set, a key is kept for the life of
        ''' the process and is never read from disk again.
        ''' </summary>
        Private Shared _gasKey As String = Nothing
        ''' <summary>
        ''' One lock guards both keys, so the pipe key and the GAS key are never loaded at the same
        ''' time.
        ''' </summary>
        Private Shared ReadOnly _lock As New Object()

        ''' <summary>
        ''' ApplicationData resolves for the account running the process. The service (LocalSystem)
        ''' and a console run by a logged-on user therefore use different folders and different
        ''' DPAPI user keys.
        ''' </summary>
        Private Shared ReadOnly SecretsDir As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
            "ElbeRel", "Host", ".secrets")

        ''' <summary>
        ''' Pipe HMAC key'ini döndürür. İlk çalıştırmada üretir ve saklar.
        ''' </summary>
        Public Shared Function GetPipeHmacKey() As String
            ' The unlocked check returns the cached key quickly. The second check inside SyncLock
            ' stops two threads that both saw Nothing from loading the file twice.
            If _pipeKey IsNot Nothing Then Return _pipeKey

            SyncLock _lock
                If _pipeKey Is Nothing Then
                    _pipeKey = LoadOrCreate(PIPE_KEY_FILE, PIPE_SEED, PipeEntropy)
                End If
            End SyncLock

            Return _pipeKey
        End Function

        ''' <summary>
        ''' GAS validate-license HMAC key'ini döndürür.
        ''' SECRET_SEED_GAS_HMAC Script Properties'e BU değer yazılmalı.
        ''' </summary>
        Public Shared Function GetGasHmacKey() As String
            If _gasKey IsNot Nothing Then Return _gasKey

            SyncLock _lock
                If _gasKey Is Nothing Then
                    _gasKey = LoadOrCreate(GAS_KEY_FILE, GAS_SEED, GasEntropy)
                End If
            End SyncLock

            Return _gasKey
        End Function

        ''' <summary>
        ''' DPAPI ile kaydedilmiş key'i okur. Yoksa yeni oluşturur.
        ''' </summary>
        Private Shared Function LoadOrCreate(fileName As String, seed As String, entropy As Byte()) As String
            Dim filePath As String = Path.Combine(SecretsDir, fileName)

            ' Dosya varsa: DPAPI ile decrypt et
            If File.Exists(filePath) Then
                Try
                    ' Decryption needs CurrentUser scope and the matching entropy. A file
                    ' protected by another account or with other entropy throws
                    ' CryptographicException here.
                    Dim decrypted As Byte() = ProtectedData.Unprotect(File.ReadAllBytes(filePath), entropy, DataProtectionScope.CurrentUser)
                    Dim key As String = Encoding.UTF8.GetString(decrypted)

                    ' An empty decrypted key is handled like an unreadable file: control falls
                    ' through and the file is created again.
                    If Not String.IsNullOrEmpty(key) Then
                        Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] SecretManager: {fileName} DPAPI'den okundu.")
                        Return key
                    End If
                Catch ex As CryptographicException
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] SecretManager: {fileName} çözülemedi, yeniden oluşturuluyor...")
                Catch ex As Exception
                    Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] SecretManager: {fileName} okuma hatası: {ex.Message}")
                End Try
            End If

            ' Dosya yok veya okunamıyor: Yeni oluştur
            Try
                ' CreateDirectory does nothing when the folder already exists, so no existence
                ' check is needed.
                Directory.CreateDirectory(SecretsDir)

                ' Seed değerini DPAPI ile şifrele ve kaydet
                Dim encrypted As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(seed), entropy, DataProtectionScope.CurrentUser)
                File.WriteAllBytes(filePath, encrypted)

                ' Gizli dosya olarak işaretle
                File.SetAttributes(filePath, FileAttributes.Hidden Or FileAttributes.System)

                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] SecretManager: {fileName} DPAPI ile oluşturuldu.")
                Return seed
            Catch ex As Exception
                Console.WriteLine($"[{DateTime.Now:HH:mm:ss}] SecretManager: {fileName} oluşturulamadı: {ex.Message}")
                ' The seed is returned even when the file cannot be written, so callers always get
                ' a non-empty key. Because the getters cache it, no further write is tried in this
                ' process.
                Return seed
            End Try
        End Function

    End Class
End Namespace
