Imports System.Text.RegularExpressions

' The program keeps one mCommon.cConfig and one sound capture file for the process, so test classes take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs in no named collection, but the assembly attribute above turns off parallel runs for every
''' test class.
''' </summary>
Public Class FoundationTests
    <Fact>
    Public Sub ConfigSavesAndLoadsItsValues()
        ' The folder does not exist yet, so the round trip passes only if Save creates it.
        Dim filename = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml")
        Dim saved As New Config(filename)
        saved.Values.SoundOutput = Config.SoundOutputEnum.LocalNetwork
        saved.Values.DSDPlaybackMethod = Config.DSDPlaybackMethodEnum.DSDtoPCM
        saved.Values.EnableMediaServer = True
        ' The UI suffix makes the literal a UInteger, the type of the port value.
        saved.Values.MediaServer_Port = 49152UI
        saved.Values.RepeatState = 3
        saved.Save()

        Dim loaded As New Config(filename)
        loaded.Load()
        Assert.Equal(Config.SoundOutputEnum.LocalNetwork, loaded.Values.SoundOutput)
        Assert.Equal(Config.DSDPlaybackMethodEnum.DSDtoPCM, loaded.Values.DSDPlaybackMethod)
        Assert.True(loaded.Values.EnableMediaServer)
        Assert.Equal(49152UI, loaded.Values.MediaServer_Port)
        Assert.Equal(3, loaded.Values.RepeatState)
        ' The UUID is never set by the test, so this checks that a value made by the Config also
        ' survives the round trip.
        Assert.Equal(saved.Values.MediaRender_UUID, loaded.Values.MediaRender_UUID)
    End Sub

    <Fact>
    Public Sub MissingConfigFileKeepsTheDefaults()
        Dim loaded As New Config(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString(), "Config.xml"))
        loaded.Load()
        ' With no file, Load keeps the defaults: DirectSoundLongBuffer output and the renderer
        ' off.
        Assert.Equal(Config.SoundOutputEnum.DirectSoundLongBuffer, loaded.Values.SoundOutput)
        Assert.False(loaded.Values.EnableMediaRenderer)
    End Sub

    ''' <summary>Every key that the program's sources read with rm.GetString resolves to text.</summary>
    <Fact>
    Public Sub EveryStringKeyInTheSourcesResolves()
        ' Walks five folders up from the test binaries to the program's src folder.
        Dim srcDir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "..", "src")
        Dim keys As New HashSet(Of String)
        For Each f In Directory.GetFiles(srcDir, "*.vb", SearchOption.AllDirectories)
            ' Only keys written as a string literal directly inside rm.GetString(...) are caught;
            ' keys built at run time are not.
            For Each m As Match In Regex.Matches(File.ReadAllText(f), "rm\.GetString\(""([^""]+)""\)")
                keys.Add(m.Groups(1).Value)
            Next
        Next
        ' A floor on the count keeps a wrong path or regex from finding nothing and letting the
        ' loop below pass with no checks.
        Assert.True(keys.Count >= 39)
        For Each k In keys
            ' The key is the failure message, so a missing string names itself.
            Assert.False(String.IsNullOrEmpty(mCommon.rm.GetString(k)), k)
        Next
    End Sub

    <Fact>
    Public Sub SimpleParserReadsAnIdAtTheEndOfTheTextAndFailsWhenThereIsNone()
        Dim p As New SimpleParser, rest As String = Nothing
        p.AddPattern(SimpleParser.ParserPattern_Enum.Keyword, "sort")
        p.AddPattern(SimpleParser.ParserPattern_Enum.ID)
        Assert.True(p.Parsing("sort title", rest))
        ' GetValue(1) is the value of the second pattern, the ID after the keyword; nothing is
        ' left over.
        Assert.Equal("title", p.GetValue(1))
        Assert.Equal("", rest)
        ' The keyword alone fails, since the ID pattern has nothing to match.
        Assert.False(p.Parsing("sort", rest))
    End Sub

    <Fact>
    Public Sub ResourcesOfTheProgramLoad()
        Assert.NotNull(Global.JalreLia.My.Resources.Resources.control_up)
        Assert.NotNull(Global.JalreLia.My.Resources.Resources.light_jade_metallic)
        Dim frmResources As New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        ' The form's icon is read from frmMain's own resources under $this.Icon.
        Assert.NotNull(frmResources.GetObject("$this.Icon"))
    End Sub

    <Fact>
    Public Sub FileNameHelpersTakeABareNameAndAShortImageNumber()
        Assert.Equal("a.mp3", mFileString.GetFileNameOnly("C:\Music\a.mp3"))
        Assert.Equal("a.mp3", mFileString.GetFileNameOnly("a.mp3"))
        Assert.Equal("a", mFileString.GetFileNameWOExtension("a.mp3"))
        ' The digits after the prefix give the number: cover0012 gives 12.
        Assert.Equal(12, mFileString.GetAlbumnImageNoInString("cover0012.jpg", "cover"))
        ' A single digit after the prefix gives 0.
        Assert.Equal(0, mFileString.GetAlbumnImageNoInString("cover1.jpg", "cover"))
    End Sub
End Class
