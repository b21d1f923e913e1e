' Converts a sequence of still images into one .k2x file by cutting frames into a 40 by 30 grid of
' 8x8 tiles, keeping one copy of each distinct tile and coding the others by catalog index. The
' compress button drives the flow: each frame is loaded into imag, its pixels are copied into
' imageR/V/B, and tilesRLE matches its tiles against the catalog, allowing six flips or rotations
' within a tolerance, and fills map_bin and mapMirroirs. After the frames, calculTopCoul picks 256
' frequent 16-bit colors as a palette, and fecrireK2x runs twice: a counting pass that only totals
' tailleTiles and tailleMap, then a writing pass that puts those sizes in the header. The tile,
' map and run buffers are class-wide state shared by these steps, so they must run in that order.
' A timer also plays the loaded frames back as a preview.
Imports System.IO

Public Class gp2x
    Const MAX_FRAMES As Byte = 200
    Const MAX_TILES As UInt16 = 60000

    ''' <summary>
    ''' images holds the selected file paths; map_bin and mapMirroirs hold, for tile slot 1200*frame
    ''' + 40*row + column, the catalog tile index and the orientation code (0 to 5) found for it, so
    ''' 240000 covers 200 frames of 1200 slots.
    ''' </summary>
    Dim images(MAX_FRAMES) As String, map_bin(240000) As UInt16, mapMirroirs(240000) As Byte

    Dim onetile(64) As Color, oneTileCopies(64) As Byte
    Dim onetile_R(8, 8) As Int16, onetile_G(8, 8) As Int16, onetile_B(8, 8) As Int16
    ''' <summary>
    ''' Channels of the frame being compressed, indexed (x, y); the bounds fit frames up to 320 by
    ''' 240.
    ''' </summary>
    Dim imageR(320, 240) As Int16, imageV(320, 240) As Int16, imageB(320, 240) As Int16 'one image
    ''' <summary>
    ''' Channels of the 8x8 tile being matched, stored row by row at index x + 8*y.
    ''' </summary>
    Dim onetileAR(64) As Int16, onetileAV(64) As Int16, onetileAB(64) As Int16
    Dim onetileBR(64) As Int16, onetileBV(64) As Int16, onetileBB(64) As Int16
    ' Room for the 1200 tiles of the frame that passes 60000, as tilesRLE checks after each frame.
    Dim tilesR(MAX_TILES + 1200, 64) As Int16, tilesV(MAX_TILES + 1200, 64) As Int16, tilesB(MAX_TILES + 1200, 64) As Int16
    ''' <summary>
    ''' Reduced copies of each catalog tile: red and blue divided by 8 (0 to 31), green by 4 (0 to
    ''' 63), so R*2048 + G*32 + B packs a pixel into one 16-bit color.
    ''' </summary>
    Dim tilesR16(MAX_TILES + 1200, 64) As Int16, tilesV16(MAX_TILES + 1200, 64) As Int16, tilesB16(MAX_TILES + 1200, 64) As Int16
    ''' <summary>
    ''' tileM keeps each catalog tile's per-channel sums for the quick rejection in
    ''' comparertilesRLE; oneTileM holds the same sums for the current tile.
    ''' </summary>
    Dim tileM(MAX_TILES + 1200, 3) As Int16, oneTileM(3) As Int16
    ''' <summary>
    ''' Scan order chosen for each tile by ecrireTile: 0 for row by row, 1 for column by column.
    ''' </summary>
    Dim sensRLE(MAX_TILES) As Byte
    ''' <summary>
    ''' position carries the result of comparertilesRLE back to tilesRLE: 255 for no match, else the
    ''' orientation code. tolerance is the per-pixel limit for tile matching, toleranceRLE the limit
    ''' for merging pixels into a run.
    ''' </summary>
    Dim position, tolerance, toleranceRLE As Byte
    Dim Couleur As Color, nbframes, fcourante As UInt16, totalTiles As UInt16
    Dim i, ii, nbtiles As Integer, iii As Long, tmp As Int16, imageplay As Int16, numliste As Int16
    Dim dimx, dimy, nbtilesx, nbtilesy As Integer, nbtilesxy As Integer, tilesWH As Int16, xx, yy As Int32, extra As Int32
    Dim x, y, repetition As Byte, indexRLE, indexCopies, tailleMap, tailleTiles As Integer, tileok As Integer
    Dim colorA, colorB, colorA15, colorB15 As Integer, copies As Byte, Ra, Va, Ba, Rb, Vb, Bb, diffR, diffV, diffB As Int16
    Dim indexA, indexB As Byte
    ''' <summary>
    ''' topCoul counts, for each packed 16-bit color value, how many runs of the chosen tile
    ''' encodings start with it.
    ''' </summary>
    Dim totalRLE As Integer, copiesRLE(3840000) As Byte, couleurs(3840000) As Integer, pairCop As Boolean, topCoul(66000) As Integer
    ''' <summary>
    ''' palette lists the colors that tiles may reference by a one-byte index; oneTileCop and
    ''' oneTileCou16 are the run buffers filled by RLE0 or RLE1 (run length minus one, and run
    ''' color) and read by ecrireTile.
    ''' </summary>
    Dim palette(256) As Integer, oneTileCop(64) As Integer, oneTileCou16(64) As Integer
    Dim nomvideo As String, adresseimage As String
    Dim idem, fini, annulation As Boolean
    ''' <summary>
    ''' Opened only in the writing pass of fecrireK2x; ecriture writes through it.
    ''' </summary>
    Dim bw As BinaryWriter

    Private Sub charger_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles charger.Click
        Label1.Text = OpenFileDialog1.FileNames.Length
        OpenFileDialog1.Filter = "Fichiers *.bmp|*.bmp|Fichiers *.png|*.png|Fichiers *.jpg|*.jpg|Fichiers *.gif|*.gif|" & _
        "Tous les fichiers|*.*"
        OpenFileDialog1.Multiselect = True
        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then
            If Not OpenFileDialog1.FileNames Is Nothing Then
                nbframes = 0
                ' Only the first MAX_FRAMES selected files are kept, and nbframes counts them.
                For i As Integer = 0 To Math.Min(OpenFileDialog1.FileNames.Length, MAX_FRAMES) - 1
                    images(i) = OpenFileDialog1.FileNames(i)
                    nbframes += 1
                Next
            Else
                images(0) = OpenFileDialog1.FileName
            End If
        Else : Exit Sub
        End If
        nomvideo = GetFileName(images(0), True)
        adressevideo.Text = GetFilePath(images(0), True)
        bplay.Enabled = True
        bpause.Enabled = True
        bstop.Enabled = True
        imag.Image = System.Drawing.Image.FromFile(images(0))
        dimx = imag.Width : dimy = imag.Height
        ' The division yields a Double that is rounded into the Integer; a width of 320 gives 40
        ' tiles.
        nbtilesx = imag.Width / 8
        nbtilesy = imag.Height / 8
        nbtilesxy = nbtilesx * nbtilesy
        nbimages.Text = nbframes
    End Sub

    Private Sub gp2x_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        numliste = 0
        fini = False
        imageplay = 0
        tilesWH = 1200
        Reset.Enabled = False
    End Sub

    '***********************************************************fonctions

    Private Sub fsuite()
        numliste += 1
        ' The quotient is a Double, so 3 frames of 12 gives 25 rather than 0.
        tmp = (numliste / nbframes) * 100
        If tmp < 101 Then barretotal.Value = tmp
        If numliste < nbframes Then
            nomimage.Text = GetFileName(images(numliste), True)
        Else : fini = True
        End If
    End Sub

    Private Sub start()
        annulation = False
        fini = False
        bplay.Enabled = False : bpause.Enabled = False : bstop.Enabled = False
        fpause() ' a playing preview would put another frame in imag before it is scanned
        charger.Enabled = False : adressevideo.Enabled = False : mode0.Enabled = False : Reset.Enabled = False
        fcourante = 0 : totalTiles = 1
        ' Pixel matching allows four times the slider value per pixel, summed over the three
        ' channels, while run merging uses the slider value on the reduced channels; a slider at 5
        ' gives 20 and 5.
        tolerance = tol.Value * 4 : toleranceRLE = tol.Value : extra = 0
        barretotal.Value = 0 : barre.Value = 0
    End Sub

    Private Sub mode0_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mode0.Click
        If nbframes > 0 Then compressionRLE()
    End Sub

    Private Sub compressionRLE()
        start()
        imag.Image = System.Drawing.Image.FromFile(images(0))
        ' Resets the catalog to the single reserved black tile, so new tiles are numbered from 1.
        amorcer_tilesRLE()
        fcourante = 0
        Do 'premiere passe
            imag.Image.Dispose()
            imag.Image = System.Drawing.Image.FromFile(images(fcourante))
            nomimage.Text = GetFileName(images(fcourante), True)
            operation.Text = "compressing frame " & fcourante + 1
            barretotal.Value = ((fcourante + 1) / nbframes) * 100
            ' Lets the abort button and progress bars respond between frames; abort sets fini and
            ' annulation, which the checks below read.
            Application.DoEvents()
            scannerImageRLE(imag.Image)
            tilesRLE(fcourante)
            If fini = True Then Exit Do
            If fcourante + 1 = nbframes Then Exit Do
            fcourante += 1
        Loop While fcourante <= MAX_FRAMES
        If annulation = False Then
            ' Palette selection must come before both write passes, because ecrireTile decides per
            ' run whether its color is in the palette.
            calculTopCoul()
            operation.Text = "calculating file size"
            Application.DoEvents()
            ' The first pass writes nothing; it only totals tailleTiles and tailleMap, which the
            ' second pass puts in the header ahead of the data they measure.
            fecrireK2x(GetFilePath(adressevideo.Text, True) & ".k2x", 0) 'calculer la longueur du fichier
            operation.Text = "writting .k2x file"
            Application.DoEvents()
            fecrireK2x(GetFilePath(adressevideo.Text, True) & ".k2x", 1) 'écriture du fichier
            operation.Text = "OK"
        Else
            operation.Text = "Cancelled"
        End If
        adressevideo.Enabled = True
        bplay.Enabled = True : bpause.Enabled = True : bstop.Enabled = True : Reset.Enabled = True
        txtnbtiles.Text = totalTiles
    End Sub

    Private Sub amorcer_tilesRLE()
        Dim bmp As New Bitmap(imag.Image)
        Couleur = bmp.GetPixel(0, 0)
        For i = 0 To 63
            tilesR(0, i) = 0 : tilesV(0, i) = 0 : tilesB(0, i) = 0
            tilesR16(0, i) = 0 : tilesV16(0, i) = 0 : tilesB16(0, i) = 0
        Next
        map_bin(0) = 0 : mapMirroirs(0) = 0 : totalTiles = 1
        ' Tile zero is all black with zero channel sums, and it takes part in matching like any
        ' other catalog tile.
        tileM(0, 0) = 0 : tileM(0, 1) = 0 : tileM(0, 2) = 0 'tile zero
    End Sub

    Private Sub scannerImageRLE(ByRef monBitmap As Bitmap)
        ' dimx and dimy come from the first loaded image, so later frames are read over that same
        ' area.
        For yy As Int16 = 0 To dimy - 1 : For xx As Int16 = 0 To dimx - 1
                Couleur = monBitmap.GetPixel(xx, yy)
                imageR(xx, yy) = Couleur.R : imageV(xx, yy) = Couleur.G : imageB(xx, yy) = Couleur.B
            Next : Next
    End Sub

    Private Sub calculTileM()
        oneTileM(0) = 0 : oneTileM(1) = 0 : oneTileM(2) = 0
        ' Each sum is at most 64 * 255 = 16320, which fits the Int16 totals.
        For i As Integer = 0 To 63
            oneTileM(0) += onetileAR(i)
            oneTileM(1) += onetileAV(i)
            oneTileM(2) += onetileAB(i)
        Next i
    End Sub

    Private Sub tilesRLE(ByVal frame As Int16)
        Dim xx, yy As Integer
        ' The grid is fixed at 30 rows of 40 tiles, so 1200 slots are scanned per frame whatever
        ' dimx and dimy are.
        For ligne As Byte = 0 To 29
            barre.Value = (ligne / 29) * 100
            Application.DoEvents()
            For colonne As Byte = 0 To 39
                xx = colonne * 8 : yy = ligne * 8
                For y = 0 To 7 : For x = 0 To 7
                        onetileAR(x + 8 * y) = imageR(xx + x, yy + y)
                        onetileAV(x + 8 * y) = imageV(xx + x, yy + y)
                        onetileAB(x + 8 * y) = imageB(xx + x, yy + y)
                    Next : Next
                calculTileM()
                ' The search below stops at the first catalog tile that comparertilesRLE accepts,
                ' not the closest one, so earlier tiles win; a rejection leaves position at 255.
                position = 255
                For ii = 0 To totalTiles - 1 'comparer toutes les autres tiles avec la tile courante
                    comparertilesRLE(ii) 'position = 255 sinon, la position indique la couleur de la tile miroir par laquelle elle est remplacée
                    If position < 255 Then
                        ' Slot example: frame 2, row 3, column 5 gives 3*40 + 5 + 2400 = 2525.
                        map_bin((ligne * 40) + colonne + (1200 * frame)) = ii : mapMirroirs((ligne * 40) + colonne + (1200 * frame)) = position : GoTo suivante
                    End If
                Next
