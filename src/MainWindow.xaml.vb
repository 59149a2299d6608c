' Drives a full-screen jackpot display window. On load it prepares settings and local assets
' through ClsMELVORIX, connects host communications, and starts several loops that keep running
' while ClsMELVORIX.bInfiniteLoopsEnabled stays true. The window and the loops share state only
' through ClsMELVORIX's shared fields, and UpdateUI reads flags, values and timestamps from there
' once a second to choose between status text, the normal jackpot layout, or a jackpot-hit or
' hot-seat animation. The animation starters queue a sound name in ClsMELVORIX.sPlaySound, and
' PlaySoundLoopTask plays it and writes its length back as the jackpot animation duration, which
' UpdateUI and PositionUiElements compare with the recorded start time. A screenshot loop saves
' captures only while an animation is running and prunes old files, and a checkbox adds or removes
' a Startup-folder shortcut.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports WpfAnimatedGif

Class MainWindow
    Dim sComputerName As String = Environment.MachineName
    ''' <summary>
    ''' The machine name is joined to the assembly's code-base path with colons, slashes,
    ''' backslashes and spaces stripped out, which gives a file-name-safe identifier for each
    ''' machine and install location; Loaded and ChkStartup_Click both build the shortcut path from
    ''' it.
    ''' </summary>
    Dim sClientID As String = sComputerName & "-" & Assembly.GetExecutingAssembly.CodeBase.Replace(":", "").Replace("\", "").Replace("/", "").Replace(" ", "")
    ''' <summary>
    ''' This is the per-user Startup folder; Windows launches any shortcut placed here at sign-in.
    ''' </summary>
    Dim startupDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)

    ''' <summary>
    ''' Settings are awaited first so that the later steps and the loops started below see loaded
    ''' values. iSaveScreenshotIntervalSeconds is checked only once, here, so setting it to a
    ''' nonzero value later does not start the screenshot loop.
    ''' </summary>
    Private Async Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim clsSettings As New ClsMELVORIX
        Await clsSettings.LoadSettings()
        clsSettings.CreateLocalFolders()
        clsSettings.GetImagesFromHost()
        clsSettings.GetSoundsFromHost()
        clsSettings.LoadInterfaceImages()
        ' The info and hot-seat texts start hidden. Only the animation starters reveal them, and
        ' the normal branch of UpdateUI hides them again.
        lblInfo1.Visibility = Visibility.Collapsed
        lblInfo2.Visibility = Visibility.Collapsed
        txtInfoHotSeat.Visibility = Visibility.Collapsed
        txtInfoHotSeatInfo.Visibility = Visibility.Collapsed

        'https://stackoverflow.com/questions/499725/in-c-how-can-i-get-my-application-name-and-version
        Dim currentAssembly As Assembly = Assembly.GetExecutingAssembly()
        ' The file version and description go into shared fields that UpdateUI reads every second
        ' for the version bar, where the version is compared with the host's version string.
        Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(currentAssembly.Location)
        ClsMELVORIX.sLocalFileVersion = fvi.FileVersion
        ClsMELVORIX.sLocalFileDescription = fvi.FileDescription

        Dim hostComms As New ClsHostComms
        hostComms.SignalrServerConnect()

        Dim infiniteLoops As New ClsInfiniteLoops
        Dim tskSignalRConnectionCheck As Task = infiniteLoops.SignalRConnectionCheckLoopTask()
        Dim tskSendHeartbeat As Task = infiniteLoops.SendHeartbeatLoopTask()
        Dim tskGetHostVersion As Task = infiniteLoops.GetHostVersionLoopTask()

        ' These tasks are kept in locals but never awaited. Each loop awaits delays started on the
        ' window's thread, so its continuations resume there, and UpdateUI and the animation code
        ' can touch controls directly.
        Dim tskUpdateUI As Task = UpdateUILoopTask()
        Dim tskPlaySound As Task = PlaySoundLoopTask()
        If ClsMELVORIX.iSaveScreenshotIntervalSeconds > 0 Then
            Dim tskSaveScreenShot As Task = SaveScreenshotLoopTask()
        End If

        'https://www.codeproject.com/Articles/43394/How-to-Run-Applications-at-System-Startup-in-VB
        Try
            ' The checkbox shows whether a shortcut for this sClientID already exists. Any failure
            ' is ignored and leaves the box in its default state.
            ChkStartup.IsChecked = File.Exists(startupDir & "\" & sClientID & ".lnk")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub MainWindow_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        If e.Key = Key.Escape Then
            ' Escape shuts down the whole application, not just this window.
            Application.Current.Shutdown()
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the display about once a second until the shared enable flag is cleared. The flag
    ''' is checked only between ticks, so the loop stops after at most one more delay.
    ''' </summary>
    Public Async Function UpdateUILoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            UpdateUI()
            Await Task.Delay(1000)
        End While
    End Function

    ''' <summary>
    ''' Chooses what to show in priority order: no heartbeat yet, server not promoted, no jackpot
    ''' levels configured, then animations or the normal jackpot display. The whole body is inside
    ''' one Try with an empty Catch, so an exception skips the rest of this tick, status bars
    ''' included, and the next tick starts over.
    ''' </summary>
    Sub UpdateUI()
        Try
            ' Layout runs before any content change, so the window always matches the primary
            ' screen size. During a jackpot animation this call only resizes and leaves positions
            ' alone.
            PositionUiElements()

            ' Indexes 1 to 3 map to the three levels, and index 0 is unused. The elements stay
            ' False unless iJackpotLevelCount is 1, 2 or 3, so any other count collapses every
            ' level grid in the normal branch.
            Dim bJackpots(3) As Boolean

            ' A last-heartbeat time equal to this fixed sentinel means that none has arrived yet,
            ' which the status bar below also reports as No Heartbeats Yet.
            If ClsMELVORIX.dtHostHeartbeatLastRx = Convert.ToDateTime("2000-01-01T00:00:00") Then
                bJackpots(1) = False
                bJackpots(2) = False
                bJackpots(3) = False
                lblMightyValue.Content = "Connecting..."
                gridMightyName.Visibility = Visibility.Visible
                gridMightyValue.Visibility = Visibility.Visible
                gridMegaName.Visibility = Visibility.Collapsed
                gridMegaValue.Visibility = Visibility.Collapsed
                gridMiniName.Visibility = Visibility.Collapsed
                gridMiniValue.Visibility = Visibility.Collapsed


            ElseIf ClsMELVORIX.bServerPromoted = False Then
                bJackpots(1) = False
                bJackpots(2) = False
                bJackpots(3) = False
                lblMightyValue.Content = "Promote"
                gridMightyName.Visibility = Visibility.Visible
                gridMightyValue.Visibility = Visibility.Visible
                gridMegaName.Visibility = Visibility.Collapsed
                gridMegaValue.Visibility = Visibility.Collapsed
                gridMiniName.Visibility = Visibility.Collapsed
                gridMiniValue.Visibility = Visibility.Collapsed

            ElseIf ClsMELVORIX.iJackpotLevelCount = 0 Then
                bJackpots(1) = False
                bJackpots(2) = False
                bJackpots(3) = False
                lblMightyValue.Content = "Setup"
                gridMightyName.Visibility = Visibility.Visible
                gridMightyValue.Visibility = Visibility.Visible
                gridMegaName.Visibility = Visibility.Collapsed
                gridMegaValue.Visibility = Visibility.Collapsed
                gridMiniName.Visibility = Visibility.Collapsed
                gridMiniValue.Visibility = Visibility.Collapsed

            Else
                ' A pending jackpot hit wins over a pending hot seat. The hot-seat flag stays set,
                ' and because StartJackpotHitAnimation clears its own flag, the hot seat starts on
                ' the next tick.
                If ClsMELVORIX.bJackpotStartAnimation Then
                    StartJackpotHitAnimation()
                ElseIf ClsMELVORIX.bHotSeatStartAnimation Then
                    StartHotSeatAnimation()
                Else
                    ' The normal display comes back only after both animation windows (start time
                    ' plus duration in seconds) have passed. While either window is still open,
                    ' nothing in this block changes, so the animation layout stays on screen. For
                    ' example, a jackpot started at time T with 12 seconds keeps the animation
                    ' until T+12.
                    If ClsMELVORIX.dtJackpotAnimationStarted.AddSeconds(ClsMELVORIX.iJackpotAnimationSeconds) <= Now AndAlso
                        ClsMELVORIX.dtHotSeatAnimationStarted.AddSeconds(ClsMELVORIX.iHotSeatAnimationSeconds) <= Now Then

                        ' Clearing the animated sources stops the hit and fireworks GIFs before
                        ' the idle animations are shown again.
                        ImageBehavior.SetAnimatedSource(ImgJackpotHit, Nothing)
                        ImageBehavior.SetAnimatedSource(ImgFireworks1, Nothing)
                        ImageBehavior.SetAnimatedSource(ImgFireworks2, Nothing)
                        If ImgMainAnimation1a.Visibility <> Visibility.Visible Then ImgMainAnimation1a.Visibility = Visibility.Visible
                        If ImgMainAnimation1b.Visibility <> Visibility.Visible Then ImgMainAnimation1b.Visibility = Visibility.Visible
                        If ImgMainAnimation2a.Visibility <> Visibility.Visible Then ImgMainAnimation2a.Visibility = Visibility.Visible
                        If ImgMainAnimation2b.Visibility <> Visibility.Visible Then ImgMainAnimation2b.Visibility = Visibility.Visible

                        lblMightyName.Content = ClsMELVORIX.sJackpotNames(1)
                        lblMegaName.Content = ClsMELVORIX.sJackpotNames(2)
                        lblMiniName.Content = ClsMELVORIX.sJackpotNames(3)

                        ' The previous label texts are kept so that the increment animation below
                        ' plays only when a displayed value actually changes.
                        Dim sOldMighty As String = lblMightyValue.Content
                        Dim sOldMega As String = lblMegaValue.Content
                        Dim sOldMini As String = lblMiniValue.Content


                        ' Jackpot values are held in cents: 123456 becomes 1234.56 and shows as
                        ' 1,234.56.
                        lblMightyValue.Content = Format((ClsMELVORIX.iJackpotValues(1) / 100), "###,###,##0.00")
                        lblMegaValue.Content = Format((ClsMELVORIX.iJackpotValues(2) / 100), "###,###,##0.00")
                        lblMiniValue.Content = Format((ClsMELVORIX.iJackpotValues(3) / 100), "###,###,##0.00")

                        If sOldMighty <> lblMightyValue.Content Then
                            If ClsMELVORIX.dtJackpotIncrementAnimatedStarted(1).AddMilliseconds(2000) < Now Then 'update this at least 2 seconds after the last
                                ClsMELVORIX.dtJackpotIncrementAnimatedStarted(1) = Now
                                ' The increment GIF is rewound to its first frame and replayed, so
                                ' each accepted change shows the full animation from the start. A
                                ' change inside the 2-second window updates the number but does
                                ' not replay the GIF.
                                Dim controller1 = ImageBehavior.GetAnimationController(ImgIncrementAnimationLevel1)
                                controller1.GotoFrame(0)
                                controller1.Play()
                            End If
                        End If
                        If sOldMega <> lblMegaValue.Content Then
                            If ClsMELVORIX.dtJackpotIncrementAnimatedStarted(2).AddMilliseconds(2000) < Now Then 'update this at least 2 seconds after the last
                                ClsMELVORIX.dtJackpotIncrementAnimatedStarted(2) = Now
                                Dim controller2 = ImageBehavior.GetAnimationController(ImgIncrementAnimationLevel2)
                                controller2.GotoFrame(0)
                                controller2.Play()
                            End If
                        End If
                        If sOldMini <> lblMiniValue.Content Then
                            If ClsMELVORIX.dtJackpotIncrementAnimatedStarted(3).AddMilliseconds(2000) < Now Then 'update this at least 2 seconds after the last
                                ClsMELVORIX.dtJackpotIncrementAnimatedStarted(3) = Now
                                Dim controller3 = ImageBehavior.GetAnimationController(ImgIncrementAnimationLevel3)
                                controller3.GotoFrame(0)
                                controller3.Play()
                            End If
                        End If


                        ' A setting of 1 hides all three minimum-bet labels, and any other value
                        ' shows them.
                        If ClsMELVORIX.iHideMinimumBet = 1 Then
                            lblMightyDollar.Visibility = Visibility.Collapsed
                            lblMegaDollar.Visibility = Visibility.Collapsed
                            lblMiniDollar.Visibility = Visibility.Collapsed
                        Else
                            'only show decimals if there are some - else go without
                            If (ClsMELVORIX.iJackpotMinBet(1) / 100) = CInt((ClsMELVORIX.iJackpotMinBet(1) / 100)) Then
                                ' Minimum bets are in cents, and the whole-dollar test compares
                                ' the value with its CInt rounding. For example, 500 gives 5 = 5
                                ' and shows $5, while 250 gives 2.5 against CInt's 2 and shows
                                ' $2.50.
                                lblMightyDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(1) / 100), "$###,###,##0")
                            Else
                                lblMightyDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(1) / 100), "$###,###,##0.00")
                            End If
                            If (ClsMELVORIX.iJackpotMinBet(2) / 100) = CInt((ClsMELVORIX.iJackpotMinBet(2) / 100)) Then
                                lblMegaDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(2) / 100), "$###,###,##0")
                            Else
                                lblMegaDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(2) / 100), "$###,###,##0.00")
                            End If
                            If (ClsMELVORIX.iJackpotMinBet(3) / 100) = CInt((ClsMELVORIX.iJackpotMinBet(3) / 100)) Then
                                lblMiniDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(3) / 100), "$###,###,##0")
                            Else
                                lblMiniDollar.Content = Format((ClsMELVORIX.iJackpotMinBet(3) / 100), "$###,###,##0.00")
                            End If
                        End If

                        'the above needs the jackpot min bets from the host
                        'the below changes name/text based on how many jackpot are currently being used
                        If ClsMELVORIX.iJackpotLevelCount = 1 Then
                            bJackpots(1) = True
                            bJackpots(2) = False
                            bJackpots(3) = False
                        ElseIf ClsMELVORIX.iJackpotLevelCount = 2 Then
                            bJackpots(1) = True
                            bJackpots(2) = True
                            bJackpots(3) = False
                        ElseIf ClsMELVORIX.iJackpotLevelCount = 3 Then
                            bJackpots(1) = True
                            bJackpots(2) = True
                            bJackpots(3) = True
                        End If


                        ' Mighty, Mega and Mini correspond to levels 1, 2 and 3. Each name grid
                        ' and value grid pair is shown or collapsed together, based on the flags
                        ' set above.
                        gridMightyName.Visibility = IIf(bJackpots(1), Visibility.Visible, Visibility.Collapsed)
                        gridMightyValue.Visibility = IIf(bJackpots(1), Visibility.Visible, Visibility.Collapsed)
                        gridMegaName.Visibility = IIf(bJackpots(2), Visibility.Visible, Visibility.Collapsed)
                        gridMegaValue.Visibility = IIf(bJackpots(2), Visibility.Visible, Visibility.Collapsed)
                        gridMiniName.Visibility = IIf(bJackpots(3), Visibility.Visible, Visibility.Collapsed)
                        gridMiniValue.Visibility = IIf(bJackpots(3), Visibility.Visible, Visibility.Collapsed)

                        ' Info and hot-seat text left over from the last animation is hidden once
                        ' the normal display returns.
                        lblInfo1.Visibility = Visibility.Collapsed
                        lblInfo2.Visibility = Visibility.Collapsed
                        txtInfoHotSeat.Visibility = Visibility.Collapsed
                        txtInfoHotSeatInfo.Visibility = Visibility.Collapsed

                    End If
                End If
            End If

            'status update
            Dim gradientStopBrush1 As New LinearGradientBrush
            ' Each status rectangle is filled with a gradient that runs from white to a second
            ' colour. The second stop's colour encodes the state: red for a problem, dark green
            ' for OK.
            Dim gradientStop1 As New GradientStop
            Dim gradientStop2 As New GradientStop
            gradientStop1.Offset = 0.0
            gradientStop2.Offset = 1.0
            gradientStop1.Color = Colors.White
            gradientStopBrush1 = New LinearGradientBrush() 'have to create the brush again outside and inside otherwise rectangle.fill shows the last one defined which can be the normal status
            gradientStop1 = New GradientStop 'have to create the gradientstops again outside and inside otherwise the colour of one is used for both...doh
            gradientStop2 = New GradientStop
            gradientStop1.Offset = 0.0
            gradientStop2.Offset = 1.0
            gradientStop1.Color = Colors.White

            ' A heartbeat counts as late once three poll intervals have passed without one; with a
            ' 5000 ms interval, that is 15 seconds. The sentinel time is long past, so it always
            ' lands here and is reported by its own text.
            If ClsMELVORIX.dtHostHeartbeatLastRx.AddMilliseconds(ClsMELVORIX.iPollServerIntervalMilliseconds * 3) < Now Then
                If ClsMELVORIX.dtHostHeartbeatLastRx = Convert.ToDateTime("2000-01-01T00:00:00") Then
                    LblStatusHeartbeat.Text = "No Heartbeats Yet"
                Else
                    LblStatusHeartbeat.Text = "Late Heartbeat " & ClsMELVORIX.dtHostHeartbeatLastRx
                End If
                gradientStop2.Color = Colors.Red
            Else
                ' When the heartbeat is on time, the label shows the last heartbeat time and the
                ' bar turns green.
                LblStatusHeartbeat.Text = ClsMELVORIX.dtHostHeartbeatLastRx
                gradientStop2.Color = Colors.DarkGreen
            End If
            gradientStopBrush1.GradientStops.Add(gradientStop1)
            gradientStopBrush1.GradientStops.Add(gradientStop2)
            rectStatusHeartbeat.Fill = gradientStopBrush1

            gradientStopBrush1 = New LinearGradientBrush() 'have to create the brush again outside and inside otherwise rectangle.fill shows the last one defined which can be the normal status
            gradientStop1 = New GradientStop 'have to create the gradientstops again outside and inside otherwise the colour of one is used for both...doh
            gradientStop2 = New GradientStop
            gradientStop1.Offset = 0.0
            gradientStop2.Offset = 1.0
            gradientStop1.Color = Colors.White
            ' The version bar is coloured only after the host has reported a version; until then,
            ' the second stop keeps its unset colour. Any difference between the two strings turns
            ' it red, not only an older local version.
            LblStatusVersion.Text = ClsMELVORIX.sLocalFileDescription & " v" & ClsMELVORIX.sLocalFileVersion
            If ClsMELVORIX.sMELVORIXHostVersion <> "" Then
                If ClsMELVORIX.sLocalFileVersion <> ClsMELVORIX.sMELVORIXHostVersion Then
                    gradientStop2.Color = Colors.Red
                Else
                    gradientStop2.Color = Colors.DarkGreen
                End If
            End If

            gradientStopBrush1.GradientStops.Add(gradientStop1)
            gradientStopBrush1.GradientStops.Add(gradientStop2)
            rectStatusVersion.Fill = gradientStopBrush1

            If ClsMELVORIX.dtTimeStarted.AddSeconds(120) < Now Then 'give it 2 minutes to start sending heartbeats...and be automatically updated before doing anything
                ' After the 120-second grace period the startup checkbox is hidden. From then on,
                ' the heartbeat and version labels are visible only while their condition is bad.
                ChkStartup.Visibility = Visibility.Collapsed

                'only show the red lights if the last event was a red...last status greenlight had no red ones so dont show anywhere
                If ClsMELVORIX.dtHostHeartbeatLastRx.AddSeconds(15) < Now Then 'at least 15 secs missing
                    ' This fixed 15-second test is independent of the late-heartbeat threshold
                    ' above. So the label can appear while the bar is still green, or stay hidden
                    ' while the bar is red.
                    If LblStatusHeartbeat.Visibility <> Visibility.Visible Then LblStatusHeartbeat.Visibility = Visibility.Visible
                Else
                    If LblStatusHeartbeat.Visibility <> Visibility.Collapsed Then LblStatusHeartbeat.Visibility = Visibility.Collapsed
                End If

                ' Unlike the bar colour, this test does not skip an empty host version. The
                ' version label therefore shows after the grace period until the host reports a
                ' matching version.
                If ClsMELVORIX.sLocalFileVersion <> ClsMELVORIX.sMELVORIXHostVersion Then
                    If LblStatusVersion.Visibility <> Visibility.Visible Then LblStatusVersion.Visibility = Visibility.Visible
                Else
                    If LblStatusVersion.Visibility <> Visibility.Collapsed Then LblStatusVersion.Visibility = Visibility.Collapsed
                End If

            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies a screen area starting at the top-left corner of the primary screen, sized to this
    ''' window, into a 16-bit bitmap. PositionUiElements keeps the window at primary-screen size.
    ''' The image is saved as a JPEG named by the current time to the millisecond, so captures taken
    ''' in the same second get different names. Any failure is swallowed.
    ''' </summary>
    Private Sub SaveScreenshot()
        Try
            Dim bounds As System.Drawing.Rectangle = New System.Drawing.Rectangle()
            bounds.Width = Me.Width
            bounds.Height = Me.Height

            Dim Tempimage As New System.Drawing.Bitmap(bounds.Width, bounds.Height, System.Drawing.Imaging.PixelFormat.Format16bppRgb555)
            Dim TempGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(Tempimage)

            TempGraphics.CopyFromScreen(0, 0, 0, 0, bounds.Size, System.Drawing.CopyPixelOperation.SourceCopy)
            Try
                ' Creating the folder first lets Save succeed on the very first capture.
                ' CreateDirectory leaves an existing folder as it is.
                System.IO.Directory.CreateDirectory(Environment.CurrentDirectory & "\Screenshots")
            Catch ex As Exception
            End Try
            Dim sScreenshotName As String = Environment.CurrentDirectory & "\Screenshots\" & Format(Now(), "yyyy-MM-dd HH.mm.ss.fff") & "-screenshot.jpg"
            Tempimage.Save(sScreenshotName, System.Drawing.Imaging.ImageFormat.Jpeg)
            TempGraphics.Dispose()
            Tempimage.Dispose()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub DeleteOldScreenshots()
        ' Runs at most once an hour, gated by the shared dtScreenshotsDeleted time. It removes
        ' .jpg files in the Screenshots folder whose last write time is more than 30 days old, and
        ' it does not search subfolders.
        If ClsMELVORIX.dtScreenshotsDeleted.AddHours(1) < Now Then
            'get screenshots older than 30 days and delete them
            Dim filePaths As String() = Directory.GetFiles(Environment.CurrentDirectory & "\Screenshots\", "*.jpg", SearchOption.TopDirectoryOnly)
            For Each sFilePath As String In filePaths
                If File.GetLastWriteTime(sFilePath).AddDays(30) < Now Then
                    File.Delete(sFilePath)
                End If
            Next
            ' The timestamp is set only after the sweep finishes. An exception during the sweep
            ' leaves the gate open, so the next call tries again.
            ClsMELVORIX.dtScreenshotsDeleted = Now
        End If
    End Sub

    ''' <summary>
    ''' Switches the window to the jackpot-hit display. The flag is cleared first so later ticks do
    ''' not restart the animation. The recorded start time opens the animation window that UpdateUI
    ''' and PositionUiElements compare with iJackpotAnimationSeconds.
    ''' </summary>
    Private Sub StartJackpotHitAnimation()
        ClsMELVORIX.bJackpotStartAnimation = False 'done with this variable
        ClsMELVORIX.dtJackpotAnimationStarted = Now()
        If ImgMainAnimation1a.Visibility <> Visibility.Collapsed Then ImgMainAnimation1a.Visibility = Visibility.Collapsed
        If ImgMainAnimation1b.Visibility <> Visibility.Collapsed Then ImgMainAnimation1b.Visibility = Visibility.Collapsed
        If ImgMainAnimation2a.Visibility <> Visibility.Collapsed Then ImgMainAnimation2a.Visibility = Visibility.Collapsed
        If ImgMainAnimation2b.Visibility <> Visibility.Collapsed Then ImgMainAnimation2b.Visibility = Visibility.Collapsed

        gridMightyName.Visibility = Visibility.Collapsed
        gridMightyValue.Visibility = Visibility.Collapsed
        gridMegaName.Visibility = Visibility.Collapsed
        gridMegaValue.Visibility = Visibility.Collapsed
        gridMiniName.Visibility = Visibility.Collapsed
        gridMiniValue.Visibility = Visibility.Collapsed

        ' The Replace removes a literal (1) from the slot text. The inner Try leaves the label
        ' blank if building the text fails.
        If ClsMELVORIX.sJackpotAdditionalInfo(1).Length > 0 Then
            lblInfo1.Content = ""
            Try
                lblInfo1.Content = "Slot: " & ClsMELVORIX.sJackpotAdditionalInfo(1).Replace("(1)", "")
            Catch ex As Exception
            End Try
        Else
            lblInfo1.Content = ""
        End If
        lblInfo1.Visibility = Visibility.Visible

        lblInfo2.Content = ClsMELVORIX.sJackpotAdditionalInfo(2)
        lblInfo2.Visibility = Visibility.Visible

        ' The hit level is centred vertically, whatever its normal position. On a window 1080
        ' pixels high, the name goes 340 from the top and the value 60 lower, at 400.
        ' PositionUiElements returns early while the jackpot animation runs, so these margins are
        ' not overwritten.
        Dim dWidth As Double = Me.Width
        Dim dHeight As Double = Me.Height

        Dim dVertOffset As Double = 0
        dVertOffset = dHeight / 2 - 200
        Dim tooMightyName As New Thickness(0, dVertOffset, 0, 0)
        Dim tooMightyValue As New Thickness(0, dVertOffset + 60, 0, 0)

        ' Only the level matching iJackpotHitLevelNumber is shown, so any other number leaves all
        ' level grids hidden. The hit value is formatted as it is, without the division by 100
        ' applied to the running jackpot values.
        If ClsMELVORIX.iJackpotHitLevelNumber = 1 Then
            gridMightyName.Visibility = Visibility.Visible
            gridMightyValue.Visibility = Visibility.Visible
            lblMightyName.Content = IIf(ClsMELVORIX.bTestingJackpotAnimation = True, "Testing", ClsMELVORIX.sJackpotNames(1))
            lblMightyValue.Content = Format(ClsMELVORIX.decJackpotHitValue, "###,###,##0.00")
            gridMightyName.Margin = tooMightyName
            gridMightyValue.Margin = tooMightyValue

        ElseIf ClsMELVORIX.iJackpotHitLevelNumber = 2 Then
            gridMegaName.Visibility = Visibility.Visible
            gridMegaValue.Visibility = Visibility.Visible
            lblMegaName.Content = IIf(ClsMELVORIX.bTestingJackpotAnimation = True, "Testing", ClsMELVORIX.sJackpotNames(2))
            lblMegaValue.Content = Format(ClsMELVORIX.decJackpotHitValue, "###,###,##0.00")
            gridMegaName.Margin = tooMightyName
            gridMegaValue.Margin = tooMightyValue

        ElseIf ClsMELVORIX.iJackpotHitLevelNumber = 3 Then
            gridMiniName.Visibility = Visibility.Visible
            gridMiniValue.Visibility = Visibility.Visible
            lblMiniName.Content = IIf(ClsMELVORIX.bTestingJackpotAnimation = True, "Testing", ClsMELVORIX.sJackpotNames(3))
            lblMiniValue.Content = Format(ClsMELVORIX.decJackpotHitValue, "###,###,##0.00")
            gridMiniName.Margin = tooMightyName
            gridMiniValue.Margin = tooMightyValue
        End If

        ' The GIFs are loaded from the Images folder under the current directory. UpdateUI clears
        ' these sources again when the animation windows end.
        ImageBehavior.SetAnimatedSource(ImgJackpotHit, New BitmapImage(New Uri(Path.Combine(Environment.CurrentDirectory, "Images", "JackpotHit.gif"))))
        ImageBehavior.SetAnimatedSource(ImgFireworks1, New BitmapImage(New Uri(Path.Combine(Environment.CurrentDirectory, "Images", "Fireworks1.gif"))))
        ImageBehavior.SetAnimatedSource(ImgFireworks2, New BitmapImage(New Uri(Path.Combine(Environment.CurrentDirectory, "Images", "Fireworks2.gif"))))

        ' Queues the sound by file name for PlaySoundLoopTask, which plays it within about a
        ' second and sets the animation length from its duration. With iLargeJackpotSoundIndex set
        ' to 2, the file is JackpotLarge2.mp3.
        ClsMELVORIX.sPlaySound = "JackpotLarge" & ClsMELVORIX.iLargeJackpotSoundIndex.ToString & ".mp3"
    End Sub

    ''' <summary>
    ''' Follows the same steps as the jackpot hit, but the fireworks play without the jackpot-hit
    ''' GIF. The centre text shows the hot-seat player name and serial number on two lines, with any
    ''' literal (1) removed from the serial.
    ''' </summary>
    Private Sub StartHotSeatAnimation()
        ClsMELVORIX.bHotSeatStartAnimation = False 'done with this variable
        ClsMELVORIX.dtHotSeatAnimationStarted = Now()
        If ImgMainAnimation1a.Visibility <> Visibility.Collapsed Then ImgMainAnimation1a.Visibility = Visibility.Collapsed
        If ImgMainAnimation1b.Visibility <> Visibility.Collapsed Then ImgMainAnimation1b.Visibility = Visibility.Collapsed
        If ImgMainAnimation2a.Visibility <> Visibility.Collapsed Then ImgMainAnimation2a.Visibility = Visibility.Collapsed
        If ImgMainAnimation2b.Visibility <> Visibility.Collapsed Then ImgMainAnimation2b.Visibility = Visibility.Collapsed

        gridMightyName.Visibility = Visibility.Collapsed
        gridMightyValue.Visibility = Visibility.Collapsed
        gridMegaName.Visibility = Visibility.Collapsed
        gridMegaValue.Visibility = Visibility.Collapsed
        gridMiniName.Visibility = Visibility.Collapsed
        gridMiniValue.Visibility = Visibility.Collapsed

        lblInfo1.Visibility = Visibility.Collapsed
        lblInfo2.Visibility = Visibility.Collapsed

        ImageBehavior.SetAnimatedSource(ImgFireworks1, New BitmapImage(New Uri(Path.Combine(Environment.CurrentDirectory, "Images", "Fireworks1.gif"))))
        ImageBehavior.SetAnimatedSource(ImgFireworks2, New BitmapImage(New Uri(Path.Combine(Environment.CurrentDirectory, "Images", "Fireworks2.gif"))))
        txtInfoHotSeat.Text = "Hot Seat!"
        txtInfoHotSeatInfo.Text = ClsMELVORIX.sHotSeatPlayerName & vbCrLf & ClsMELVORIX.sHotSeatSerialNumberTrim.Replace("(1)", "")
        txtInfoHotSeat.Visibility = Visibility.Visible
        txtInfoHotSeatInfo.Visibility = Visibility.Visible

        ' This sound also goes through PlaySoundLoopTask, whose duration step writes
        ' iJackpotAnimationSeconds rather than iHotSeatAnimationSeconds.
        ClsMELVORIX.sPlaySound = "HotSeat1.mp3"
    End Sub

    ''' <summary>
    ''' Called on every tick from UpdateUI. Sizes the window to the primary screen, places the level
    ''' grids for the configured level count, and positions each increment GIF at the right end of
    ''' its value text.
    ''' </summary>
    Private Sub PositionUiElements()
        Height = SystemParameters.PrimaryScreenHeight
        Width = SystemParameters.PrimaryScreenWidth
        Dim dWidth As Double = Me.Width
        Dim dHeight As Double = Me.Height
        gridBackground.Width = dWidth
        gridBackground.Height = dHeight

        'side borders
        gridInsideBorders.Width = dWidth - 60
        gridInsideBorders.Height = dHeight - 60
        ImgBackground.Width = (dWidth - 60)

        ' Only the jackpot animation window is checked here; a running hot-seat animation does not
        ' stop the repositioning below.
        If ClsMELVORIX.dtJackpotAnimationStarted.AddSeconds(ClsMELVORIX.iJackpotAnimationSeconds) > Now Then
            'during animations, item disappear and animations happen on them...better to define item locations here while the repetitive tasks are running so values that appear/disappear arnt affected
            Return
        End If

        ' With one level, the top grid is centred as in the jackpot-hit layout (340 and 400 on a
        ' screen 1080 pixels high), and its value grid spans 90% of the width.
        If ClsMELVORIX.iJackpotLevelCount = 1 Then
            Dim dVertOffset As Double = 0
            dVertOffset = dHeight / 2 - 200
            Dim tooMightyName As New Thickness(0, dVertOffset, 0, 0)
            Dim tooMightyValue As New Thickness(0, dVertOffset + 60, 0, 0)
            gridMightyName.Margin = tooMightyName
            gridMightyValue.Margin = tooMightyValue

            'CRED level will be same as instant win
            gridMightyValue.Width = dWidth - (dWidth * 0.1)
            gridMightyValueBackground.Width = gridMightyValue.Width - 14

        ElseIf ClsMELVORIX.iJackpotLevelCount = 2 Then
            Dim dMightyVertOffset As Double = 0
            Dim dMegaVertOffset As Double = 0

            ' The offsets grow with the height above 720 and are clamped. At 1080, the top name
            ' sits at (1080-720)*0.3 = 108 and the second name at 200+360 = 560. At 768, they are
            ' clamped up to 60 and 350.
            dMightyVertOffset = (dHeight - 720) * 0.3
            If dMightyVertOffset < 60 Then dMightyVertOffset = 60
            If dMightyVertOffset > 360 Then dMightyVertOffset = 360

            dMegaVertOffset = 200 + (dHeight - 720)
            If dMegaVertOffset < 350 Then dMegaVertOffset = 350
            If dMegaVertOffset > 800 Then dMegaVertOffset = 800

            Dim tooMightyName As New Thickness(0, dMightyVertOffset, 0, 0)
            Dim tooMightyValue As New Thickness(0, dMightyVertOffset + 60, 0, 0)
            Dim tooMegaName As New Thickness(0, dMegaVertOffset, 0, 0)
            Dim tooMegaValue As New Thickness(0, dMegaVertOffset + 60, 0, 0)
            gridMightyName.Margin = tooMightyName
            gridMightyValue.Margin = tooMightyValue
            gridMegaName.Margin = tooMegaName
            gridMegaValue.Margin = tooMegaValue

            'CRED level will be same as instant win
            gridMightyValue.Width = dWidth - (dWidth * 0.1)
            gridMightyValueBackground.Width = gridMightyValue.Width - 14
            'on 1366, allow space for the increment image
            If dWidth > 1500 Then
                ' Wider screens leave more room beside the second value: a width of 1920 gives
                ' 1344, while 1366 gives about 1161.
                gridMegaValue.Width = dWidth - (dWidth * 0.3)
            Else
                gridMegaValue.Width = dWidth - (dWidth * 0.15)
            End If
            gridMegaValueBackground.Width = gridMegaValue.Width - 14

        ElseIf ClsMELVORIX.iJackpotLevelCount = 3 Then
            Dim dMightyVertOffset As Double = 0
            Dim dMegaVertOffset As Double = 0
            Dim dMiniVertOffset As Double = 0

            ' At a height of 1080, the top offset (360*0.25 = 90) reaches its cap of 90. The
            ' bottom level sits at 1080-399.6 = 680.4, and the middle level goes halfway between
            ' them, at 385.2.
            dMightyVertOffset = (dHeight - 720) * 0.25
            If dMightyVertOffset < 30 Then dMightyVertOffset = 30
            If dMightyVertOffset > 90 Then dMightyVertOffset = 90

            dMiniVertOffset = dHeight - (dHeight * 0.37)
            If dMiniVertOffset > 1500 Then dMiniVertOffset = 1500

            dMegaVertOffset = ((dMiniVertOffset - dMightyVertOffset) / 2) + dMightyVertOffset

            Dim tooMightyName As New Thickness(0, dMightyVertOffset, 0, 0)
            Dim tooMightyValue As New Thickness(0, dMightyVertOffset + 60, 0, 0)
            Dim tooMegaName As New Thickness(0, dMegaVertOffset, 0, 0)
            Dim tooMegaValue As New Thickness(0, dMegaVertOffset + 60, 0, 0)
            Dim tooMiniName As New Thickness(0, dMiniVertOffset, 0, 0)
            Dim tooMiniValue As New Thickness(0, dMiniVertOffset + 60, 0, 0)
            gridMightyName.Margin = tooMightyName
            gridMightyValue.Margin = tooMightyValue
            gridMegaName.Margin = tooMegaName
            gridMegaValue.Margin = tooMegaValue
            gridMiniName.Margin = tooMiniName
            gridMiniValue.Margin = tooMiniValue

            'CRED level
            gridMightyValue.Width = dWidth - (dWidth * 0.1)
            gridMightyValueBackground.Width = gridMightyValue.Width - 14
            'on 1366, allow space for the increment image
            If dWidth > 1500 Then
                gridMegaValue.Width = dWidth - (dWidth * 0.3)
            Else
                gridMegaValue.Width = dWidth - (dWidth * 0.15)
            End If
            gridMegaValueBackground.Width = gridMegaValue.Width - 14
            'on 1366, allow space for the increment image
            If dWidth > 1500 Then
                ' The third value's width is half the screen when wider than 1500 pixels (960 at
                ' 1920) and 80% otherwise (about 1093 at 1366).
                gridMiniValue.Width = dWidth - (dWidth * 0.5)
            Else
                gridMiniValue.Width = dWidth - (dWidth * 0.2)
            End If
            gridMiniValueBackground.Width = gridMiniValue.Width - 14
        End If


        'get the to/right margin for the increment gif, if change needed
        Dim tooIncrementMarginMighty As New Thickness(dTextWidth(lblMightyValue.Content.ToString, lblMightyValue.FontFamily, lblMightyValue.FontSize) - (ImgIncrementAnimationLevel1.Width / 2), gridMightyValue.Margin.Top - 30, gridMightyValue.Margin.Right, gridMightyValue.Margin.Bottom)
        ImgIncrementAnimationLevel1.Margin = tooIncrementMarginMighty

        Dim tooIncrementMarginMega As New Thickness(dTextWidth(lblMegaValue.Content.ToString, lblMegaValue.FontFamily, lblMegaValue.FontSize) - (ImgIncrementAnimationLevel2.Width / 2), gridMegaValue.Margin.Top - 30, gridMegaValue.Margin.Right, gridMegaValue.Margin.Bottom)
        ImgIncrementAnimationLevel2.Margin = tooIncrementMarginMega

        Dim tooIncrementMarginMini As New Thickness(dTextWidth(lblMiniValue.Content.ToString, lblMiniValue.FontFamily, lblMiniValue.FontSize) - (ImgIncrementAnimationLevel3.Width / 2), gridMiniValue.Margin.Top - 30, gridMiniValue.Margin.Right, gridMiniValue.Margin.Bottom)
        ImgIncrementAnimationLevel3.Margin = tooIncrementMarginMini
    End Sub

    ''' <summary>
    ''' Returns the natural width of the text in the given font. It measures a detached TextBlock
    ''' with unlimited space, so wrapping or clipping cannot shorten the result.
    ''' </summary>
    Private Function dTextWidth(sText As String, ffFontFamily As FontFamily, dFontSize As Double) As Double
        'create an element to measure the text
        Dim textblock = New TextBlock With {.Text = sText, .FontFamily = ffFontFamily, .FontSize = dFontSize}
        'Do not forget to measure
        textblock.Measure(New Size(Double.MaxValue, Double.MaxValue))
        Return textblock.DesiredSize.Width
    End Function

    Private Sub MainWindow_SizeChanged(sender As Object, e As SizeChangedEventArgs) Handles Me.SizeChanged
        ' Shows the new window size in the heartbeat label. The next UpdateUI tick overwrites that
        ' text, and after the start-up grace period the label's visibility follows the heartbeat
        ' age again.
        LblStatusHeartbeat.Text = Me.Width.ToString & " x " & Me.Height.ToString
        LblStatusHeartbeat.Visibility = Visibility.Visible
    End Sub

    Private Sub ChkStartup_Click(sender As Object, e As RoutedEventArgs) Handles ChkStartup.Click
        'delete before unchceking and creating whether unticking or ticking
        Try
            ' Removing the shortcut first means that unchecking leaves no shortcut and checking
            ' always writes a fresh one. A failed delete is ignored.
            File.Delete(startupDir & "\" & sClientID & ".lnk")
        Catch ex As Exception
        End Try

        If ChkStartup.IsChecked Then

            'start up with windows
            'https://www.codeproject.com/Articles/43394/How-to-Run-Applications-at-System-Startup-in-VB
            Dim wsh = CreateObject("WScript.Shell")
            Dim shortcut = wsh.CreateShortcut(startupDir & "\" & sClientID & ".lnk")
            shortcut.Arguments = ""
            shortcut.Description = "Easy Beltaro Jackpot"
            shortcut.TargetPath = Assembly.GetExecutingAssembly.Location
            shortcut.WindowStyle = 1 '1= default window  3=maximised
            shortcut.WorkingDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location)
            shortcut.Save()

        End If
    End Sub

    ''' <summary>
    ''' Checks for a queued sound name once a second and plays at most one per check. The name is
    ''' cleared as soon as the file is opened, so each request plays once; if the name is set twice
    ''' before a check, only the later value plays.
    ''' </summary>
    Public Async Function PlaySoundLoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            Await Task.Delay(1000)
            If Not ClsMELVORIX.sPlaySound = "" Then
                Dim mpPlayer As New MediaPlayer
                ' The player is closed when the sound ends, which releases the file.
                AddHandler mpPlayer.MediaEnded, Sub() mpPlayer.Close()
                mpPlayer.Open(New Uri(Path.Combine(Environment.CurrentDirectory, "Sounds", ClsMELVORIX.sPlaySound)))
                ClsMELVORIX.sPlaySound = ""

                mpPlayer.Position = TimeSpan.Zero
                mpPlayer.Play()
                ' This waits until the media's duration is known, because the next step needs it.
                ' The delay gives the window's thread back, so the media can open meanwhile.
                While mpPlayer.NaturalDuration.HasTimeSpan = False
                    Await Task.Delay(100)
                End While

                ' A positive override replaces the sound length as the jackpot animation duration;
                ' otherwise, the duration is the sound's length in seconds. The wait above holds
                ' this loop, so a newly queued sound waits until this one's length is known.
                If ClsMELVORIX.iOverrideAnimationSeconds > 0 Then
                    ClsMELVORIX.iJackpotAnimationSeconds = ClsMELVORIX.iOverrideAnimationSeconds
                Else
                    ClsMELVORIX.iJackpotAnimationSeconds = mpPlayer.NaturalDuration.TimeSpan.TotalSeconds
                End If
            End If

        End While
    End Function

    ''' <summary>
    ''' Waits the configured interval between checks and returns for good if the interval is 0. A
    ''' capture is taken only while a jackpot or hot-seat animation window is open, so a 5-second
    ''' interval with a 12-second animation saves about two or three captures.
    ''' </summary>
    Public Async Function SaveScreenshotLoopTask() As Task
        While ClsMELVORIX.bInfiniteLoopsEnabled
            If ClsMELVORIX.iSaveScreenshotIntervalSeconds = 0 Then
                Return '0 to disable this feature
            End If
            Await Task.Delay(ClsMELVORIX.iSaveScreenshotIntervalSeconds * 1000)

            'save the window unless at attract
            If ClsMELVORIX.dtJackpotAnimationStarted.AddSeconds(ClsMELVORIX.iJackpotAnimationSeconds) > Now Or
                ClsMELVORIX.dtHotSeatAnimationStarted.AddSeconds(ClsMELVORIX.iHotSeatAnimationSeconds) > Now Then
                SaveScreenshot()
                ' This runs after SaveScreenshot, which creates the Screenshots folder that
                ' GetFiles needs.
                DeleteOldScreenshots()
            End If
        End While
    End Function
End Class
