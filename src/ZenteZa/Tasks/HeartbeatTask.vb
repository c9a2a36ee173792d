' Periodically writes the license cache to disk on a repeating timer. Start must be called to
' create and start the timer, and Stop halts and disposes it.
Imports System
Imports System.Timers
Imports ZenteZa.Core

Namespace ZenteZa.Tasks

    ''' <summary>
    ''' Gerencia os timers do serviço.
    ''' Mantém o timer de persistência do cache de licença.
    ''' </summary>
    Public Class HeartbeatTask

        Private ReadOnly _cache         As LicenseCache
        Private _persistTimer           As Timer
        ''' <summary>
        ''' 3,600,000 ms is 60 × 60 × 1000, or one hour. The first save happens one interval after
        ''' Start, not immediately.
        ''' </summary>
        Private Const PERSIST_INTERVAL_MS As Integer = 3600000  ' 1 hora

        Public Sub New(cache         As LicenseCache,
                       keygenClient  As KeygenClient,
                       fingerprint   As String)
            _cache = cache
        End Sub

        ' -----------------------------------------------------------------------
        Public Sub Start()
            _persistTimer           = New Timer(PERSIST_INTERVAL_MS)
            AddHandler _persistTimer.Elapsed, AddressOf OnPersistTick
            _persistTimer.AutoReset = True
            _persistTimer.Start()
        End Sub

        Public Sub [Stop]()
            ' The null-conditional calls make Stop harmless if Start was never called.
            _persistTimer?.Stop()
            _persistTimer?.Dispose()
        End Sub

        ' -----------------------------------------------------------------------
        Private Sub OnPersistTick(sender As Object, e As ElapsedEventArgs)
            Try
                ' Exceptions from SaveToDisk are swallowed so the repeating timer keeps running
                ' and the next tick tries again.
                _cache.SaveToDisk()
            Catch
            End Try
        End Sub

    End Class

End Namespace
