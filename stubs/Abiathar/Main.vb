' This project's stand-in for the Abiathar level editor (which can't be had). The editor is not
' rebuilt: run as "Abiathar.exe COMPOUND", it opens the ADEPS compound that Tharify made and lists
' its levels and tilesets. HexComposite draws the hex labels of Tharify's infoplane tileset.

Public Module Main
    ' 3x5 pixel digits 0-F, one bit a pixel, row by row from the top left (bit 14).
    Private ReadOnly HexDigits As Integer() = {31599, 11415, 29671, 29647, 23497, 31183, 31215, 29257, 31727, 31695, 31725, 27566, 31015, 27502, 31207, 31204}

    ' A 16x16 label: Value in hexadecimal with Digits digits, in black on white, at double size.
    Public Function HexComposite(Digits As Integer, Value As Integer) As Bitmap
        Dim Label As New Bitmap(16, 16)
        Using Gfx As Graphics = Graphics.FromImage(Label)
            Gfx.Clear(Color.White)
            For Digit = 0 To Digits - 1
                Dim Pattern = HexDigits((Value >> (4 * (Digits - 1 - Digit))) And 15)
                For Pixel = 0 To 14
                    If (Pattern And (1 << (14 - Pixel))) <> 0 Then Gfx.FillRectangle(Brushes.Black, 9 - 4 * Digits + 8 * Digit + (Pixel Mod 3) * 2, 3 + (Pixel \ 3) * 2, 2, 2)
                Next
            Next
        End Using
        Return Label
    End Function

    ' Loads the compound as Tharify's Detharify does: two header lines, then the settings.
    Public Sub Main()
        Dim Compound = Environment.GetCommandLineArgs()(1)
        Dim Config As New AbiatharFileConfig
        Using Reader As New StreamReader(Compound)
            Reader.ReadLine()
            Reader.ReadLine()
            Config.Load(Reader)
        End Using
        Console.WriteLine("Abiathar stand-in: opened " & Compound)
        For Each Level In FMod.GalaxyLevels.FromFiles(Config.MapFiles.GameMaps, Config.MapFiles.MapHead, Nothing, True).Levels
            Console.WriteLine("Level {0}: {1} ({2}x{3})", Level.Key, Level.Value.Name, Level.Value.Width, Level.Value.Height)
        Next
        With Config.GraphicsFiles
            Console.WriteLine("Tilesets: {0}, {1}, {2}", .UnmaskedBmp, .MaskedBmp, .InfoplaneBmp)
        End With
    End Sub
End Module
