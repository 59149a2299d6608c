Imports Microsoft.AspNet.SignalR.Client

''' <summary>
''' The display's side of the SignalR wire to the jackpot host. The handlers only set ClsMELVORIX's
''' Shared fields; MainWindow's one-second loop reads them.
''' </summary>
Public Class ClsHostComms

    Private Shared hubConnection As HubConnection

    ''' <summary>
    ''' Stops any earlier connection, then starts a new one to the "ChatHub" hub without waiting
    ''' for it, so the window is not blocked. A failed start shows up as a failed Invoke in
    ''' ClsInfiniteLoops, which asks for a reconnect.
    ''' </summary>
    Public Sub SignalrServerConnect()
        Try
            If hubConnection IsNot Nothing Then hubConnection.Stop()
        Catch ex As Exception

        End Try

        Try
            hubConnection = New HubConnection("http://" & ClsMELVORIX.sSignalrServerHostname & "/")
            ClsMELVORIX.ChatHub = hubConnection.CreateHubProxy("ChatHub")
            ClsMELVORIX.ChatHub.On(Of Boolean, Integer, String(), Integer(), Integer())("HostHeartbeat", AddressOf HostHeartbeat)
            ClsMELVORIX.ChatHub.On(Of Integer, Decimal, String, String, Boolean)("JackpotHit", AddressOf JackpotHit)
            ClsMELVORIX.ChatHub.On(Of String, String, String)("HotSeat", AddressOf HotSeat)
            hubConnection.Start()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The arrays hold levels 1 to iLevelCount in order, so entry 0 goes into index 1.
    ''' </summary>
    Private Sub HostHeartbeat(bPromoted As Boolean, iLevelCount As Integer, sNames() As String, iValues() As Integer, iMinBets() As Integer)
        ClsMELVORIX.dtHostHeartbeatLastRx = Now
        ClsMELVORIX.bServerPromoted = bPromoted
        ClsMELVORIX.iJackpotLevelCount = iLevelCount
        For iLevel As Integer = 1 To iLevelCount
            ClsMELVORIX.sJackpotNames(iLevel) = sNames(iLevel - 1)
            ClsMELVORIX.iJackpotValues(iLevel) = iValues(iLevel - 1)
            ClsMELVORIX.iJackpotMinBet(iLevel) = iMinBets(iLevel - 1)
        Next
    End Sub

    ''' <summary>
    ''' decValue is in dollars, not cents.
    ''' </summary>
    Private Sub JackpotHit(iLevel As Integer, decValue As Decimal, sSlot As String, sInfo As String, bTesting As Boolean)
        ClsMELVORIX.iJackpotHitLevelNumber = iLevel
        ClsMELVORIX.decJackpotHitValue = decValue
        ClsMELVORIX.sJackpotAdditionalInfo(1) = sSlot
        ClsMELVORIX.sJackpotAdditionalInfo(2) = sInfo
        ClsMELVORIX.bTestingJackpotAnimation = bTesting
        ClsMELVORIX.bJackpotStartAnimation = True
    End Sub

    Private Sub HotSeat(sSerialNumber As String, sPlayerName As String, sFormattedAmount As String)
        ClsMELVORIX.sHotSeatSerialNumberTrim = sSerialNumber.Trim()
        ClsMELVORIX.sHotSeatPlayerName = sPlayerName
        ClsMELVORIX.sHotSeatFormattedAmount = sFormattedAmount
        ClsMELVORIX.bHotSeatStartAnimation = True
    End Sub

End Class
