Imports System
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

Namespace ZenteZa.Security

    ''' <summary>
    ''' Gerencia a persistência segura dos dados de licença.
    ''' 
    ''' Arquitetura de armazenamento:
    '''   - REGISTRY (HKCU): chave de licença cifrada com DPAPI (Data Protection API).
    '''     O DPAPI usa a chave de login do usuário do Windows.
    ''' </summary>
    Public Class StorageManager

        Private Const REGISTRY_ROOT As String = "Software\ElbeRel"
        Private Const VALUE_LICENSE_KEY As String = "LicenseKey"

        ' Entropy adicional para DPAPI
        Private Shared ReadOnly DPAPI_ENTROPY As Byte() =
            Encoding.UTF8.GetBytes("CHANGE_ME_DPAPI_ENTROPY")

        ' -----------------------------------------------------------------------
        ' Chave de Licença — DPAPI cifrada no Registry (HKCU)
        ' -----------------------------------------------------------------------

        ''' <summary>
        ''' Salva a chave de licença cifrada com DPAPI na hive HKCU.
        ''' </summary>
        Public Shared Function SaveLicenseKey(moduleName As String,
                                              licenseKey As String) As Boolean
            Try
                If String.IsNullOrWhiteSpace(moduleName) OrElse
                   String.IsNullOrWhiteSpace(licenseKey) Then Return False

                Dim rawBytes As Byte() = Encoding.UTF8.GetBytes(licenseKey)
                Dim encrypted As Byte() = ProtectedData.Protect(
                    rawBytes, DPAPI_ENTROPY, DataProtectionScope.CurrentUser)

                Dim encoded As String = Convert.ToBase64String(encrypted)
                Dim keyPath As String = $"{REGISTRY_ROOT}\{moduleName}"
                Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(keyPath)
                    key.SetValue(VALUE_LICENSE_KEY, encoded, RegistryValueKind.String)
                End Using
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Carrega e decifra a chave de licença salva.</summary>
        Public Shared Function LoadLicenseKey(moduleName As String) As String
            Try
                If String.IsNullOrWhiteSpace(moduleName) Then Return Nothing

                Dim keyPath As String = $"{REGISTRY_ROOT}\{moduleName}"
                Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath)
                    If key Is Nothing Then Return Nothing
                    Dim val As Object = key.GetValue(VALUE_LICENSE_KEY)
                    If val Is Nothing Then Return Nothing

                    Dim encrypted As Byte() = Convert.FromBase64String(val.ToString())
                    Dim rawBytes As Byte() = ProtectedData.Unprotect(
                        encrypted, DPAPI_ENTROPY, DataProtectionScope.CurrentUser)
                    Dim result As String = Encoding.UTF8.GetString(rawBytes)
                    Return If(String.IsNullOrWhiteSpace(result), Nothing, result)
                End Using
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>Remove a chave de licença das hives de registro.</summary>
        Public Shared Sub ClearLicenseKey(moduleName As String)
            If String.IsNullOrWhiteSpace(moduleName) Then Return

            Try
                Dim keyPath As String = $"{REGISTRY_ROOT}\{moduleName}"
                Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
                    key?.DeleteValue(VALUE_LICENSE_KEY, throwOnMissingValue:=False)
                End Using
            Catch
                ' best-effort
            End Try

            Try
                Dim sysKeyPath As String = $".DEFAULT\{REGISTRY_ROOT}\{moduleName}"
                Using key As RegistryKey = Registry.Users.OpenSubKey(sysKeyPath, True)
                    key?.DeleteValue(VALUE_LICENSE_KEY, throwOnMissingValue:=False)
                End Using
            Catch
                ' best-effort
            End Try
        End Sub

    End Class

End Namespace
