' Converts a directory of LEVELnn level files and their three EGA graphics files into a
' GAMEMAPS/MAPHEAD level pair, three tileset bitmaps and an ADEPS file for Abiathar, and converts
' such a level pair back again. Main reads the command line into a TharifyConfig, optionally loads
' a config file over it, validates the result, optionally saves it, and then passes it to Tharify
' or Detharify. Tharify moves foreground tiles from rows of 13 to rows of 18 and turns relative
' sprite offsets into absolute cell positions. Detharify applies the inverse of both mappings.
' ErrorAbort and SpewHelp wait for a key and then end the process, so code after a call to either
' never runs.
Imports System.IO
Imports System.Drawing

''' <summary>
''' Holds the settings for one run, filled from switches, from a config file, or both. Unset string
''' fields are Nothing, which VB's = treats as equal to "", so the validation in Main counts them as
''' missing.
''' </summary>
<Abiathar.Interop.FleexConfHost>
Class TharifyConfig
    Inherits Abiathar.Interop.FleexConfig
    Public EgaLatch As String
    Public EgaSprit As String
    Public EgaHead As String
    Public LevelExt As String

    <Abiathar.Interop.FleexConfSaveIfNotEq("")>
    Public AdepsFile As String
    ''' <summary>
    ''' When set, no graphics are read or drawn, and tile and sprite values are copied without
    ''' remapping in both directions. In /thar mode it also drops the need for EGA and ADEPS names,
    ''' and no ADEPS file is written.
    ''' </summary>
    Public LevelsOnly As Boolean
