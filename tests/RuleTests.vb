' The rules that compression rests on, read back from the .k2x of frames drawn here.
Public Class RuleTests

    ' Red 4 or 10 above the ramp: the slider's tolerance is 4 per step of it, pixel by pixel.
    <Fact>
    Public Sub ToleranceDecidesWhichTilesMerge()
        Dim dir = NewDir()
        Dim raised = Function(d As Integer) Tile(Function(r, c) Color.FromArgb(30 + 25 * c + d, 30 + 25 * r, 0))
        Dim frame1 = Frame(dir, "a", Ramp, raised(4), raised(10))
        For Each expected In {(0, 4), (1, 3), (9, 2)}
            Dim k2x = Compress(expected.Item1, frame1)
            Assert.Equal(expected.Item1, k2x(1))
            Assert.Equal(expected.Item2, BitConverter.ToUInt16(k2x, 5))
        Next
    End Sub

    ' Cells 0 to 5: the ramp as is, mirH, mirD, mirDH, rot1 and rot2 of it.
    <Fact>
    Public Sub MirroredAndRotatedTilesShareOneTile()
        Dim dir = NewDir()
        Dim k2x = Compress(1, Frame(dir, "a", Ramp,
                                   Moved(Ramp, Function(r, c) 8 * r + 7 - c),
                                   Moved(Ramp, Function(r, c) 8 * (7 - r) + c),
                                   Moved(Ramp, Function(r, c) 8 * (7 - r) + 7 - c),
                                   Moved(Ramp, Function(r, c) 8 * c + 7 - r),
                                   Moved(Ramp, Function(r, c) 8 * (7 - c) + 7 - r)))
        Assert.Equal(2, BitConverter.ToUInt16(k2x, 5))
        ' Layout codes in base 8, five cells a word: 0,1,2,3,4 then 5,0,0,0,0.
        Dim tail As New MemoryStream, w As New BinaryWriter(tail)
        w.Write(CUShort(1 * 512 + 2 * 64 + 3 * 8 + 4)) : w.Write(CUShort(5 * 4096))
        For word = 2 To 239 : w.Write(0US) : Next
        AssertEndsWith(tail, k2x)
    End Sub

    ' Tile 1 changes along its rows only, tile 2 along its columns only; a bit a tile, 1 = columns.
    <Fact>
    Public Sub RleRunsAlongRowsOrColumns()
        Dim dir = NewDir()
        Dim k2x = Compress(1, Frame(dir, "a", Tile(Function(r, c) Color.FromArgb(30 + 25 * c, 0, 0)),
                                              Tile(Function(r, c) Color.FromArgb(0, 0, 30 + 25 * r))))
        Assert.Equal(3, BitConverter.ToUInt16(k2x, 5))
        Assert.Equal(16384, BitConverter.ToUInt16(k2x, 15 + 512))
    End Sub

    ' 301 colours, black among them, each used by one plain tile: the palette takes the 256 lowest
    ' 5-6-5 values; a palette tile takes 6 words (4 control bytes, 8 indices), a raw one 10.
    ' Then 256 colours used 12 times each (a plain tile and half of a two-colour tile) and black 8
    ' times (tile 0): the palette holds the 256, not black.
    <Fact>
    Public Sub PaletteColoursAreIndexedOthersWrittenRaw()
        Dim dir = NewDir()
        Dim colour = Function(i As Integer) Color.FromArgb((i Mod 32) * 8, (i \ 32) * 4, 0)
        Dim value = Function(i As Integer) (i Mod 32) * 2048 + (i \ 32) * 32
        Dim palette = Function(file As Byte()) Enumerable.Range(0, 256).Select(Function(k) CInt(BitConverter.ToUInt16(file, 15 + 2 * k)))
        Dim colours = Enumerable.Range(1, 300).ToArray()
        Dim k2x = Compress(0, Frame(dir, "a", colours.Select(Function(i) Tile(Function(r, c) colour(i))).ToArray()))
        Assert.Equal(301, BitConverter.ToUInt16(k2x, 5))
        Assert.Equal(256 * 6 + 45 * 10, BitConverter.ToInt32(k2x, 7))
        Assert.Equal({0}.Concat(colours.Select(value)).OrderBy(Function(v) v).Take(256), palette(k2x))
        Dim plain = Enumerable.Range(1, 256).Select(Function(i) Tile(Function(r, c) colour(i)))
        Dim halves = Enumerable.Range(0, 128).Select(Function(k) Tile(Function(r, c) colour(2 * k + If(r < 4, 1, 2))))
        k2x = Compress(0, Frame(dir, "b", plain.Concat(halves).ToArray()))
        Assert.Equal(Enumerable.Range(1, 256).Select(value).OrderBy(Function(v) v), palette(k2x))
    End Sub

    ' 60600 plain tiles, 600 in the first frame and 1200 in each of 50 more: the frame that passes
    ' 60000 tiles ends the run, which says so and writes nothing.
    <Fact>
    Public Sub PastSixtyThousandTilesTheRunIsCancelled()
        Dim dir = NewDir(), told = False
        Dim files = Enumerable.Range(0, 51).Select(Function(n) Frame(dir, n.ToString("00"),
            Enumerable.Range(Math.Max(1, 1200 * n - 599), If(n = 0, 600, 1200)).Select(Function(k) Tile(Function(r, c) Color.FromArgb(k Mod 256, k \ 256, 0))).ToArray())).ToArray()
        Using f = Loaded(files)
            Answer(f, Sub(d)
                          told = True
                          d.Close()
                      End Sub)
            f.tol.Value = 0
            f.mode0.PerformClick()
            Assert.True(told)
            Assert.Equal("Cancelled", f.operation.Text)
            Assert.Equal("60601", f.txtnbtiles.Text)
            Assert.False(File.Exists(f.adressevideo.Text & ".k2x"))
        End Using
    End Sub
End Class
