Option Strict On
Option Explicit On
Option Infer Off

Namespace ZenteZa.Core
    ''' <summary>
    ''' Keeps no fields, so every call depends on its argument alone and calls need no particular
    ''' order.
    ''' </summary>
    Public Module KeygenCodes
        ''' <summary>
        ''' Keygen API'sinden dönen İNGİLİZCE kod/constant'ları kullanıcıya
        ''' gösterilecek TÜRKÇE açıklamaya çevirir.
        ''' Yeni kod eklemek için sadece Select Case'e bir Case ekle.
        ''' Bilinmeyen kod aynen geri döner.
        ''' Kaynak: https://keygen.sh/docs/api/errors/
        ''' </summary>
        Public Function ToTurkish(ByVal code As String) As String
            ' Both Nothing and an empty string give an empty string, so the result is never
            ' Nothing. A string of only spaces is not caught here: it trims to an empty key,
            ' matches no Case and comes back from Case Else as the same spaces.
            If String.IsNullOrEmpty(code) Then Return ""
            ' The key is trimmed and upper-cased only for matching, so " expired " and "Expired"
            ' both reach "Lisans süresi dolmuş". The invariant culture matters on a Turkish
            ' system, where culture-aware upper-casing turns "i" into a dotted capital, so
            ' "invalid" would then fail to match INVALID.
            Select Case code.Trim().ToUpperInvariant()
                ' --- Lisans durumu / doğrulama sonucu ---
                Case "VALID" : Return "Geçerli"
                Case "SUSPENDED" : Return "Lisans askıya alınmış"
                Case "EXPIRED" : Return "Lisans süresi dolmuş"
                Case "OVERDUE" : Return "Check-in süresi gecikmiş"
                ' --- Makine / kullanım limitleri ---
                Case "NO_MACHINE" : Return "Lisans bu cihaza aktive edilmemiş (node-locked: 1 makine gerekir)"
                ' Each Case needs the whole key to be equal, so NO_MACHINE and NO_MACHINES never
                ' catch each other and the order between them does not matter.
                Case "NO_MACHINES" : Return "Lisansa hiç makine eklenmemiş (floating: en az 1 makine gerekir)"
                Case "TOO_MANY_MACHINES" : Return "Makine limiti aşıldı (lisanstaki cihaz sınırına ulaşıldı)"
                Case "TOO_MANY_CORES" : Return "Çekirdek (CPU) limiti aşıldı"
                Case "TOO_MUCH_MEMORY" : Return "Bellek limiti aşıldı"
                Case "TOO_MUCH_DISK" : Return "Disk limiti aşıldı"
                Case "TOO_MANY_PROCESSES" : Return "Süreç (process) limiti aşıldı"
                ' --- Fingerprint / bileşen ---
                Case "FINGERPRINT_SCOPE_REQUIRED" : Return "Cihaz parmak izi gönderilmedi (doğrulamada zorunlu)"
                Case "FINGERPRINT_SCOPE_MISMATCH" : Return "Bu cihazın parmak izi lisansla eşleşmiyor"
                Case "FINGERPRINT_SCOPE_EMPTY" : Return "Parmak izi boş/null gönderildi"
                Case "COMPONENTS_SCOPE_REQUIRED" : Return "Bileşen (component) bilgisi zorunlu"
                Case "COMPONENTS_SCOPE_MISMATCH" : Return "Cihaz bileşenleri eşleşmiyor"
                ' --- Heartbeat ---
                Case "HEARTBEAT_NOT_STARTED" : Return "Makine heartbeat başlatılmamış"
                Case "HEARTBEAT_DEAD" : Return "Makine heartbeat'i ölü (cihaz uzun süredir bağlanmadı)"
                ' --- Ban / kapsamlar ---
                Case "BANNED" : Return "Lisans sahibi yasaklanmış"
                Case "PRODUCT_SCOPE_REQUIRED" : Return "Ürün kapsamı zorunlu"
                Case "PRODUCT_SCOPE_MISMATCH" : Return "Lisans ürünü eşleşmiyor (yanlış modül anahtarı)"
                Case "POLICY_SCOPE_REQUIRED" : Return "Policy kapsamı zorunlu"
                Case "POLICY_SCOPE_MISMATCH" : Return "Lisans policy'si eşleşmiyor"
                Case "MACHINE_SCOPE_REQUIRED" : Return "Makine kapsamı zorunlu"
                Case "MACHINE_SCOPE_MISMATCH" : Return "Hiçbir makine kapsamla eşleşmiyor"
                Case "USER_SCOPE_REQUIRED" : Return "Kullanıcı kapsamı zorunlu"
                Case "USER_SCOPE_MISMATCH" : Return "Kullanıcı kapsamı eşleşmiyor"
                Case "ENTITLEMENTS_MISSING" : Return "Gerekli yetkilendirmeler (entitlements) eksik"
                Case "ENTITLEMENTS_SCOPE_EMPTY" : Return "Yetkilendirme kapsamı boş"
                Case "VERSION_SCOPE_REQUIRED" : Return "Sürüm kapsamı zorunlu"
                Case "VERSION_SCOPE_MISMATCH" : Return "Sürüm eşleşmiyor veya erişilemiyor"
                Case "CHECKSUM_SCOPE_MISMATCH" : Return "Checksum eşleşmiyor"
                ' --- Bağlantı / ortam / bizim kodlar ---
                Case "NO_INTERNET" : Return "İnternet bağlantısı yok"
                Case "API_ERROR" : Return "Keygen API hatası"
                Case "PROXY_ERROR" : Return "Proxy (GAS) hatası"
                Case "PARSE_ERROR" : Return "Sunucu yanıtı çözümlenemedi"
                Case "CACHE_EXPIRED" : Return "Çevrimdışı önbellek süresi doldu"
                Case "OFFLINE_EXPIRED" : Return "Çevrimdışı kullanım süresi doldu"
                Case "TIME_ANOMALY" : Return "Sistem saati tutarsız (saat geri alınmış olabilir)"
                ' --- Genel / yazılış sapmaları (detay döndüğümüz yerlerde) ---
                Case "SIGNATURE_INVALID" : Return "Lisans imzası geçersiz"
                Case "NO_LICENSE" : Return "Lisans bulunamadı"
                ' Likewise INVALID never falls into the VALID case above. Adding a code needs only
                ' a unique upper-case label, since Select Case takes the first matching Case and a
                ' repeated label would never be reached.
                Case "INVALID" : Return "Lisans geçersiz"
                ' Returns the caller's original string, not the trimmed upper-case key, so an
                ' unknown " foo_bar " comes back with its spaces and lower case intact.
                Case Else : Return code
            End Select
        End Function
    End Module
End Namespace
