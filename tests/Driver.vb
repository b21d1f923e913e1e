' Windows Forms under Mono wants one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Draws frames and drives the form gp2x as a user does: its file dialog answered, its buttons pressed.
Friend Module Driver

    Function NewDir() As String
        Dim dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' An 8x8 tile, pixel 8 * row + column.
    Function Tile(pixel As Func(Of Integer, Integer, Color)) As Color()
        Return Enumerable.Range(0, 64).Select(Function(p) pixel(p \ 8, p Mod 8)).ToArray()
    End Function

    ' Each pixel (row, column) taken from pixel `from` of t.
    Function Moved(t As Color(), from As Func(Of Integer, Integer, Integer)) As Color()
        Return Tile(Function(r, c) t(from(r, c)))
    End Function

    ' Red rises along the columns and green down the rows, so every layout of it differs.
    ReadOnly Property Ramp As Color()
        Get
            Return Tile(Function(r, c) Color.FromArgb(30 + 25 * c, 30 + 25 * r, 0))
        End Get
    End Property

    ' A black 320x240 frame saved as PNG, with tiles(k) in cell k (40 cells a row).
    Function Frame(dir As String, name As String, ParamArray tiles As Color()()) As String
        Dim b As New Bitmap(320, 240)
        Using g = Graphics.FromImage(b) : g.Clear(Color.Black) : End Using
        For k = 0 To tiles.Length - 1
            For p = 0 To 63 : b.SetPixel((k Mod 40) * 8 + p Mod 8, (k \ 40) * 8 + p \ 8, tiles(k)(p)) : Next
        Next
        Dim file = Path.Combine(dir, name & ".png")
        b.Save(file)
        Return file
    End Function

    ' Presses "load frames" and chooses the files at once in the file dialog.
    Sub Choose(f As gp2x, files As String())
        Answer(f, Sub(d)
                      Dim all = Descendants(d)
                      all.OfType(Of ComboBox)().First(Function(c) c.DropDownStyle <> ComboBoxStyle.DropDownList).Text = String.Join(" ", files.Select(Function(n) """" & n & """"))
                      all.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                  End Sub)
        f.charger.PerformClick()
    End Sub

    ' Hands the next window that opens over f to reply.
    Sub Answer(f As gp2x, reply As Action(Of Form))
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               Dim d = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(o) o IsNot f)
                               If d Is Nothing Then Return
                               t.Stop()
                               reply(d)
                           End Sub
        t.Start()
    End Sub

    ' Presses b once the form next lets events through, as a user does in the middle of a run.
    Sub PressSoon(b As Button)
        Dim t As New Timer With {.Interval = 1}
        AddHandler t.Tick, Sub()
                               t.Stop()
                               b.PerformClick()
                           End Sub
        t.Start()
    End Sub

    Function Descendants(c As Control) As List(Of Control)
        Dim all As New List(Of Control) From {c}
        For Each child As Control In c.Controls : all.AddRange(Descendants(child)) : Next
        Return all
    End Function

    Function Loaded(ParamArray files As String()) As gp2x
        Dim f As New gp2x
        f.Show()
        Choose(f, files)
        Return f
    End Function

    ' Sets the slider, presses "compress frames" and reads the .k2x written beside the first frame.
    Function Compress(f As gp2x, tolerance As Integer) As Byte()
        f.tol.Value = tolerance
        f.mode0.PerformClick()
        Return File.ReadAllBytes(f.adressevideo.Text & ".k2x")
    End Function

    Function Compress(tolerance As Integer, ParamArray files As String()) As Byte()
        Using f = Loaded(files)
            Return Compress(f, tolerance)
        End Using
    End Function

    Sub AssertEndsWith(expected As MemoryStream, k2x As Byte())
        Assert.Equal(expected.ToArray(), k2x.Skip(k2x.Length - CInt(expected.Length)).ToArray())
    End Sub

    Sub PumpUntil(done As Func(Of Boolean))
        Dim watch = Diagnostics.Stopwatch.StartNew()
        While Not done() AndAlso watch.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Assert.True(done())
    End Sub
End Module