suivante:
                ' When nothing matched, the For loop has ended with ii equal to totalTiles, so the
                ' map entry below points at the tile being added, with orientation 0.
                If position = 255 Then 'nouvelle tile unique
                    For x = 0 To 63
                        tilesR(totalTiles, x) = onetileAR(x)
                        tilesV(totalTiles, x) = onetileAV(x)
                        tilesB(totalTiles, x) = onetileAB(x)
                        ' Int of the quotient rounds down, so a red of 255 becomes 31 and a green
                        ' of 255 becomes 63.
                        tilesR16(totalTiles, x) = Int(onetileAR(x) / 8)
                        tilesV16(totalTiles, x) = Int(onetileAV(x) / 4)
                        tilesB16(totalTiles, x) = Int(onetileAB(x) / 8)
                    Next x
                    tileM(totalTiles, 0) = oneTileM(0) : tileM(totalTiles, 1) = oneTileM(1) : tileM(totalTiles, 2) = oneTileM(2)
                    map_bin((ligne * 40) + colonne + (1200 * frame)) = ii : mapMirroirs((ligne * 40) + colonne + (1200 * frame)) = 0 'ajout tile au catalogue
                    totalTiles += 1
                End If
            Next colonne
        Next ligne
        ' Extrapolates the catalog size: 500 tiles after 2 of 10 frames predicts 2500.
        Label1.Text = "expected total tiles: " & Int(totalTiles / (frame + 1) * nbframes)

        txtnbtiles.Text = totalTiles
        ' Setting both flags ends the frame loop in compressionRLE and skips writing the file.
        If totalTiles > MAX_TILES Then
            MsgBox("too much tiles") : fini = True : annulation = True
        End If
    End Sub

    ''' <summary>
    ''' Sum of the absolute red, green and blue differences between pixel a of the current tile and
    ''' pixel b of the catalog tile, from 0 to 765.
    ''' </summary>
    Private Function AbsPixels(ByVal tile As Integer, ByVal a As Byte, ByVal b As Byte) As Integer 'calcul distance entre deux pixels
        Return Math.Abs(onetileAR(a) - tilesR(tile, b)) + Math.Abs(onetileAV(a) - tilesV(tile, b)) + Math.Abs(onetileAB(a) - tilesB(tile, b))
    End Function


    Private Sub comparertilesRLE(ByVal tile As Integer) ' fonction très compliquée
        Dim absDiffMirD, absDiffAsIs, absDiffRot1, absDiffMirH, absDiffMirDH, absDiffRot2 As Integer
        Dim actifAsIs, actifMirD, actifRot1, actifMirH, actifMirDH, actifRot2, pixel As Byte
        Dim scoreAsIs, scoreMirH, scoreMirD, scoreMirDH, scoreRot1, scoreRot2 As Integer
        Dim scoreMin As Integer, colonne, ligne As Byte
        ' Channel sums do not depend on orientation, and if every pixel stays within tolerance
        ' each channel's sum differs by at most 64 times the tolerance, so a larger gap rules out
        ' all six candidates at once.
        If Math.Abs(oneTileM(0) - tileM(tile, 0)) > tolerance * 64 Then Exit Sub
        If Math.Abs(oneTileM(1) - tileM(tile, 1)) > tolerance * 64 Then Exit Sub
        If Math.Abs(oneTileM(2) - tileM(tile, 2)) > tolerance * 64 Then Exit Sub 'filtre rapide

        ' Six candidates are tested side by side; for pixel (row, column) of the current tile the
        ' catalog pixel compared is the same position for code 0, (row, 7-column) for 1, (7-row,
        ' column) for 2, (7-row, 7-column) for 3, (column, 7-row) for 4 and (7-column, 7-row) for
        ' 5. A candidate drops out at the first pixel whose distance exceeds tolerance.
        actifAsIs = 1 : actifMirH = 1 : actifMirD = 1 : actifMirDH = 1 : actifRot1 = 1 : actifRot2 = 1
        scoreAsIs = 0 : scoreMirH = 0 : scoreMirD = 0 : scoreMirDH = 0 : scoreRot1 = 0 : scoreRot2 = 0

        For ligne = 0 To 7
            For colonne = 0 To 7
                pixel = 8 * ligne + colonne
                If actifAsIs = 1 Then 'unique
                    absDiffAsIs = AbsPixels(tile, pixel, pixel)
                    If absDiffAsIs <= tolerance Then scoreAsIs = scoreAsIs + absDiffAsIs Else actifAsIs = 0
                End If
                If actifMirH = 1 Then 'mirH
                    absDiffMirH = AbsPixels(tile, pixel, 8 * ligne + 7 - colonne)
                    scoreMirH += absDiffMirH : If absDiffMirH > tolerance Then actifMirH = 0
                End If
                If actifMirD = 1 Then 'mirD
                    absDiffMirD = AbsPixels(tile, pixel, 8 * (7 - ligne) + colonne)
                    scoreMirD += absDiffMirD : If absDiffMirD > tolerance Then actifMirD = 0
                End If
                If actifMirDH = 1 Then 'mirDH
                    absDiffMirDH = AbsPixels(tile, pixel, 8 * (7 - ligne) + 7 - colonne)
                    scoreMirDH += absDiffMirDH : If absDiffMirDH > tolerance Then actifMirDH = 0
                End If
                If actifRot1 = 1 Then 'rot1
                    absDiffRot1 = AbsPixels(tile, pixel, 8 * colonne + 7 - ligne)
                    scoreRot1 += absDiffRot1 : If absDiffRot1 > tolerance Then actifRot1 = 0
                End If
                If actifRot2 = 1 Then 'rot2
                    absDiffRot2 = AbsPixels(tile, pixel, 8 * (7 - colonne) + 7 - ligne)
                    scoreRot2 += absDiffRot2 : If absDiffRot2 > tolerance Then actifRot2 = 0
                End If
                ' Once all six have dropped out the tile is rejected without finishing the scan,
                ' and position stays 255.
                If actifAsIs + actifMirH + actifMirD + actifMirDH + actifRot1 + actifRot2 = 0 Then Exit Sub
            Next
        Next
        ' 48960 is 64 * 765, the largest possible score. Multiplying scoreMin by a dropped
        ' candidate's flag makes its bound 0, and scores are never negative, so it cannot win;
        ' ties keep the earlier code. Surviving scores are at most 64 * 255 = 16320, so a survivor
        ' always sets position.
        scoreMin = 48960 'position initiale unique arbitraire 
        If actifAsIs = 1 Then position = 0 : scoreMin = scoreAsIs
        If scoreMirH < scoreMin * actifMirH Then position = 1 : scoreMin = scoreMirH
        If scoreMirD < scoreMin * actifMirD Then position = 2 : scoreMin = scoreMirD
        If scoreMirDH < scoreMin * actifMirDH Then position = 3 : scoreMin = scoreMirDH
        If scoreRot1 < scoreMin * actifRot1 Then position = 4 : scoreMin = scoreRot1
        If scoreRot2 < scoreMin * actifRot2 Then position = 5 : scoreMin = scoreRot2
    End Sub

