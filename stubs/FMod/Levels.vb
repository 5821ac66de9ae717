' This project's replacement for the FMod library (which can't be had): Keen 1-3 levels, Keen 4-6
' GAMEMAPS/MAPHEAD sets, and the RLEW and Carmack compression they use, as described in
' shared/FORMATS.md.

Public Module BaseOps
    ' 0-127 stay, 128-255 become negative.
    Public Function ByteToSByte(Value As Integer) As Integer
        Return If(Value >= 128, Value - 256, Value)
    End Function

    ' The inverse: -128..-1 become 128-255.
    Public Function SByteToByte(Value As Integer) As Integer
        Return If(Value < 0, Value + 256, Value)
    End Function
End Module

Friend Module Packing
    ' Reads RLEW words from Start until Count words are out: Tag, count, value repeats value.
    Function RlewUnpack(Data As UShort(), Start As Integer, Count As Integer, Tag As UShort) As UShort()
        Dim Output As New List(Of UShort)
        Do While Output.Count < Count
            If Data(Start) = Tag Then
                Output.AddRange(Enumerable.Repeat(Data(Start + 2), Data(Start + 1)))
                Start += 3
            Else
                Output.Add(Data(Start))
                Start += 1
            End If
        Loop
        Return Output.ToArray()
    End Function

    ' Words equal to Tag are always written as a run; with Compress, so is any run of four or more.
    Function RlewPack(Data As UShort(), Tag As UShort, Compress As Boolean) As List(Of UShort)
        Dim Output As New List(Of UShort)
        Dim At = 0
        Do While At < Data.Length
            Dim Run = 1
            Do While At + Run < Data.Length AndAlso Data(At + Run) = Data(At) AndAlso Run < UShort.MaxValue
                Run += 1
            Loop
            If (Compress AndAlso Run > 3) OrElse Data(At) = Tag Then
                Output.AddRange({Tag, CUShort(Run), Data(At)})
            Else
                Output.AddRange(Enumerable.Repeat(Data(At), Run))
            End If
            At += Run
        Loop
        Return Output
    End Function

    ' Carmack data from Start: the unpacked byte length, then words, near pointers (count, A7,
    ' words back) and far pointers (count, A8, word index from the start of the output).
    Function CarmackUnpack(Data As Byte(), Start As Integer) As UShort()
        Dim Output As New List(Of UShort)
        Dim Count = BitConverter.ToUInt16(Data, Start) \ 2
        Dim At = Start + 2
        Do While Output.Count < Count
            Dim Copies = Data(At), Tag = Data(At + 1)
            If Tag <> &HA7 AndAlso Tag <> &HA8 Then
                Output.Add(BitConverter.ToUInt16(Data, At))
                At += 2
            ElseIf Copies = 0 Then
                Output.Add(CUShort(Tag) << 8 Or Data(At + 2))
                At += 3
            Else
                Dim From = If(Tag = &HA7, Output.Count - Data(At + 2), BitConverter.ToUInt16(Data, At + 2))
                For Copy = 0 To Copies - 1
                    Output.Add(Output(From + Copy))
                Next
                At += If(Tag = &HA7, 3, 4)
            End If
        Loop
        Return Output.ToArray()
    End Function

    ' Writes every word as it is, escaping those whose high byte is a pointer tag.
    Function CarmackPack(Data As UShort()) As Byte()
        Dim Output As New List(Of Byte)(BitConverter.GetBytes(CUShort(Data.Length * 2)))
        For Each Word In Data
            If Word >> 8 = &HA7 OrElse Word >> 8 = &HA8 Then
                Output.AddRange({CByte(0), CByte(Word >> 8), CByte(Word And 255)})
            Else
                Output.AddRange(BitConverter.GetBytes(Word))
            End If
        Next
        Return Output.ToArray()
    End Function

    Function ToWords(Data As Byte(), Start As Integer, Count As Integer) As UShort()
        Dim Words(Count - 1) As UShort
        Buffer.BlockCopy(Data, Start, Words, 0, Count * 2)
        Return Words
    End Function

    ' Copies a plane, row by row, to Target from Start on, or fills it from Source from Start on.
    Sub FlattenPlane(Plane As UShort(,), Target As UShort(), Start As Integer)
        For Y = 0 To Plane.GetLength(1) - 1
            For X = 0 To Plane.GetLength(0) - 1
                Target(Start + Y * Plane.GetLength(0) + X) = Plane(X, Y)
            Next
        Next
    End Sub

    Sub FillPlane(Plane As UShort(,), Source As UShort(), Start As Integer)
        For Y = 0 To Plane.GetLength(1) - 1
            For X = 0 To Plane.GetLength(0) - 1
                Plane(X, Y) = Source(Start + Y * Plane.GetLength(0) + X)
            Next
        Next
    End Sub
End Module

Public Class VortLevel
    Public ReadOnly Width As Integer, Height As Integer
    Public Tiles(,) As UShort, Sprites(,) As UShort

    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ReDim Tiles(Width - 1, Height - 1), Sprites(Width - 1, Height - 1)
    End Sub

    ' A plane is rounded up to a multiple of 16 bytes.
    Private ReadOnly Property PlaneWords As Integer
        Get
            Return ((Width * Height + 7) \ 8) * 8
        End Get
    End Property

    ' A dword unpacked size, then RLEW words (tag FEFE): 16 header words, the tile plane and the
    ' sprite plane.
    Public Shared Function FromFile(Path As String) As VortLevel
        Dim Data = File.ReadAllBytes(Path)
        Dim Words = RlewUnpack(ToWords(Data, 4, (Data.Length - 4) \ 2), 0, BitConverter.ToInt32(Data, 0) \ 2, &HFEFEUS)
        Dim Level As New VortLevel(Words(0), Words(1))
        FillPlane(Level.Tiles, Words, 16)
        FillPlane(Level.Sprites, Words, 16 + Words(7) \ 2)
        Return Level
    End Function

    Public Sub ToFile(Path As String, Compress As Boolean)
        Dim Words(16 + 2 * PlaneWords - 1) As UShort
        Words(0) = Width
        Words(1) = Height
        Words(2) = 2
        Words(7) = PlaneWords * 2
        FlattenPlane(Tiles, Words, 16)
        FlattenPlane(Sprites, Words, 16 + PlaneWords)
        Using Output As New BinaryWriter(File.Create(Path))
            Output.Write(Words.Length * 2)
            For Each Word In RlewPack(Words, &HFEFEUS, Compress)
                Output.Write(Word)
            Next
        End Using
    End Sub
End Class

Public Class GalaxyLevel
    Public ReadOnly Width As Integer, Height As Integer
    Public Background(,) As UShort, Foreground(,) As UShort, Infoplane(,) As UShort
    Public Name As String = ""
    Public Sig As String = "!ID!"

    Public Sub New(Width As Integer, Height As Integer)
        Me.Width = Width
        Me.Height = Height
        ReDim Background(Width - 1, Height - 1), Foreground(Width - 1, Height - 1), Infoplane(Width - 1, Height - 1)
    End Sub
End Class

Public Class GalaxyLevels
    Public ReadOnly Levels As New Dictionary(Of Byte, GalaxyLevel)
    Private Const MapHeadTag As UShort = &HABCDUS

    ' GAMEMAPS: "TED5v1.0", then per level its three planes, its header and its Sig. MAPHEAD: the
    ' RLEW tag and the offsets of the 100 level headers.
    Public Sub ToFiles(GameMapsFile As String, MapHeadFile As String, Carmack As Boolean, Rlew As Boolean)
        Dim Headers(99) As Integer
        Using Maps As New BinaryWriter(File.Create(GameMapsFile))
            Maps.Write(Encoding.ASCII.GetBytes("TED5v1.0"))
            For Each Entry In Levels
                Dim Level = Entry.Value, Starts(2) As Integer, Lengths(2) As UShort
                Dim Planes = {Level.Background, Level.Foreground, Level.Infoplane}
                For Plane = 0 To 2
                    Dim Words(Level.Width * Level.Height - 1) As UShort
                    FlattenPlane(Planes(Plane), Words, 0)
                    If Rlew Then Words = {CUShort(Words.Length * 2)}.Concat(RlewPack(Words, MapHeadTag, True)).ToArray()
                    Dim Data = If(Carmack, CarmackPack(Words), Words.SelectMany(AddressOf BitConverter.GetBytes).ToArray())
                    Starts(Plane) = Maps.BaseStream.Position
                    Lengths(Plane) = Data.Length
                    Maps.Write(Data)
                Next
                Headers(Entry.Key) = Maps.BaseStream.Position
                Array.ForEach(Starts, AddressOf Maps.Write)
                Array.ForEach(Lengths, AddressOf Maps.Write)
                Maps.Write(CUShort(Level.Width))
                Maps.Write(CUShort(Level.Height))
                Maps.Write(Encoding.ASCII.GetBytes(Level.Name.PadRight(16, ChrW(0)).Substring(0, 16)))
                Maps.Write(Encoding.ASCII.GetBytes(Level.Sig.PadRight(4, ChrW(0)).Substring(0, 4)))
            Next
        End Using
        Using Head As New BinaryWriter(File.Create(MapHeadFile))
            Head.Write(MapHeadTag)
            Array.ForEach(Headers, AddressOf Head.Write)
        End Using
    End Sub

    ' RlewTag Nothing means MAPHEAD's own tag.
    Public Shared Function FromFiles(GameMapsFile As String, MapHeadFile As String, RlewTag As UShort?, Carmack As Boolean) As GalaxyLevels
        Dim Maps = File.ReadAllBytes(GameMapsFile), Head = File.ReadAllBytes(MapHeadFile)
        Dim Tag = If(RlewTag, BitConverter.ToUInt16(Head, 0))
        Dim Result As New GalaxyLevels
        For Slot = 0 To 99
            Dim At = BitConverter.ToInt32(Head, 2 + 4 * Slot)
            If At <= 0 Then Continue For
            Dim Level As New GalaxyLevel(BitConverter.ToUInt16(Maps, At + 18), BitConverter.ToUInt16(Maps, At + 20))
            Level.Name = Encoding.ASCII.GetString(Maps, At + 22, 16).Split(ChrW(0))(0)
            Level.Sig = Encoding.ASCII.GetString(Maps, At + 38, 4)
            Dim Planes = {Level.Background, Level.Foreground, Level.Infoplane}
            For Plane = 0 To 2
                Dim Start = BitConverter.ToInt32(Maps, At + 4 * Plane)
                Dim Words = If(Carmack, CarmackUnpack(Maps, Start), ToWords(Maps, Start, BitConverter.ToUInt16(Maps, At + 12 + 2 * Plane) \ 2))
                FillPlane(Planes(Plane), RlewUnpack(Words, 1, Words(0) \ 2, Tag), 0)
            Next
            Result.Levels.Add(CByte(Slot), Level)
        Next
        Return Result
    End Function
End Class
