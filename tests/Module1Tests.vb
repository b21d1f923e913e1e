' Module1's helpers, on the cases their comments give.
Public Class Module1Tests

    <Fact>
    Public Sub PathHelpers()
        Assert.Equal("file", GetFileName("C:\dir\sub\file.txt", True))
        Assert.Equal("file.txt", GetFileName("file.txt", False))
        ' A name that is all extension stays whole; the next case shows only the part after the
        ' last dot is dropped.
        Assert.Equal(".txt", GetFileName(".txt", True))
        Assert.Equal("report.v2", GetFileName("report.v2.pdf", True))
        Assert.Equal("C:\dir\file", GetFilePath("C:\dir\file.txt", True))
        Assert.Equal("C:\dir\file.txt", GetFilePath("C:\dir\file.txt", False))
        Assert.Equal("frame", VirerNumero("frame.001"))
        Assert.Equal(".txt", GetFileExtention("a.txt", True))
        Assert.Equal("txt", GetFileExtention("a.txt", False))
        ' With no dot there is no extension, so the result is Nothing rather than an empty string.
        Assert.Null(GetFileExtention("a", True))
        Assert.Equal("sub\", GetFileFolder("C:\dir\sub\file.txt", True))
        Assert.Equal("sub", GetFileFolder("C:\dir\sub\file.txt", False))
        ' With no folder name before the file, the result is Nothing.
        Assert.Null(GetFileFolder("\file.txt", True))
    End Sub

    <Fact>
    Public Sub NumberHelpers()
        Assert.Equal("110", conv_dec_bin(6))
        ' Zero gives Nothing, not "0".
        Assert.Null(conv_dec_bin(0))
        Assert.Equal("100", conv_dec_oct(64))
        Assert.Null(conv_dec_oct(-8))
        ' Negative numbers are judged by their parity too.
        Assert.True(pair(-4) And Not pair(3))
        Assert.True(impair(-3) And Not impair(2))
    End Sub
End Class
