Imports Xunit

''' <summary>
''' The host jobs through the program's own classes, against the host stand-in on a free loopback
''' port, with short intervals in the Shared fields the program reads.
''' </summary>
Public Class HostTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own port and host.
    ''' </summary>
    Private ReadOnly iPort As Integer
    ''' <summary>
    ''' Not ReadOnly: CheckLoopReconnectsToARestartedHost swaps in a new host, and Dispose stops the
    ''' current one.
    ''' </summary>
    Private host As JackpotHost.Host
    Private ReadOnly infiniteLoops As New ClsInfiniteLoops
    Private ReadOnly lstLoops As New List(Of Task)

    Public Sub New()
        ' Binding port 0 lets the system pick a free loopback port, which is released at once so
        ' Host can listen there.
        Dim tlListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        tlListener.Start()
        iPort = DirectCast(tlListener.LocalEndpoint, Net.IPEndPoint).Port
        tlListener.Stop()
        host = New JackpotHost.Host(iPort)
        ClsMELVORIX.sSignalrServerHostname = "127.0.0.1:" & iPort
        ' The ClsMELVORIX fields are Shared and outlive each test, so each one is reset here; the
        ' short intervals keep every wait inside WaitFor's 20 seconds.
        ClsMELVORIX.iPollServerIntervalMilliseconds = 100
        ClsMELVORIX.tsVersionCheckDelay = TimeSpan.FromMilliseconds(100)
        ClsMELVORIX.iSignalRConnectionCheckEverySeconds = 1
        ClsMELVORIX.bInfiniteLoopsEnabled = True
        ClsMELVORIX.bForceHostReconnect = False
        ' A time long past reads as stale to the check loop and comes before any start time it is
        ' compared against.
        ClsMELVORIX.dtHostHeartbeatLastRx = #1/1/2000#
        ClsMELVORIX.bServerPromoted = False
        ClsMELVORIX.iJackpotLevelCount = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each loop leaves its While after its current delay once the flag is cleared.
        ClsMELVORIX.bInfiniteLoopsEnabled = False
        Task.WaitAll(lstLoops.ToArray(), 20000)
        host.Stop()
    End Sub

    ''' <summary>
    ''' Polls every 50 ms and gives False after 20 seconds, so a test fails instead of hanging.
    ''' </summary>
    Private Shared Async Function WaitFor(bCondition As Func(Of Boolean)) As Task(Of Boolean)
        Dim swWatch As Stopwatch = Stopwatch.StartNew()
        While Not bCondition()
            If swWatch.Elapsed.TotalSeconds > 20 Then Return False
            Await Task.Delay(50)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Connects as MainWindow does, with the heartbeat loop running, and waits for a host
    ''' heartbeat from this test's host.
    ''' </summary>
    Private Async Function ConnectWithHeartbeats() As Task
        ' The path of a heartbeat: ClientHeartbeat goes up, the host queues HostHeartbeat for this
        ' connection, the next poll brings it down, and ClsHostComms stamps dtHostHeartbeatLastRx.
        Dim dtStart As DateTime = Now
        Call New ClsHostComms().SignalrServerConnect()
        lstLoops.Add(infiniteLoops.SendHeartbeatLoopTask())
        ' A heartbeat that the last test's connection had on its way can land just after dtStart.
        Assert.True(Await WaitFor(Function() ClsMELVORIX.dtHostHeartbeatLastRx > dtStart.AddSeconds(1)))
    End Function

    <Fact>
    Public Sub MediaIsFetchedWhenItsSizeDiffers()
        ' The download methods work in the current directory, so each run gets an empty temporary
        ' one.
        Dim sOldDirectory As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        Dim sHostMedia As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "media")
        ' The host lacks the first listed image and sound; the rest are fetched all the same.
        Dim sMissing() As String = {IO.Path.Combine(sHostMedia, "images", "LogoDrateRel.png"), IO.Path.Combine(sHostMedia, "sounds", "JackpotLarge1.mp3")}
        ' The bytes are read before deleting, so Finally can restore the media folder the host
        ' serves from.
        Dim bMissing()() As Byte = sMissing.Select(Function(s) IO.File.ReadAllBytes(s)).ToArray()
        Try
            Array.ForEach(sMissing, AddressOf IO.File.Delete)
            Dim clsDisplay As New ClsMELVORIX
            clsDisplay.CreateLocalFolders()
            ' Same length as the host's LogoCustom.png but all zeros; the last assert expects it
            ' kept, so a same-sized file is not fetched again.
            Dim bSameSize(IO.File.ReadAllBytes(IO.Path.Combine(sHostMedia, "images", "LogoCustom.png")).Length - 1) As Byte
            IO.File.WriteAllBytes(IO.Path.Combine("Images", "LogoCustom.png"), bSameSize)
            ' Its 1000 zero bytes are expected to be replaced by the host's copy.
            IO.File.WriteAllBytes(IO.Path.Combine("Images", "Background1.png"), New Byte(999) {})

            clsDisplay.GetImagesFromHost()
            clsDisplay.GetSoundsFromHost()

            For Each sFolder As String In {"images", "sounds"}
                ' Host names are read after the deletions, so equal listings also show that
                ' nothing was saved for the two files the host answers with 404.
                Dim sNames = IO.Directory.GetFiles(IO.Path.Combine(sHostMedia, sFolder)).Select(Function(s) IO.Path.GetFileName(s)).OrderBy(Function(s) s)
                Dim sLocal As String = If(sFolder = "images", "Images", "Sounds")
                Assert.Equal(sNames, IO.Directory.GetFiles(sLocal).Select(Function(s) IO.Path.GetFileName(s)).OrderBy(Function(s) s))
                For Each sName As String In sNames.Where(Function(s) s <> "LogoCustom.png")
                    Assert.Equal(IO.File.ReadAllBytes(IO.Path.Combine(sHostMedia, sFolder, sName)), IO.File.ReadAllBytes(IO.Path.Combine(sLocal, sName)))
                Next
            Next
            Assert.Equal(bSameSize, IO.File.ReadAllBytes(IO.Path.Combine("Images", "LogoCustom.png")))
        Finally
            ' The current directory moves off the temporary folder before that folder is deleted.
            IO.File.WriteAllBytes(sMissing(0), bMissing(0))
            IO.File.WriteAllBytes(sMissing(1), bMissing(1))
            Dim sTempDirectory As String = Environment.CurrentDirectory
            Environment.CurrentDirectory = sOldDirectory
            IO.Directory.Delete(sTempDirectory, True)
        End Try
    End Sub

    <Fact>
    Public Async Function HeartbeatsBringTheHostsLevels() As Task
        Await ConnectWithHeartbeats()
        Assert.False(ClsMELVORIX.bServerPromoted)
        Assert.Equal(0, ClsMELVORIX.iJackpotLevelCount)

        Assert.True(host.Command("promote"))
        Assert.True(host.Command("level Mighty 12345 200"))
        Assert.True(host.Command("level Mega 678 20"))
        ' Levels arrive only with the next HostHeartbeat, which carries all of them, so this waits
        ' for that one message.
        Assert.True(Await WaitFor(Function() ClsMELVORIX.iJackpotLevelCount = 2))

        Assert.True(ClsMELVORIX.bServerPromoted)
        Assert.Equal({"Mighty", "Mega"}, {ClsMELVORIX.sJackpotNames(1), ClsMELVORIX.sJackpotNames(2)})
        Assert.Equal({12345, 678}, {ClsMELVORIX.iJackpotValues(1), ClsMELVORIX.iJackpotValues(2)})
        Assert.Equal({200, 20}, {ClsMELVORIX.iJackpotMinBet(1), ClsMELVORIX.iJackpotMinBet(2)})
        Assert.True(ClsMELVORIX.dtHostHeartbeatLastRx > Now.AddSeconds(-5))
    End Function

    <Fact>
    Public Async Function JackpotHitSetsTheHitFields() As Task
        Await ConnectWithHeartbeats()
        ClsMELVORIX.bJackpotStartAnimation = False
        ClsMELVORIX.bTestingJackpotAnimation = True

        ' The words split on spaces: level 2, amount 1234.56 read invariantly, slot Slot12, then
        ' the rest rejoined as "Lucky player"; "hit" sends bTesting False, unlike the preset True.
        Assert.True(host.Command("hit 2 1234.56 Slot12 Lucky player"))
        Assert.True(Await WaitFor(Function() ClsMELVORIX.bJackpotStartAnimation))

        Assert.Equal(2, ClsMELVORIX.iJackpotHitLevelNumber)
        Assert.Equal(1234.56D, ClsMELVORIX.decJackpotHitValue)
        Assert.Equal("Slot12", ClsMELVORIX.sJackpotAdditionalInfo(1))
        Assert.Equal("Lucky player", ClsMELVORIX.sJackpotAdditionalInfo(2))
        Assert.False(ClsMELVORIX.bTestingJackpotAnimation)
    End Function

    <Fact>
    Public Async Function HotSeatSetsTheHotSeatFields() As Task
        Await ConnectWithHeartbeats()
        ClsMELVORIX.bHotSeatStartAnimation = False

        ' The host wants exactly four words, so no argument may contain a space.
        Assert.True(host.Command("hotseat SN0042(1) Alice $1,000.00"))
        Assert.True(Await WaitFor(Function() ClsMELVORIX.bHotSeatStartAnimation))

        Assert.Equal("SN0042(1)", ClsMELVORIX.sHotSeatSerialNumberTrim)
        Assert.Equal("Alice", ClsMELVORIX.sHotSeatPlayerName)
        Assert.Equal("$1,000.00", ClsMELVORIX.sHotSeatFormattedAmount)
    End Function

    <Fact>
    Public Async Function VersionLoopAsksTheHost() As Task
        Await ConnectWithHeartbeats()
        Assert.True(host.Command("version 9.8.7.6"))

        lstLoops.Add(infiniteLoops.GetHostVersionLoopTask())

        Assert.True(Await WaitFor(Function() ClsMELVORIX.sMELVORIXHostVersion = "9.8.7.6"))
    End Function

    <Fact>
    Public Async Function FailedHeartbeatAsksForAReconnect() As Task
        ' With the host stopped first, the connection never opens, so an Invoke throws and sets
        ' the flag.
        host.Stop()
        Call New ClsHostComms().SignalrServerConnect()
        lstLoops.Add(infiniteLoops.SendHeartbeatLoopTask())

        Assert.True(Await WaitFor(Function() ClsMELVORIX.bForceHostReconnect))
    End Function

    <Fact>
    Public Async Function CheckLoopReconnectsToARestartedHost() As Task
        Await ConnectWithHeartbeats()
        lstLoops.Add(infiniteLoops.SignalRConnectionCheckLoopTask())
        Dim ihpOldHub As Object = ClsMELVORIX.ChatHub

        host.Stop()
        ' Waits until the last heartbeat is over a second old, the staleness the check loop
        ' reconnects on.
        Assert.True(Await WaitFor(Function() ClsMELVORIX.dtHostHeartbeatLastRx < Now.AddSeconds(-1)))
        host = New JackpotHost.Host(iPort)
        Dim dtRestarted As DateTime = Now

        ' The new host has no record of the old connection token, so a heartbeat can now come only
        ' through a connection the check loop opened.
        Assert.True(Await WaitFor(Function() ClsMELVORIX.dtHostHeartbeatLastRx > dtRestarted))
        Assert.NotSame(ihpOldHub, ClsMELVORIX.ChatHub)
    End Function

End Class