#Region "bplay"
    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        nomimage.Text = GetFileName(images(imageplay), True)
        ' Disposing the shown image releases it before the next file is loaded.
        imag.Image.Dispose()
        imag.Image = System.Drawing.Image.FromFile(images(imageplay))
        imageplay += 1
        ' Wraps back to the first frame after the last of nbframes.
        If imageplay > nbframes - 1 Then imageplay = 0
    End Sub

    Private Sub bplay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bplay.Click
        fplay()
    End Sub

    Private Sub bpause_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bpause.Click
        fpause()
    End Sub

    Private Sub bstop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bstop.Click
        fstop()
    End Sub

    Private Sub fplay()
        Timer1.Enabled = True
    End Sub

    Private Sub fpause()
        Timer1.Enabled = False
    End Sub

    Private Sub fstop()
        Timer1.Enabled = False
        imageplay = 0
        nomimage.Text = GetFileName(images(imageplay), True)
        imag.Image = System.Drawing.Image.FromFile(images(imageplay))
    End Sub
#End Region

    Private Sub imag_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles imag.MouseUp
        Dim bmp As New Bitmap(imag.Image)
        ' Stores the clicked pixel's color in the shared Couleur field.
        Couleur = bmp.GetPixel(e.X, e.Y)
    End Sub

    Private Sub tol_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tol.Scroll
        toll.Text = tol.Value
    End Sub

    Private Sub adressevideo_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        nomvideo = GetFileName(adressevideo.Text, True)
    End Sub

