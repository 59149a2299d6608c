Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' ClsMELVORIX.LoadSettings in a temporary current directory, with the eight saved fields at
''' their defaults before each test.
''' </summary>
Public Class SettingsTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this is the directory from before the
    ''' switch; Dispose goes back to it.
    ''' </summary>
    Private ReadOnly sOldDirectory As String = Environment.CurrentDirectory
    Private ReadOnly sSettingsFile As String

    Public Sub New()
        ' LoadSettings works relative to the current directory, which is process-wide; the
        ' assembly's disabled parallelization keeps tests from changing it under each other.
        Environment.CurrentDirectory = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())).FullName
        sSettingsFile = IO.Path.Combine(Environment.CurrentDirectory, "Settings", "MELVORIXSettings.xml")
        ' These eight are the defaults the tests expect; each must be reset because
        ' PresentFileIsReadWhole leaves its file values in the Shared fields for the next test.
        ClsMELVORIX.sSignalrServerHostname = "10.7.77.253"
        ClsMELVORIX.iPollServerIntervalMilliseconds = 5000
        ClsMELVORIX.iBackgroundImageIndex = 2
        ClsMELVORIX.iAnimationImageIndexLeft = 1
        ClsMELVORIX.iAnimationImageIndexRight = 1
        ClsMELVORIX.iLargeJackpotSoundIndex = 1
        ClsMELVORIX.iHideMinimumBet = 0
        ClsMELVORIX.iOverrideAnimationSeconds = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim sTempDirectory As String = Environment.CurrentDirectory
        ' Leave the temporary folder before deleting it and everything in it.
        Environment.CurrentDirectory = sOldDirectory
        IO.Directory.Delete(sTempDirectory, True)
    End Sub

    Private Function ReadFile() As Dictionary(Of String, String)
        ' Maps each child of the root to its text by local name; a repeated element name would
        ' throw.
        Return XDocument.Load(sSettingsFile).Root.Elements().ToDictionary(Function(x) x.Name.LocalName, Function(x) x.Value)
    End Function

    <Fact>
    Public Async Function MissingFileIsWrittenWithTheDefaultsAndTheClientIsIdentified() As Task
        ' With no settings file, LoadSettings writes one from the current field values.
        Await New ClsMELVORIX().LoadSettings()

        Dim dictExpected As New Dictionary(Of String, String) From {
            {"sSignalrServerHostname", "10.7.77.253"}, {"iPollServerIntervalMilliseconds", "5000"},
            {"iBackgroundImageIndex", "2"}, {"iAnimationImageIndexLeft", "1"}, {"iAnimationImageIndexRight", "1"},
            {"iLargeJackpotSoundIndex", "1"}, {"iHideMinimumBet", "0"}, {"iOverrideAnimationSeconds", "0"}}
        ' All eight keys must be present with these texts and no others.
        Assert.Equal(dictExpected, ReadFile())
        ' Only the end of sClientID is fixed: the machine name and the user name, each after a
        ' bar.
        Assert.EndsWith("|" & Environment.MachineName & "|" & Environment.UserName, ClsMELVORIX.sClientID)
        Assert.Equal("1.0.0.0", ClsMELVORIX.sVersionNumber)
    End Function

    <Fact>
    Public Async Function PresentFileIsReadWhole() As Task
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sSettingsFile))
        ' Every value here parses, and each differs from its default, so the asserts show that it
        ' was read.
        Dim sXml As String = "<Settings><sSignalrServerHostname>127.0.0.1:8080</sSignalrServerHostname>" &
            "<iPollServerIntervalMilliseconds>250</iPollServerIntervalMilliseconds><iBackgroundImageIndex>7</iBackgroundImageIndex>" &
            "<iAnimationImageIndexLeft>2</iAnimationImageIndexLeft><iAnimationImageIndexRight>0</iAnimationImageIndexRight>" &
            "<iLargeJackpotSoundIndex>3</iLargeJackpotSoundIndex><iHideMinimumBet>1</iHideMinimumBet>" &
            "<iOverrideAnimationSeconds>12</iOverrideAnimationSeconds></Settings>"
        IO.File.WriteAllText(sSettingsFile, sXml)

        Await New ClsMELVORIX().LoadSettings()

        Assert.Equal("127.0.0.1:8080", ClsMELVORIX.sSignalrServerHostname)
        ' Same order as the file: poll interval, background, left, right, sound, hide, override.
        Assert.Equal({250, 7, 2, 0, 3, 1, 12}, {ClsMELVORIX.iPollServerIntervalMilliseconds, ClsMELVORIX.iBackgroundImageIndex,
            ClsMELVORIX.iAnimationImageIndexLeft, ClsMELVORIX.iAnimationImageIndexRight, ClsMELVORIX.iLargeJackpotSoundIndex,
            ClsMELVORIX.iHideMinimumBet, ClsMELVORIX.iOverrideAnimationSeconds})
        ' The text is unchanged, so a file that reads cleanly is not rewritten.
        Assert.Equal(sXml, IO.File.ReadAllText(sSettingsFile))
    End Function

    <Fact>
    Public Async Function ValueThatDoesNotParseGetsTheFileRewrittenWithItsDefault() As Task
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(sSettingsFile))
        ' Same file as above except the background index, which is "seven" and cannot parse as an
        ' integer.
        IO.File.WriteAllText(sSettingsFile, "<Settings><sSignalrServerHostname>127.0.0.1:8080</sSignalrServerHostname>" &
            "<iPollServerIntervalMilliseconds>250</iPollServerIntervalMilliseconds><iBackgroundImageIndex>seven</iBackgroundImageIndex>" &
            "<iAnimationImageIndexLeft>2</iAnimationImageIndexLeft><iAnimationImageIndexRight>0</iAnimationImageIndexRight>" &
            "<iLargeJackpotSoundIndex>3</iLargeJackpotSoundIndex><iHideMinimumBet>1</iHideMinimumBet>" &
            "<iOverrideAnimationSeconds>12</iOverrideAnimationSeconds></Settings>")

        Await New ClsMELVORIX().LoadSettings()

        ' Only the bad field falls back to its default of 2; fields after it in the file, such as
        ' the 12, still load.
        Assert.Equal(2, ClsMELVORIX.iBackgroundImageIndex)
        Assert.Equal(250, ClsMELVORIX.iPollServerIntervalMilliseconds)
        Assert.Equal(12, ClsMELVORIX.iOverrideAnimationSeconds)
        Dim dictFile As Dictionary(Of String, String) = ReadFile()
        ' The rewritten file holds the default in place of "seven" and keeps the values read for
        ' the others.
        Assert.Equal("2", dictFile("iBackgroundImageIndex"))
        Assert.Equal("127.0.0.1:8080", dictFile("sSignalrServerHostname"))
        Assert.Equal("2", dictFile("iAnimationImageIndexLeft"))
        Assert.Equal("12", dictFile("iOverrideAnimationSeconds"))
    End Function

End Class
