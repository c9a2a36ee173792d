Namespace ZenteZa.Security
    ''' <summary>
    ''' Bu makinenin parmak izi: işlemci kimliği, anakart ve BIOS seri numarası (WMI) ile makine adı,
    ''' "|" ile birleştirilip SHA-256 ile özetlenir (64 küçük harf hex). Okunamayan değer "" sayılır.
    ''' </summary>
    Public Class FingerprintGenerator

        Public Shared Function Generate() As String
            Dim parts As String() = {
                ZenteZa.Core.KeygenClient.GetWmiValue("SELECT ProcessorId FROM Win32_Processor", "ProcessorId"),
                ZenteZa.Core.KeygenClient.GetWmiValue("SELECT SerialNumber FROM Win32_BaseBoard", "SerialNumber"),
                ZenteZa.Core.KeygenClient.GetWmiValue("SELECT SerialNumber FROM Win32_BIOS", "SerialNumber"),
                Environment.MachineName
            }
            Using sha256 = System.Security.Cryptography.SHA256.Create()
                Dim hash = sha256.ComputeHash(System.Text.Encoding.UTF8.GetBytes(String.Join("|", parts)))
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Function

    End Class
End Namespace