#Region "RLE"
    ''' <summary>
    ''' Splits the tile's 64 reduced pixels, taken row by row, into runs that grow while each next
    ''' pixel's summed channel difference from the run's first pixel stays within toleranceRLE, up
    ''' to maxAgain + 1 pixels. The first color goes to oneTileCou16, the length minus one to
    ''' oneTileCop, and pass 1 also counts the color in topCoul. Returns the run count, 8 for a
    ''' uniform tile with maxAgain 7, up to 64.
    ''' </summary>
    Private Function RLE0(ByVal tile As Integer, ByVal maxAgain As Byte, ByVal pass As Byte) As Integer 'le tile, la taille max de répétition, la passe
        Dim rle0Indexes(64) As Integer
        Dim i0, start, repet, c0 As Integer
        start = 0 : c0 = 0 : i0 = 0
        While i0 < 64
            ' Clearing the run-length buffer makes slots past the last run read as 0 in
            ' ecrireTile.
            rle0Indexes(i0) = tilesR16(tile, i0) * 2048 + tilesV16(tile, i0) * 32 + tilesB16(tile, i0) : oneTileCop(i0) = 0 : i0 += 1
        End While
        While start < 64
            ' repet 0 compares the start pixel with itself, so a run holds at least one pixel, and
            ' the loop ends with repet equal to the run length.
            For repet = 0 To maxAgain
                If start + repet = 64 Then Exit For
                diffR = Math.Abs(tilesR16(tile, start + repet) - tilesR16(tile, start))
                diffV = Math.Abs(tilesV16(tile, start + repet) - tilesV16(tile, start))
                diffB = Math.Abs(tilesB16(tile, start + repet) - tilesB16(tile, start))
                If diffR + diffV + diffB > toleranceRLE Then Exit For
            Next repet
            oneTileCou16(c0) = rle0Indexes(start)
            If pass = 1 Then topCoul(rle0Indexes(start)) = topCoul(rle0Indexes(start)) + 1
            oneTileCop(c0) = repet - 1
            start += repet : c0 += 1
        End While
        Return c0
    End Function

    ''' <summary>
    ''' Same run splitting as RLE0, but walking the tile column by column: step k of the walk is
    ''' pixel 8*(k mod 8) + k div 8, so steps 0, 1, 8 and 9 are pixels 0, 8, 1 and 9.
    ''' </summary>
    Private Function RLE1(ByVal tile As Integer, ByVal maxAgain As Byte, ByVal pass As Byte) As Integer
        Dim rle1Indexes(64) As Integer
        Dim i1, start, repet, c1 As Integer, _
        startx, starty, repetx, repety, startis, repetis As Integer
        start = 0 : c1 = 0 : i1 = 0
        While i1 < 64
            rle1Indexes(i1) = tilesR16(tile, i1) * 2048 + tilesV16(tile, i1) * 32 + tilesB16(tile, i1) : oneTileCop(i1) = 0 : i1 += 1
        End While
        While start < 64
            For repet = 0 To maxAgain
                If start + repet = 64 Then Exit For
                repetx = Int((start + repet) / 8) : repety = start + repet - 8 * repetx
                repetis = 8 * repety + repetx
                startx = Int(start / 8) : starty = start - 8 * startx
                startis = 8 * starty + startx
                diffR = Math.Abs(tilesR16(tile, repetis) - tilesR16(tile, startis))
                diffV = Math.Abs(tilesV16(tile, repetis) - tilesV16(tile, startis))
                diffB = Math.Abs(tilesB16(tile, repetis) - tilesB16(tile, startis))
                If diffR + diffV + diffB > toleranceRLE Then Exit For
            Next repet
            ' startis depends only on start, so it is the run's first pixel.
            oneTileCou16(c1) = rle1Indexes(startis)
            If pass = 1 Then topCoul(rle1Indexes(startis)) = topCoul(rle1Indexes(startis)) + 1
            oneTileCop(c1) = repet - 1
            start += repet : c1 += 1
        End While
        Return c1
    End Function

    ''' <summary>
    ''' Walks the frames of slot map, counting consecutive frames that repeat the current tile index
    ''' and restarting on each change; the first value is read from map_bin at the shared field i,
    ''' and the result is the length of the final run.
    ''' </summary>
    Private Function RLEMap(ByVal map As Integer) As Integer
        Dim c, a As Byte, aa As Short, b As Byte, cc(MAX_FRAMES) As Short, copiesMap(MAX_FRAMES) As Byte
        c = 0 : a = 0 : aa = map_bin(i)
        For b = 1 To nbframes - 1
            If aa = map_bin(map + b * 1200) Then a += 1 Else copiesMap(c) = a : cc(c) = aa : c += 1 : aa = map_bin(map + b * 1200) : a = 0
        Next
        Return a + 1
    End Function

    Private Sub calculTopCoul()
        Dim r0, r1 As Byte, i As Integer, maxAgain As Byte, seuil As Integer, nbCouleurs As Integer, tri(65999) As Integer
        For i = 0 To 65999 : topCoul(i) = 0 : Next i
        For i = 0 To 255 : palette(i) = 0 : Next i
        ' Both scan orders are tried without counting, then the shorter is rerun with pass 1 so
        ' only its colors are counted; a tie counts the row order, the same choice ecrireTile
        ' makes.
        maxAgain = 7 : For itile As Integer = 0 To totalTiles - 1 : r0 = RLE0(itile, maxAgain, 0) : r1 = RLE1(itile, maxAgain, 0) : If r1 < r0 Then RLE1(itile, maxAgain, 1) Else RLE0(itile, maxAgain, 1)
        Next
        For i = 0 To 65999 : tri(i) = topCoul(i) : Next i
        ' After an ascending sort of 66000 counts, index 65744 holds the 256th largest count, used
        ' as the threshold.
        System.Array.Sort(tri) : seuil = tri(65744)
        ' A threshold of at least 1 keeps colors that never occur out of the palette.
        If seuil = 0 Then seuil = 1
        nbCouleurs = 0 : i = 0
        ' Colors meeting the threshold are taken in ascending value until 256 are found, so ties
        ' at the threshold favor lower values; if the scan reaches 65999 first, the remaining
        ' palette entries stay 0.
        While nbCouleurs < 256
            If topCoul(i) >= seuil Then palette(nbCouleurs) = i : nbCouleurs += 1
            i += 1
            If i = 65999 Then Exit Sub
        End While
    End Sub
