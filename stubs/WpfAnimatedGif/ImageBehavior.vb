' Stand-in for the WpfAnimatedGif library, which no registry here serves. It holds only what
' MELVORIX calls: the AnimatedSource and RepeatBehavior attached properties, and a controller that
' plays the GIF's frames on the Image with their delays.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

<Assembly: XmlnsDefinition("http://wpfanimatedgif.codeplex.com", "WpfAnimatedGif")>

Public Class ImageBehavior

    Public Shared ReadOnly AnimatedSourceProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "AnimatedSource", GetType(ImageSource), GetType(ImageBehavior), New PropertyMetadata(Nothing, AddressOf AnimatedSourceChanged))

    ''' <summary>
    ''' Unlike WpfAnimatedGif, where the default RepeatBehavior means the repeat count stored in the
    ''' GIF itself, this stub defaults to a single pass, so a GIF with no repeat set plays only once
    ''' here.
    ''' </summary>
    Public Shared ReadOnly RepeatBehaviorProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "RepeatBehavior", GetType(RepeatBehavior), GetType(ImageBehavior), New PropertyMetadata(New RepeatBehavior(1), AddressOf RepeatBehaviorChanged))

    Private Shared ReadOnly AnimationControllerProperty As DependencyProperty = DependencyProperty.RegisterAttached(
        "AnimationController", GetType(ImageAnimationController), GetType(ImageBehavior))

    Public Shared Function GetAnimatedSource(imgImage As Image) As ImageSource
        Return imgImage.GetValue(AnimatedSourceProperty)
    End Function

    Public Shared Sub SetAnimatedSource(imgImage As Image, isSource As ImageSource)
        imgImage.SetValue(AnimatedSourceProperty, isSource)
    End Sub

    Public Shared Function GetRepeatBehavior(imgImage As Image) As RepeatBehavior
        Return imgImage.GetValue(RepeatBehaviorProperty)
    End Function

    Public Shared Sub SetRepeatBehavior(imgImage As Image, rbRepeat As RepeatBehavior)
        imgImage.SetValue(RepeatBehaviorProperty, rbRepeat)
    End Sub

    Public Shared Function GetAnimationController(imgImage As Image) As ImageAnimationController
        Return imgImage.GetValue(AnimationControllerProperty)
    End Function

    Private Shared Sub AnimatedSourceChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim imgImage As Image = d
        imgImage.ApplyAnimationClock(Image.SourceProperty, Nothing)
        imgImage.Source = e.NewValue
        Dim iacController As ImageAnimationController = Nothing
        If e.NewValue IsNot Nothing Then
            iacController = New ImageAnimationController(imgImage, e.NewValue)
            iacController.Start(GetRepeatBehavior(imgImage))
        End If
        imgImage.SetValue(AnimationControllerProperty, iacController)
    End Sub

    Private Shared Sub RepeatBehaviorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim iacController As ImageAnimationController = GetAnimationController(d)
        If iacController IsNot Nothing Then iacController.Start(e.NewValue)
    End Sub

End Class

Public Class ImageAnimationController

    Private ReadOnly imgImage As Image
    Private ReadOnly animation As New ObjectAnimationUsingKeyFrames
    Private ReadOnly lstFrameStarts As New List(Of TimeSpan)
    Private acClock As AnimationClock

    ''' <summary>
    ''' Each frame is drawn at its offset over the frame before, unless that one asked to be
    ''' cleared (disposal 2) or restored (disposal 3).
    ''' </summary>
    Friend Sub New(imgImage As Image, isSource As ImageSource)
        Me.imgImage = imgImage
        Dim decoder As BitmapDecoder
        If TypeOf isSource Is BitmapFrame Then
            decoder = DirectCast(isSource, BitmapFrame).Decoder
        Else
            decoder = BitmapDecoder.Create(DirectCast(isSource, BitmapImage).UriSource, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
        End If
        Dim iWidth As Integer = decoder.Frames(0).PixelWidth
        Dim iHeight As Integer = decoder.Frames(0).PixelHeight
        If decoder.Metadata IsNot Nothing AndAlso decoder.Metadata.ContainsQuery("/logscrdesc/Width") Then
            iWidth = Query(decoder.Metadata, "/logscrdesc/Width")
            iHeight = Query(decoder.Metadata, "/logscrdesc/Height")
        End If
        Dim bsPrevious As BitmapSource = Nothing
        Dim tsStart As TimeSpan = TimeSpan.Zero
        For Each bfFrame As BitmapFrame In decoder.Frames
            Dim bmMetadata As BitmapMetadata = bfFrame.Metadata
            Dim dvVisual As New DrawingVisual
            Using dc As DrawingContext = dvVisual.RenderOpen()
                If bsPrevious IsNot Nothing Then dc.DrawImage(bsPrevious, New Rect(0, 0, iWidth, iHeight))
                dc.DrawImage(bfFrame, New Rect(Query(bmMetadata, "/imgdesc/Left"), Query(bmMetadata, "/imgdesc/Top"), bfFrame.PixelWidth, bfFrame.PixelHeight))
            End Using
            Dim rtbFrame As New RenderTargetBitmap(iWidth, iHeight, 96, 96, PixelFormats.Pbgra32)
            rtbFrame.Render(dvVisual)
            rtbFrame.Freeze()
            animation.KeyFrames.Add(New DiscreteObjectKeyFrame(rtbFrame, KeyTime.FromTimeSpan(tsStart)))
            lstFrameStarts.Add(tsStart)
            ' Delays are in hundredths of a second; browsers show a delay of 0 as 100 ms.
            Dim iDelay As Integer = Query(bmMetadata, "/grctlext/Delay") * 10
            tsStart += TimeSpan.FromMilliseconds(If(iDelay > 0, iDelay, 100))
            Dim iDisposal As Integer = Query(bmMetadata, "/grctlext/Disposal")
            bsPrevious = If(iDisposal = 2, Nothing, If(iDisposal = 3, bsPrevious, rtbFrame))
        Next
        animation.Duration = tsStart
    End Sub

    Private Shared Function Query(bmMetadata As BitmapMetadata, sQuery As String) As Integer
        If bmMetadata Is Nothing OrElse Not bmMetadata.ContainsQuery(sQuery) Then Return 0
        Return Convert.ToInt32(bmMetadata.GetQuery(sQuery))
    End Function

    Public ReadOnly Property FrameCount As Integer
        Get
            Return lstFrameStarts.Count
        End Get
    End Property

    ''' <summary>
    ''' Restarts the frames with the given repeat, from where they were.
    ''' </summary>
    Friend Sub Start(rbRepeat As RepeatBehavior)
        Dim tsOffset As TimeSpan = If(acClock Is Nothing, TimeSpan.Zero, acClock.CurrentTime.GetValueOrDefault())
        animation.RepeatBehavior = rbRepeat
        acClock = animation.CreateClock()
        imgImage.ApplyAnimationClock(Image.SourceProperty, acClock)
        acClock.Controller.Seek(tsOffset, TimeSeekOrigin.BeginTime)
    End Sub

    ''' <summary>
    ''' Pauses on the frame; Play goes on from there.
    ''' </summary>
    Public Sub GotoFrame(iIndex As Integer)
        acClock.Controller.Begin()
        acClock.Controller.Pause()
        acClock.Controller.Seek(lstFrameStarts(iIndex), TimeSeekOrigin.BeginTime)
    End Sub

    Public Sub Play()
        acClock.Controller.Resume()
    End Sub

End Class
