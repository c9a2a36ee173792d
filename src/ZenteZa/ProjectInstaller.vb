Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

Namespace ZenteZa
    ''' <summary>
    ''' Windows Service installer. InstallUtil ile kurulurken kullanılır.
    ''' </summary>
    <RunInstaller(True)>
    Public Class ProjectInstaller
        Inherits Installer

        Private WithEvents _serviceProcessInstaller As ServiceProcessInstaller
        Private WithEvents _serviceInstaller As ServiceInstaller

        Public Sub New()
            _serviceProcessInstaller = New ServiceProcessInstaller()
            ' LocalSystem runs the service under the system account, so the per-user AppData
            ' folder and DPAPI CurrentUser scope used by SecretManager belong to that account's
            ' profile.
            _serviceProcessInstaller.Account = ServiceAccount.LocalSystem

            _serviceInstaller = New ServiceInstaller()
            ' This must equal the ServiceName set in LicenseService, because the service control
            ' manager ties the installed entry to the running service by this name.
            _serviceInstaller.ServiceName = "ZenteZa"
            _serviceInstaller.DisplayName = "ElbeRel License Service"
            _serviceInstaller.Description = "ElbeRel AutoCAD eklentileri için lisans doğrulama servisi. Named Pipe üzerinden DLL'lere lisans bilgisi sağlar."
            ' Automatic start launches the service at boot without anyone logging on.
            _serviceInstaller.StartType = ServiceStartMode.Automatic

            ' Both installers are needed: the process installer sets the account, and the service
            ' installer registers the service itself.
            Installers.Add(_serviceProcessInstaller)
            Installers.Add(_serviceInstaller)
        End Sub
    End Class
End Namespace