#End Region

#Region "ecriture"
    Private Sub ecriture(ByVal valeur As Integer, ByVal taille As Byte, ByVal pass As Byte) 'écriteur ultime
        Dim byteValeur As Byte, ushortValeur As UInt16
        If pass = 0 Then Exit Sub
        ' Writes one byte when taille is 1, otherwise an unsigned 16-bit value; pass 0 writes
        ' nothing, which lets the counting pass reuse the writing code.
        If taille = 1 Then byteValeur = valeur : bw.Write(byteValeur) Else ushortValeur = valeur : bw.Write(ushortValeur)
    End Sub

    Private Sub ecrireTile(ByVal tile As Long, ByVal pass As Byte)
        Dim a, b, c As Byte, ii As Integer, maxAgain As Byte = 7
        ' Whichever order runs second leaves its runs in the shared buffers, so the chosen one is
        ' rerun below; pass 2 does not add to topCoul.
        a = RLE0(tile, maxAgain, 0) : b = RLE1(tile, maxAgain, 0) '------------------------------------------------------RLE EN ACTION
        Dim RLEMax As Byte, valeur As UInt16
        If b < a Then
            RLEMax = b : sensRLE(tile) = 1 : RLE1(tile, maxAgain, 2)
        Else
            RLEMax = a : sensRLE(tile) = 0 : RLE0(tile, maxAgain, 2)
        End If
        Dim total24Couleurs As Byte = 0, topCouls(64) As Byte
        For c = 0 To 63 : topCouls(c) = 0 : Next
        ' Marks runs whose color is in the palette, to be written as a one-byte index instead of a
        ' 16-bit color; a color value of 0 also matches palette slots left at 0.
        For c = 0 To RLEMax - 1 : valeur = oneTileCou16(c) : For ii = 0 To 255
                If valeur = palette(ii) Then
                    topCouls(c) = 1 : total24Couleurs += 1 : GoTo suite5
                End If
            Next ii
