''' <summary>
''' The loops that keep the display talking to the host. Each runs while
''' ClsMELVORIX.bInfiniteLoopsEnabled, and a failed Invoke sets bForceHostReconnect for the
''' connection check loop.
''' </summary>
Public Class ClsInfiniteLoops

    Public Async Function SendHeartbeatLoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            ' The delay comes first, so the connection started just before has time to open.
            Await Task.Delay(ClsMELVORIX.iPollServerIntervalMilliseconds)
            Try
                Await ClsMELVORIX.ChatHub.Invoke("ClientHeartbeat", ClsMELVORIX.sClientID, ClsMELVORIX.sVersionNumber)
            Catch ex As Exception
                ClsMELVORIX.bForceHostReconnect = True
            End Try
        End While
    End Function

    Public Async Function GetHostVersionLoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            Await Task.Delay(ClsMELVORIX.tsVersionCheckDelay)
            Try
                ClsMELVORIX.sMELVORIXHostVersion = Await ClsMELVORIX.ChatHub.Invoke(Of String)("GetMELVORIXVersion")
            Catch ex As Exception
                ClsMELVORIX.bForceHostReconnect = True
            End Try
        End While
    End Function

    ''' <summary>
    ''' Reconnects when a reconnect was asked for, or when no host heartbeat came in the last
    ''' iSignalRConnectionCheckEverySeconds.
    ''' </summary>
    Public Async Function SignalRConnectionCheckLoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            Await Task.Delay(ClsMELVORIX.iSignalRConnectionCheckEverySeconds * 1000)
            If ClsMELVORIX.bForceHostReconnect OrElse ClsMELVORIX.dtHostHeartbeatLastRx.AddSeconds(ClsMELVORIX.iSignalRConnectionCheckEverySeconds) < Now Then
                ClsMELVORIX.bForceHostReconnect = False
                Dim hostComms As New ClsHostComms
                hostComms.SignalrServerConnect()
            End If
        End While
    End Function

End Class
