' Holds the shared state and startup routines of a WPF jackpot display client that talks to a
' SignalR host. Shared fields carry the saved settings, the jackpot levels, the animation and
' hot-seat flags and the connection timing that other code reads and writes. The instance methods
' make the local Images and Sounds folders, mirror media files from the host's web server by
' comparing file sizes, and load or recreate the settings XML. LoadSettings also builds a client
' ID and reads the version, and LoadInterfaceImages applies the downloaded files to the main
' window. The download routines read sSignalrServerHostname when they run, so they reach the saved
' host only if LoadSettings has finished first.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports Microsoft.AspNet.SignalR.Client

''' <summary>
''' Every member the routines share is Shared, so all instances of this class see one copy of the
''' settings and the jackpot state.
''' </summary>
Public Class ClsMELVORIX

    ''' <summary>
    ''' Only the eight fields from here through iOverrideAnimationSeconds are saved to
    ''' MELVORIXSettings.xml; the rest last only for the current run.
    ''' </summary>
    Public Shared sSignalrServerHostname As String = "10.7.77.253"
    ''' <summary>
    ''' LoadSettings reads this and the integer fields below as strings and converts them
    ''' implicitly. A non-numeric value raises an error and counts as a parse error.
    ''' </summary>
    Public Shared iPollServerIntervalMilliseconds As Integer = 5000
    ''' <summary>
    ''' Picks Images\Background{n}.png in LoadInterfaceImages. Only Background1 to Background12 are
    ''' fetched from the host.
    ''' </summary>
    Public Shared iBackgroundImageIndex As Integer = 2
    ''' <summary>
    ''' Picks Images\MainAnimation{n}.gif for the left pair of animation images. Zero leaves both
    ''' images empty, and only 1 and 2 are downloaded.
    ''' </summary>
    Public Shared iAnimationImageIndexLeft As Integer = 1
    Public Shared iAnimationImageIndexRight As Integer = 1
    Public Shared iLargeJackpotSoundIndex As Integer = 1
    Public Shared iHideMinimumBet As Integer = 0
    Public Shared iOverrideAnimationSeconds As Integer = 0

    ''' <summary>
    ''' LoadSettings sets this to the MAC address, the machine name and the user name, joined by
    ''' "|".
    ''' </summary>
    Public Shared sClientID As String = ""
    Public Shared bServerPromoted As Boolean = False

    Public Shared sVersionNumber As String = ""
    Public Shared sEncryptionKey As String = "ENCRYPTION_KEY_PLACEHOLDER"
    Public Shared bInfiniteLoopsEnabled As Boolean = True
    Public Shared ChatHub As IHubProxy
    Public Shared dtScreenshotsDeleted As DateTime = Now

    Public Shared iJackpotLevelCount As Integer = 0

    ''' <summary>
    ''' A VB array bound of 3 gives indices 0 to 3, so each of these arrays has four slots. The
    ''' bound of 2 on sJackpotAdditionalInfo gives three slots.
    ''' </summary>
    Public Shared sJackpotNames(3) As String
    Public Shared iJackpotValues(3) As Integer
    Public Shared iJackpotMinBet(3) As Integer
    Public Shared sJackpotAdditionalInfo(2) As String
    Public Shared dtJackpotIncrementAnimatedStarted(3) As DateTime
    Public Shared bJackpotStartAnimation As Boolean = False
    Public Shared decJackpotHitValue As Decimal = 0
    Public Shared iJackpotHitLevelNumber As Integer = 0
    ''' <summary>
    ''' Starts at a fixed moment in the past rather than at load time. Convert.ToDateTime parses the
    ''' ISO text.
    ''' </summary>
    Public Shared dtJackpotAnimationStarted As DateTime = Convert.ToDateTime("2000-01-01T00:00:00")
    Public Shared iJackpotAnimationSeconds As Integer = 20
    Public Shared bTestingJackpotAnimation As Boolean = False

    Public Shared iSaveScreenshotIntervalSeconds As Integer = 5

    Public Shared bHotSeatStartAnimation As Boolean = False
    Public Shared dtHotSeatAnimationStarted As DateTime = Convert.ToDateTime("2000-01-01T00:00:00")
    Public Shared iHotSeatAnimationSeconds As Integer = 30
    Public Shared sHotSeatSerialNumberTrim As String = ""
    Public Shared sHotSeatPlayerName As String = ""
    Public Shared sHotSeatFormattedAmount As String = ""

    Public Shared dtHostHeartbeatLastRx As DateTime = Convert.ToDateTime("2000-01-01T00:00:00")
    Public Shared iSignalRConnectionCheckEverySeconds As Integer = 35
    Public Shared bForceHostReconnect As Boolean = False

    Public Shared sPlaySound As String = ""

    Public Shared sLocalFileVersion As String = ""
    Public Shared sLocalFileDescription As String = ""
    Public Shared sMELVORIXHostVersion As String = ""
    ''' <summary>
    ''' Fifteen seconds, built from its hours, minutes and seconds parts.
    ''' </summary>
    Public Shared tsVersionCheckDelay As TimeSpan = New TimeSpan(0, 0, 15)
    Public Shared dtTimeStarted As DateTime = DateTime.Now

    ''' <summary>
    ''' Creates the Images and Sounds folders under the working directory, which the download
    ''' routines write into. The Settings folder is created separately by WriteSettings.
    ''' </summary>
    Public Sub CreateLocalFolders()
        Try
            Dim alLocalFolders As List(Of String) = New List(Of String)

            With alLocalFolders
                .Add("Images")
                .Add("Sounds")
            End With ' alLocalFolders

            Dim sLoopFolderName As String

            For Each sLoopFolderName In alLocalFolders
                Try
                    ' CreateDirectory does nothing when the folder already exists. Each folder has
                    ' its own Try, so a failure on one still lets the other be created.
                    IO.Directory.CreateDirectory(Environment.CurrentDirectory & "\" & sLoopFolderName)
                Catch ex As Exception

                End Try
            Next sLoopFolderName

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Keeps Images\ in step with the host by size alone. For each listed file it reads the host's
    ''' Content-Length and downloads only when that differs from the local length and is not zero.
    ''' Example: host 5120 bytes and no local file gives a local length of 0, so the file is
    ''' fetched. Host 5120 bytes and local 5120 bytes means the file is skipped, even if its content
    ''' changed. All errors are swallowed, so the caller gets no signal of a failure.
    ''' </summary>
    Public Sub GetImagesFromHost()
        Try
            Dim alImageList As List(Of String) = New List(Of String)

            ' SET THE IMAGE FILE LIST WE WILL GRAB FROM HOST 
            With alImageList
                .Add("LogoDrateRel.png")
                .Add("LogoCustom.png")
                .Add("JackpotHit.gif")
                .Add("Fireworks1.gif")
                .Add("Fireworks2.gif")
                .Add("MainAnimation1.gif")
                .Add("MainAnimation2.gif")
                .Add("IncrementAnimation.gif")
                .Add("Background1.png")
                .Add("Background2.png")
                .Add("Background3.png")
                .Add("Background4.png")
                .Add("Background5.png")
                .Add("Background6.png")
                .Add("Background7.png")
                .Add("Background8.png")
                .Add("Background9.png")
                .Add("Background10.png")
                .Add("Background11.png")
                .Add("Background12.png")
            End With ' alImageList

            Dim sLoopImageName As String
            ' This setting is process-wide and affects connections the process opens after it is
            ' set, not just this client.
            Net.ServicePointManager.DefaultConnectionLimit = 1000
            ' One WebClient is reused for every file. Its ResponseHeaders always describe the last
            ' request, which is why the size is read straight after the OpenRead for the same
            ' file.
            Dim wClient As New Net.WebClient

            For Each sLoopImageName In alImageList
                ' The response is opened only so ResponseHeaders carries the host's
                ' Content-Length, and closed at once. A failure here, such as a missing file on
                ' the host, skips only that file.
                Try
                    wClient.OpenRead("http://" & sSignalrServerHostname & "/images/melvorix/" & sLoopImageName).Close()
                Catch ex As Exception
                    Continue For
                End Try
                ' If the host sends no Content-Length, the lookup gives Nothing, Convert.ToInt64
                ' turns that into 0, and the test below skips the download.
                Dim lFileSizeHost As Int64 = Convert.ToInt64(wClient.ResponseHeaders("Content-Length"))
                Dim lFileSizeLocal As Long = 0
                Try
                    ' FileInfo.Length throws when the file does not exist. The Catch then leaves
                    ' lFileSizeLocal at 0, which forces a download whenever the host reports a
                    ' non-zero size.
                    Dim fiFileInfo = New IO.FileInfo(Environment.CurrentDirectory & "\Images\" & sLoopImageName)
                    lFileSizeLocal = fiFileInfo.Length
                Catch ex As Exception

                End Try

                ' Both sides of this VB And are always evaluated. The outcome matches a plain
                ' "sizes differ and the host size is not zero" test.
                If Not (lFileSizeHost = lFileSizeLocal) And Not (lFileSizeHost = 0) Then
                    Try
                        ' This is a second request for the whole file. WriteAllBytes replaces any
                        ' existing copy only after the download succeeds, so a failed download
                        ' keeps the old file.
                        Dim loByteArray As Byte() = wClient.DownloadData(New Uri("http://" & sSignalrServerHostname & "/images/melvorix/" & sLoopImageName))
                        IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Images\" & sLoopImageName, loByteArray)
                    Catch ex As Exception

                    End Try
                End If
            Next sLoopImageName

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same rules as GetImagesFromHost, for the Sounds folder and the /sounds/melvorix/ path.
    ''' </summary>
    Public Sub GetSoundsFromHost()
        Try
            Dim alSoundsList As List(Of String) = New List(Of String)

            ' SET THE SOUND FILE LIST WE WILL GRAB FROM HOST 
            With alSoundsList
                ' Only these five names are ever checked. Any other file under the host's sounds
                ' path is ignored.
                .Add("JackpotLarge1.mp3")
                .Add("JackpotLarge2.mp3")
                .Add("JackpotLarge3.mp3")
                .Add("HotSeat1.mp3")
                .Add("DingDingAplause.mp3")
            End With ' alSoundsList

            Dim sLoopSoundName As String
            ' The same process-wide connection limit is set again here, so this method works even
            ' if GetImagesFromHost never ran.
            Net.ServicePointManager.DefaultConnectionLimit = 1000
            Dim wClient As New Net.WebClient

            For Each sLoopSoundName In alSoundsList
                Try
                    wClient.OpenRead("http://" & sSignalrServerHostname & "/sounds/melvorix/" & sLoopSoundName).Close()
                Catch ex As Exception
                    Continue For
                End Try
                ' As with images, a missing Content-Length converts to 0 and the sound is not
                ' downloaded.
                Dim lFileSizeHost As Int64 = Convert.ToInt64(wClient.ResponseHeaders("Content-Length"))
                Dim lFileSizeLocal As Long = 0
                Try
                    Dim fiFileInfo = New IO.FileInfo(Environment.CurrentDirectory & "\Sounds\" & sLoopSoundName)
                    lFileSizeLocal = fiFileInfo.Length
                Catch ex As Exception

                End Try

                ' Example: host 48000 bytes and a truncated local copy of 30000 bytes differ, so
                ' the sound is fetched again and overwritten.
                If Not (lFileSizeHost = lFileSizeLocal) And Not (lFileSizeHost = 0) Then
                    Try
                        Dim loByteArray As Byte() = wClient.DownloadData(New Uri("http://" & sSignalrServerHostname & "/sounds/melvorix/" & sLoopSoundName))
                        IO.File.WriteAllBytes(Environment.CurrentDirectory & "\Sounds\" & sLoopSoundName, loByteArray)
                    Catch ex As Exception

                    End Try
                End If
            Next sLoopSoundName

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies the downloaded images to the main window and sizes the side animations. It uses the
    ''' current shared indices, so settings must be loaded before it runs. Dispatcher.Invoke runs
    ''' the work synchronously on the UI thread, and the caller waits for it. There is no Try here,
    ''' so an exception inside the lambda reaches the caller through Invoke.
    ''' </summary>
    Public Sub LoadInterfaceImages()

        ' The WPF controls below can be touched only from the thread that owns them, which is why
        ' the whole body is marshalled through the application's dispatcher.
        Dim dispatcher = System.Windows.Application.Current.Dispatcher
        dispatcher.Invoke(Sub()

                              ' SET BACKGROUND IMAGE 
                              Dim sBackgroundImage As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "Background" & iBackgroundImageIndex.ToString & ".png")
                              ' This requires the first open window of the application to be a
                              ' MainWindow. Otherwise TryCast gives Nothing and the next line
                              ' throws.
                              Dim wWindow1 As MainWindow = TryCast(Application.Current.Windows(0), MainWindow)
                              wWindow1.ImgBackground.Source = New Imaging.BitmapImage(New Uri(sBackgroundImage))

                              ' Each side animation is 100 pixels taller than the primary screen,
                              ' and its width is 0.6 of that height. Example: a 1080-pixel screen
                              ' gives a height of 1180 and a width of 708.
                              wWindow1.ImgMainAnimation1a.Height = SystemParameters.PrimaryScreenHeight + 100
                              wWindow1.ImgMainAnimation1b.Height = SystemParameters.PrimaryScreenHeight + 100
                              wWindow1.ImgMainAnimation2a.Height = SystemParameters.PrimaryScreenHeight + 100
                              wWindow1.ImgMainAnimation2b.Height = SystemParameters.PrimaryScreenHeight + 100
                              wWindow1.ImgMainAnimation1a.Width = wWindow1.ImgMainAnimation1a.Height * 0.6
                              wWindow1.ImgMainAnimation1b.Width = wWindow1.ImgMainAnimation1b.Height * 0.6
                              wWindow1.ImgMainAnimation2a.Width = wWindow1.ImgMainAnimation2a.Height * 0.6
                              wWindow1.ImgMainAnimation2b.Width = wWindow1.ImgMainAnimation2b.Height * 0.6

                              ' On a landscape screen, the second image of each pair is shifted
                              ' 100 pixels inward: 1b by a left margin and 2b by a right margin.
                              ' On a portrait or square screen, all four margins are zero.
                              If SystemParameters.PrimaryScreenHeight < SystemParameters.PrimaryScreenWidth Then
                                  Dim tOLTopMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  Dim tOLBottomMargin As Thickness = New Thickness(100, 0, 0, 0)
                                  Dim tORTopMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  Dim tORBottomMargin As Thickness = New Thickness(0, 0, 100, 0)
                                  wWindow1.ImgMainAnimation1a.Margin = tOLTopMargin
                                  wWindow1.ImgMainAnimation1b.Margin = tOLBottomMargin
                                  wWindow1.ImgMainAnimation2a.Margin = tORTopMargin
                                  wWindow1.ImgMainAnimation2b.Margin = tORBottomMargin
                              Else
                                  Dim tOLTopMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  Dim tOLBottomMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  Dim tORTopMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  Dim tORBottomMargin As Thickness = New Thickness(0, 0, 0, 0)
                                  wWindow1.ImgMainAnimation1a.Margin = tOLTopMargin
                                  wWindow1.ImgMainAnimation1b.Margin = tOLBottomMargin
                                  wWindow1.ImgMainAnimation2a.Margin = tORTopMargin
                                  wWindow1.ImgMainAnimation2b.Margin = tORBottomMargin
                              End If

                              ' Both images are cleared first, so an index of 0 leaves the left
                              ' side blank instead of showing an earlier GIF.
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(wWindow1.ImgMainAnimation1a, Nothing)
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(wWindow1.ImgMainAnimation1b, Nothing)
                              If iAnimationImageIndexLeft > 0 Then

                                  Dim sMainAnimation1Image As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "MainAnimation" & iAnimationImageIndexLeft.ToString & ".gif")
                                  WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                  wWindow1.ImgMainAnimation1a, New BitmapImage(New Uri(sMainAnimation1Image)))
                                  ' With index 1, the same GIF is shown in both 1a and 1b. The
                                  ' copy in 1b jumps to its middle frame, so the two copies run
                                  ' out of step. Example: 41 frames gives 20.5, and CInt rounds
                                  ' that to even, giving frame 20.
                                  If iAnimationImageIndexLeft = 1 Then
                                      ' SET TOP LEFT TO HALFWAY IMAGE
                                      WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                      wWindow1.ImgMainAnimation1b, New BitmapImage(New Uri(sMainAnimation1Image)))
                                      Dim wImageAnimationControl As WpfAnimatedGif.ImageAnimationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(wWindow1.ImgMainAnimation1b)
                                      Dim iFrameCounter As Integer = CInt(wImageAnimationControl.FrameCount / 2)
                                      wImageAnimationControl.GotoFrame(iFrameCounter)
                                      wImageAnimationControl.Play()
                                  Else
                                      ' With any other index, only 1a shows the GIF, started from
                                      ' its middle frame, and 1b stays empty.
                                      Dim wImageAnimationControl As WpfAnimatedGif.ImageAnimationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(wWindow1.ImgMainAnimation1a)
                                      Dim iFrameCounter As Integer = CInt(wImageAnimationControl.FrameCount / 2)
                                      wImageAnimationControl.GotoFrame(iFrameCounter)
                                      wImageAnimationControl.Play()
                                  End If

                                  ' SET MAIN ANIMATION IMAGE TO FOREVER
                                  WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(wWindow1.ImgMainAnimation1a, Windows.Media.Animation.RepeatBehavior.Forever)
                                  WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(wWindow1.ImgMainAnimation1b, Windows.Media.Animation.RepeatBehavior.Forever)
                              End If

                              ' The right pair follows the same clearing rule as the left.
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(wWindow1.ImgMainAnimation2a, Nothing)
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(wWindow1.ImgMainAnimation2b, Nothing)
                              If iAnimationImageIndexRight > 0 Then

                                  Dim sMainAnimation2Image As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "MainAnimation" & iAnimationImageIndexRight.ToString & ".gif")
                                  WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                      wWindow1.ImgMainAnimation2a, New BitmapImage(New Uri(sMainAnimation2Image)))
                                  ' With index 1, the right side mirrors the left, and 2b starts
                                  ' at the middle frame. Unlike the left side, any other index
                                  ' leaves 2a starting from its first frame.
                                  If iAnimationImageIndexRight = 1 Then
                                      ' SET BOTTOM RIGHT TO HALFWAY IMAGE
                                      WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                      wWindow1.ImgMainAnimation2b, New BitmapImage(New Uri(sMainAnimation2Image)))
                                      Dim wImageAnimationControl As WpfAnimatedGif.ImageAnimationController = WpfAnimatedGif.ImageBehavior.GetAnimationController(wWindow1.ImgMainAnimation2b)
                                      Dim iFrameCounter As Integer = CInt(wImageAnimationControl.FrameCount / 2)
                                      wImageAnimationControl.GotoFrame(iFrameCounter)
                                      wImageAnimationControl.Play()
                                  End If
                                  WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(
                                      wWindow1.ImgMainAnimation2a, Windows.Media.Animation.RepeatBehavior.Forever)
                                  WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(
                                      wWindow1.ImgMainAnimation2b, Windows.Media.Animation.RepeatBehavior.Forever)
                              End If

                              ' SET INCREMENT ANIMATION IMAGES LEVEL 1
                              Dim sIncrementAnimationImage As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "IncrementAnimation.gif")
                              ' SET INCREMENT ANIMATION IMAGE TO TWICE
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                  wWindow1.ImgIncrementAnimationLevel1, New BitmapImage(New Uri(sIncrementAnimationImage)))
                              ' RepeatBehavior(2) plays the increment GIF through twice and then
                              ' stops. All three levels share one file but get separate
                              ' BitmapImage instances.
                              WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(wWindow1.ImgIncrementAnimationLevel1, New System.Windows.Media.Animation.RepeatBehavior(2))

                              ' SET INCREMENT ANIMATION IMAGES LEVEL 2
                              ' SET INCREMENT ANIMATION IMAGE TO TWICE
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                  wWindow1.ImgIncrementAnimationLevel2, New BitmapImage(New Uri(sIncrementAnimationImage)))
                              WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(wWindow1.ImgIncrementAnimationLevel2, New System.Windows.Media.Animation.RepeatBehavior(2))

                              ' SET INCREMENT ANIMATION IMAGES LEVEL 3
                              ' SET INCREMENT ANIMATION IMAGE TO TWICE
                              WpfAnimatedGif.ImageBehavior.SetAnimatedSource(
                                  wWindow1.ImgIncrementAnimationLevel3, New BitmapImage(New Uri(sIncrementAnimationImage)))
                              WpfAnimatedGif.ImageBehavior.SetRepeatBehavior(wWindow1.ImgIncrementAnimationLevel3, New System.Windows.Media.Animation.RepeatBehavior(2))

                              ' SET DRATEREL LOGO IMAGE 
                              Dim sDrateRelLogoImage As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "LogoDrateRel.png")
                              ' The LogoDrateRel.png file is shown in the control named
                              ' ImgEasyBeltaroLogo.
                              wWindow1.ImgEasyBeltaroLogo.Source = New Imaging.BitmapImage(New Uri(sDrateRelLogoImage))

                              ' SET CUSTOM LOGO IMAGE 
                              Dim sCustomLogoImage As String = IO.Path.Combine(Environment.CurrentDirectory, "Images", "LogoCustom.png")
                              ' LogoCustom.png is one of the files fetched by GetImagesFromHost,
                              ' so it appears here only once that download has succeeded.
                              wWindow1.ImgCustomLogo.Source = New Imaging.BitmapImage(New Uri(sCustomLogoImage))

                          End Sub)
    End Sub

    ''' <summary>
    ''' Loads the eight saved fields from Settings\MELVORIXSettings.xml. Any problem with the file
    ''' causes a rewrite from the current values. It then builds sClientID and sVersionNumber. The
    ''' outer Try swallows every error, so a late failure can leave either of those as an empty
    ''' string.
    ''' </summary>
    Public Async Function LoadSettings() As Task
        Try
            Dim sMELVORIXSettingsFile As String = Environment.CurrentDirectory & "\Settings\MELVORIXSettings.xml"
            ' When there is no file, the defaults are written out, and the client ID is still
            ' built below.
            If Not IO.File.Exists(sMELVORIXSettingsFile) Then
                ' CREATE SETTINGS FILE 
                Await WriteSettings()
            Else
                Dim bSettingsParseError = False
                ' ReadElementString expects the elements in exactly this order. Each field has its
                ' own Try, so one bad field does not stop the fields after it from being
                ' attempted. Fields that fail keep their previous values.
                Using reader = New Xml.XmlTextReader(sMELVORIXSettingsFile)
                    ' DTD processing is prohibited, so a DOCTYPE in the file makes the first read
                    ' fail. That counts as a parse error.
                    reader.DtdProcessing = Xml.DtdProcessing.Prohibit
                    Try
                        reader.ReadStartElement("Settings")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        sSignalrServerHostname = reader.ReadElementString("sSignalrServerHostname")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        ' ReadElementString has already moved past the element before the
                        ' conversion runs. So a non-numeric value flags an error but still lets
                        ' the next element be read.
                        iPollServerIntervalMilliseconds = reader.ReadElementString("iPollServerIntervalMilliseconds")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iBackgroundImageIndex = reader.ReadElementString("iBackgroundImageIndex")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iAnimationImageIndexLeft = reader.ReadElementString("iAnimationImageIndexLeft")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iAnimationImageIndexRight = reader.ReadElementString("iAnimationImageIndexRight")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iLargeJackpotSoundIndex = reader.ReadElementString("iLargeJackpotSoundIndex")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iHideMinimumBet = reader.ReadElementString("iHideMinimumBet")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                    Try
                        iOverrideAnimationSeconds = reader.ReadElementString("iOverrideAnimationSeconds")
                    Catch ex As Exception
                        bSettingsParseError = True
                    End Try

                End Using
                ' The rewrite happens after the Using block has closed the reader, so the file is
                ' no longer held open when WriteSettings replaces it. The rewrite writes good
                ' values back and puts defaults in place of bad ones.
                If bSettingsParseError Then
                    Await WriteSettings()
                End If
            End If

            ' GET UNIQUE CLIENT ID
            Dim nics As Net.NetworkInformation.NetworkInterface() = Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            ' This takes the address of the first interface reported Up. If none is Up,
            ' FirstOrDefault gives Nothing, which concatenates as an empty string, so the ID then
            ' starts with "|".
            Dim sMac As String = (From nic In nics Where nic.OperationalStatus = Net.NetworkInformation.OperationalStatus.Up Select sPhysicalAddress = nic.GetPhysicalAddress().ToString()).FirstOrDefault()
            Dim sComputerName As String = System.Environment.MachineName
            Dim sLoggedOnUser As String = System.Environment.UserName
            ' The result looks like "MAC|MACHINENAME|username". It changes if the active
            ' interface, the machine name or the logged-on user changes.
            sClientID = sMac & "|" & sComputerName & "|" & sLoggedOnUser
            ' GET VERSION NUMBER OF THIS APPLICATION
            Dim fviFileVersionInfo = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location)
            ' FileVersion is read from the executing assembly's file, not from the assembly's own
            ' version attribute.
            sVersionNumber = fviFileVersionInfo.FileVersion

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Writes the eight saved fields to the settings file, in the same order LoadSettings reads
    ''' them. Changing the order or the names here without changing LoadSettings makes every later
    ''' load fail and rewrite the file. All errors are swallowed.
    ''' </summary>
    Public Async Function WriteSettings() As Task
        Try

            Dim sMELVORIXSettingsFile As String = Environment.CurrentDirectory & "\Settings\MELVORIXSettings.xml"
            Try
                ' CreateDirectory does nothing when the folder already exists. Without it,
                ' XmlWriter.Create would fail on a first run.
                IO.Directory.CreateDirectory(Environment.CurrentDirectory & "\Settings")
            Catch ex As Exception

            End Try

            Dim settings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings()
            ' Async must be True for the FlushAsync call below to be allowed on this writer.
            settings.Async = True
            settings.Indent = True
            settings.NewLineOnAttributes = True

            ' XmlWriter.Create overwrites any existing file. The closing Settings tag is written
            ' when the Using block disposes the writer, because disposal closes any open elements.
            Using xwSettingsWriter As Xml.XmlWriter = Xml.XmlWriter.Create(sMELVORIXSettingsFile, settings)

                xwSettingsWriter.WriteStartElement("Settings")

                xwSettingsWriter.WriteElementString("sSignalrServerHostname", sSignalrServerHostname)
                ' The integer fields are passed where strings are expected, and VB converts them
                ' implicitly to their decimal text, which LoadSettings parses back.
                xwSettingsWriter.WriteElementString("iPollServerIntervalMilliseconds", iPollServerIntervalMilliseconds)
                xwSettingsWriter.WriteElementString("iBackgroundImageIndex", iBackgroundImageIndex)
                xwSettingsWriter.WriteElementString("iAnimationImageIndexLeft", iAnimationImageIndexLeft)
                xwSettingsWriter.WriteElementString("iAnimationImageIndexRight", iAnimationImageIndexRight)
                xwSettingsWriter.WriteElementString("iLargeJackpotSoundIndex", iLargeJackpotSoundIndex)
                xwSettingsWriter.WriteElementString("iHideMinimumBet", iHideMinimumBet)
                xwSettingsWriter.WriteElementString("iOverrideAnimationSeconds", iOverrideAnimationSeconds)

                xwSettingsWriter.Flush()
                Await xwSettingsWriter.FlushAsync()
            End Using

        Catch ex As Exception

        End Try
    End Function

End Class