suite5:
        Next c
        Dim pixels As Integer = 0, i1 As Integer = 0, i2 As Integer = 0, octetImpair As Int32 = 0
        While pixels < 64
            ' One control byte per pair of runs: bits 7-5 and 4-2 hold the two lengths minus one,
            ' bits 1 and 0 their palette flags. Lengths 8 and 4 with flags 1 and 0 give 7*32 + 3*4
            ' + 2 = 238; with an odd run count the second half reads cleared slots and is 0.
            valeur = (oneTileCop(i1) * 32) + (oneTileCop(i1 + 1) * 4) + (topCouls(i1) * 2) + topCouls(i1 + 1)
            ecriture(valeur, 1, pass)
            ' tailleTiles counts 16-bit words: every second byte adds one, and a leftover byte is
            ' rounded up after the loop.
            If pass = 0 Then
                If octetImpair = 1 Then tailleTiles += 1
                octetImpair = 1 - octetImpair 'alternance entre 0 et 1
            End If
            ' i2 ends as the number of runs: one for the first run of the pair, and one more only
            ' when pixels remain for a second.
            pixels += oneTileCop(i1) + 1 : i2 += 1 : If pixels < 64 Then i2 += 1
            pixels += oneTileCop(i1 + 1) + 1
            i1 += 2
        End While
        If pass = 0 Then
            If octetImpair = 1 Then tailleTiles += 1
        End If
        octetImpair = 0
        For i1 = 0 To i2 - 1
            valeur = oneTileCou16(i1)
            ' Colors outside the palette take one 16-bit word each; palette colors take one index
            ' byte, paired into words for the count like the control bytes.
            If topCouls(i1) = 0 Then ecriture(valeur, 2, pass) : If pass = 0 Then tailleTiles += 1

            If topCouls(i1) = 1 Then
                For c = 0 To 255
                    ' topCouls is 1 only for colors found in the palette, so this search stops at
                    ' a match and c is its index.
                    If valeur = palette(c) Then Exit For 'si on trouve la couleur dans la palette, on quitte
                Next
                ecriture(c, 1, pass)
                If pass = 0 Then
                    If octetImpair = 1 Then tailleTiles += 1
                    octetImpair = 1 - octetImpair 'alternance de 0 et 1
                End If
            End If
        Next
        If pass = 0 Then
            If octetImpair = 1 Then tailleTiles += 1
        End If
    End Sub

    ''' <summary>
    ''' Pass 0 runs every step without writing, totalling tailleTiles and tailleMap; pass 1 creates
    ''' the file and writes the header, palette, scan-order bits, tiles, tile map and orientation
    ''' map in that order.
    ''' </summary>
    Private Sub fecrireK2x(ByVal NomFichierRLE As String, ByVal pass As Byte) 'lecture pour info et écriture du .k2x
        Console.WriteLine("pass: " & pass)
        Dim tolValeur As Byte = tol.Value, version As Byte = 15, audio As Byte = 0, valeur As UInt16
        Dim firstMap As UInt16, fullrepet As Byte, colonnes() As Byte, b As Byte, somme As Byte
        Dim liste() As UInt16, sensRLE16 As UInt16
        indexRLE = 0 : indexCopies = 0
        Try
            If pass > 0 Then
                bw = New BinaryWriter(File.Create(NomFichierRLE))
                ' Version, tolerance slider and audio flag as bytes, frame and tile counts as
                ' 16-bit values, then the two sizes from pass 0 as 32-bit integers.
                bw.Write(version) : bw.Write(tolValeur) : bw.Write(audio) : bw.Write(nbframes) : bw.Write(totalTiles) : bw.Write(tailleTiles)
                ' tailleMap is counted in bytes and is even here, since an odd number of count
                ' bytes is rounded up, so halving gives 16-bit words.
                tailleMap = tailleMap / 2 : bw.Write(tailleMap)
            End If
            For iii = 0 To 255
                valeur = palette(iii) : ecriture(valeur, 2, pass)
            Next iii
            If pass > 0 Then
                ' Clearing the unused flags makes the last group of 16 end in zero bits.
                For iii = totalTiles To MAX_TILES - 1
                    sensRLE(iii) = 0
                Next
                For iii = 0 To totalTiles - 1 Step 16
                    ' Sixteen tiles per word, first tile in the top bit: if only tiles 0 and 15
                    ' use column order the word is 32768 + 1 = 32769.
                    sensRLE16 = sensRLE(iii + 0) * 32768 + sensRLE(iii + 1) * 16384 + sensRLE(iii + 2) * 8192 + sensRLE(iii + 3) * 4096 + sensRLE(iii + 4) * 2048 + sensRLE(iii + 5) * 1024 + sensRLE(iii + 6) * 512 + sensRLE(iii + 7) * 256 + _
                    sensRLE(iii + 8) * 128 + sensRLE(iii + 9) * 64 + sensRLE(iii + 10) * 32 + sensRLE(iii + 11) * 16 + sensRLE(iii + 12) * 8 + sensRLE(iii + 13) * 4 + sensRLE(iii + 14) * 2 + sensRLE(iii + 15) * 1
                    ecriture(sensRLE16, 2, pass)
                Next
            End If
            If pass = 0 Then tailleTiles = 0
            For itile As Long = 0 To totalTiles - 1 : ecrireTile(itile, pass) : Next
            'ecriture map RLE
            ReDim liste(MAX_FRAMES) : ReDim colonnes(MAX_FRAMES)
            If pass = 0 Then tailleMap = 0
            For iii = 0 To 1199 'colonnes
                ' For each of the 1200 slots, frames are grouped into runs of one tile index:
                ' liste holds each run's index, colonnes its length minus one, and somme ends at
                ' the last run's position.
                somme = 0 : fullrepet = 0 : firstMap = map_bin(iii)
                For b = 1 To nbframes - 1
                    If firstMap = map_bin(iii + b * 1200) Then
                        fullrepet += 1
                    Else
                        colonnes(somme) = fullrepet : liste(somme) = firstMap : somme += 1 : firstMap = map_bin(iii + b * 1200) : fullrepet = 0
                    End If
                Next
                colonnes(somme) = fullrepet : liste(somme) = firstMap
                ' Picks the smaller layout: raw costs 2 + 2*nbframes bytes, runs about 2 + 3 bytes
                ' per run. With 10 frames, 7 runs give 20 <= 21 and go raw (22 bytes instead of
                ' 24), while 6 runs give 20 > 18 and stay as runs (20 bytes). A leading 0 marks
                ' the raw form, otherwise the word holds the run count.
                If nbframes * 2 <= (somme + 1) * 3 Then 'nombre de frames affiché en 0x000*, sinon en 0x1000 + taille de la tile
                    valeur = 0 : tailleMap += 2 : ecriture(valeur, 2, pass) 'déclencheur tout les tiles de la colonne
                    ' Resetting somme makes the shared loop below write one index per frame.
                    somme = nbframes - 1
                    For b = 0 To nbframes - 1
                        liste(b) = map_bin(iii + b * 1200)
                    Next
                Else
                    valeur = somme + 1 : tailleMap += 2 : ecriture(valeur, 2, pass) 'déclencheur tout les tiles de la colonne
                    For b = 0 To somme
                        ecriture(colonnes(b), 1, pass) : tailleMap += 1
                    Next b
                    If ((somme + 1) Mod 2) = 1 Then If pass = 0 Then tailleMap += 1
                End If
                For b = 0 To somme : ecriture(liste(b), 2, pass) : tailleMap += 2 : Next
            Next iii
            'ecriture map detailMirroir
            For iii = 0 To 1200 * nbframes - 1 Step 5
                valeur = (mapMirroirs(iii)) * 8 * 8 * 8 * 8 + mapMirroirs(iii + 1) * 8 * 8 * 8 + mapMirroirs(iii + 2) * 8 * 8 + mapMirroirs(iii + 3) * 8 + mapMirroirs(iii + 4)
                ecriture(valeur, 2, pass)
            Next iii
            If pass > 0 Then bw.Close()
        Finally
            ' Runs on success and on error, so the file is released even if a write fails.
            If Not IsNothing(bw) Then bw.Close()
        End Try
    End Sub
#End Region

    Private Sub Reset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Reset.Click
        ' Only the frame count is cleared; the image paths and the catalog keep their contents
        ' until the next load or compression.
        nbframes = 0 : nbimages.Text = nbframes
        bplay.Enabled = True : bpause.Enabled = True : bstop.Enabled = True
        charger.Enabled = True : adressevideo.Enabled = True : mode0.Enabled = True
    End Sub

    Private Sub abort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles abort.Click
        ' Read by the compression loop after the current frame; the DoEvents calls in that loop
        ' let this click be handled mid-compression.
        fini = True : annulation = True
    End Sub

    Private Sub Label6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label6.Click
    End Sub

    Private Sub Label3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label3.Click
    End Sub
End Class