End Class
Module Main
    Public Sub Main()

        Console.WriteLine("Tharify v1.0 by Norvara - Keen Day 2015")
        Try
            If My.Application.CommandLineArgs.Count > 0 Then
                ' A single argument that names an existing file is treated as a saved config. It
                ' is re-run as a /vort conversion in a child process, and this process waits for
                ' the child and then ends.
                If My.Application.CommandLineArgs.Count = 1 AndAlso File.Exists(My.Application.CommandLineArgs(0)) Then
                    Process.Start("Tharify.exe", "/vort /conf """ & My.Application.CommandLineArgs(0) & """").WaitForExit()
                    End
                End If
                ' Each switch advances CurrentArg past its own values before the shared increment
                ' at the bottom of the loop. A switch missing its values indexes past the argument
                ' list, and that exception is caught below and reported as invalid parameters.
                If My.Application.CommandLineArgs(0) = "/thar" Then
                    Dim CurrentArg As Integer = 1
                    Dim SaveTo As String = ""
                    Dim ConfigIn As String = ""
                    Dim ThisConfig As New TharifyConfig
                    Do While CurrentArg < My.Application.CommandLineArgs.Count
                        Select Case My.Application.CommandLineArgs(CurrentArg)
                            Case "/saveconf"
                                SaveTo = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/conf"
                                ConfigIn = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/ega"
                                ' These checks only see a /conf that appears earlier on the
                                ' command line, because ConfigIn is empty until /conf has been
                                ' parsed.
                                If ConfigIn <> "" Then ErrorAbort("/ega cannot be used with /conf")
                                ThisConfig.EgaHead = My.Application.CommandLineArgs(CurrentArg + 1)
                                ThisConfig.EgaLatch = My.Application.CommandLineArgs(CurrentArg + 2)
                                ThisConfig.EgaSprit = My.Application.CommandLineArgs(CurrentArg + 3)
                                CurrentArg += 3
                            Case "/ext"
                                If ConfigIn <> "" Then ErrorAbort("/ext cannot be used with /conf")
                                ' /ext derives all three EGA names from the extension, so a later
                                ' /ega can still replace them, but /ega followed by /ext is
                                ' refused. For example, "/ext ck1" gives LevelExt CK1 and
                                ' EGAHEAD.CK1, EGALATCH.CK1 and EGASPRIT.CK1.
                                If ThisConfig.EgaHead <> "" Then ErrorAbort("/ext must be specified before /ega")
                                Dim Extension = My.Application.CommandLineArgs(CurrentArg + 1).ToUpper
                                ThisConfig.LevelExt = Extension
                                ThisConfig.EgaHead = "EGAHEAD." & Extension
                                ThisConfig.EgaLatch = "EGALATCH." & Extension
                                ThisConfig.EgaSprit = "EGASPRIT." & Extension
                                CurrentArg += 1
                            Case "/adeps"
                                If ConfigIn <> "" Then ErrorAbort("/adeps cannot be used with /conf")
                                ThisConfig.AdepsFile = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/levelsonly"
                                ThisConfig.LevelsOnly = True
                            Case Else
                                ErrorAbort("Unknown option " & My.Application.CommandLineArgs(CurrentArg))
                        End Select
                        CurrentArg += 1
                    Loop
                    ' The config file is loaded only after every switch has been read, and
                    ' validation runs on the combined result.
                    If ConfigIn <> "" Then
                        ThisConfig.Load(ConfigIn)
                    End If

                    ' With /levelsonly, only LevelExt is required.
                    If (ThisConfig.EgaHead = "" Or ThisConfig.EgaLatch = "" Or ThisConfig.EgaSprit = "") And Not ThisConfig.LevelsOnly Then
                        ErrorAbort("No EGA files specified! Use ""/ega <HEAD> <LATCH> <SPRIT>"" or ""/ext <fileext>""")
                    ElseIf ThisConfig.LevelExt = "" Then
                        ErrorAbort("No level extension specified! Use ""/ext <extension>""")
                    ElseIf ThisConfig.AdepsFile = "" And Not ThisConfig.LevelsOnly Then
                        ErrorAbort("No ADEPS name specified! Use ""/adeps <filename>""")
                    End If

                    ' Saving happens after validation, and ErrorAbort ends the process, so a set
                    ' that fails validation is never written.
                    If SaveTo <> "" Then
                        ThisConfig.Save(SaveTo)
                    End If
                    Console.WriteLine("Parameters OK. Tharifying:")
                    Tharify(ThisConfig)
                ElseIf My.Application.CommandLineArgs(0) = "/vort" Then
                    Dim CurrentArg As Integer = 1
                    Dim ConfigIn As String = ""
                    Dim ThisConfig As New TharifyConfig
                    Dim SaveTo As String = ""
                    ' Unlike /thar, this loop has no Case Else, so unknown switches and their
                    ' values are skipped silently, one argument at a time.
                    Do While CurrentArg < My.Application.CommandLineArgs.Count
                        Select Case My.Application.CommandLineArgs(CurrentArg)
                            Case "/conf"
                                ConfigIn = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/adeps"
                                ThisConfig.AdepsFile = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/ext"
                                ' The extension is stored as given, without the upper-casing that
                                ' /thar applies. Detharify uses it only to name the output LEVELnn
                                ' files.
                                ThisConfig.LevelExt = My.Application.CommandLineArgs(CurrentArg + 1)
                                CurrentArg += 1
                            Case "/saveconf"
                                ' After /conf, /saveconf takes no value; it marks the loaded file
                                ' itself as the target with "*", and the next argument is parsed
                                ' as a switch. Before /conf, it takes a file name.
                                If ConfigIn = "" Then
                                    SaveTo = My.Application.CommandLineArgs(CurrentArg + 1)
                                    CurrentArg += 1
                                Else
                                    SaveTo = "*"
                                End If
                            Case "/levelsonly"
                                ThisConfig.LevelsOnly = True
                        End Select
                        CurrentArg += 1
                    Loop

                    If ConfigIn <> "" Then
                        ThisConfig.Load(ConfigIn)
                    End If

                    If ThisConfig.AdepsFile = "" Then
                        ErrorAbort("No ADEPS name specified! Use ""/adeps <filename>""")
                    ElseIf ThisConfig.LevelExt = "" Then
                        ErrorAbort("No level extension specified! Use ""/ext <extension>""")
                    End If

                    If SaveTo <> "" Then
                        ' "*" resolves to the config file that was loaded, so that file is
                        ' rewritten with the combined settings.
                        ThisConfig.Save(IIf(SaveTo = "*", ConfigIn, SaveTo))
                    End If

                    Console.WriteLine("Parameters OK. Detharifying:")
                    Detharify(ThisConfig)

                Else
                    SpewHelp()
                End If

                ' Successful runs end here, except a Tharify run without /levelsonly, which ends
                ' the process itself after the launch prompt.
                ErrorAbort("Done.")

            Else
                SpewHelp()
            End If
        Catch ex As Exception When TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is ArgumentOutOfRangeException
            SpewHelp()
        Catch ex As Exception
            Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
            Console.WriteLine(ex.StackTrace)
            Console.ReadKey(True)
        End Try

    End Sub

    ''' <summary>
    ''' Ends the process after a keypress, so callers never resume.
    ''' </summary>
    Public Sub SpewHelp()
        Console.WriteLine("Invalid parameters. Press any key to exit.")
        Console.ReadKey(True)
        End
    End Sub
    ''' <summary>
    ''' Used for success messages as well as errors; like SpewHelp, it never returns.
    ''' </summary>
    Public Sub ErrorAbort(ErrorText As String)
        Console.WriteLine(ErrorText)
        Console.WriteLine("Press any key to exit.")
        Console.ReadKey(True)
        End
    End Sub

    ''' <summary>
    ''' Builds an ADEPS configuration in memory, writes the three tileset bitmaps it names, converts
    ''' every LEVELnn file in the current directory, and saves the results as one GAMEMAPS/MAPHEAD
    ''' pair. GraphicInfo stays Nothing under LevelsOnly, and each step that reads it is guarded by
    ''' that flag or by a Nothing check.
    ''' </summary>
    Public Sub Tharify(Command As TharifyConfig)
        Dim ext As String = Command.LevelExt
        ' Grab the EGA files
        Dim GraphicInfo As FMod.VortGraphics = Nothing
        If Not Command.LevelsOnly Then
            Console.Write("Extracting Vorticons graphics... ")
            GraphicInfo = FMod.VortGraphics.FromFiles(Command.EgaHead, Command.EgaLatch, Command.EgaSprit)
            Console.WriteLine("OK.")
        End If

        ' Create the ADEPS configuration
        Dim AdepsCfg As New Abiathar.AbiatharFileConfig
        AdepsCfg.MapType = "Carmack"
        AdepsCfg.MapFiles = New Abiathar.AbiatharFileConfig.MapFileConfig With {
            .GameMaps = "GAMEMAPS." & ext,
            .MapHead = "MAPHEAD." & ext
        }
        AdepsCfg.TileInfoLoader = New Abiathar.AbiatharFileConfig.TileinfoUsageConfig With {
            .UseTileinfo = False
        }
        ' The bitmap names are built from the upper-cased extension: for ck1 they are
        ' TCK1BACK.BMP, TCK1FORE.BMP and TCK1INFO.BMP, and all three are saved to the current
        ' directory.
        AdepsCfg.GraphicsFiles = New Abiathar.AbiatharFileConfig.GraphFileConfig With {
            .UseBitmap = True,
            .UnmaskedBmp = "T" & ext.ToUpper & "BACK.BMP",
            .MaskedBmp = "T" & ext.ToUpper & "FORE.BMP",
            .InfoplaneBmp = "T" & ext.ToUpper & "INFO.BMP"
        }
        ' The foreground count assumes 18 slots per row for each full row of 13 source tiles. With
        ' 100 tiles, 100 \ 13 = 7 rows gives 126 slots, and tiles 91 to 99 are not placed.
        If Not GraphicInfo Is Nothing Then _
        AdepsCfg.EgaSettings = New Abiathar.AbiatharFileConfig.GraphSettings With {
            .BackTileCount = 2,
            .ForeTileCount = (GraphicInfo.Tiles.Count \ 13) * 18
        }
        AdepsCfg.MapEdgeTile = 144

        If Not Command.LevelsOnly Then
            ' Assemble a background tileset
            Console.Write("Assembling background tileset... ")
            ' Only two tiles are filled: source tile 0 and the NotALink resource image. The rest
            ' of the row is black, and the width of 288 pixels equals 18 tiles of 16.
            Dim BAmap As New Bitmap(288, 16)
            Using BAgfx As Graphics = Graphics.FromImage(BAmap)
                BAgfx.DrawImage(Bitmap16ToImage(GraphicInfo.Tiles(0)), 0, 0)
                BAgfx.DrawImage(My.Resources.NotALink, 16, 0)
                BAgfx.FillRectangle(Brushes.Black, 32, 0, 256, 16)
            End Using
            BAmap.Save(AdepsCfg.GraphicsFiles.UnmaskedBmp)
            Console.WriteLine("OK.")

            ' Assemble a foreground tileset
            Console.Write("Assembling foreground tileset... ")
            ' Row r of 13 source tiles is drawn at y = (r - 1) * 16, so source tile t lands in
            ' slot (t \ 13) * 18 + t mod 13. That is the same renumbering applied to level tiles
            ' below. The five spare columns from x = 208 are filled with a solid colour.
            Dim FGmap As New Bitmap(288, (GraphicInfo.Tiles.Count \ 13) * 16)
            Using FGgfx As Graphics = Graphics.FromImage(FGmap)
                Dim Row As Integer
                For Row = 1 To GraphicInfo.Tiles.Count \ 13
                    Dim Column As Integer
                    For Column = 1 To 13
                        FGgfx.DrawImage(Bitmap16ToImage(GraphicInfo.Tiles((Row - 1) * 13 + Column - 1)), (Column - 1) * 16, (Row - 1) * 16)
                    Next
                Next
                FGgfx.FillRectangle(Brushes.DarkSalmon, 208, 0, 80, (GraphicInfo.Tiles.Count \ 13) * 16)
            End Using
            FGmap.Save(AdepsCfg.GraphicsFiles.MaskedBmp)
            Console.WriteLine("OK.")

            ' Assemble an infoplane tileset
            Console.Write("Assembling infoplane tileset... ")
            ' Fifteen rows of 18 give 270 slots, which covers indices 0 to 255.
            Dim IPmap As New Bitmap(288, 15 * 16)
            Dim SsiData As String = ""
            ' Only CK1, CK2 and CK3 have built-in definition text; any other extension produces no
            ' infoplane sheet.
            Select Case ext.ToUpper()
                Case "CK1"
                    SsiData = My.Resources.SpriteCK1
                Case "CK2"
                    SsiData = My.Resources.SpriteCK2
                Case "CK3"
                    SsiData = My.Resources.SpriteCK3
            End Select
            If SsiData <> "" Then
                AdepsCfg.InfoplaneTileCount = 256
                Using IPgfx As Graphics = Graphics.FromImage(IPmap)
                    IPgfx.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                    ' Slots 1 to 255 first receive the image from HexComposite for their own
                    ' number, and slot 0 is left blank.
                    For TileNum As UShort = 1 To 255
                        Dim TileImg As Bitmap = Abiathar.Main.HexComposite(2, TileNum)
                        ' Slot n sits at column n mod 18, row n \ 18. Slot 255 is at (48, 224),
                        ' which is inside the 15-row bitmap. Under Mono, an image drawn with SourceCopy
                        ' replaces everything outside it too, so each drawing is clipped to its slot.
                        IPgfx.SetClip(New Rectangle((TileNum Mod 18) * 16, (TileNum \ 18) * 16, 16, 16))
                        IPgfx.DrawImage(TileImg, (TileNum Mod 18) * 16, (TileNum \ 18) * 16)
                    Next

                    Dim DefNum As Integer = 0
                    ' Entries are split on CR LF. A line with fewer than two words makes Parts(1)
                    ' throw, which Main reports as invalid parameters.
                    Dim SsiDataEntries() As String = Split(SsiData, vbNewLine)
                    For Each DefLine As String In SsiDataEntries
                        ' Definitions fill slots 1, 2, 3 and onward in line order. The
                        ' Commander_Keen line goes to slot 255, and any lines after it continue
                        ' from 256.
                        DefNum += 1
                        Dim Parts() As String = Split(DefLine, " ")
                        If Parts(0) = "Commander_Keen" Then
                            DefNum = 255
                        End If
                        ' The second word of a line selects the sprite from GraphicInfo.Sprites,
                        ' and the sprite is scaled into a 16 by 16 tile.
                        Dim SourceSprite As Bitmap = MaskBitmap16ToImage(GraphicInfo.Sprites(Parts(1)).Image)
                        Dim DestSprite As New Bitmap(16, 16)
                        Using DefGfx As Graphics = Graphics.FromImage(DestSprite)
                            Using DefPen As New Pen(Brushes.Red, 2)
                                DefGfx.DrawImage(SourceSprite, 0, 0, 16, 16)

                                ' Each further word draws one red line, using its second to fifth
                                ' characters as digits x1, y1, x2, y2, each multiplied by 4. The
                                ' first character is ignored, so a word of the form ?0044 draws
                                ' from (0,0) to (16,16).
                                Dim LineCounter As Integer = 2
                                Do While LineCounter <= Parts.Length - 1
                                    Dim LineA As New Point(CInt(Parts(LineCounter).Substring(1, 1)) * 4, CInt(Parts(LineCounter).Substring(2, 1)) * 4)
                                    Dim LineB As New Point(CInt(Parts(LineCounter).Substring(3, 1)) * 4, CInt(Parts(LineCounter).Substring(4, 1)) * 4)
                                    DefGfx.DrawLine(DefPen, LineA, LineB)
                                    LineCounter += 1
                                Loop
                            End Using
                        End Using
                        ' CompositingMode is still SourceCopy, so filling with Transparent erases
                        ' the slot's earlier image instead of blending over it. The clip keeps
                        ' both the fill and the drawing inside the slot.
                        IPgfx.SetClip(New Rectangle((DefNum Mod 18) * 16, (DefNum \ 18) * 16, 16, 16))
                        IPgfx.FillRectangle(Brushes.Transparent, (DefNum Mod 18) * 16, (DefNum \ 18) * 16, 16, 16)
                        IPgfx.DrawImage(DestSprite, (DefNum Mod 18) * 16, (DefNum \ 18) * 16)
                    Next
                End Using
                IPmap.Save(AdepsCfg.GraphicsFiles.InfoplaneBmp)
                Console.WriteLine("OK.")
            Else
                ' Without a sheet, the ADEPS file gets one infoplane tile and an empty bitmap
                ' name.
                AdepsCfg.InfoplaneTileCount = 1
                AdepsCfg.GraphicsFiles.InfoplaneBmp = ""
                Console.WriteLine("not applicable for this extension.")
            End If
        End If

        ' Handle all existing VORTICONS level files
        Dim VortLevelsInGame As New FMod.GalaxyLevels
        For Each VLevel As FileInfo In New DirectoryInfo(CurDir).GetFiles()
            If VLevel.Name Like "LEVEL##." & ext Then
                Console.Write("Converting " & VLevel.Name & "... ")
                ' The two digits after LEVEL become the level number and the key in the level set;
                ' for example, LEVEL07.CK1 gives 7.
                Dim LevNum = CInt(VLevel.Name.Substring(5, 2))
                Dim InputLevel As FMod.VortLevel = FMod.VortLevel.FromFile(VLevel.Name)
                Dim OutputLevel As New FMod.GalaxyLevel(InputLevel.Width, InputLevel.Height)
                Dim CounterW As Integer, CounterH As Integer
                For CounterH = 1 To OutputLevel.Height
                    For CounterW = 1 To OutputLevel.Width
                        ' FOREGROUND
                        Dim CurrentTile As UShort = InputLevel.Tiles(CounterW - 1, CounterH - 1)
                        If Not Command.LevelsOnly Then
                            ' Tile t moves from a row of 13 to a row of 18. For example, 40
                            ' becomes 3 * 18 + 1 = 55, which is where the foreground sheet drew
                            ' it.
                            CurrentTile = CUShort(Fix(CurrentTile / 13) * 18 + CurrentTile Mod 13)
                        End If
                        OutputLevel.Foreground(CounterW - 1, CounterH - 1) = CurrentTile

                        ' INFOPLANE
                        Dim CurrentSprite As ULong = InputLevel.Sprites(CounterW - 1, CounterH - 1)
                        ' Values of 32 or more, other than 255 and outside level 80, are read as a
                        ' signed X offset in the low byte and a signed Y offset in the high byte,
                        ' relative to this cell. If the target cell is inside the level, the value
                        ' becomes X * 256 + Y; otherwise it is kept. For example, 515 at cell
                        ' (10,5) gives offsets 3 and 2, target (13,7), and the value 3335.
                        If Not Command.LevelsOnly AndAlso LevNum <> 80 AndAlso CurrentSprite >= 32 AndAlso CurrentSprite <> 255 Then
                            Dim NewSpriteX As Integer = CurrentSprite Mod 256
                            Dim NewSpriteY As Integer = CurrentSprite >> 8
                            NewSpriteX = FMod.BaseOps.ByteToSByte(NewSpriteX) + (CounterW - 1)
                            NewSpriteY = FMod.BaseOps.ByteToSByte(NewSpriteY) + (CounterH - 1)
                            If NewSpriteX >= 0 AndAlso NewSpriteX < OutputLevel.Width AndAlso NewSpriteY >= 0 AndAlso NewSpriteY < OutputLevel.Height Then
                                ' Sprite lands in valid area.
                                CurrentSprite = NewSpriteX * 256 + NewSpriteY
                            End If
                        End If
                        OutputLevel.Infoplane(CounterW - 1, CounterH - 1) = CurrentSprite

                    Next
                Next

                Select Case LevNum
                    Case 80
                        OutputLevel.Name = "World Map"
                    Case 81
                        OutputLevel.Name = "Finale Scene"
                    Case 90
                        OutputLevel.Name = "UI Scenes"
                    Case Else
                        OutputLevel.Name = "Level " & LevNum
                End Select
                OutputLevel.Sig = "THFY"

                Console.WriteLine("OK.")
                VortLevelsInGame.Levels.Add(CByte(LevNum), OutputLevel)
            End If
        Next

        Console.Write("Saving Galaxy levels... ")
        ' Every converted level goes into this one pair of map files, named from the extension.
        VortLevelsInGame.ToFiles(AdepsCfg.MapFiles.GameMaps, AdepsCfg.MapFiles.MapHead, True, True)
        Console.WriteLine("OK.")

        If Not Command.LevelsOnly Then
            ' The file layout is a version line, a Core line, the configuration and two closing
            ' lines. Detharify skips exactly two lines before loading, so the header lines must
            ' stay first.
            Dim sw As New StreamWriter(Command.AdepsFile)
            sw.WriteLine("VERSION v2.3.2")
            sw.WriteLine("Core")
            AdepsCfg.Save(sw)
            sw.WriteLine("}")
            sw.WriteLine("~.")
            sw.Dispose()
            Console.WriteLine("ADEPS compound created.")

            Console.Write("Launch Abiathar (Y/N)? ")
            ' Only Y launches Abiathar with the ADEPS file. In either case the process ends here,
            ' so Main's Done message appears only for LevelsOnly runs.
            If Console.ReadKey(True).Key = ConsoleKey.Y Then
                Process.Start("Abiathar.exe", Command.AdepsFile)
            End If
            End
        End If
    End Sub

    ''' <summary>
    ''' Reverses Tharify. It reads the map file names from the ADEPS file, loads every level in that
    ''' pair, and writes each one to the current directory as a LEVELnn file with the given
    ''' extension.
    ''' </summary>
    Public Sub Detharify(Command As TharifyConfig)
        ' Load ADEPS
        Console.Write("Opening ADEPS compound... ")
        Dim AdepsCfg As New Abiathar.AbiatharFileConfig
        Using sr As New StreamReader(Command.AdepsFile)
            sr.ReadLine()
            sr.ReadLine()
            AdepsCfg.Load(sr)
        End Using
        Console.WriteLine("OK.")

        ' Load Carmack levels
        Console.Write("Opening Galaxy levels... ")
        Dim LevelSet As FMod.GalaxyLevels = FMod.GalaxyLevels.FromFiles(AdepsCfg.MapFiles.GameMaps, AdepsCfg.MapFiles.MapHead, Nothing, True)
        Console.WriteLine("OK.")
        For Each Level As KeyValuePair(Of Byte, FMod.GalaxyLevel) In LevelSet.Levels
            Console.Write("Converting level " & Level.Key & "... ")
            Dim inputLev As FMod.GalaxyLevel = Level.Value
            Dim outputLev As New FMod.VortLevel(inputLev.Width, inputLev.Height)
            Dim CounterH As Integer, CounterW As Integer
            For CounterH = 1 To inputLev.Height
                For CounterW = 1 To inputLev.Width
                    ' FOREGROUND
                    Dim currentTile As UShort = inputLev.Foreground(CounterW - 1, CounterH - 1)
                    If Command.LevelsOnly Then
                        outputLev.Tiles(CounterW - 1, CounterH - 1) = currentTile
                    Else
                        ' This inverts Tharify's tile mapping; for example, slot 55 becomes 3 * 13
                        ' + 1 = 40.
                        outputLev.Tiles(CounterW - 1, CounterH - 1) = CUShort(Fix(currentTile / 18) * 13 + currentTile Mod 18)
                    End If

                    ' INFOPLANE
                    Dim CurrentSprite As UShort = inputLev.Infoplane(CounterW - 1, CounterH - 1)
                    ' Only values of 256 or more are read back as an absolute position with X in
                    ' the high byte and turned into an offset from this cell. Cells whose
                    ' background plane is 1 keep their value, and so does level 80, whose values
                    ' Tharify keeps raw.
                    If Not Command.LevelsOnly AndAlso Level.Key <> 80 AndAlso CurrentSprite >= 256 AndAlso inputLev.Background(CounterW - 1, CounterH - 1) <> 1 Then
                        Dim NewSpriteX As Integer = CurrentSprite >> 8
                        Dim NewSpriteY As Integer = CurrentSprite Mod 256
                        ' A position inside the level becomes signed offsets from this cell,
                        ' packed with Y in the high byte and X in the low byte, which is the
                        ' layout Tharify reads. For example, 3335 at cell (10,5) gives target
                        ' (13,7), offsets 3 and 2, and the value 2 * 256 + 3 = 515.
                        If NewSpriteX >= 0 AndAlso NewSpriteY >= 0 AndAlso NewSpriteX < inputLev.Width AndAlso NewSpriteY < inputLev.Height Then
                            NewSpriteX = FMod.BaseOps.SByteToByte(NewSpriteX - (CounterW - 1))
                            NewSpriteY = FMod.BaseOps.SByteToByte(NewSpriteY - (CounterH - 1))
                            CurrentSprite = NewSpriteY * 256 + NewSpriteX
                        End If
                    End If

                    outputLev.Sprites(CounterW - 1, CounterH - 1) = CurrentSprite

                Next
            Next
            Console.WriteLine("OK.")
            Console.Write("Saving Vorticons level " & Level.Key & "... ")
            ' Level numbers below 10 are zero-padded, so key 7 is written as LEVEL07 with the
            ' extension.
            outputLev.ToFile("LEVEL" & IIf(Level.Key >= 10, CStr(Level.Key), "0" & CStr(Level.Key)) & "." & Command.LevelExt, True)
            Console.WriteLine("OK.")
        Next

    End Sub

    ''' <summary>
    ''' Copies pixel by pixel, using the first three tuple items as red, green and blue and ignoring
    ''' the fourth, so every pixel in the result is opaque.
    ''' </summary>
    Public Function Bitmap16ToImage(Bitmap As FMod.SixteenColorBitmap) As Bitmap
        Dim ThisBmp As New Bitmap(Bitmap.Width, Bitmap.Height)
        For CWidth As Long = 0 To Bitmap.Width - 1
            For CHeight As Long = 0 To Bitmap.Height - 1
                Dim CThisColor As Tuple(Of Byte, Byte, Byte, Byte) = Bitmap.Color(CWidth, CHeight)
                ThisBmp.SetPixel(CWidth, CHeight, Color.FromArgb(CThisColor.Item1, CThisColor.Item2, CThisColor.Item3))
            Next
        Next
        Return ThisBmp
    End Function

    ''' <summary>
    ''' Masked pixels become fully transparent and all others opaque. Because the infoplane sheet is
    ''' drawn with SourceCopy, those transparent pixels carry through into the saved bitmap.
    ''' </summary>
    Public Function MaskBitmap16ToImage(Bitmap As FMod.MaskedSixteenColorBitmap) As Bitmap
        Dim ThisBmp As New Bitmap(Bitmap.Width, Bitmap.Height)
        For CWidth As Long = 0 To Bitmap.Width - 1
            For CHeight As Long = 0 To Bitmap.Height - 1
                If Bitmap.Masked(CWidth, CHeight) Then
                    ' This pixel is MASKED!!!
                    ThisBmp.SetPixel(CWidth, CHeight, Color.Transparent)
                Else
                    Dim CThisColor As Tuple(Of Byte, Byte, Byte, Byte) = Bitmap.Color(CWidth, CHeight)
                    ThisBmp.SetPixel(CWidth, CHeight, Color.FromArgb(CThisColor.Item1, CThisColor.Item2, CThisColor.Item3))
                End If
            Next
        Next
        Return ThisBmp
    End Function

End Module
