''' <summary>
''' Splits Windows-style path strings into file name, parent folder, extension and
''' extension-stripped forms by finding the last backslash or dot with InStrRev, and also turns
''' positive whole numbers into binary or octal digit strings and tests their parity. Each function
''' works only on its arguments and keeps no shared state, so they can be called in any order.
''' </summary>
Module Module1

    Private Declare Function WNetGetConnection _
           Lib "mpr.dll" Alias "WNetGetConnectionA" ( _
           ByVal lpszLocalName As String, _
           ByVal lpszRemoteName As String, _
           ByVal cbRemoteName As Long) As Long
Private Declare Function PathRelativePathTo Lib "shlwapi.dll" Alias "PathRelativePathToA" (ByVal pszPath As String, ByVal pszFrom As String, ByVal dwAttrFrom As Long, ByVal pszTo As String, ByVal dwAttrTo As Long) As Long
Private Declare Function PathIsRelative Lib "shlwapi.dll" Alias "PathIsRelativeA" (ByVal pszPath As String) As Long
Private Declare Function PathCanonicalize Lib "shlwapi.dll" Alias "PathCanonicalizeA" (ByVal pszBuf As String, ByVal pszPath As String) As Long

Private Const MAX_PATH As Long = 260
Private Const FILE_ATTRIBUTE_DIRECTORY As Long = &H10
Private Const FILE_ATTRIBUTE_NORMAL As Long = &H80


    ''' <summary>
    ''' With no backslash, InStrRev gives 0 and the whole string is kept. A leading dot, as in
    ''' ".ini", leaves oPos at 0, so the name is not cut.
    ''' </summary>
    Public Function GetFileName(ByVal LongFileName As String, ByVal RemoveExtention As Boolean) As String

        Dim oPos As Long
        oPos = InStrRev(LongFileName, "\")
        GetFileName = Mid(LongFileName, oPos + 1)
        If Not RemoveExtention Then Exit Function

        oPos = InStrRev(GetFileName, ".") - 1
        If oPos <= 0 Then Exit Function

        GetFileName = Left(GetFileName, oPos)

    End Function

    Public Function GetFilePath(ByVal LongFileName As String, ByVal RemoveExtention As Boolean) As String

        Dim oPos As Long
        GetFilePath = LongFileName

        ' Unlike GetFileName, the folder part is kept; only the file name's text from its last dot is
        ' dropped.
        If Not RemoveExtention Then Exit Function

        oPos = InStrRev(GetFilePath, ".") - 1

        ' A dot in a folder name, or first in the file name, is no extension.
        If oPos <= InStrRev(GetFilePath, IO.Path.DirectorySeparatorChar) Then Exit Function

        GetFilePath = Left(GetFilePath, oPos)

    End Function

    ''' <summary>
    ''' Cuts from the last dot anywhere in the string, even inside a folder name: "a.b\c" gives "a".
    ''' </summary>
    Public Function VirerNumero(ByVal LongFileName As String) As String

        Dim oPos As Long

        VirerNumero = LongFileName

        oPos = InStrRev(VirerNumero, ".") - 1

        If oPos <= 0 Then Exit Function

        VirerNumero = Left(VirerNumero, oPos)


    End Function


    ''' <summary>
    ''' Returns an empty string when there is no dot; "x.tar.gz" gives only "gz", or ".gz" with
    ''' WithDot.
    ''' </summary>
    Public Function GetFileExtention(ByVal sFileName As String, ByVal WithDot As Boolean) As String

        Dim oPos As Long

        oPos = InStrRev(sFileName, ".")

        If oPos = 0 Then Exit Function

        GetFileExtention = Mid(sFileName, oPos + IIf(WithDot, 0, 1))

    End Function


    ''' <summary>
    ''' Gives only the immediate parent folder: for "C:\a\b\f.txt", oPos is 6, the search back from
    ''' there finds the backslash at 5, oPos2 is 6, and the result is "b". A path whose only
    ''' backslash is first returns an empty string.
    ''' </summary>
    Public Function GetFileFolder(ByVal LongFileName As String, ByVal PathSeparator As Boolean) As String

        Dim oPos As Long
        Dim oPos2 As Long

        oPos = InStrRev(LongFileName, "\") - 1


        If Not oPos > 0 Then Exit Function

        oPos2 = InStrRev(LongFileName, "\", oPos) + 1


        GetFileFolder = Mid(LongFileName, oPos2, oPos - oPos2 + 1) & IIf(PathSeparator, "\", "")


    End Function

    ''' <summary>
    ''' Prepends each remainder of repeated halving, so 6 gives "110"; zero or negative input skips
    ''' the loop and returns an empty string.
    ''' </summary>
    Public Function conv_dec_bin(ByVal dec As Long) As String

        Dim mdiv As Long
        Do While dec > 0
            mdiv = Int(dec / 2)
            conv_dec_bin = CStr(dec - (mdiv * 2)) + conv_dec_bin
            dec = mdiv
        Loop

    End Function
    ''' <summary>
    ''' The same method in base 8: 64 gives "100".
    ''' </summary>
    Public Function conv_dec_oct(ByVal dec As Long) As String

        Dim mdiv As Long
        Do While dec > 0
            mdiv = Int(dec / 8)
            conv_dec_oct = CStr(dec - (mdiv * 8)) + conv_dec_oct
            dec = mdiv
        Loop


    End Function

    Public Function pair(ByVal Number As Long) As Boolean
        ' Tests the lowest bit, so even negative numbers also count as even.
        pair = (Number And 1) = 0
    End Function

    Public Function impair(ByVal Number As Long) As Boolean
        impair = CBool(Number And 1)
    End Function


End Module
