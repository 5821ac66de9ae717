' This project's replacement for the FMod library (which can't be had): Keen 1-3 EGA graphics,
' read from raw EGAHEAD, EGALATCH and EGASPRIT files as described in shared/FORMATS.md.

Public Class SixteenColorBitmap
    Public ReadOnly Width As Integer, Height As Integer
    Protected Pixels(,) As Byte

    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ReDim Pixels(Width - 1, Height - 1)
    End Sub

    ' Red, green and blue of the pixel's EGA colour, and 255.
    Public Function Color(X As Integer, Y As Integer) As Tuple(Of Byte, Byte, Byte, Byte)
        Dim Index As Byte = Pixels(X, Y)
        Return Tuple.Create(Level(Index, 4), If(Index = 6, CByte(&H55), Level(Index, 2)), Level(Index, 1), CByte(255))
    End Function

    Private Shared Function Level(Index As Byte, ColorBit As Integer) As Byte
        Return CByte(If((Index And ColorBit) <> 0, &HAA, 0) + If((Index And 8) <> 0, &H55, 0))
    End Function

    ' Reads the four colour planes (blue, green, red, intensity) of an image that starts at Start
    ' in the first plane, with rows WidthBytes bytes long.
    Friend Overridable Sub Fill(Data As Byte(), Start As Integer, PlaneSize As Integer, WidthBytes As Integer)
        For Y = 0 To Height - 1
            For X = 0 To Width - 1
                For Plane = 0 To 3
                    If PlaneBit(Data, Plane * PlaneSize + Start + Y * WidthBytes, X) Then Pixels(X, Y) += CByte(1 << Plane)
                Next
            Next
        Next
    End Sub

    Friend Shared Function PlaneBit(Data As Byte(), RowStart As Integer, X As Integer) As Boolean
        Return (Data(RowStart + X \ 8) And (128 >> (X Mod 8))) <> 0
    End Function
End Class

Public Class MaskedSixteenColorBitmap
    Inherits SixteenColorBitmap
    Private Mask(,) As Boolean

    Public Sub New(Width As Integer, Height As Integer)
        MyBase.New(Width, Height)
        ReDim Mask(Width - 1, Height - 1)
    End Sub

    ' True where the pixel is transparent.
    Public Function Masked(X As Integer, Y As Integer) As Boolean
        Return Mask(X, Y)
    End Function

    ' The fifth plane is the mask: a set bit lets the background through.
    Friend Overrides Sub Fill(Data As Byte(), Start As Integer, PlaneSize As Integer, WidthBytes As Integer)
        MyBase.Fill(Data, Start, PlaneSize, WidthBytes)
        For Y = 0 To Height - 1
            For X = 0 To Width - 1
                Mask(X, Y) = PlaneBit(Data, 4 * PlaneSize + Start + Y * WidthBytes, X)
            Next
        Next
    End Sub
End Class

Public Class VortSprite
    Public Image As MaskedSixteenColorBitmap
End Class

Public Class VortGraphics
    Public ReadOnly Tiles As New List(Of SixteenColorBitmap)
    Public ReadOnly Sprites As New List(Of VortSprite)

    Public Shared Function FromFiles(HeadFile As String, LatchFile As String, SpritFile As String) As VortGraphics
        Dim Head = File.ReadAllBytes(HeadFile)
        Dim Flags = BitConverter.ToUInt16(Head, 46)
        If (Flags And 2) <> 0 Then Throw New NotSupportedException(LatchFile & " is LZ-compressed; only raw EGALATCH files can be read.")
        If (Flags And 4) <> 0 Then Throw New NotSupportedException(SpritFile & " is LZ-compressed; only raw EGASPRIT files can be read.")
        Dim Latch = File.ReadAllBytes(LatchFile), Sprit = File.ReadAllBytes(SpritFile)
        Dim LatchPlane = BitConverter.ToInt32(Head, 0), SpritPlane = BitConverter.ToInt32(Head, 4)
        Dim Graphics As New VortGraphics

        For Tile = 0 To BitConverter.ToUInt16(Head, 28) - 1
            Dim Image As New SixteenColorBitmap(16, 16)
            Image.Fill(Latch, BitConverter.ToInt32(Head, 30) + 32 * Tile, LatchPlane, 2)
            Graphics.Tiles.Add(Image)
        Next

        ' Sprite table entries are 128 bytes: width in bytes, height, then the location as a byte
        ' offset and a count of 16-byte paragraphs from SpriteLoc.
        For Sprite = 0 To BitConverter.ToUInt16(Head, 40) - 1
            Dim Entry = BitConverter.ToInt32(Head, 12) + 128 * Sprite
            Dim WidthBytes = BitConverter.ToUInt16(Head, Entry)
            Dim Image As New MaskedSixteenColorBitmap(WidthBytes * 8, BitConverter.ToUInt16(Head, Entry + 2))
            Dim Start = BitConverter.ToInt32(Head, 42) + BitConverter.ToUInt16(Head, Entry + 6) * 16 + BitConverter.ToUInt16(Head, Entry + 4)
            Image.Fill(Sprit, Start, SpritPlane, WidthBytes)
            Graphics.Sprites.Add(New VortSprite With {.Image = Image})
        Next
        Return Graphics
    End Function
End Class
