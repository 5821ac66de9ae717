' One test a job of Tharify, run as its users run it: Tharify.exe, FMod.dll and Abiathar.exe copied
' into a fresh game folder, started under Mono with standard input and output redirected.
Public Class JobTests
    Implements IDisposable
    Private ReadOnly Game As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        Directory.CreateDirectory(Game)
        For Each Name In {"Tharify.exe", "FMod.dll", "Abiathar.exe"}
            ' Each file is copied from the test's own output folder; File.Copy throws if one is
            ' missing there or already in Game.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Name), Path.Combine(Game, Name))
        Next
        For Each Name In {"LEVEL01.CK1", "LEVEL80.CK1"}
            ' Both level files hold the same sample, written with RLEW compression on, so runs of
            ' four or more equal words are packed.
            SampleLevel().ToFile(Path.Combine(Game, Name), True)
        Next
        ' Raw EGA files: 26 black tiles and 127 black 8x8 sprites, enough for every SpriteCKn index.
        ' EGAHEAD as dwords: plane sizes, table offsets, TileCount at byte 28, SpriteCount at byte 40;
        ' then sprite entries: width 1 byte, height 8, location Sprite * 8.
        Using Head As New BinaryWriter(File.Create(Path.Combine(Game, "EGAHEAD.CK1")))
            ' Twelve little-endian dwords make 48 bytes: LatchPlane 832 (26 * 32), SpritPlane 1016
            ' (127 * 8), sprite table at 48 (right after them), 26 at byte 28 and 127 at byte 40.
            ' The reads at bytes 30, 42 and 46 (tile start, SpriteLoc, flags) all land in zero
            ' halves, giving 0, 0 and no LZ flags.
            For Each Value In {26 * 32, 127 * 8, 48, 48, 0, 0, 0, 26, 0, 0, 127, 0}
                Head.Write(Value)
            Next
            For Sprite = 0 To 126
                ' Read as two words: width 1 byte (8 pixels) at Entry, height 8 at Entry + 2.
                Head.Write(&H80001)
                ' Low word is the byte offset Sprite * 8 and high word 0 paragraphs, since 126 * 8
                ' fits in 16 bits.
                Head.Write(Sprite * 8)
                ' Pads the entry from 8 to 128 bytes.
                Head.Write(New Byte(119) {})
            Next
        End Using
        ' Four colour planes of 26 tiles, each 16 rows of 2 bytes; all zero, so every pixel is
        ' black.
        File.WriteAllBytes(Path.Combine(Game, "EGALATCH.CK1"), New Byte(4 * 26 * 32 - 1) {})
        ' Five planes: four colour planes and the mask, each 8 rows of 1 byte per sprite; zero
        ' mask bits leave every pixel opaque.
        File.WriteAllBytes(Path.Combine(Game, "EGASPRIT.CK1"), New Byte(5 * 127 * 8 - 1) {})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Game, True)
    End Sub

    ' Tile 30 at (0, 0) and 12 at (4, 3); Keen at (0, 1), and at (1, 1) the packed offset X + 2, Y + 1.
    Private Shared Function SampleLevel() As FMod.VortLevel
        Dim Level As New FMod.VortLevel(5, 4)
        Level.Tiles(0, 0) = 30
        Level.Tiles(4, 3) = 12
        Level.Sprites(0, 1) = 255
        Level.Sprites(1, 1) = &H102
        Return Level
    End Function

    Private Function Run(Arguments As String) As String
        Dim Start As New ProcessStartInfo("mono", "Tharify.exe " & Arguments) With {
            .WorkingDirectory = Game, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using Tharify = Process.Start(Start)
            ' Closing input at once gives any read of a key end of input, so an error prompt
            ' cannot hang the test.
            Tharify.StandardInput.Close()
            ' Output is read to its end before waiting, so a full output pipe cannot block the
            ' child while the test waits for it to exit.
            Dim Output = Tharify.StandardOutput.ReadToEnd()
            Tharify.WaitForExit()
            Return Output
        End Using
    End Function

    Private Function GalaxyLevels() As Dictionary(Of Byte, FMod.GalaxyLevel)
        ' Nothing takes the RLEW tag from MAPHEAD; planes are Carmack-unpacked.
        Return FMod.GalaxyLevels.FromFiles(Path.Combine(Game, "GAMEMAPS.CK1"), Path.Combine(Game, "MAPHEAD.CK1"), Nothing, True).Levels
    End Function

    Private Function ImageSize(Name As String) As Size
        Using Image As New Bitmap(Path.Combine(Game, Name))
            Return Image.Size
        End Using
    End Function

    <Fact>
    Public Sub TharifyBuildsTilesetsLevelsAndCompound()
        Assert.Contains("ADEPS compound created.", Run("/thar /ext CK1 /adeps GAME.ADEPS"))
        Assert.Equal(New Size(288, 16), ImageSize("TCK1BACK.BMP"))
        Assert.Equal(New Size(288, 32), ImageSize("TCK1FORE.BMP"))
        Using Info As New Bitmap(Path.Combine(Game, "TCK1INFO.BMP"))
            ' Slot 1 holds the Yorp's picture, slot 11 only its hex label: both are drawn.
            Assert.Equal({288, 240, 255, 255}, {Info.Width, Info.Height, Info.GetPixel(24, 8).A, Info.GetPixel(11 * 16, 0).A})
        End Using
        Dim Levels = GalaxyLevels()
        ' Tharifying turns tile 30 into 40 but keeps 12.
        Assert.Equal({40US, 12US}, {Levels(1).Foreground(0, 0), Levels(1).Foreground(4, 3)})
        Assert.Equal({"Level 1", "World Map"}, {Levels(1).Name, Levels(80).Name})
        ' 255 stays; &H102 in level 1 becomes &H302, while level 80 keeps &H102.
        Assert.Equal({255US, 3 * 256 + 2US}, {Levels(1).Infoplane(0, 1), Levels(1).Infoplane(1, 1)})
        Assert.Equal(&H102US, Levels(80).Infoplane(1, 1))
        Dim Compound = File.ReadAllText(Path.Combine(Game, "GAME.ADEPS"))
        Assert.Contains("GameMaps=GAMEMAPS.CK1", Compound)
        Assert.Contains("MapHead=MAPHEAD.CK1", Compound)
    End Sub

    <Fact>
    Public Sub LevelsOnlyKeepsNumbersAndWritesNoGraphics()
        Assert.Contains("Done.", Run("/thar /ext CK1 /levelsonly"))
        Dim Level = GalaxyLevels()(1)
        ' Unlike the full run, tile 30 and &H102 come through unchanged.
        Assert.Equal({30US, &H102US}, {Level.Foreground(0, 0), Level.Infoplane(1, 1)})
        Assert.Empty(Directory.GetFiles(Game, "*.BMP"))
        Assert.Empty(Directory.GetFiles(Game, "*.ADEPS"))
    End Sub

    ' Checks that both LEVELnn files hold the sample level, then deletes them, so that a later
    ' check sees only what the next run writes.
    Private Sub AssertLevelsRestored()
        For Each Name In {"LEVEL01.CK1", "LEVEL80.CK1"}
            Dim Level = FMod.VortLevel.FromFile(Path.Combine(Game, Name))
            Assert.Equal(SampleLevel().Tiles, Level.Tiles)
            Assert.Equal(SampleLevel().Sprites, Level.Sprites)
            File.Delete(Path.Combine(Game, Name))
        Next
    End Sub

    <Fact>
    Public Sub DetharifyRestoresTharifiedLevels()
        Run("/thar /ext CK1 /adeps GAME.ADEPS")
        AssertLevelsRestored()
        ' The LEVEL files were just deleted, so this run alone must rebuild them from GAMEMAPS.
        Assert.Contains("Done.", Run("/vort /adeps GAME.ADEPS /ext CK1"))
        AssertLevelsRestored()
    End Sub

    <Fact>
    Public Sub SavedSettingsDriveTheNextRun()
        Run("/thar /ext CK1 /adeps GAME.ADEPS /saveconf THAR.CFG")
        ' With GAMEMAPS gone, the check below passes only if the config-driven run writes it
        ' again.
        File.Delete(Path.Combine(Game, "GAMEMAPS.CK1"))
        Assert.Contains("ADEPS compound created.", Run("/thar /conf THAR.CFG"))
        Assert.Equal(40US, GalaxyLevels()(1).Foreground(0, 0))
        Run("/vort /saveconf VORT.CFG /adeps GAME.ADEPS /ext CK1")
        AssertLevelsRestored()
        ' Only the config file is given; its saved settings must select detharifying.
        Assert.Contains("Detharifying:", Run("VORT.CFG"))
        AssertLevelsRestored()
    End Sub

    <Theory>
    <InlineData("", "Invalid parameters. Press any key to exit.")>
    <InlineData("/tharify", "Invalid parameters. Press any key to exit.")>
    <InlineData("/thar /ext CK1 /bogus", "Unknown option /bogus")>
    <InlineData("/thar /ega H L S /ext CK1", "/ext must be specified before /ega")>
    <InlineData("/thar /conf T.CFG /adeps G", "/adeps cannot be used with /conf")>
    <InlineData("/thar /adeps G", "No EGA files specified!")>
    <InlineData("/thar /ega H L S /adeps G", "No level extension specified!")>
    <InlineData("/thar /ext CK1", "No ADEPS name specified!")>
    <InlineData("/vort /ext CK1", "No ADEPS name specified!")>
    Public Sub BadParametersAreReported(Arguments As String, Message As String)
        Dim Output = Run(Arguments)
        Assert.Contains(Message, Output)
        ' Every listed error, including the unknown option, ends its output with the exit prompt
        ' and a newline.
        Assert.EndsWith("Press any key to exit." & Environment.NewLine, Output)
    End Sub
End Class
