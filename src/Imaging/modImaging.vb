' Collects GDI+ helpers that turn images into other images, byte arrays, strings or handles and
' back. They cover character-by-character rendering of rich text with wrapping and alignment,
' rounded-rectangle paths, color-key masking, per-byte pixel effects, grayscale and alpha edits,
' rotation, blending, rescaling, JPEG encoding, Win32 screen capture, and icon and cursor loading.
' Raw pixel access goes through BitmapDataToArray, ArrayToBitmapData, GetScanline and
' BytesInPixelFormat, which share one layout: rows stored top-down, each padded up to a multiple
' of 4 bytes. Bitmap_To_ImageDataInfoStructure and ImageDataInfoStructure_To_Bitmap carry that
' layout through unmanaged memory described by ImageDataInfoStructure. The only module-level state
' is PinnedArrays, which keeps arrays pinned while bitmaps built directly on them are alive.
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Namespace Imaging
''' <summary>
''' Imaging-Functions
''' </summary>
Public Module modImaging

    ''' <summary>
    ''' Writes two uppercase hex digits per channel in R, G, B order and drops alpha, so R=255,
    ''' G=10, B=200 gives "FF0AC8".
    ''' </summary>
    Public Function ColorToHexConverter(ByVal col As Color) As String
        Return col.R.ToString("X2") & col.G.ToString("X2") & col.B.ToString("X2")
    End Function
    ''' <summary>
    ''' Draws the text of RtbBase onto bm one character at a time, each with its own font, color and
    ''' paragraph alignment. The outer While runs twice: the first pass only measures and inserts
    ''' Chr(10) wrap breaks into RtbDummy, and the second reloads the wrapped text and draws it.
    ''' Within each line the character loop also runs twice, first to measure the line width for
    ''' alignment and then to draw. When bm is Nothing it is created at RtbBase's size as 32bppArgb
    ''' and, being ByRef, handed back. RtbDummy may be passed in; otherwise it is created and
    ''' disposed here.
    ''' </summary>
    Public Sub RtbToBitmap(ByVal RtbBase As RichTextBox, ByRef bm As System.Drawing.Bitmap, ByVal RtbDummy As RichTextBox)
        Dim CharBitmapSize As SizeF
        Dim CharFont As Font
        Dim CharColor As Color
        Dim Pos_PT_F_FirstPos_X As Single
        Dim SpacerPos_F_Y As Single
        Dim CalcMaxLineBreakPosition As Single
        Dim CharSelected As String
        Dim TypographicFormat As New StringFormat(StringFormat.GenericTypographic)
        Dim SpacerPosBrush As New SolidBrush(Color.Empty)
        Dim ReturnCodeMeasureString As Integer
        Dim iCharFits As Integer
        Dim MeasurePoint As PointF
        Dim Border As Integer = 2
        Dim MaxPos_I_Y As Single = 0
        Dim J As Integer
        Dim ListLines As New List(Of String)
        Dim CharHelp As String
        Dim CharCounter As Integer
        Dim Alignment As HorizontalAlignment
        Dim FirstLine As Boolean
        Dim Formate As Boolean = False
        Dim Pos_PT_F_FirstPos As PointF
        Dim Pos_PT_F As PointF
        Dim I As Integer
        Dim MaxLineBreakPosition As Integer
        ' Working copy of RtbBase that loses its Chr(13) characters and, after the first pass,
        ' receives the wrapped text, so the caller's box is not changed.
        Dim RtbTemp As New RichTextBox
        Dim LineBreakString As String = Chr(10)

        'Bitmap muss eine 32 Bit - Bitmap sein!

        RtbTemp.Rtf = RtbBase.Rtf

        ' Only a dummy created here is disposed at the end; a caller-supplied one stays open and
        ' ends up holding the wrapped text.
        Dim OwnDummy As Boolean = RtbDummy Is Nothing
        If RtbDummy Is Nothing Then
            RtbDummy = New RichTextBox
            RtbDummy.Size = RtbBase.Size
        End If

        ' Counts the breaks already inserted into RtbDummy, so a character index in RtbTemp
        ' (CharCounter) is shifted by this amount to reach the same character in RtbDummy.
        Dim OffsetFirstLineBreak As Integer = 0

        ' Removes every Chr(13) so that lines are split on Chr(10) alone and each character index
        ' corresponds to one measured character.
        For I = 0 To RtbTemp.TextLength - 1
            ' Mid gives "" past the shortened end; I -= 1 re-tests the same index after the deletion.
            If Mid(RtbTemp.Text, I + 1, 1) = Chr(13) Then
                RtbTemp.SelectionStart = I
                RtbTemp.SelectionLength = 1
                RtbTemp.SelectedText = String.Empty
                I -= 1
            End If
        Next

        ' MeasureTrailingSpaces makes a lone space measure its full advance width instead of zero;
        ' without it spaces would add nothing to the x position and words would run together.
        ' Trimming None keeps measured strings from being cut at the layout edge.
        TypographicFormat.Dispose()
        TypographicFormat = StringFormat.GenericTypographic
        With TypographicFormat
            .Trimming = StringTrimming.None
            .FormatFlags = StringFormatFlags.MeasureTrailingSpaces
        End With
        ' RtbDummy starts as the Chr(13)-free text and collects the wrap breaks, not RtbTemp, so
        ' the indices being measured in RtbTemp stay valid during the pass.
        RtbDummy.Rtf = RtbTemp.Rtf

        ' An existing bm is drawn on at its own size; the wrap limit below uses bm.Width, not
        ' RtbBase.Width.
        If bm Is Nothing Then bm = New Bitmap(RtbBase.Width, RtbBase.Height, PixelFormat.Format32bppArgb)
        Using g = Graphics.FromImage(bm)
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAliasGridFit
            g.SmoothingMode = SmoothingMode.HighQuality

            ' Runs exactly twice: with Formate False it measures and wraps, then with Formate True
            ' it draws, and the test at the end of the drawing pass leaves the loop.
            While True
                ListLines.Clear()
                ' Each line later gets a space appended, which stands in for the Chr(10) that
                ' Split removed, so CharCounter advances by exactly one per break and stays
                ' aligned with RtbTemp's text. Example: "ab" & Chr(10) & "c" splits into "ab" and
                ' "c"; "ab " covers indices 0 to 2, index 2 being the break, and "c " covers 3 and
                ' 4, where 4 is the end of the text.
                ListLines.AddRange(RtbTemp.Text.Split(LineBreakString))
                Pos_PT_F_FirstPos_X = Border
                SpacerPos_F_Y = Border
                CharCounter = 0

                For I = 0 To ListLines.Count - 1
                    CharHelp = String.Concat(ListLines(I), " ")
                    ' Remembers where this line starts so the drawing run can return to the same x
                    ' and y after the measuring run.
                    Pos_PT_F = New PointF(Pos_PT_F_FirstPos_X, SpacerPos_F_Y)
                    CalcMaxLineBreakPosition = Pos_PT_F_FirstPos_X
                    FirstLine = True
                    ' Runs the character loop twice per line: first with FirstLine True to measure
                    ' (and, in the first pass, to wrap), then, once the alignment offset is known,
                    ' with FirstLine False to draw; the Exit Do after the second run ends it.
                    Do
                        For J = 0 To CharHelp.Length - 1
                            ' Selecting one character exposes its font, color and alignment
                            ' through the Selection properties.
                            RtbTemp.SelectionStart = CharCounter
                            RtbTemp.SelectionLength = 1

                            ' At the end of the text the attributes of the previous character stay.
                            If CharCounter < RtbTemp.TextLength Then Alignment = RtbTemp.SelectionAlignment
                            ' At CharCounter = TextLength, the appended space of the last line,
                            ' SelectedText is empty, so that position is measured as an empty
                            ' string.
                            CharSelected = RtbTemp.SelectedText
                            If CharCounter < RtbTemp.TextLength Then CharFont = RtbTemp.SelectionFont
                            If CharCounter < RtbTemp.TextLength Then CharColor = RtbTemp.SelectionColor
                            SpacerPosBrush.Color = CharColor

                            ReturnCodeMeasureString = 0
                            iCharFits = 0
                            ' Measures inside a layout area the size of bm with the typographic
                            ' format; only the width, used as the advance, and the height of the
                            ' result are used.
                            MeasurePoint = g.MeasureString(CharSelected, CharFont, bm.Size, TypographicFormat, iCharFits, ReturnCodeMeasureString).ToPointF
                            CharBitmapSize = New SizeF(MeasurePoint.X, MeasurePoint.Y)

                            ' The width has already been measured, so appending Chr(8) to a space
                            ' in the drawing pass leaves the x advance at the plain space's width.
                            If Formate AndAlso CharSelected = " " Then
                                CharSelected &= Chr(8)
                            End If

                            ' Only the drawing run of the drawing pass paints; the position is the
                            ' aligned line origin plus the running x, which restarted at the
                            ' line's start.
                            If Not FirstLine And Formate Then
                                g.DrawString(CharSelected, CharFont, SpacerPosBrush, Pos_PT_F_FirstPos.X + Pos_PT_F_FirstPos_X, Pos_PT_F_FirstPos.Y + SpacerPos_F_Y, TypographicFormat)
                            End If
                            ' Advances in every run, so at the end of the measuring run the
                            ' distance from the line start is the line's full width, the appended
                            ' space included.
                            Pos_PT_F_FirstPos_X += CharBitmapSize.Width

                            '--- Automatischer Zeilenumbruch
                            If FirstLine And Not Formate Then
                                ' Only the measuring run of the first pass wraps. When the running
                                ' width exceeds bm.Width - 1 - Border, a Chr(10) is inserted in
                                ' RtbDummy just after the last space, Chr(8) or Chr(13) before the
                                ' current character, or before the current character itself when
                                ' none exists, and the running width restarts at Border + 1.
                                ' Example: bm.Width 200 and Border 2 give a limit of 197, so a
                                ' character that brings the sum to 198 triggers a break.
                                CalcMaxLineBreakPosition += CharBitmapSize.Width
                                If CalcMaxLineBreakPosition > bm.Width - 1 - Border Then
                                    RtbDummy.SelectionStart = CharCounter + OffsetFirstLineBreak
                                    ' LastIndexOf with a start index searches backward from the
                                    ' character just before the current one, so the break is never
                                    ' placed after the character that overflowed.
                                    Dim SpacePos As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                    Dim SpacerLBPos As Integer = RtbDummy.Text.LastIndexOf(Chr(8), RtbDummy.SelectionStart - 1)
                                    Dim ReturnPos As Integer = RtbDummy.Text.LastIndexOf(Chr(13), RtbDummy.SelectionStart - 1)
                                    ' The nearest of the three candidates has the largest index
                                    ' and wins; -1 from all three means no break point was found.
                                    MaxLineBreakPosition = System.Math.Max(SpacePos, System.Math.Max(SpacerLBPos, ReturnPos))
                                    If MaxLineBreakPosition > -1 Then
                                        RtbDummy.SelectionStart = MaxLineBreakPosition + 1
                                    Else
                                        MaxLineBreakPosition = 0
                                    End If
                                    ' RtbDummy is the only text changed in this pass; RtbTemp is
                                    ' replaced by it once the pass is over.
                                    RtbDummy.SelectedText = LineBreakString
                                    OffsetFirstLineBreak += LineBreakString.Length
                                    CalcMaxLineBreakPosition = Border + 1
                                End If
                            End If

                            MaxPos_I_Y = System.Math.Max(MaxPos_I_Y, CharBitmapSize.Height)

                            CharCounter += 1
                        Next
                        If Not FirstLine Then Exit Do

                        ' Rewinds to the first character of the line so the drawing run reads the
                        ' same attributes again.
                        CharCounter -= CharHelp.Length
                        ' Alignment holds the value read from the line's last character. The
                        ' origin is the leftover width: with bm.Width 300 and a measured line of
                        ' 100, Center gives x 100 and Right gives 200, and the running x, starting
                        ' again at Border, is added to it; Left adds nothing.
                        Select Case Alignment

                            Case HorizontalAlignment.Left
                                Pos_PT_F_FirstPos = New PointF(0, 0)
                            Case HorizontalAlignment.Center
                                Pos_PT_F_FirstPos = New PointF((bm.Width - (Pos_PT_F_FirstPos_X - Pos_PT_F.X)) / 2, 0)
                            Case HorizontalAlignment.Right
                                Pos_PT_F_FirstPos = New PointF((bm.Width - (Pos_PT_F_FirstPos_X - Pos_PT_F.X)), 0)

                        End Select

                        ' Starts the drawing run back at the line's first position.
                        FirstLine = False
                        SpacerPos_F_Y = Pos_PT_F.Y
                        Pos_PT_F_FirstPos_X = Pos_PT_F.X
                    Loop

                    ' The line advance uses the height measured at the line's last character
                    ' position, its appended space.
                    MaxPos_I_Y = CharBitmapSize.Height

                    ' The next line starts at the left border, one line height lower.
                    Pos_PT_F_FirstPos_X = Border
                    SpacerPos_F_Y += MaxPos_I_Y


                Next I

                ' After the drawing pass the loop ends; after the measuring pass the wrapped text
                ' from RtbDummy becomes the text to draw, so the drawing pass splits on the
                ' inserted breaks.
                If Formate Then Exit While
                Formate = True
                ListLines.Clear()
                RtbTemp.Rtf = RtbDummy.Rtf
            End While
        End Using
        ' RtbTemp and the brush belong to this method; bm and a caller-supplied RtbDummy are left
        ' to the caller.
        RtbTemp.Dispose()
        SpacerPosBrush.Dispose()
        If OwnDummy Then RtbDummy.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the same radius for all four corners.
    ''' </summary>
    Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single) As GraphicsPath
        Return RoundRect(r, r1, r1, r1, r1)
    End Function
    ''' <summary>
    ''' Builds the outline clockwise from the top-left: r1 rounds the top-left corner, r2 the
    ''' top-right, r3 the bottom-right and r4 the bottom-left, each corner a cubic Bézier joined to
    ''' the next by a straight edge. Radii are not limited, so the two radii on one side should not
    ''' add up to more than that side's length. Example: r = (0, 0, 100, 50) with all radii 10 gives
    ''' a top edge from (10, 0) to (90, 0). The caller owns and disposes the returned path.
    ''' </summary>
    Public Function RoundRect(ByVal r As RectangleF, ByVal r1 As Single, ByVal r2 As Single, ByVal r3 As Single, ByVal r4 As Single) As GraphicsPath
        Dim x As Single = r.X
        Dim y As Single = r.Y
        Dim w As Single = r.Width
        Dim h As Single = r.Height
        Dim path As GraphicsPath

        path = New GraphicsPath

        ' Each corner curve has its first control point on the rectangle's corner and its second
        ' equal to its end point, so the curve bends toward the corner without reaching it.
        path.AddBezier(x, y + r1, x, y, x + r1, y, x + r1, y)
        path.AddLine(x + r1, y, x + w - r2, y)
        path.AddBezier(x + w - r2, y, x + w, y, x + w, y + r2, x + w, y + r2)
        path.AddLine(x + w, y + r2, x + w, y + h - r3)
        path.AddBezier(x + w, y + h - r3, x + w, y + h, x + w - r3, y + h, x + w - r3, y + h)
        path.AddLine(x + w - r3, y + h, x + r4, y + h)
        path.AddBezier(x + r4, y + h, x, y + h, x, y + h - r4, x, y + h - r4)
        path.AddLine(x, y + h - r4, x, y + r1)

        Return path
    End Function
    ''' <summary>
    ''' Cuts bmSrc out with a mask: with a gray mask, pixels whose value is at most 128 become
    ''' transparent and lighter ones keep the source pixel. It works with color keys instead of
    ''' per-pixel code, building a black-and-white stencil in bmIn and bmOut, stamping its black
    ''' onto the source, then turning that black into Color.Empty. Example: mask (100, 100, 100)
    ''' turns black in bmIn, stays black in bmOut, overwrites the source and ends transparent; mask
    ''' (200, 200, 200) is kept in bmIn, turns white in bmOut, is keyed out, and the source pixel
    ''' remains.
    ''' </summary>
    Public Function MaskImage(ByVal bmSrc As Bitmap, ByVal bmMask As Bitmap) As Bitmap

        If bmSrc Is Nothing Then Return Nothing
        If bmMask Is Nothing Then Return Nothing

        'Dieser Funktion wird einfach eine Image angegeben  welches zum "MASKIEREN" verwendet wird
        'So macht es z.B. Sinn das Bild/Text in Hintergrundfarbe (weiß bei uns) zu zeichnen und
        'darüber dann das Bild mit dichteschwerem Grauton (bzw. max. 254 Rot, 254 Grün, 254 Blau)
        'Als Ergebnis gibt es immer ein 32-Bit-Bitmap

        Dim bmDest As Bitmap
        Dim bmOut As Bitmap
        Dim bmIn As Bitmap

        Dim CMap(0) As ColorMap

        bmDest = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)

        bmIn = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)
        bmOut = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)

        ' Scales the mask to the source size, so every following draw uses the same width and
        ' height for mask, stencil and source; only the local reference is replaced, and the
        ' caller's mask is unchanged.
        bmMask = bmMask.GetThumbnailImage(bmSrc.Width, bmSrc.Height, Nothing, Nothing)
        Dim IA As ImageAttributes
        ' Mask pixels inside the key range become transparent and let the black background
        ' through, so dark mask areas turn pure black.
        Using gIn As Graphics = Graphics.FromImage(bmIn) 'bmMASK
            gIn.Clear(Color.Black)
            IA = New ImageAttributes
            IA.SetColorKey(Color.Black, Color.FromArgb(128, 128, 128), ColorAdjustType.Bitmap)
            gIn.DrawImage(bmMask, New Rectangle(0, 0, bmDest.Width, bmDest.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, IA)
        End Using

        ' Pixels of bmIn whose channels all lie from 1 to 255 are keyed out over white, so light
        ' gray becomes white and the black from the previous step survives.
        Using gOut As Graphics = Graphics.FromImage(bmOut)
            gOut.Clear(Color.White)
            IA.SetColorKey(Color.FromArgb(1, 1, 1), Color.White, ColorAdjustType.Bitmap)
            gOut.DrawImage(bmIn, New Rectangle(0, 0, bmDest.Width, bmDest.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, IA)
        End Using

        Using gSrc As Graphics = Graphics.FromImage(bmDest)
            IA = New ImageAttributes
            CMap(0) = New ColorMap

            ' Pure black in the source is moved to (1, 1, 1) so that, in the final remap, only
            ' pixels stamped black by the stencil become transparent.
            CMap(0).OldColor = Color.Black
            CMap(0).NewColor = Color.FromArgb(1, 1, 1)
            IA.SetRemapTable(CMap)
            gSrc.DrawImage(bmSrc, New Rectangle(0, 0, bmDest.Width, bmDest.Height), 0, 0, bmSrc.Width, bmSrc.Height, GraphicsUnit.Pixel, IA)

            IA = New ImageAttributes
            ' White stencil pixels fall in the key range and are skipped; black ones are drawn
            ' over the source.
            IA.SetColorKey(Color.FromArgb(128, 128, 128), Color.White, ColorAdjustType.Bitmap)

            gSrc.DrawImage(bmOut, New Rectangle(0, 0, bmDest.Width, bmDest.Height), 0, 0, bmMask.Width, bmMask.Height, GraphicsUnit.Pixel, IA)
        End Using

        ' bmDest is copied into bmIn and redrawn onto a fresh bitmap so the remap table can turn
        ' black into Color.Empty, whose ARGB value 0 is fully transparent.
        bmIn = CType(bmDest.Clone, Bitmap)

        bmDest = New Bitmap(bmSrc.Width, bmSrc.Height, PixelFormat.Format32bppArgb)

        Using gOutBlack As Graphics = Graphics.FromImage(bmDest)
            IA = New ImageAttributes
            CMap(0) = New ColorMap
            CMap(0).OldColor = Color.Black
            CMap(0).NewColor = Color.Empty
            IA.SetRemapTable(CMap)
            gOutBlack.DrawImage(bmIn, New Rectangle(0, 0, bmDest.Width, bmDest.Height), 0, 0, bmDest.Width, bmDest.Height, GraphicsUnit.Pixel, IA)
        End Using

        Return bmDest

    End Function
    ''' <summary>
    ''' Returns the largest size with the object's aspect ratio that fits the container, scaling up
    ''' as well as down. When the container is relatively wider its height is the limit: container
    ''' 400×300 (1.33) with object 100×100 (1.0) gives 300×300. Otherwise its width is the limit:
    ''' container 200×400 with object 100×50 (2.0) gives 200×100.
    ''' </summary>
    Public Function SizeInRectWithRatio(ByVal SContainer As Size, ByVal SObject As Size, ByVal FitFull As Boolean) As Size
        Dim ImageRatio As Single
        Dim ContainerRatio As Single

        ContainerRatio = CSng(SContainer.Width / SContainer.Height)
        ImageRatio = CSng(SObject.Width / SObject.Height)

        If ContainerRatio > ImageRatio Then
            SizeInRectWithRatio = New Size(SContainer.Height * ImageRatio, SContainer.Height)
        Else
            SizeInRectWithRatio = New Size(SContainer.Width, SContainer.Width / ImageRatio)
        End If


    End Function
    ''' <summary>
    ''' Applies one of eight per-pixel effects to the raw array ImgArray1, laid out as
    ''' BitmapDataToArray returns it, and replaces ImgArray1 with the result. Value(0) picks the
    ''' effect and Value(1) onward are its parameters; each effect reads only its own entries, and
    ''' Value itself may be changed. ImgArray2 is a second image in the same layout, read by effects
    ''' 5, 7 and 8. Returns 0 after processing, or -1 to -4 when ImgArray1, a dimension or Value is
    ''' missing or invalid.
    ''' </summary>
    Public Function ChangeColor(ByRef ImgArray1 As Byte(), ByRef ImgArray2 As Byte(), ByVal ImageSize As Size, ByVal PixelFormat As PixelFormat, ByVal Value As Integer()) As Integer

        Dim ArrayPosition As Integer
        Dim RowIteration As Single
        Dim Row As Integer
        Dim i As Integer
        Dim PointerSize As Integer
        Dim MySize As Size
        Dim Alpha As Byte
        Dim R As Byte
        Dim G As Byte
        Dim B As Byte

        Dim ShadowAlpha As Integer
        Dim ShadowR As Integer
        Dim ShadowG As Integer
        Dim ShadowB As Integer

        Dim RR As Integer
        Dim RG As Integer
        Dim RB As Integer

        Dim OpacityAlpha As Integer
        Dim OpacityR As Integer
        Dim OpacityG As Integer
        Dim OpacityB As Integer

        Dim NewArray As Byte()
        Dim NewArraySize As Integer

        Dim CalcFactor As Single


        If ImgArray1 Is Nothing Then Return -1
        If ImageSize.Width <= 0 Then Return -2
        If ImageSize.Height <= 0 Then Return -3
        If Value Is Nothing Then Return -4

        Dim LoopCounter As Integer = 1

        MySize = ImageSize

        ' NewArray has the same length as ImgArray1 and starts at zero, so bytes never visited,
        ' such as row padding, come out as 0.
        NewArraySize = UBound(ImgArray1)
        ReDim NewArray(NewArraySize)

        ' Only 32bppArgb is handled as four bytes per pixel; every other format, indexed ones
        ' included, is read as three.
        Select Case PixelFormat

            Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
                PointerSize = 3 'R,G,B
            Case System.Drawing.Imaging.PixelFormat.Format32bppArgb
                PointerSize = 4 'A,R,G,B
            Case Else
                PointerSize = 3 'R,G,B

        End Select

        ' Reads each effect's setup once before the loop. Effect 3's pass count is Value(2) / 100
        ' rounded to an integer with halves to even: 300 gives 3 passes, and 50 or less gives 0
        ' passes, which leaves ImgArray1 as it was.
        Select Case Value(0)

            Case 1 'Farbe Umtauschen
                CalcFactor = Value(1)

            Case 2
                CalcFactor = Value(2) / 100 'Von 0 - 1


            Case 3 'Spiegelung
                LoopCounter = Value(2) / 100 'Von 0 - 1000

            Case 5 'Morphing
                ' A missing or differently sized second image turns the effect into 0, which
                ' matches no case below; the output values then keep their initial 0, so every
                ' visited byte is written as 0.
                If ImgArray2 Is Nothing OrElse ImgArray1.Length <> ImgArray2.Length Then Value(0) = 0

            Case 7
                ' A factor of 0 or below is replaced by 100, meaning 1.0, in the caller's array as
                ' well.
                If Value(2) <= 0 Then Value(2) = 100

                CalcFactor = Value(2) / 100 'Von -1 bis 1

        End Select

        ' Row length in bytes, rounded up to a multiple of 4 as in GetScanline: width 5 at 3 bytes
        ' gives 15, rounded to 16.
        Dim RowByte As Integer = (MySize.Width * PointerSize + 3) And Not &H3
        ' From the second pass on, ImgArray1 and NewArray are the same array, so each pass reads
        ' neighbours it has already rewritten in that pass.
        For RowIteration = 1 To LoopCounter
            For Row = 0 To MySize.Height + 1
                For i = 0 To MySize.Width + 1

                    ' Pixels are addressed with the padded row length, so padding bytes are
                    ' skipped.
                    ArrayPosition = Row * RowByte + (i * PointerSize)

                    ' Stops the row as soon as a whole pixel no longer fits in the array; the
                    ' check after the column loop ends the rows once the position has passed the
                    ' end.
                    If ArrayPosition + PointerSize > NewArraySize + 1 Then Exit For

                    ' Byte 0 is taken as R, 1 as G, 2 as B and 3 as alpha throughout; with three
                    ' bytes per pixel Alpha is never read and stays 0.
                    If PointerSize = 4 Then Alpha = ImgArray1(ArrayPosition + 3)
                    R = ImgArray1(ArrayPosition + 0)
                    G = ImgArray1(ArrayPosition + 1)
                    B = ImgArray1(ArrayPosition + 2)

                    ' Without a second image the Shadow values stay 0, which effects 7 and 8 then
                    ' treat as black.
                    If Not ImgArray2 Is Nothing Then
                        If PointerSize = 4 Then ShadowAlpha = ImgArray2(ArrayPosition + 3)
                        ShadowR = ImgArray2(ArrayPosition + 0)
                        ShadowG = ImgArray2(ArrayPosition + 1)
                        ShadowB = ImgArray2(ArrayPosition + 2)

                    End If

                    Select Case Value(0)

                        ' Swaps channels by the selector in Value(1): as the new (R, G, B), 1
                        ' gives (B, R, G), 2 gives (G, R, B), 3 gives (R, B, G) and 4 gives (B, G,
                        ' R).
                        Case 1
                            OpacityAlpha = Alpha
                            Select Case CalcFactor

                                Case 1
                                    OpacityR = B
                                    OpacityG = R
                                    OpacityB = G
                                Case 2
                                    OpacityR = G
                                    OpacityG = R
                                    OpacityB = B
                                Case 3
                                    OpacityR = R
                                    OpacityG = B
                                    OpacityB = G
                                Case 4
                                    OpacityR = B
                                    OpacityG = G
                                    OpacityB = R
                            End Select

                        ' Mixes in the pixel Value(1) positions earlier and the one Width ×
                        ' Value(1) pixels earlier, which is a whole row back only when rows have
                        ' no padding. It then subtracts that mix, scaled by Value(2) / 100, from
                        ' the pixel boosted by 1.5 times the same factor. A flat area stays
                        ' unchanged: with value 100 and factor 0.2 the mix is 0.5 × 100 + 100 =
                        ' 150, the boost gives 100 + 0.2 × 150 = 130, and 130 - 0.2 × 150 = 100,
                        ' so only edges change.
                        Case 2 'Schatten
                            'Vorerst Unprimitiv das ganze
                            OpacityAlpha = Alpha
                            If ArrayPosition - (PointerSize * Value(1)) > 0 Then
                                OpacityR = ImgArray1(ArrayPosition - (PointerSize * Value(1)) + 0)
                                OpacityG = ImgArray1(ArrayPosition - (PointerSize * Value(1)) + 1)
                                OpacityB = ImgArray1(ArrayPosition - (PointerSize * Value(1)) + 2)
                            Else
                                OpacityR = ImgArray1(ArrayPosition + 0)
                                OpacityG = ImgArray1(ArrayPosition + 1)
                                OpacityB = ImgArray1(ArrayPosition + 2)

                            End If

                            'Bewegung wurde hier verdoppelt
                            If ArrayPosition - (PointerSize * (MySize.Width * Value(1))) > 0 Then
                                OpacityR = (0.5 * OpacityR) + (ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * Value(1))) + 0))
                                OpacityG = (0.5 * OpacityG) + (ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * Value(1))) + 1))
                                OpacityB = (0.5 * OpacityB) + (ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * Value(1))) + 2))
                            Else
                                OpacityR = (0.5 * OpacityR) + (ImgArray1(ArrayPosition + 0))
                                OpacityG = (0.5 * OpacityG) + (ImgArray1(ArrayPosition + 1))
                                OpacityB = (0.5 * OpacityB) + (ImgArray1(ArrayPosition + 2))
                            End If

                            RR = (R + (CSng(CalcFactor) * (R * 1.5)))
                            RG = (G + (CSng(CalcFactor) * (G * 1.5)))
                            RB = (B + (CSng(CalcFactor) * (B * 1.5)))

                            OpacityR = RR - (CalcFactor * OpacityR)
                            OpacityG = RG - (CalcFactor * OpacityG)
                            OpacityB = RB - (CalcFactor * OpacityB)

                        ' Averages the pixel with its neighbours one pixel before and after and
                        ' Width pixels before and after; a neighbour outside the array is replaced
                        ' by the pixel itself. With Value(4) non-zero, only the pixel and the two
                        ' following neighbours are used and the sum is divided by 3. Example: 100
                        ' with neighbours 50, 150, 100 and 100 gives 500 / 5 = 100. Value(3) = 1
                        ' keeps the original alpha.
                        Case 3 'Spiegelung
                            OpacityAlpha = Alpha
                            OpacityR = R
                            OpacityG = G
                            OpacityB = B

                            If Value.Length < 5 OrElse Value(4) = 0 Then


                                If ArrayPosition - (PointerSize * 1) > 0 Then 'oben
                                    If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition - (PointerSize * 1) + 3)
                                    OpacityR += ImgArray1(ArrayPosition - (PointerSize * 1) + 0)
                                    OpacityG += ImgArray1(ArrayPosition - (PointerSize * 1) + 1)
                                    OpacityB += ImgArray1(ArrayPosition - (PointerSize * 1) + 2)
                                Else
                                    If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + 3)
                                    OpacityR += ImgArray1(ArrayPosition + 0)
                                    OpacityG += ImgArray1(ArrayPosition + 1)
                                    OpacityB += ImgArray1(ArrayPosition + 2)
                                End If
                            End If

                            If ArrayPosition + (PointerSize * 1) < (NewArraySize - PointerSize) Then 'unten
                                If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + (PointerSize * 1) + 3)
                                OpacityR += ImgArray1(ArrayPosition + (PointerSize * 1) + 0)
                                OpacityG += ImgArray1(ArrayPosition + (PointerSize * 1) + 1)
                                OpacityB += ImgArray1(ArrayPosition + (PointerSize * 1) + 2)
                            Else
                                If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + 3)
                                OpacityR += ImgArray1(ArrayPosition + 0)
                                OpacityG += ImgArray1(ArrayPosition + 1)
                                OpacityB += ImgArray1(ArrayPosition + 2)
                            End If

                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                If ArrayPosition - (PointerSize * (MySize.Width * 1)) > 0 Then 'links
                                    If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * 1)) + 3)
                                    OpacityR += ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * 1)) + 0)
                                    OpacityG += ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * 1)) + 1)
                                    OpacityB += ImgArray1(ArrayPosition - (PointerSize * (MySize.Width * 1)) + 2)
                                Else
                                    If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + 3)
                                    OpacityR += ImgArray1(ArrayPosition + 0)
                                    OpacityG += ImgArray1(ArrayPosition + 1)
                                    OpacityB += ImgArray1(ArrayPosition + 2)
                                End If
                            End If

                            If ArrayPosition + (PointerSize * (MySize.Width * 1)) < (NewArraySize - PointerSize) Then 'rechts
                                If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + (PointerSize * (MySize.Width * 1)) + 3)
                                OpacityR += ImgArray1(ArrayPosition + (PointerSize * (MySize.Width * 1)) + 0)
                                OpacityG += ImgArray1(ArrayPosition + (PointerSize * (MySize.Width * 1)) + 1)
                                OpacityB += ImgArray1(ArrayPosition + (PointerSize * (MySize.Width * 1)) + 2)
                            Else
                                If PointerSize = 4 Then OpacityAlpha += ImgArray1(ArrayPosition + 3)
                                OpacityR += ImgArray1(ArrayPosition + 0)
                                OpacityG += ImgArray1(ArrayPosition + 1)
                                OpacityB += ImgArray1(ArrayPosition + 2)
                            End If

                            If Value.Length < 5 OrElse Value(4) = 0 Then
                                OpacityAlpha /= 5
                                OpacityR /= 5
                                OpacityG /= 5
                                OpacityB /= 5
                            Else
                                OpacityAlpha /= 3
                                OpacityR /= 3
                                OpacityG /= 3
                                OpacityB /= 3
                            End If

                            If Value(3) = 1 Then
                                OpacityAlpha = Alpha
                            End If

                        ' Averages the channels enabled by Value(1) (byte 2), Value(2) (byte 1)
                        ' and Value(3) (byte 0), with ShadowAlpha as the sum and CalcFactor as the
                        ' count, and writes that average to all three. Bytes 30, 60 and 90 with
                        ' all enabled give 60; with none enabled the result is 0.
                        Case 4 'Graustufen
                            OpacityAlpha = Alpha

                            CalcFactor = 0
                            ShadowAlpha = 0
                            If Value(1) = 1 Then
                                ShadowAlpha += B
                                CalcFactor += 1
                            End If
                            If Value(2) = 1 Then
                                ShadowAlpha += G
                                CalcFactor += 1
                            End If
                            If Value(3) = 1 Then
                                ShadowAlpha += R
                                CalcFactor += 1
                            End If
                            If CalcFactor > 0 Then ShadowAlpha = CInt(ShadowAlpha / CalcFactor)

                            OpacityR = ShadowAlpha
                            OpacityG = ShadowAlpha
                            OpacityB = ShadowAlpha

                        ' Morphs between the two images, with Value(1) from 0 to 1000 as the
                        ' weight of ImgArray1. With Value(1) = 250, R = 200 and ShadowR = 40: 200
                        ' / 1000 × 250 + 40 / 1000 × 750 = 50 + 30 = 80.
                        Case 5 'Morphing
                            OpacityAlpha = Alpha


                            OpacityR = CInt((R / 1000) * Value(1) + (ShadowR / 1000) * (1000 - Value(1)))
                            OpacityG = CInt((G / 1000) * Value(1) + (ShadowG / 1000) * (1000 - Value(1)))
                            OpacityB = CInt((B / 1000) * Value(1) + (ShadowB / 1000) * (1000 - Value(1)))

                        ' Computes the same average as effect 4; then each enabled channel takes
                        ' its component from the ARGB color Value(5) when the average is below
                        ' Value(4), or from Value(6) otherwise. Alpha comes from Value(5) if any
                        ' enabled channel was below the threshold, else from Value(6). Example:
                        ' threshold 128 and average 60 give Value(5)'s color.
                        Case 6 'Rückgabe Graustufe
                            OpacityAlpha = Alpha

                            CalcFactor = 0
                            ShadowAlpha = 0
                            If Value(1) = 1 Then
                                ShadowAlpha += B
                                CalcFactor += 1
                            End If
                            If Value(2) = 1 Then
                                ShadowAlpha += G
                                CalcFactor += 1
                            End If
                            If Value(3) = 1 Then
                                ShadowAlpha += R
                                CalcFactor += 1
                            End If
                            If CalcFactor > 0 Then ShadowAlpha = CInt(ShadowAlpha / CalcFactor)

                            CalcFactor = 0
                            If Value(1) = 1 Then
                                If ShadowAlpha < Value(4) Then
                                    OpacityR = Color.FromArgb(Value(5)).R
                                    CalcFactor += 1
                                Else
                                    OpacityR = Color.FromArgb(Value(6)).R
                                End If
                            End If

                            If Value(2) = 1 Then
                                If ShadowAlpha < Value(4) Then
                                    OpacityG = Color.FromArgb(Value(5)).G
                                    CalcFactor += 1
                                Else
                                    OpacityG = Color.FromArgb(Value(6)).G
                                End If
                            End If
                            If Value(3) = 1 Then
                                If ShadowAlpha < Value(4) Then
                                    OpacityB = Color.FromArgb(Value(5)).B
                                    CalcFactor += 1
                                Else
                                    OpacityB = Color.FromArgb(Value(6)).B
                                End If
                            End If

                            If CalcFactor > 0 Then
                                OpacityAlpha = Color.FromArgb(Value(5)).A
                            Else
                                OpacityAlpha = Color.FromArgb(Value(6)).A
                            End If


                        ' With Value(1) = 0 this is the absolute difference from ImgArray2, scaled
                        ' by the factor; otherwise it averages the pixel with the inverted second
                        ' image and stretches the result around 127 by the factor. Example: R =
                        ' 200, ShadowR = 55 and factor 0.5 give 0.5 × 200 + 0.5 × 200 = 200, then
                        ' (200 - 127) × 0.5 + 127 = 163.5, stored as 164. Alpha is always 255.
                        Case 7 'Sättigung
                            'Value Range = -1 bis 1
                            OpacityAlpha = 255 'Alpha

                            If Value(1) = 0 Then
                                OpacityR = System.Math.Abs(R - ShadowR)
                                OpacityG = System.Math.Abs(G - ShadowG)
                                OpacityB = System.Math.Abs(B - ShadowB)
                                OpacityR = OpacityR * CalcFactor
                                OpacityG = OpacityG * CalcFactor
                                OpacityB = OpacityB * CalcFactor
                            Else
                                OpacityR = CInt((R * 0.5) + ((255 - ShadowR) * 0.5))
                                OpacityG = CInt((G * 0.5) + ((255 - ShadowG) * 0.5))
                                OpacityB = CInt((B * 0.5) + ((255 - ShadowB) * 0.5))
                                OpacityR = (((OpacityR - 127) * CalcFactor) + 127)
                                OpacityG = ((OpacityG - 127) * CalcFactor) + 127
                                OpacityB = ((OpacityB - 127) * CalcFactor) + 127
                            End If

                        ' Adds ImgArray2 to ImgArray1 channel by channel, capped at 255, for the
                        ' channels enabled by Value(1) to Value(4) in A, R, G, B order; the others
                        ' are copied. Example: 200 + 100 gives 255.
                        Case 8

                            If Value(1) = 1 Then
                                OpacityAlpha = System.Math.Min(255, Alpha + ShadowAlpha) 'A
                            Else
                                OpacityAlpha = Alpha
                            End If
                            If Value(2) = 1 Then
                                OpacityR = System.Math.Min(255, R + ShadowR)      'R
                            Else
                                OpacityR = R
                            End If
                            If Value(3) = 1 Then
                                OpacityG = System.Math.Min(255, G + ShadowG)      'G
                            Else
                                OpacityG = G
                            End If
                            If Value(4) = 1 Then
                                OpacityB = System.Math.Min(255, B + ShadowB)      'B
                            Else
                                OpacityB = B
                            End If

                    End Select

                    ' Color values are clamped to 0..255 before conversion, since effects 2, 3 and
                    ' 7 can go outside that range; alpha is converted as it is.
                    NewArray(ArrayPosition + 0) = System.Convert.ToByte(System.Math.Max(System.Math.Min(OpacityR, 255), 0))   'R
                    NewArray(ArrayPosition + 1) = System.Convert.ToByte(System.Math.Max(System.Math.Min(OpacityG, 255), 0))   'G
                    NewArray(ArrayPosition + 2) = System.Convert.ToByte(System.Math.Max(System.Math.Min(OpacityB, 255), 0))   'B
                    If PointerSize = 4 Then NewArray(ArrayPosition + 3) = CByte(OpacityAlpha)  'A
                Next
                If ArrayPosition > NewArraySize Then Exit For
            Next

            ImgArray1 = NewArray

        Next


        Return 0

    End Function
    ''' <summary>
    ''' Returns a new grayscale copy in which each pixel's first three bytes are set to their
    ''' average; alpha is untouched and the source is not changed. Formats other than 32bppArgb and
    ''' 24bppRgb are first redrawn into 24bppRgb. Example: bytes 30, 60 and 91 give 181 / 3 = 60.3,
    ''' stored as 60. A null source gives Nothing.
    ''' </summary>
    Public Function GrayScaleImage(ByVal bmSrc As Bitmap) As Bitmap

        If bmSrc Is Nothing Then Exit Function
        Dim X As Integer
        Dim Y As Integer
        Dim ArrayPosition As Integer
        Dim R As Integer
        Dim G As Integer
        Dim B As Integer

        Dim OpacityR As Integer
        Dim PointerSize As Integer

        Dim bm As Bitmap = CType(bmSrc.Clone, Bitmap)

        Dim bmData As BitmapData
        ' Any other format, indexed ones included, goes through a 24bpp copy, so the loop only
        ' handles three or four bytes per pixel.
        If bm.PixelFormat <> PixelFormat.Format32bppArgb And bm.PixelFormat <> PixelFormat.Format24bppRgb Then

            Dim bm2 As New Bitmap(bm.Width, bm.Height, PixelFormat.Format24bppRgb)
            Using gBm2 = Graphics.FromImage(bm2)
                gBm2.DrawImage(bm, New Point(0, 0))
            End Using
            bm.Dispose()
            bm = bm2
        End If

        bmData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, bm.PixelFormat)

        PointerSize = 3
        If bm.PixelFormat = PixelFormat.Format32bppArgb Then PointerSize = 4


        For Y = 0 To bm.Height - 1
            For X = 0 To bm.Width - 1

                ' Uses the locked data's Stride, so row padding is respected.
                ArrayPosition = Y * bmData.Stride + (X * PointerSize)
                R = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, ArrayPosition + 0)
                G = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, ArrayPosition + 1)
                B = Runtime.InteropServices.Marshal.ReadByte(bmData.Scan0, ArrayPosition + 2)
                OpacityR = CInt((R + G + B) / 3)
                Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, ArrayPosition + 0, CByte(OpacityR))   'R
                Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, ArrayPosition + 1, CByte(OpacityR))   'G
                Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, ArrayPosition + 2, CByte(OpacityR))   'B

            Next
        Next
        bm.UnlockBits(bmData)
        Return bm

    End Function
    ''' <summary>
    ''' Writes NewValue into the fourth byte of every pixel of a 32bppPArgb bitmap, changing the
    ''' caller's bitmap in place; the three color bytes are left as they are. Any other format
    ''' returns without a change. Example: NewValue 128 makes every alpha byte 128.
    ''' </summary>
    Public Sub SetAlphaValueToImage(ByRef bm32BppSrc As Bitmap, ByVal NewValue As Byte)

        Dim ArrayPosition As Integer
        Dim PointerSize As Integer

        Dim bmData As BitmapData
        Dim X As Integer
        Dim Y As Integer

        Dim bm = bm32BppSrc
        If bm Is Nothing Then Exit Sub
        If bm.PixelFormat <> PixelFormat.Format32bppPArgb Then Return

        bmData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadWrite, bm.PixelFormat)

        PointerSize = 4

        For Y = 0 To bm.Height - 1
            For X = 0 To bm.Width - 1
                ArrayPosition = Y * bmData.Stride + (X * PointerSize)
                Runtime.InteropServices.Marshal.WriteByte(bmData.Scan0, ArrayPosition + 3, NewValue)   'A
            Next
        Next
        bm.UnlockBits(bmData)

    End Sub
    ''' <summary>
    ''' Converts bm to 24bppRgb and describes the resulting pixel array, copied to unmanaged memory
    ''' at ImageMemoryIntPtr that the caller frees with Marshal.FreeHGlobal once no bitmap uses it.
    ''' On any exception a message box is shown and a default structure with all fields 0 is
    ''' returned.
    ''' </summary>
    Public Function Bitmap_To_ImageDataInfoStructure(ByVal bm As Bitmap) As ImageDataInfoStructure
        ' ErrorNumberOfFunction records how far the conversion got and is 0 when it finishes.
        ' BitsPerPixelSource and BitsPerPixelCurrent hold BytesInPixelFormat results, so 24bpp
        ' data gives 3.
        Try
            Dim ImgData As New ImageDataInfoStructure
            ImgData.ErrorNumberOfFunction = 1
            If Not bm Is Nothing Then
                If Not bm.Size.IsEmpty Then
                    ImgData.ErrorNumberOfFunction = 2
                    ImgData.BitsPerPixelSource = BytesInPixelFormat(bm.PixelFormat)
                    If Not bm.Palette Is Nothing AndAlso bm.Palette.Entries.Length > 0 Then ImgData.PaletteLength = bm.Palette.Entries.Length
                    ' bm is this method's own parameter, so passing it ByRef replaces only the
                    ' local reference with a new 24bpp bitmap; the caller's bitmap keeps its
                    ' format.
                    BitmapToNewPixelFormat(bm, PixelFormat.Format24bppRgb)
                    ImgData.BitsPerPixelCurrent = BytesInPixelFormat(bm.PixelFormat)
                End If
            End If
            ' With a null bitmap this call throws, and the handler returns the zeroed structure.
            Dim ImgArray() As Byte = BitmapDataToArray(bm, bm.PixelFormat)
            ImgData.ErrorNumberOfFunction = 3
            ImgData.ImageMemoryIntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(ImgArray.Length)
            Runtime.InteropServices.Marshal.Copy(ImgArray, 0, ImgData.ImageMemoryIntPtr, ImgArray.Length)
            ImgData.ErrorNumberOfFunction = 4
            If Not ImgArray Is Nothing Then
                ImgData.ImageDataByteLenght = ImgArray.Length
                ImgData.ImageWidth = bm.Width
                ImgData.ImageHeight = bm.Height
                ' For 24bpp data GetScanline equals the padded row length the array was copied
                ' with: width 5 gives 16 bytes per row.
                ImgData.ImageStrideCurrent = GetScanline(bm.Size, bm.PixelFormat)
            End If
            ImgData.ErrorNumberOfFunction = 0
            Return ImgData
        Catch ex As Exception
            MsgBox("Error in modImaging:Bitmap_To_ImageDataInfoStructure: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Builds a bitmap directly on ImageMemoryIntPtr without copying, so that memory must stay
    ''' allocated as long as the bitmap is used. BitsPerPixelCurrent, as set by
    ''' Bitmap_To_ImageDataInfoStructure, is 3, and 3 / 8 = 0.375 converts to 0, which
    ''' PixelFormatInBytes maps to Format24bppRgb, matching the data. An empty length or a
    ''' non-positive size gives Nothing; other failures show a message box and also give Nothing.
    ''' </summary>
    Public Function ImageDataInfoStructure_To_Bitmap(ByVal ImgInfo As ImageDataInfoStructure) As Bitmap
        Try
            Dim bm As Bitmap = Nothing
            If ImgInfo.ImageDataByteLenght < 1 Or ImgInfo.ImageWidth <= 0 Or ImgInfo.ImageHeight <= 0 Then Return Nothing
            bm = New Bitmap(ImgInfo.ImageWidth, ImgInfo.ImageHeight, ImgInfo.ImageStrideCurrent, PixelFormatInBytes(ImgInfo.BitsPerPixelCurrent / 8), ImgInfo.ImageMemoryIntPtr)
            Return bm
        Catch ex As Exception
            MsgBox("Error in modImaging:ImageDataInfoStructure_To_Bitmap: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Draws bmSrc2 at bmSrc1's top-left with its alpha multiplied by BlendPercent / 100, the color
    ''' matrix's fourth diagonal entry, changing bmSrc1 itself and returning it. Example: 25 draws
    ''' bmSrc2 at a quarter of its opacity. A null bmSrc2 returns bmSrc1 unchanged.
    ''' </summary>
    Public Function AlphaBlendPicture(ByVal bmSrc1 As Bitmap, ByVal bmSrc2 As Bitmap, ByVal BlendPercent As Single) As Bitmap

        If bmSrc1 Is Nothing Then Return Nothing
        If bmSrc2 Is Nothing Then Return bmSrc1

        Dim OpacityPercent As Single = BlendPercent / 100


        Dim CMatrix As New ColorMatrix(New Single()() {
            New Single() {1, 0, 0, 0, 0},
            New Single() {0, 1, 0, 0, 0},
            New Single() {0, 0, 1, 0, 0},
            New Single() {0, 0, 0, OpacityPercent, 0},
            New Single() {0, 0, 0, 0, 1}
            })

        Dim IA As New ImageAttributes

        Dim R As Rectangle

        Using Gr As Graphics = Graphics.FromImage(bmSrc1)

            R = New Rectangle(0, 0, bmSrc2.Width, bmSrc2.Height)
            IA.SetColorMatrix(CMatrix)

            ' Both rectangles have bmSrc2's size, so it is copied 1:1 onto bmSrc1's top left.
            Gr.DrawImage(bmSrc2, R, 0, 0, bmSrc2.Width, bmSrc2.Height, GraphicsUnit.Pixel, IA)
        End Using

        IA.Dispose()
        Return bmSrc1

    End Function
    Public Function RotatePicture(ByVal bmSrc As Bitmap, ByVal Angle As Single, ByVal BackGroundBrush As TextureBrush, ByVal Interpolationmode As Drawing2D.InterpolationMode, ByVal AllowExpandImageSize As Boolean) As Bitmap

        'Das Bild muß im 32-BIT Format und im PixelFormat "PArgb" (32bppPArgb) sein!

        If Angle = 0 Then Return bmSrc
        ' Returns a new bitmap with bmSrc rotated by Angle degrees about its center, the uncovered
        ' area filled with BackGroundBrush or mid gray. With AllowExpandImageSize the output grows
        ' to the rotated bounding box, w × |cos| + h × |sin| by h × |cos| + w × |sin|, so 100×50
        ' at 30° gives 112×93; otherwise it keeps the source size and the corners are cut off. An
        ' Angle of 0 returns bmSrc itself, not a copy.
        Dim M As Drawing2D.Matrix
        Dim R1 As Rectangle
        Dim bmInput As Bitmap
        Dim RotationCenter As PointF
        Dim DrawPoint As Rectangle

        Dim Width As Single
        Dim Height As Single

        M = New Drawing2D.Matrix

        ' Brings the angle into 0..360 first; the bounding box uses absolute values of sine and
        ' cosine, so it does not depend on the turn count.
        Angle = MyTrimAngle(Angle)
        R1 = New Rectangle(0, 0, bmSrc.Width, bmSrc.Height)


        If AllowExpandImageSize Then
            Dim Rad As Double = (System.Math.PI / 180)
            Width = (System.Math.Abs(R1.Height * System.Math.Sin(Angle * Rad)) + System.Math.Abs(R1.Width * System.Math.Cos(Angle * Rad)))
            Height = (System.Math.Abs(R1.Height * System.Math.Cos(Angle * Rad)) + System.Math.Abs(R1.Width * System.Math.Sin(Angle * Rad)))
            bmInput = New Bitmap(System.Math.Abs(CInt(Width)), System.Math.Abs(CInt(Height)), bmSrc.PixelFormat)
        Else
            bmInput = New Bitmap(bmSrc.Width, bmSrc.Height, bmSrc.PixelFormat)
        End If


        RotationCenter = New PointF(bmInput.Width / 2, bmInput.Height / 2)
        ' The source is drawn centered in the output, so rotating about the output's center
        ' rotates the image about its own center.
        DrawPoint = New Rectangle(CInt((bmInput.Width - R1.Width) / 2), CInt((bmInput.Height - R1.Height) / 2), R1.Width, R1.Height)
        Dim CI As Color

        Using gInput As Graphics = Graphics.FromImage(bmInput)
            gInput.InterpolationMode = Interpolationmode
            If BackGroundBrush IsNot Nothing Then
                gInput.FillRectangle(BackGroundBrush, New Rectangle(0, 0, bmInput.Width, bmInput.Height))
            Else
                CI = Color.FromArgb(128, 128, 128)
                gInput.Clear(CI)
            End If
            ' The transform is set after the background fill, so only the image draw is rotated.
            M.RotateAt(Angle, RotationCenter)
            gInput.Transform = M
            gInput.DrawImage(bmSrc, DrawPoint, R1, GraphicsUnit.Pixel)
        End Using

        Return bmInput

    End Function
    ''' <summary>
    ''' Adds or subtracts whole turns until the angle lies in 0..360: 725 gives 5, -30 gives 330,
    ''' and 360 stays 360.
    ''' </summary>
    Private Function MyTrimAngle(ByVal Angle As Single) As Single

        Do Until Angle <= 360
            Angle -= 360
        Loop
        Do Until Angle >= 0
            Angle += 360
        Loop

        Return Angle

    End Function


    '---Screen-Capture 
    Private Class User32

        ''' <summary>
        ''' Mirrors the Win32 RECT, four 32-bit integers in left, top, right, bottom order; the
        ''' sequential layout keeps that order when it is passed by reference.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)>
        Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

        <DllImport("user32.dll", EntryPoint:="LoadCursorFromFile")>
        Public Shared Function LoadCursorFromFile(ByVal fileName As String) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="GetDesktopWindow")>
        Public Shared Function GetDesktopWindow() As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="GetWindowDC")>
        Public Shared Function GetWindowDC(ByVal hWnd As IntPtr) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="GetWindowRect")>
        Public Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr
        End Function

        <DllImport("user32.dll", EntryPoint:="ReleaseDC")>
        Public Shared Function ReleaseDC(ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr
        End Function

    End Class
    Private Class GDI32

        ''' <summary>
        ''' SRCCOPY is the BitBlt raster operation that copies the source pixels unchanged.
        ''' </summary>
        Public Shared SRCCOPY As Integer = &HCC0020

        <DllImport("gdi32.dll", EntryPoint:="BitBlt")>
        Public Shared Function BitBlt(ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleBitmap")>
        Public Shared Function CreateCompatibleBitmap(ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="CreateCompatibleDC")>
        Public Shared Function CreateCompatibleDC(ByVal hDC As IntPtr) As IntPtr
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteDC")>
        Public Shared Function DeleteDC(ByVal hDC As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="DeleteObject")>
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function

        <DllImport("gdi32.dll", EntryPoint:="SelectObject")>
        Public Shared Function SelectObject(ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
        End Function

    End Class
    ''' <summary>
    ''' Captures the area of the desktop window.
    ''' </summary>
    Public Function CaptureScreen() As System.Drawing.Bitmap
        Return CaptureScreen(User32.GetDesktopWindow)
    End Function
    ''' <summary>
    ''' Captures the window and saves it in the given format; the image is disposed after saving,
    ''' and a failed save throws before that.
    ''' </summary>
    Public Sub CaptureScreen(ByVal handle As System.IntPtr, ByVal filename As String, ByVal format As System.Drawing.Imaging.ImageFormat)
        Dim img As System.Drawing.Image = CaptureScreen(handle)
        img.Save(filename, format)
        img.Dispose()
    End Sub
    ''' <summary>
    ''' Copies the window's full area, frame included, into a memory bitmap: a memory DC and a
    ''' compatible bitmap sized from GetWindowRect, then BitBlt, then cleanup. The original object
    ''' is selected back before the memory DC is deleted, so hBMP is no longer selected into it.
    ''' FromHbitmap copies the pixels into a managed bitmap, which is why hBMP can be deleted right
    ''' after.
    ''' </summary>
    Public Function CaptureScreen(ByVal handle As System.IntPtr) As System.Drawing.Image

        Dim hDD As IntPtr = modImaging.User32.GetWindowDC(handle)

        Dim rc As modImaging.User32.RECT
        rc = New modImaging.User32.RECT()
        modImaging.User32.GetWindowRect(handle, rc)

        ' Window coordinates are screen pixels, so right - left and bottom - top give the window's
        ' size.
        Dim iWidth As Integer = rc.right - rc.left
        Dim iHeight As Integer = rc.bottom - rc.top

        Dim hDCC As IntPtr = modImaging.GDI32.CreateCompatibleDC(hDD)
        Dim hBMP As IntPtr = modImaging.GDI32.CreateCompatibleBitmap(hDD, iWidth, iHeight)
        Dim hOBJ As IntPtr = modImaging.GDI32.SelectObject(hDCC, hBMP)

        modImaging.GDI32.BitBlt(hDCC, 0, 0, iWidth, iHeight, hDD, 0, 0, modImaging.GDI32.SRCCOPY)
        modImaging.GDI32.SelectObject(hDCC, hOBJ)

        modImaging.GDI32.DeleteDC(hDCC)

        modImaging.User32.ReleaseDC(handle, hDD)

        Dim img As System.Drawing.Bitmap = System.Drawing.Bitmap.FromHbitmap(hBMP)

        modImaging.GDI32.DeleteObject(hBMP)

        Return img

    End Function


    '---Icon from Bitmap
    Public Function IconFromBitmap(ByVal bm As System.Drawing.Bitmap) As System.Drawing.Icon
        ' Any failure while creating the icon, a null bitmap included, gives Nothing.
        Try
            Return System.Drawing.Icon.FromHandle(bm.GetHicon)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' The cast throws for an image that is not a Bitmap, outside the Try of the other overload.
    ''' </summary>
    Public Function IconFromBitmap(ByVal img As System.Drawing.Image) As Icon
        Return IconFromBitmap(CType(img, System.Drawing.Bitmap))
    End Function


    '---Mousecursor from File
    Public Function LoadCursor(ByVal FileName As String) As Cursor
        ' Builds a Cursor from the file, then loads the same file with LoadCursorFromFile and
        ' writes that handle into the Cursor's instance field named "handle" by reflection, so the
        ' returned object uses the handle loaded through Win32. InvokeMember throws if no such
        ' field exists. A missing file gives Nothing.
        If Not IO.File.Exists(FileName) Then Return Nothing

        Dim newCursor As Cursor = New Cursor(FileName)

        ' Get its handle
        Dim cursorHandle As IntPtr = User32.LoadCursorFromFile(FileName)

        newCursor.GetType().InvokeMember("handle", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.SetField, Nothing, newCursor, New Object() {cursorHandle})
        Return newCursor

    End Function


    Public Function ImageFromAssociatedFile(ByVal fi As System.IO.FileInfo) As System.Drawing.Bitmap
        Return ImageFromAssociatedFile(fi, New Size(16, 16))
    End Function
    ''' <summary>
    ''' Returns the file's associated icon scaled to ImageSize; on any failure, such as a missing
    ''' file, the blank transparent bitmap of that size created first is returned instead.
    ''' </summary>
    Public Function ImageFromAssociatedFile(ByVal fi As System.IO.FileInfo, ByVal ImageSize As System.Drawing.Size) As System.Drawing.Bitmap

        Dim bm As New System.Drawing.Bitmap(ImageSize.Width, ImageSize.Height)

        Try

            'Das Icon wird aus der Datei selber herausgezogen!
            bm = System.Drawing.Icon.ExtractAssociatedIcon(fi.FullName).ToBitmap.GetThumbnailImage(ImageSize.Width, ImageSize.Height, Nothing, IntPtr.Zero)

        Catch ex As Exception

        End Try


        Return bm


    End Function
    ''' <summary>
    ''' Returns Nothing when the file does not exist or when loading fails for any reason, since the
    ''' exception is swallowed.
    ''' </summary>
    Public Function LoadBitmapWithoutLock(ByVal FileName As String, ByVal WithDrawingMethode As Boolean) As Bitmap

        If Not IO.File.Exists(FileName) Then Return Nothing

        Dim bmImg As Bitmap = Nothing
        Dim bmImgLoaded As Bitmap = Nothing

        'Erstellt ein Bitmap so, da es die FileDatei nicht sperrt...
        'Falls WithDrawingMEthode = True, dann wird das Bild mit Graphics.Drawing übertragen, sonst per Clone
        Dim ms As IO.FileStream = Nothing

        Try
            ms = New IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim msMem As New IO.MemoryStream
            ms.CopyTo(msMem)

            bmImgLoaded = New Bitmap(msMem)
            ' GDI+ needs the stream a Bitmap was created from to stay open for the bitmap's
            ' lifetime: it is the file's copy in memory, which is never closed, so the file can be
            ' closed in Finally. Drawing into a new bitmap detaches the result from it.
            If WithDrawingMethode Then

                ' Graphics cannot draw onto an indexed bitmap, so indexed images are copied into
                ' 32bppArgb; other formats keep their own.
                Dim PF As PixelFormat = PixelFormat.Format32bppArgb
                If (bmImgLoaded.PixelFormat And PixelFormat.Indexed) = 0 Then PF = bmImgLoaded.PixelFormat

                bmImg = New Bitmap(bmImgLoaded.Width, bmImgLoaded.Height, PF)

                Using g = Graphics.FromImage(bmImg)
                    ' With equal resolutions the image is copied unscaled; otherwise explicit
                    ' pixel rectangles keep the copy pixel for pixel instead of scaling by the
                    ' resolution ratio.
                    If bmImgLoaded.HorizontalResolution = bmImg.HorizontalResolution And bmImgLoaded.VerticalResolution = bmImg.VerticalResolution Then
                        g.DrawImageUnscaled(bmImgLoaded, 0, 0)
                    Else
                        g.DrawImage(bmImgLoaded, New Rectangle(0, 0, bmImg.Width, bmImg.Height), 0, 0, bmImgLoaded.Width, bmImgLoaded.Height, GraphicsUnit.Pixel)
                    End If
                End Using

                bmImgLoaded.Dispose()

            Else
                ' Without redrawing, the returned bitmap stays backed by the in-memory copy of the
                ' file.
                bmImg = bmImgLoaded
            End If

        Catch ex As Exception

        Finally
            If Not ms Is Nothing Then ms.Close()
        End Try

        Return bmImg

    End Function
    ''' <summary>
    ''' Returns a new bitmap of ObjSize filled with a vertical gradient from Col1 at the top to Col2
    ''' at the bottom, both given as ARGB integers. -1 marks a missing argument, but opaque white is
    ''' also -1 as ARGB, so white is already Col1's default and Col2 cannot be white: passing it
    ''' gives gray.
    ''' </summary>
    Public Function FarbVerlauf(ByVal ObjSize As Size, Optional ByVal Col1 As Integer = -1, Optional ByVal Col2 As Integer = -1) As Bitmap

        If Col1 = -1 Then Col1 = Color.White.ToArgb
        If Col2 = -1 Then Col2 = Color.Gray.ToArgb

        Dim bmAni As New Bitmap(ObjSize.Width, ObjSize.Height)
        Dim gAni = Graphics.FromImage(bmAni)
        Dim R As Rectangle = New Rectangle(0, 0, ObjSize.Width, ObjSize.Height)
        Dim L As LinearGradientBrush

        L = New LinearGradientBrush(R, Color.FromArgb(Col1), Color.FromArgb(Col2), LinearGradientMode.Vertical)
        gAni.FillRectangle(L, R)
        L.Dispose()
        gAni.Dispose()


        Return bmAni

    End Function
    ''' <summary>
    ''' Encodes Img as JPEG with the given quality into a new stream; values outside 0..100 become
    ''' 100. The stream's position is left at the end after saving, so the caller sets it back to 0
    ''' before reading.
    ''' </summary>
    Public Function SaveJpg(ByVal Img As Image, ByVal QualityPercent As Long) As System.IO.MemoryStream

        If QualityPercent < 0 Or QualityPercent > 100 Then QualityPercent = 100
        Dim ep As EncoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim iciJPG As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim eps As EncoderParameters = New EncoderParameters(1)

        eps.Param(0) = ep
        Dim SaveMemStream As New IO.MemoryStream

        Img.Save(SaveMemStream, iciJPG, eps)

        Return SaveMemStream


    End Function
    ''' <summary>
    ''' Same encoding as the stream overload, written to FileName.
    ''' </summary>
    Public Sub SaveJpg(ByVal FileName As String, ByVal Img As Image, ByVal QualityPercent As Long)

        If QualityPercent < 0 Or QualityPercent > 100 Then QualityPercent = 100
        Dim ep As EncoderParameter = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, QualityPercent)
        Dim iciJPG As ImageCodecInfo = GetEncoderInfo("image/jpeg")
        Dim eps As EncoderParameters = New EncoderParameters(1)

        eps.Param(0) = ep

        Img.Save(FileName, iciJPG, eps)


    End Sub
    ''' <summary>
    ''' Returns the first installed encoder whose MIME type matches exactly, or Nothing.
    ''' </summary>
    Private Function GetEncoderInfo(ByVal MimeType As String) As ImageCodecInfo
        Dim Encoders() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders
        For I As Integer = 0 To UBound(Encoders)
            If Encoders(I).MimeType = MimeType Then
                Return Encoders(I)
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Scales by percent with nearest-neighbour sampling.
    ''' </summary>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single) As Bitmap
        Return CreateReScaledImage(SrcBm, Percent, False)
    End Function
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal Percent As Single, ByVal QualityMode As Boolean) As Bitmap
        If SrcBm Is Nothing Then Return Nothing
        ' Both sides are scaled by the same percentage, so the aspect ratio is kept. Example:
        ' 640×480 at 50 gives 320×240.
        Dim NewImageWidth As Integer = CInt(SrcBm.Width / 100 * Percent)
        ' Both sides are rounded with CInt, which rounds halves to even: a side of 333 at 50
        ' percent gives 166.5 and becomes 166.
        Dim NewImageHeight As Integer = CInt(SrcBm.Height / 100 * Percent)
        Return CreateReScaledImage(SrcBm, New Size(NewImageWidth, NewImageHeight), QualityMode)
    End Function
    ''' <summary>
    ''' Resizes with nearest-neighbour sampling.
    ''' </summary>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size) As Bitmap
        Return CreateReScaledImage(SrcBm, NewSize, False)
    End Function
    ''' <summary>
    ''' Returns a new bitmap at NewSize in the source's pixel format, or an independent clone when
    ''' the size already matches. QualityMode picks bicubic interpolation with antialiasing;
    ''' otherwise nearest neighbour without smoothing is used.
    ''' </summary>
    Public Function CreateReScaledImage(ByVal SrcBm As Bitmap, ByVal NewSize As Size, ByVal QualityMode As Boolean) As Bitmap
        If SrcBm Is Nothing Then Return Nothing
        Dim DestBm As Bitmap
        If SrcBm.Size = NewSize Then
            DestBm = CType(SrcBm.Clone, Bitmap)
            Return DestBm
        End If
        DestBm = New Bitmap(NewSize.Width, NewSize.Height, SrcBm.PixelFormat)
        Using G As Graphics = Graphics.FromImage(DestBm)
            Dim RectSrc As Rectangle = New Rectangle(0, 0, SrcBm.Width, SrcBm.Height)
            Dim RectDest As Rectangle = New Rectangle(0, 0, NewSize.Width, NewSize.Height)
            ' The destination rectangle is at least 1×1. With a source one pixel tall it is drawn
            ' twice as tall as the bitmap, so only its upper half lands inside DestBm.
            If RectDest.Width < 1 Then RectDest.Width = 1
            If RectDest.Height < 1 Then RectDest.Height = 1
            If RectSrc.Height <= 1 Then RectDest.Height *= 2
            If QualityMode Then
                G.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.Bicubic
                G.SmoothingMode = SmoothingMode.AntiAlias
            Else
                G.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.NearestNeighbor
                G.SmoothingMode = SmoothingMode.None
            End If
            G.DrawImage(SrcBm, RectDest, RectSrc, GraphicsUnit.Pixel)
        End Using
        Return DestBm
    End Function
    ''' <summary>
    ''' Copies the pixels in the bitmap's own format.
    ''' </summary>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap) As Byte()
        Return BitmapDataToArray(bmSrc, bmSrc.PixelFormat)
    End Function
    ''' <summary>
    ''' Same as the main overload but discards the stride.
    ''' </summary>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat) As Byte()
        Dim DstStride As Integer
        Return BitmapDataToArray(bmSrc, NeededDestinationPixelFormat, DstStride)
    End Function
    ''' <summary>
    ''' Returns the raw pixel bytes of bmSrc in NeededDestinationPixelFormat, rows top-down and each
    ''' including its padding, and sets DstStride to the positive row length. If the format differs,
    ''' the image is first drawn into a temporary bitmap of that format, which is disposed at the
    ''' end. Example: 5×2 at 24bpp has a stride of 16 and gives 32 bytes. A null bitmap gives
    ''' Nothing and leaves DstStride unchanged.
    ''' </summary>
    Public Function BitmapDataToArray(ByVal bmSrc As Bitmap, ByVal NeededDestinationPixelFormat As PixelFormat, ByRef DstStride As Integer) As Byte()

        Dim bmDstArray As Byte() = Nothing
        Dim BmSize As Size
        Dim ImageMemoryLenght As Integer
        Dim bm As Bitmap = Nothing

        If bmSrc Is Nothing Then Return bmDstArray
        BmSize = bmSrc.Size


        If Not NeededDestinationPixelFormat = bmSrc.PixelFormat Then
            bm = New Bitmap(BmSize.Width, BmSize.Height, NeededDestinationPixelFormat)
            Using G As Graphics = Graphics.FromImage(bm)
                G.DrawImage(bmSrc, 0, 0)
            End Using
            bmSrc = bm
        End If

        Dim bmData As BitmapData = bmSrc.LockBits(New Rectangle(0, 0, BmSize.Width, BmSize.Height), ImageLockMode.ReadOnly, NeededDestinationPixelFormat)

        Dim Stride As Integer = bmData.Stride
        ' A negative stride means each following row lies at a lower address than Scan0; each row
        ' is copied separately, stepping back from Scan0, so the array still holds rows top-down.
        If Stride < 0 Then
            Stride *= -1
            ImageMemoryLenght = BmSize.Height * Stride
            If ImageMemoryLenght > 0 Then
                ReDim bmDstArray(ImageMemoryLenght - 1)
                Dim SrcPos As Integer = 0
                For DstLoop As Integer = 0 To BmSize.Height - 1
                    Runtime.InteropServices.Marshal.Copy(IntPtr.Add(bmData.Scan0, -SrcPos), bmDstArray, DstLoop * Stride, Stride)
                    SrcPos += Stride

                Next
            End If
        Else
            ' With a positive stride the rows are contiguous and one copy takes them all.
            ImageMemoryLenght = BmSize.Height * Stride
            If ImageMemoryLenght > 0 Then
                ReDim bmDstArray(ImageMemoryLenght - 1)
                Runtime.InteropServices.Marshal.Copy(bmData.Scan0, bmDstArray, 0, bmDstArray.Length)
            End If
        End If


        bmSrc.UnlockBits(bmData)
        DstStride = Stride

        If Not bm Is Nothing Then
            bm.Dispose()
        End If

        Return bmDstArray


    End Function
    ''' <summary>
    ''' Nothing converts to 0 as an Integer, so a null bitmap gives 0.
    ''' </summary>
    Public Function GetScanline(ByVal bm As Bitmap) As Integer
        If bm Is Nothing Then Return Nothing
        Return GetScanline(bm.Size, bm.PixelFormat)
    End Function
    ''' <summary>
    ''' Bytes per row, padded up to a multiple of 4, the layout the arrays in this module use: width
    ''' 5 at 3 bytes is 15, padded to 16, while width 4 gives 12 and stays.
    ''' </summary>
    Public Function GetScanline(ByVal ImgSize As Size, ByVal PixelFormat As PixelFormat) As Integer
        Dim BytesOfPixelsToHandle As Integer
        BytesOfPixelsToHandle = BytesInPixelFormat(PixelFormat)
        If (ImgSize.Width * BytesOfPixelsToHandle) Mod 4 = 0 Then
            Return ImgSize.Width * BytesOfPixelsToHandle
        Else
            Return (ImgSize.Width * BytesOfPixelsToHandle) + 4 - ((ImgSize.Width * BytesOfPixelsToHandle) Mod 4)
        End If

    End Function
    ''' <summary>
    ''' With MakeACopy the array is copied into a new bitmap and Stride is ignored. Otherwise the
    ''' bitmap is built directly on the pinned array, so writes to the array show in the bitmap and
    ''' the other way round. The array stays pinned through PinnedArrays until the bitmap is no
    ''' longer reachable; disposing the bitmap alone does not unpin it. Stride must match the
    ''' array's row length.
    ''' </summary>
    Public Function ArrayToBitmapData(ByVal ArrSrc As Byte(), ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat, ByVal Stride As Integer, ByVal MakeACopy As Boolean) As Bitmap
        If MakeACopy Then Return ArrayToBitmapData(ArrSrc, ImageSize, SourceArrayPixelFormat)
        Dim gch As System.Runtime.InteropServices.GCHandle = System.Runtime.InteropServices.GCHandle.Alloc(ArrSrc, System.Runtime.InteropServices.GCHandleType.Pinned)
        Dim pixel0 As IntPtr = gch.AddrOfPinnedObject()
        Dim Ret As New Bitmap(ImageSize.Width, ImageSize.Height, Stride, SourceArrayPixelFormat, pixel0)
        ' ConditionalWeakTable keeps the PinnedArray alive only while the bitmap is; after that
        ' the entry can be collected and its finalizer frees the pin.
        PinnedArrays.Add(Ret, New PinnedArray With {.Handle = gch})
        Return Ret
    End Function
    ' Keeps each shared array pinned for as long as its bitmap lives.
    Private ReadOnly PinnedArrays As New Runtime.CompilerServices.ConditionalWeakTable(Of Bitmap, PinnedArray)
    ''' <summary>
    ''' Owns one pin handle and releases it only when finalized, after its bitmap's entry in
    ''' PinnedArrays is gone.
    ''' </summary>
    Private Class PinnedArray
        Public Handle As System.Runtime.InteropServices.GCHandle
        Protected Overrides Sub Finalize()
            Handle.Free()
        End Sub
    End Class
    ''' <summary>
    ''' Rebuilds a bitmap from a string, normally BitmapToString's Base64. Text that is not valid
    ''' Base64 is instead taken as UTF-16 bytes and decoded as an image file. Nothing, strings
    ''' starting with "ERROR" and any decoding failure all give Nothing.
    ''' </summary>
    Public Function StringToBitmap(ByVal value As String) As Bitmap
        If value Is Nothing Then Return Nothing
        If value.StartsWith("ERROR") Then Return Nothing
        Dim bmReturn As Bitmap = Nothing
        Dim bmByteArray As Byte() = Nothing
        Try
            Try
                bmByteArray = Convert.FromBase64String(value)

            Catch ex As Exception

            End Try

            If bmByteArray Is Nothing Then bmByteArray = System.Text.Encoding.Unicode.GetBytes(value.ToCharArray)
            If Not bmByteArray Is Nothing AndAlso bmByteArray.Length > 0 Then bmReturn = ArrayToBitmap(bmByteArray)
        Catch ex As Exception

        End Try
        Return bmReturn
    End Function
    ''' <summary>
    ''' Encodes the bitmap as BMP file bytes, as Base64. Returns Nothing on failure.
    ''' </summary>
    Public Function BitmapToString(ByVal bm As Bitmap) As String
        ' Goes through BitmapToArray as an uncompressed BMP file, which StringToBitmap can read
        ' back.
        If bm Is Nothing Then Return Nothing
        Dim bmByteArray As Byte()
        Dim ReturnValue As String = Nothing
        Try
            bmByteArray = BitmapToArray(bm, ImageFormat.Bmp)
            ReturnValue = Convert.ToBase64String(bmByteArray)
        Catch ex As Exception

        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Copies ArrSrc into a new bitmap of ImageSize. The array must be in LockBits' padded layout
    ''' and hold at least Height × Stride bytes, 32 for 5×2 at 24bpp; a shorter array is not copied
    ''' at all and the bitmap stays blank.
    ''' </summary>
    Public Function ArrayToBitmapData(ByVal ArrSrc As Byte(), ByVal ImageSize As Size, ByVal SourceArrayPixelFormat As PixelFormat) As Bitmap
        Dim ret As Bitmap = Nothing
        If ArrSrc Is Nothing Then Return ret
        With ImageSize
            ret = New Bitmap(.Width, .Height, SourceArrayPixelFormat)

            Dim bmData As BitmapData
            bmData = ret.LockBits(New Rectangle(0, 0, .Width, .Height), ImageLockMode.WriteOnly, SourceArrayPixelFormat)

            Dim ImageMemoryLenght As Integer = .Height * bmData.Stride

            If ArrSrc.Length >= ImageMemoryLenght Then
                Runtime.InteropServices.Marshal.Copy(ArrSrc, 0, bmData.Scan0, ImageMemoryLenght)
            End If

            ret.UnlockBits(bmData)

        End With
        Return ret

    End Function
    ''' <summary>
    ''' A null bitmap gives 0.
    ''' </summary>
    Public Function BytesInPixelFormat(ByVal bm As Bitmap) As Integer
        If bm Is Nothing Then Return Nothing
        Return BytesInPixelFormat(bm.PixelFormat)
    End Function
    ''' <summary>
    ''' Known formats are listed; for the rest, the format's name is searched for bit counts and a
    ''' later match replaces an earlier one, so Format48bppRgb, which contains both "8" and "48",
    ''' gives 6. Names containing none of the counts, such as Format1bppIndexed, give 3.
    ''' </summary>
    Public Function BytesInPixelFormat(ByVal PixelFormat As PixelFormat) As Integer
        Dim BytesPerPixel As Integer = 0
        If BytesPerPixel = 0 Then
            Select Case PixelFormat

                Case System.Drawing.Imaging.PixelFormat.Format8bppIndexed
                    BytesPerPixel = 1
                Case System.Drawing.Imaging.PixelFormat.Format24bppRgb
                    BytesPerPixel = 3
                Case System.Drawing.Imaging.PixelFormat.Format32bppArgb
                    BytesPerPixel = 4
                Case System.Drawing.Imaging.PixelFormat.Format32bppRgb
                    BytesPerPixel = 4
                Case Else

                    Dim PixelFormatString As String = PixelFormat.ToString.ToLower
                    If PixelFormatString.Contains("8") Then BytesPerPixel = 1
                    If PixelFormatString.Contains("16") Then BytesPerPixel = 2
                    If PixelFormatString.Contains("24") Then BytesPerPixel = 3
                    If PixelFormatString.Contains("32") Then BytesPerPixel = 4
                    If PixelFormatString.Contains("48") Then BytesPerPixel = 6
                    If PixelFormatString.Contains("64") Then BytesPerPixel = 8
                    If BytesPerPixel = 0 Then BytesPerPixel = 3

            End Select
        End If
        Return BytesPerPixel

    End Function
    ''' <summary>
    ''' Reverse of BytesInPixelFormat for 1, 3 and 4 bytes; every other count, 2, 6 and 8 included,
    ''' maps to Format24bppRgb.
    ''' </summary>
    Public Function PixelFormatInBytes(ByVal Bytes As Integer) As PixelFormat
        Select Case Bytes
            Case 1
                Return PixelFormat.Format8bppIndexed
            Case 3
                Return PixelFormat.Format24bppRgb
            Case 4
                Return PixelFormat.Format32bppArgb
            Case Else
                Return PixelFormat.Format24bppRgb
        End Select
    End Function
    ''' <summary>
    ''' Replaces the caller's reference with a new bitmap in DstPixelFormat, drawn pixel for pixel
    ''' with nearest-neighbour sampling. The old bitmap is not disposed, so anyone still holding it
    ''' keeps a usable image. The same format leaves the reference untouched.
    ''' </summary>
    Public Sub BitmapToNewPixelFormat(ByRef bm As Bitmap, ByVal DstPixelFormat As PixelFormat)
        If bm Is Nothing Then Exit Sub
        If bm.PixelFormat = DstPixelFormat Then Exit Sub
        Dim bmTemp As Bitmap
        bmTemp = New Bitmap(bm.Width, bm.Height, DstPixelFormat)
        Using G As Graphics = Graphics.FromImage(bmTemp)
            G.InterpolationMode = InterpolationMode.NearestNeighbor
            G.DrawImage(bm, New Rectangle(0, 0, bmTemp.Width, bmTemp.Height), New Rectangle(0, 0, bm.Width, bm.Height), GraphicsUnit.Pixel)
        End Using

        bm = bmTemp

    End Sub
    ''' <summary>
    ''' Returns the bytes of the encoded image file in ImageFormat, not raw pixels.
    ''' </summary>
    Public Function BitmapToArray(ByVal Bm As Bitmap, ByVal ImageFormat As System.Drawing.Imaging.ImageFormat) As Byte()

        If Bm Is Nothing Then Return Nothing
        Dim MStream As New IO.MemoryStream

        Bm.Save(MStream, ImageFormat)

        Return MStream.ToArray

    End Function
    ''' <summary>
    ''' The stream is not closed here because the bitmap relies on it; data that is not an image
    ''' file makes FromStream throw.
    ''' </summary>
    Public Function ArrayToBitmap(ByVal B As Byte()) As Bitmap
        Dim Ms As New IO.MemoryStream(B)
        Dim Bm As Bitmap
        Bm = Bitmap.FromStream(Ms)
        Return Bm
    End Function


    ''' <summary>
    ''' Describes a pixel buffer in unmanaged memory: ImageMemoryIntPtr points to
    ''' ImageDataByteLenght bytes of rows ImageStrideCurrent long, ImageWidth by ImageHeight pixels.
    ''' Both BitsPerPixel fields hold BytesInPixelFormat values, that is bytes per pixel, and
    ''' PaletteLength holds the source palette's entry count. ErrorNumberOfFunction records progress
    ''' in Bitmap_To_ImageDataInfoStructure, with 0 meaning it finished.
    ''' </summary>
    Public Structure ImageDataInfoStructure
        Public ImageWidth As Integer
        Public ImageHeight As Integer
        Public ImageMemoryIntPtr As IntPtr
        Public ImageStrideCurrent As Integer
        Public ImageDataByteLenght As Integer
        Public BitsPerPixelCurrent As Integer
        Public BitsPerPixelSource As Integer
        Public PaletteLength As Integer

        Public ErrorNumberOfFunction As Integer
        Public Reserved As Integer

    End Structure

End Module
End Namespace
