' One test a job of the form, pressed as a user presses it.
Public Class JobTests

    <Fact>
    Public Sub StartOpensTheMainFormWithItsResources()
        Using program = Diagnostics.Process.Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "obradex.exe") & """")
            Assert.False(program.WaitForExit(3000))
            program.Kill()
        End Using
        Using f As New gp2x
            f.Show()
            Assert.Equal(New Size(320, 240), f.imag.Image.Size)
            Assert.Equal(New Size(320, 240), f.BackgroundImage.Size)
            Assert.NotNull(f.Icon)
        End Using
    End Sub

    <Fact>
    Public Sub LoadFramesShowsTheFirstAndCountsThem()
        Dim dir = NewDir()
        Using f = Loaded(RedBlackBlack(dir))
            Assert.Equal("3", f.nbimages.Text)
            Assert.Equal(Color.Red.ToArgb(), CType(f.imag.Image, Bitmap).GetPixel(0, 0).ToArgb())
            Assert.Equal(Path.Combine(dir, "a"), f.adressevideo.Text)
            Assert.True(f.bplay.Enabled And f.bpause.Enabled And f.bstop.Enabled)
            ' A second choice replaces the first; past 200 frames the rest is left out.
            Choose(f, RedBlackBlack(dir))
            Assert.Equal("3", f.nbimages.Text)
            Choose(f, Enumerable.Range(0, 201).Select(Function(k) Frame(dir, k.ToString())).ToArray())
            Assert.Equal("200", f.nbimages.Text)
        End Using
    End Sub

    <Fact>
    Public Sub PlayLoopsPauseHoldsStopGoesBackToTheFirstFrame()
        Dim dir = NewDir()
        Using f = Loaded(RedBlackBlack(dir))
            f.bplay.PerformClick()
            For Each name In {"b", "c", "a", "b"}
                PumpUntil(Function() f.nomimage.Text = Path.Combine(dir, name))
            Next
            f.bpause.PerformClick()
            Dim watch = Diagnostics.Stopwatch.StartNew()
            While watch.ElapsedMilliseconds < 300 : Application.DoEvents() : End While
            Assert.Equal(Path.Combine(dir, "b"), f.nomimage.Text)
            f.bstop.PerformClick()
            Assert.Equal(Path.Combine(dir, "a"), f.nomimage.Text)
            Assert.Equal(Color.Red.ToArgb(), CType(f.imag.Image, Bitmap).GetPixel(0, 0).ToArgb())
        End Using
    End Sub

    Private Function RedBlackBlack(dir As String) As String()
        Return {Frame(dir, "a", Tile(Function(r, c) Color.Red)), Frame(dir, "b"), Frame(dir, "c")}
    End Function

    <Fact>
    Public Sub TheSliderShowsItsValue()
        Using f As New gp2x
            f.Show()
            f.tol.Value = 7
            GetType(TrackBar).GetMethod("OnScroll", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.tol, {EventArgs.Empty})
            Assert.Equal("7", f.toll.Text)
        End Using
    End Sub

    ' Frames 1 and 2 hold a tile and its mirror in cells 0 and 1; frame 3 is black.
    <Fact>
    Public Sub CompressWritesTheK2x()
        Dim dir = NewDir()
        Dim pair = {Ramp, Moved(Ramp, Function(r, c) 8 * r + 7 - c)}
        Dim k2x As Byte()
        Using f = Loaded(Frame(dir, "a", pair), Frame(dir, "b", pair), Frame(dir, "c"))
            f.bplay.PerformClick() ' a preview left playing changes no frame compressed
            k2x = Compress(f, 1)
        End Using
        Assert.Equal({15, 1, 0}, k2x.Take(3).Select(Function(v) CInt(v)))
        Assert.Equal(3, BitConverter.ToUInt16(k2x, 3))
        Assert.Equal(2, BitConverter.ToUInt16(k2x, 5))
        ' Map, a cell after another: 3 frames in 2 runs (3 * 2 <= 2 * 3) are written raw after a 0;
        ' a single run as its count, its repeats, its tile.
        Dim tail As New MemoryStream, w As New BinaryWriter(tail)
        For cell = 0 To 1199
            If cell < 2 Then w.Write(0US) : w.Write(1US) : w.Write(1US) : w.Write(0US) Else w.Write(1US) : w.Write(CByte(2)) : w.Write(0US)
        Next
        ' Layouts five cells a word: cell 1 of frames 1 and 2 is the mirror (1 * 8 ^ 3).
        For word = 0 To 719 : w.Write(If(word Mod 240 = 0 And word < 480, 512US, 0US)) : Next
        AssertEndsWith(tail, k2x)
    End Sub

    ' The last frame alone holds a new tile, so a run that stops early counts one tile too few.
    <Fact>
    Public Sub AbortCancelsAndTheNextRunCompressesEveryFrame()
        Dim dir = NewDir()
        Dim files = {Frame(dir, "a"), Frame(dir, "b"), Frame(dir, "c", Ramp)}
        Using f = Loaded(files)
            PressSoon(f.abort)
            f.mode0.PerformClick()
            Assert.Equal("Cancelled", f.operation.Text)
            Assert.False(File.Exists(Path.Combine(dir, "a.k2x")))
            f.Reset.PerformClick()
            Choose(f, files)
            Dim k2x = Compress(f, 1)
            Assert.Equal("OK", f.operation.Text)
            Assert.Equal(3, BitConverter.ToUInt16(k2x, 3))
            Assert.Equal(2, BitConverter.ToUInt16(k2x, 5))
        End Using
    End Sub

    <Fact>
    Public Sub ResetClearsTheFramesAndEnablesLoadAndCompress()
        Dim dir = NewDir()
        Dim files = {Frame(dir, "a")}
        Using f = Loaded(files)
            Compress(f, 1)
            Assert.False(f.charger.Enabled Or f.mode0.Enabled)
            f.Reset.PerformClick()
            Assert.Equal("0", f.nbimages.Text)
            Assert.True(f.charger.Enabled And f.mode0.Enabled)
            f.mode0.PerformClick() ' no frames: nothing to compress
            ' Reset waits for the end of a run.
            Choose(f, files)
            PressSoon(f.Reset)
            Compress(f, 1)
            Assert.Equal("OK", f.operation.Text)
            Assert.Equal("1", f.nbimages.Text)
        End Using
    End Sub
End Class
