Imports System.Drawing.Drawing2D
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports CMon.TB.Math.modMath

Namespace Controls

    Public Module modControls
        ''' <summary>
        ''' Returns Nothing for a Nothing input. Otherwise it runs the object graph through
        ''' BinaryFormatter into a memory stream and Base64-encodes the bytes, so the result is
        ''' printable text that DeserializeFromString turns back into an object. Serialize throws if
        ''' any object in the graph cannot be serialized by the formatter.
        ''' </summary>
        Public Function SerializeToString(obj As Object) As String
            If obj Is Nothing Then
                Return Nothing
            End If

            Dim s As New MemoryStream()
            Dim f As New BinaryFormatter()
            f.Serialize(s, obj)
            s.Seek(0, SeekOrigin.Begin)
            Dim b As Byte() = s.ToArray()
            s.Close()
            ' Base64 keeps the binary payload safe to store in text settings or dictionaries that
            ' hold strings.
            Return Convert.ToBase64String(b)
        End Function

        ''' <summary>
        ''' Reverses SerializeToString. Only a Nothing input yields defaultValue. Text that is not
        ''' valid Base64 makes FromBase64String throw, and bytes the formatter cannot read make
        ''' Deserialize throw, so defaultValue does not cover malformed data.
        ''' </summary>
        Public Function DeserializeFromString(serializedString As String, defaultValue As Object) As Object
            If serializedString Is Nothing Then
                Return defaultValue
            End If
            Dim b As Byte() = Convert.FromBase64String(serializedString)
            Dim s As New MemoryStream(b)
            s.Position = 0
            Dim f As New BinaryFormatter()
            Dim obj = f.Deserialize(s)
            s.Close()
            Return obj
        End Function

        ''' <summary>
        ''' Convenience overload: passing Nothing as the dummy makes the full overload create and
        ''' dispose its own, and the two line counts it reports are discarded.
        ''' </summary>
        Public Sub RichTextBoxToBitmap(RtbBase As RichTextBox, ByRef bm As Bitmap)
            RichTextBoxToBitmap(RtbBase, bm, Nothing, 0, 0)
        End Sub

        ''' <summary>
        ''' Renders the rich text into the caller's bitmap character by character in two passes. The
        ''' measuring pass walks every line, and wherever the running width would pass the bitmap's
        ''' right margin it inserts a line feed into the dummy copy. The drawing pass reloads the
        ''' working box from that dummy and draws each character in its own font and color, with the
        ''' line's alignment offset. LineCountBefore receives the line count before wrapping and
        ''' LineCountAfter the count after it. The bitmap must already exist at its final size,
        ''' because wrapping is measured against its width.
        ''' </summary>
        Public Sub RichTextBoxToBitmap(RtbBase As RichTextBox, ByRef bm As Bitmap, RtbDummy As RichTextBox, ByRef LineCountBefore As Integer, ByRef LineCountAfter As Integer)
            Dim sf As New StringFormat(StringFormat.GenericTypographic)
            Dim sBrush As New SolidBrush(Color.Empty)

            Dim sIndex As Integer
            Dim sngH, SngMax As Single
            Dim yCur, xCur As Single
            Dim sText As String
            Dim sz As SizeF
            Dim sFont As Font
            Dim selColor As Color
            Dim Alignment As HorizontalAlignment
            Dim NextLine As Boolean
            Dim iBreakPos As Integer
            Dim AlignmentOffset, OldPos As PointF
            Dim Writing As Boolean = False
            Dim iMargin As Integer = 2

            ' A private working copy, so that stripping carriage returns and reloading wrapped
            ' text never alters RtbBase.
            Dim tb As New RichTextBox
            Dim NewLine As String = vbLf

            tb.Rtf = RtbBase.Rtf

            ' Records whether the dummy was created here, so only a locally created dummy is
            ' disposed at the end.
            Dim OwnDummy As Boolean = RtbDummy Is Nothing
            If RtbDummy Is Nothing Then RtbDummy = New RichTextBox

            Dim iStart As Integer = 0

            ' Deletes every carriage return so that lines are separated only by LF, which matches
            ' the split below. The i -= 1 makes the loop test the same index again after a
            ' removal. The loop's upper bound is fixed at the start, and Mid past the end of the
            ' shortened text returns an empty string, so the extra iterations do nothing.
            For i As Integer = 0 To tb.TextLength - 1
                If Mid(tb.Text, i + 1, 1) = vbCr Then
                    tb.SelectionStart = i
                    tb.SelectionLength = 1
                    tb.SelectedText = String.Empty
                    i -= 1
                End If
            Next

            ' Measuring spaces requires MeasureTrailingSpaces; without it, a lone " " measures as
            ' almost zero width, and words would run together.
            sf.Dispose()
            sf = StringFormat.GenericTypographic
            sf.Trimming = StringTrimming.None
            sf.FormatFlags = StringFormatFlags.MeasureTrailingSpaces

            ' The dummy starts as the CR-free text. Break insertions go only into the dummy, so
            ' its indices drift ahead of tb's by the number of LFs already inserted, which iStart
            ' tracks.
            RtbDummy.Rtf = tb.Rtf

            ' The second TextRenderingHint assignment replaces the first, so AntiAlias is the hint
            ' in effect while drawing.
            Using g As Graphics = Graphics.FromImage(bm)
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
                g.SmoothingMode = SmoothingMode.HighQuality
                g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias


                Dim aLines As New List(Of String)
                Dim sLine As String

                ' Runs exactly twice. The first time Writing is False and the code only measures
                ' and inserts breaks. The second time Writing is True and, with tb now holding the
                ' wrapped text, the code draws.
                While True

                    aLines.Clear()
                    aLines.AddRange(tb.Text.Split(NewLine))
                    If Writing Then
                        LineCountAfter = aLines.Count
                    Else
                        LineCountBefore = aLines.Count
                    End If

                    ' Both passes start at the margin. sIndex is the character index into tb
                    ' across all lines.
                    xCur = iMargin
                    yCur = iMargin
                    sIndex = 0

                    For l As Integer = 0 To aLines.Count - 1
                        ' The appended space stands in for the LF that Split removed, so that
                        ' sIndex steps over the separator and stays equal to tb's character index.
                        ' For "ab" LF "cd", the first line "ab " covers indices 0 to 2, and index
                        ' 2 is the LF, so the second line starts at 3.
                        sLine = aLines.Item(l) & " "
                        ' OldPos and OldX remember the line start so that the line can be measured
                        ' and then swept again from the same place.
                        OldPos = New PointF(xCur, yCur)
                        Dim OldX As Single = xCur
                        NextLine = True

                        ' Each line is swept twice. With NextLine True the sweep only measures,
                        ' yielding the total width for alignment and, in the first pass, inserting
                        ' wrap points. The sweep then rewinds, and with NextLine False it draws
                        ' and leaves the loop.
                        While True
                            For i As Integer = 0 To sLine.Length - 1
                                tb.SelectionStart = sIndex
                                tb.SelectionLength = 1

                                ' For the final appended space, sIndex lies beyond the text, so
                                ' alignment, font and color keep the values of the previous
                                ' character and SelectedText comes back empty.
                                If sIndex < tb.TextLength Then Alignment = tb.SelectionAlignment
                                sText = tb.SelectedText
                                If sIndex < tb.TextLength Then sFont = tb.SelectionFont
                                If sIndex < tb.TextLength Then selColor = tb.SelectionColor
                                sBrush.Color = selColor

                                Dim iTextLinesFilled, iTextChars As Integer


                                ' Measures just the single selected character in its own font; its
                                ' width moves xCur forward, so mixed fonts on one line are laid
                                ' out correctly.
                                Dim MeasurePoint As PointF = g.MeasureString(sText, sFont, bm.Size, sf, iTextChars, iTextLinesFilled).ToPointF
                                sz = New SizeF(MeasurePoint.X, MeasurePoint.Y)

                                If Writing Then
                                    ' A lone space has Chr(8) appended only when drawing. Its
                                    ' width was already taken during measuring, so the layout is
                                    ' unchanged.
                                    If sText = " " Then sText = sText & Chr(8)

                                End If

                                ' Characters are drawn only in the second sweep of the drawing
                                ' pass, once AlignmentOffset holds the value for this line.
                                If Not NextLine And Writing Then g.DrawString(sText, sFont, sBrush, AlignmentOffset.X + xCur, AlignmentOffset.Y + yCur, sf)

                                xCur += sz.Width

                                ' Wrapping happens only during the measuring sweep of the first
                                ' pass. OldX accumulates the line width, and the limit is bm.Width
                                ' - 1 - iMargin. For a 100-pixel bitmap that is 97, so the
                                ' character whose width carries OldX past 97 triggers a break.
                                If NextLine And Not Writing Then
                                    OldX += sz.Width
                                    If OldX > bm.Width - 1 - iMargin Then
                                        ' Adding iStart converts tb's index into the dummy's
                                        ' index, which has shifted by one for each LF already
                                        ' inserted.
                                        RtbDummy.SelectionStart = sIndex + iStart
                                        Dim iSpacePos As Integer = RtbDummy.Text.LastIndexOf(" "c, RtbDummy.SelectionStart - 1)
                                        Dim iSpacerPos As Integer = RtbDummy.Text.LastIndexOf(Chr(8), RtbDummy.SelectionStart - 1)
                                        Dim iReturnPos As Integer = RtbDummy.Text.LastIndexOf(ControlChars.Cr, RtbDummy.SelectionStart - 1)
                                        ' The break goes after the nearest space, Chr(8) or CR
                                        ' before the overflowing character, whichever is latest.
                                        ' If none is found, SelectionStart stays at the
                                        ' overflowing character and the LF is inserted right
                                        ' before it.
                                        iBreakPos = System.Math.Max(iSpacePos, System.Math.Max(iSpacerPos, iReturnPos))
                                        If iBreakPos > -1 Then
                                            RtbDummy.SelectionStart = iBreakPos + 1
                                        Else
                                            iBreakPos = 0
                                        End If

                                        RtbDummy.SelectedText = NewLine

                                        ' Keeps the tb-to-dummy index offset in step with the LF
                                        ' that was just inserted.
                                        iStart += NewLine.Length

                                        ' The width count restarts from the margin at the current
                                        ' character, for the rest of this source line.
                                        OldX = iMargin + 1

                                    End If
                                End If


                                SngMax = System.Math.Max(SngMax, sz.Height)
                                sIndex += 1

                            Next
                            ' After the measuring sweep, the sweep rewinds sIndex to the start of
                            ' the line. It then sets the offset from the measured line width xCur
                            ' - OldPos.X, using the alignment read from the line's last character.
                            ' On a 200-pixel bitmap a 60-pixel line gets an offset of 70 when
                            ' centered and 140 when right-aligned.
                            If NextLine Then
                                sIndex -= sLine.Length
                                Select Case Alignment
                                    Case HorizontalAlignment.Left
                                        AlignmentOffset = New PointF(0, 0)
                                    Case HorizontalAlignment.Center
                                        AlignmentOffset = New PointF((bm.Width - (xCur - OldPos.X)) / 2.0F, 0)
                                    Case HorizontalAlignment.Right
                                        AlignmentOffset = New PointF(bm.Width - (xCur - OldPos.X), 0)
                                End Select

                                NextLine = False
                                yCur = OldPos.Y
                                xCur = OldPos.X


                            Else
                                Exit While
                            End If

                        End While
                        ' The next line is placed below by the height measured last on this line,
                        ' which is that of the appended space in the previous character's font.
                        sngH = sz.Height
                        xCur = iMargin
                        yCur += sngH
                    Next l
                    ' At the end of the measuring pass, tb takes the wrapped text from the dummy,
                    ' and the loop repeats as the drawing pass. The new split then yields
                    ' LineCountAfter.
                    If Not Writing Then
                        Writing = True
                        aLines.Clear()
                        tb.Rtf = RtbDummy.Rtf

                        Continue While
                    End If


                    Exit While
                End While
            End Using


            ' Only the locally created objects are disposed. The caller's bitmap and any dummy it
            ' supplied stay with the caller.
            tb.Dispose()
            sBrush.Dispose()
            If OwnDummy Then RtbDummy.Dispose()
        End Sub

        <MethodImpl(MethodImplOptions.NoOptimization)>
        Public Function TypeToString(Src As Object) As String
            ' Converts a value to the text form that StringToType reads back. The value is
            ' dispatched on its type's simple Name, so the Case labels compare names, not types.
            ' Enums become their underlying integer, numbers use a '.' separator, and compound
            ' values join their parts with ";". Lists and dictionaries join their items with "|".
            ' A Nothing input gives an empty string.
            Dim Result As String = String.Empty

            If Src Is Nothing Then Return String.Empty
            ' An enum value is replaced by its underlying number, so an Integer-based enum member
            ' with value 3 is written as "3".
            If Src.GetType.IsEnum = True Then Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType))

            Dim Name As String = Src.GetType.Name
            If Src.GetType.IsGenericType AndAlso Src.GetType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then Name = Src.GetType.GetGenericArguments(0).Name
            Select Case Name

                Case GetType(String).Name
                    Result = CStr(Src)
                Case GetType(Boolean).Name
                    ' Booleans are stored as "1" or "0" rather than True and False.
                    If CBool(Src) Then
                        Result = "1"
                    Else
                        Result = "0"
                    End If
                Case GetType(Byte).Name
                    Result = CByte(Src).ToString("0")
                Case GetType(Integer).Name
                    Result = CInt(Src).ToString("0")
                Case GetType(Long).Name
                    Result = CLng(Src).ToString("0")
                Case GetType(Single).Name
                    ' The "r" round-trip format keeps full precision. Whatever DecimalPoint()
                    ' returns is then replaced by ".", so the stored text does not depend on that
                    ' separator.
                    Result = CSng(Src).ToString("r").Replace(DecimalPoint(), ".")
                    If Result.Length = 0 Then Result = "0"
                Case GetType(Double).Name
                    Result = CDbl(Src).ToString("r").Replace(DecimalPoint(), ".")
                Case GetType(Point).Name
                    Dim p As Point = CType(Src, Point)
                    ' Points become "X;Y", so (3, 4) is written as "3;4".
                    Result = String.Format("{0:0};{1:0}", p.X, p.Y)
                Case GetType(PointF).Name
                    Dim p As PointF = CType(Src, PointF)
                    Result = TypeToString(p.X) & ";" & TypeToString(p.Y)

                Case GetType(Rectangle).Name
                    Dim p As Rectangle = CType(Src, Rectangle)
                    ' This format leaves a trailing ";", giving "1;2;3;4;". StringToType needs at
                    ' least four pieces and ignores the empty fifth.
                    Result = String.Format("{0:0};{1:0};{2:0};{3:0};", p.X, p.Y, p.Width, p.Height)

                Case GetType(RectangleF).Name
                    Dim p As RectangleF = CType(Src, RectangleF)
                    ' These fixed-decimal formats use the current culture's decimal separator.
                    ' Only ";" separates the fields, so a comma decimal does not collide with
                    ' them.
                    Result = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", p.X, p.Y, p.Width, p.Height)


                Case GetType(Size).Name
                    Dim p As Size = CType(Src, Size)
                    Result = String.Format("{0:0};{1:0}", p.Width, p.Height)

                Case GetType(SizeF).Name
                    Dim p As SizeF = CType(Src, SizeF)
                    Result = String.Format("{0:0.00000000};{1:0.00000000}", p.Width, p.Height)

                Case GetType(IntPtr).Name
                    Dim v = CType(Src, IntPtr)
                    ' Widened to Int64 so that pointer values fit on either platform width.
                    Result = v.ToInt64.ToString("0")
                Case GetType(Color).Name
                    Dim p As Color = CType(Src, Color)
                    ' A color is stored as its packed ARGB integer, so Color.Red is written as
                    ' "-65536" and a known color's name is not kept.
                    Result = p.ToArgb.ToString("0")
                Case GetType(Date).Name
                    ' Dates and time spans are stored as raw tick counts, which StringToType
                    ' parses back with Long.TryParse.
                    Result = CDate(Src).Ticks.ToString("0")
                Case GetType(TimeSpan).Name
                    Dim v As TimeSpan = CType(Src, TimeSpan)
                    Result = v.Ticks.ToString("0")
                Case GetType(System.IO.FileInfo).Name
                    Dim v As System.IO.FileInfo = CType(Src, System.IO.FileInfo)
                    Result = v.FullName
                Case GetType(System.IO.DirectoryInfo).Name
                    Dim v As System.IO.DirectoryInfo = CType(Src, System.IO.DirectoryInfo)
                    Result = v.FullName
                Case GetType(Char).Name
                    ' A character is stored as its UTF-16 code, so "A" is written as "65".
                    Result = AscW(CChar(Src)).ToString("0")

                Case GetType(System.Drawing.Drawing2D.GraphicsPath).Name
                    Dim slist As New List(Of String)
                    ' Each path point goes through the PointF case, and all coordinates are
                    ' flattened into "x1;y1;x2;y2". Point types are not stored, so StringToType
                    ' rebuilds the path as straight lines.
                    For Each v In CType(Src, System.Drawing.Drawing2D.GraphicsPath).PathPoints
                        slist.Add(TypeToString(v))
                    Next
                    Result = String.Join(";", slist.ToArray)

                Case Else
                    ' The list is copied to an array, and each element is written followed by "|".
                    ' A List(Of Integer) holding 1 and 2 becomes "1|2|". Elements must not contain
                    ' "|" themselves.
                    If TypeOf Src Is IList Then
                        Dim l As IList = CType(Src, IList)
                        Dim e(l.Count - 1) As Object
                        l.CopyTo(e, 0)
                        For Each o In e
                            Result &= TypeToString(o) & "|"
                        Next
                    ElseIf TypeOf Src Is IDictionary Then
                        ' Only Dictionary(Of String, Object) is written as alternating
                        ' "key|value|" pairs; any other dictionary falls back to ToString. Keys
                        ' and values must not contain "|", or the pairs shift when read back.
                        If TypeOf Src Is Dictionary(Of String, Object) Then
                            Dim l As Dictionary(Of String, Object) = CType(Src, Dictionary(Of String, Object))
                            For Each key In l.Keys
                                Dim value = l.Item(key)
                                Result &= key & "|" & TypeToString(value) & "|"
                            Next
                        Else
                            Result = Src.ToString
                        End If
                    ElseIf TypeOf Src Is Drawing.Pen Then
                        Dim l As Drawing.Pen = CType(Src, Drawing.Pen)
                        ' A pen is stored as "color;width;dash". A black pen of width 2 with a
                        ' solid dash style is written as "-16777216;2;0".
                        Result = TypeToString(l.Color) & ";" & TypeToString(l.Width) & ";" & TypeToString(CInt(l.DashStyle))

                    ElseIf TypeOf Src Is Drawing.SolidBrush Then
                        Dim l As Drawing.SolidBrush = CType(Src, Drawing.SolidBrush)
                        Result = TypeToString(l.Color)
                    Else
                        ' Any other type falls back to ToString, which StringToType generally
                        ' cannot read back.
                        Result = Src.ToString
                    End If
            End Select

            Return Result
        End Function

        ''' <summary>
        ''' Parses by type alone. With no object to fill, the core creates a fresh instance where it
        ''' must, or uses a placeholder.
        ''' </summary>
        Public Function StringToType(Src As String, DestinationType As Type) As Object
            Return StringToType(Src, Nothing, DestinationType)
        End Function

        ''' <summary>
        ''' Parses into the runtime type of the object passed in, and the result is also written
        ''' back through DstObj. A Nothing object returns Nothing. Calls such as StringToType(i, k)
        ''' with a typed value local work because Visual Basic copies the ByRef Object result back
        ''' into k.
        ''' </summary>
        Public Function StringToType(Src As String, ByRef DstObj As Object) As Object
            If DstObj Is Nothing Then Return Nothing
            Return StringToType(Src, DstObj, DstObj.GetType)
        End Function

        <MethodImpl(MethodImplOptions.NoOptimization)>
        Private Function StringToType(Src As String, ByRef DstObj As Object, DestinationType As Type) As Object
            If Src Is Nothing Then Return Nothing
            ' Creates an empty list or dictionary so that the TypeOf tests in the final case can
            ' tell which element types to parse. Only types with a parameterless constructor
            ' qualify.
            If DstObj Is Nothing AndAlso (GetType(IList).IsAssignableFrom(DestinationType) OrElse GetType(IDictionary).IsAssignableFrom(DestinationType)) AndAlso DestinationType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then DstObj = Activator.CreateInstance(DestinationType)
            ' Pens and brushes have no parameterless constructor, so they are created with
            ' Color.Empty for the same TypeOf tests.
            If DstObj Is Nothing AndAlso (DestinationType Is GetType(Drawing.Pen) OrElse DestinationType Is GetType(Drawing.SolidBrush)) Then DstObj = Activator.CreateInstance(DestinationType, Drawing.Color.Empty)
            ' A bare Object placeholder is used so that the type tests below never see Nothing.
            ' Cases that do not assign DstObj return this placeholder, or the caller's own object.
            If DstObj Is Nothing Then DstObj = New Object
            Dim RemoveLetters As Boolean = True

            ' Dispatches on the simple type name, as TypeToString does, so that the two stay
            ' symmetric. A Nullable type is matched by its argument's name.
            Dim Name As String = DestinationType.Name
            If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then Name = DestinationType.GetGenericArguments(0).Name

            Select Case Name
                Case GetType(String).Name
                    DstObj = Src
                Case GetType(Boolean).Name
                    DstObj = BooleanConverter(Src)
                Case GetType(Byte).Name
                    ' Takes the floor of the number from myVal modulo 256, so 300 becomes 44.
                    DstObj = Byte.Parse(CStr(System.Math.Floor(myVal(Src, False)) Mod 256))
                Case GetType(Integer).Name
                    DstObj = CInt(myTrim(myVal(Src, False), Integer.MinValue, Integer.MaxValue))
                Case GetType(Long).Name
                    Dim v As Long = 0
                    ' TryParse leaves v at 0 when the text does not parse, so bad input gives 0L
                    ' instead of an exception.
                    Long.TryParse(Src, v)
                    DstObj = v
                Case GetType(Single).Name
                    DstObj = CSng(myTrim(myVal(Src, False), Single.MinValue, Single.MaxValue))
                Case GetType(Double).Name
                    DstObj = CDbl(myTrim(CDbl(myVal(Src, False)), Double.MinValue, Double.MaxValue))
                Case GetType(Point).Name
                    ' Point accepts only ";". Without it DstObj is left as it was, which is the
                    ' caller's object or the bare placeholder.
                    If Src.Contains(";") Then
                        DstObj = New Point(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters))
                    End If

                Case GetType(PointF).Name
                    ' ";" is tried before ",", so text such as "1,5;2,5" is split on the
                    ' semicolon. A single value with no separator leaves DstObj unchanged.
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New PointF(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New PointF(myVal(Src.Split(",")(0), RemoveLetters), myVal(Src.Split(",")(1), RemoveLetters))
                    End If

                Case GetType(Rectangle).Name
                    ' Four pieces are required. The trailing ";" written by TypeToString gives
                    ' five, and the extra piece is ignored.
                    If Src.Split(";").Length >= 4 Then
                        DstObj = New Rectangle(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters), myVal(Src.Split(";")(2), RemoveLetters), myVal(Src.Split(";")(3), RemoveLetters))
                    ElseIf Src.Split(",").Length >= 4 Then
                        DstObj = New Rectangle(myVal(Src.Split(",")(0), RemoveLetters), myVal(Src.Split(",")(1), RemoveLetters), myVal(Src.Split(",")(2), RemoveLetters), myVal(Src.Split(",")(3), RemoveLetters))
                    End If

                Case GetType(RectangleF).Name
                    If Src.Split(";").Length >= 4 Then
                        DstObj = New RectangleF(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters), myVal(Src.Split(";")(2), RemoveLetters), myVal(Src.Split(";")(3), RemoveLetters))
                    ElseIf Src.Split(",").Length >= 4 Then
                        DstObj = New RectangleF(myVal(Src.Split(",")(0), RemoveLetters), myVal(Src.Split(",")(1), RemoveLetters), myVal(Src.Split(",")(2), RemoveLetters), myVal(Src.Split(",")(3), RemoveLetters))
                    End If
                Case GetType(Size).Name
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New Size(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New Size(myVal(Src.Split(",")(0), RemoveLetters), myVal(Src.Split(",")(1), RemoveLetters))
                    End If

                Case GetType(SizeF).Name
                    If Src.Split(";").Length >= 2 Then
                        DstObj = New SizeF(myVal(Src.Split(";")(0), RemoveLetters), myVal(Src.Split(";")(1), RemoveLetters))
                    ElseIf Src.Split(",").Length >= 2 Then
                        DstObj = New SizeF(myVal(Src.Split(",")(0), RemoveLetters), myVal(Src.Split(",")(1), RemoveLetters))
                    End If

                Case GetType(IntPtr).Name
                    ' Reads the Int64 that TypeToString writes, reduced modulo Integer.MaxValue
                    ' and passed through CInt.
                    DstObj = New IntPtr(CInt(myVal(Src, False) Mod Integer.MaxValue))
                Case GetType(Color).Name
                    ' With ";" or "," the text is read as four components in FromArgb order, A, R,
                    ' G, B; fewer than four pieces throws. Otherwise it is the packed ARGB that
                    ' TypeToString writes, so "-65536" gives back red.
                    If Src.Contains(";") Then
                        DstObj = Color.FromArgb(myVal(Src.Split(";")(0), True), myVal(Src.Split(";")(1), True), myVal(Src.Split(";")(2), True), myVal(Src.Split(";")(3), True))
                    ElseIf Src.Contains(",") Then
                        DstObj = Color.FromArgb(myVal(Src.Split(",")(0), True), myVal(Src.Split(",")(1), True), myVal(Src.Split(",")(2), True), myVal(Src.Split(",")(3), True))
                    Else
                        DstObj = Color.FromArgb(CInt(myVal(Src, False) Mod Integer.MaxValue))
                    End If
                Case GetType(Date).Name
                    Dim v As Long = 0
                    ' Text that does not parse as ticks becomes Date(0) rather than throwing; time
                    ' spans below do the same with TimeSpan(0).
                    If Long.TryParse(Src, v) Then
                        DstObj = New Date(v)
                    Else
                        DstObj = New Date(0)
                    End If
                Case GetType(TimeSpan).Name
                    Dim v As Long = 0
                    If Long.TryParse(Src, v) Then
                        DstObj = New TimeSpan(v)
                    Else
                        DstObj = New TimeSpan(0)
                    End If
                Case GetType(System.IO.FileInfo).Name
                    DstObj = New IO.FileInfo(Src)
                Case GetType(DirectoryInfo).Name
                    DstObj = New IO.DirectoryInfo(Src)
                Case GetType(Char).Name
                    ' Reverses the UTF-16 code written by TypeToString, so "65" becomes "A".
                    DstObj = ChrW(myVal(Src, False) Mod Integer.MaxValue)

                Case GetType(System.Drawing.Drawing2D.GraphicsPath).Name
                    Dim l As New List(Of PointF)
                    ' Coordinates are taken in pairs, so "0;0;10;5" yields (0,0) and (10,5). Each
                    ' pair is parsed through the PointF case. An odd number of pieces makes the i
                    ' + 1 index throw.
                    For i As Integer = 0 To Src.Split(";").Length - 1 Step 2
                        Dim OneValue As String = Src.Split(";")(i) & ";" & Src.Split(";")(i + 1)
                        Dim pt As PointF
                        pt = CType(StringToType(OneValue, pt), PointF)
                        l.Add(pt)
                    Next
                    Dim gp As New System.Drawing.Drawing2D.GraphicsPath
                    ' AddLines joins the points as consecutive straight segments.
                    gp.AddLines(l.ToArray)
                    DstObj = gp

                Case Else
                    ' Only these element types are rebuilt. The text is split on "|" with empty
                    ' pieces dropped, so the trailing separator adds nothing. Each piece is parsed
                    ' by recursion through a typed local. A list of any other type is returned as
                    ' the empty instance created above, or as the caller's own list.
                    If TypeOf DstObj Is IList Then
                        If TypeOf DstObj Is List(Of Integer) Then
                            Dim l As New List(Of Integer)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Integer
                                ' The ByRef Object argument is copied back into k, which is how
                                ' each parsed value reaches the list.
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of Point) Then
                            Dim l As New List(Of Point)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Point
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of PointF) Then
                            Dim l As New List(Of PointF)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As PointF
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of Single) Then
                            Dim l As New List(Of Single)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Single
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of Double) Then
                            Dim l As New List(Of Double)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Double
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of Rectangle) Then
                            Dim l As New List(Of Rectangle)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Rectangle
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of RectangleF) Then
                            Dim l As New List(Of RectangleF)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As RectangleF
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of Size) Then
                            Dim l As New List(Of Size)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As Size
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                        If TypeOf DstObj Is List(Of SizeF) Then
                            Dim l As New List(Of SizeF)
                            For Each i As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                                Dim k As SizeF
                                StringToType(i, k)
                                l.Add(k)
                            Next
                            DstObj = l
                        End If
                    ElseIf TypeOf DstObj Is IDictionary Then
                        If TypeOf DstObj Is Dictionary(Of String, Object) Then
                            Dim l As New Dictionary(Of String, Object)
                            Dim s As String
                            Dim d As String
                            If Not String.IsNullOrEmpty(Src) Then
                                ' The loop runs up to Length - 2, so the empty piece after the
                                ' final "|" is skipped. "a|1|b|2|" splits into five pieces and
                                ' reads pairs at 0 and 2. Each value is parsed with a String seed,
                                ' so every value comes back as a string. For a duplicate key, the
                                ' first value is kept.
                                For i As Integer = 0 To Src.Split("|").Length - 2 Step 2
                                    s = Src.Split("|")(i)
                                    d = Src.Split("|")(i + 1)
                                    Dim o As Object = String.Empty
                                    StringToType(d, o)
                                    If l.ContainsKey(s) = False Then
                                        l.Add(s, o)
                                    End If

                                Next
                            End If
                            DstObj = l
                        Else
                            ' Any other dictionary type is returned as the raw text.
                            DstObj = Src.ToString
                        End If
                    ElseIf TypeOf DstObj Is Drawing.Pen Then
                        Dim l As New Drawing.Pen(Drawing.Color.Empty)
                        Dim iValue As Integer
                        Dim sValue As Single
                        ' Reads "color;width;dash" as written by TypeToString. The Integer and
                        ' Single seeds select the matching cases, and text with fewer than three
                        ' pieces throws.
                        l.Color = Drawing.Color.FromArgb(CInt(StringToType(Src.Split(";")(0), iValue)))
                        l.Width = CType(StringToType(Src.Split(";")(1), sValue), Single)
                        l.DashStyle = CType(StringToType(Src.Split(";")(2), iValue), System.Drawing.Drawing2D.DashStyle)
                        DstObj = l

                    ElseIf TypeOf DstObj Is Drawing.SolidBrush Then
                        Dim iValue As Integer
                        ' Reads the packed ARGB string that TypeToString writes for a solid brush.
                        Dim b As New Drawing.SolidBrush(Drawing.Color.FromArgb(CInt(StringToType(Src, iValue))))
                        DstObj = b

                    ElseIf DstObj.GetType.IsEnum = True Then
                        ' An enum is reduced to its boxed underlying number, and the text is
                        ' parsed as that numeric type. The result is the number, not an enum
                        ' value.
                        DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))
                        DstObj = StringToType(Src, DstObj)
                    Else
                        ' Any type not handled above yields Nothing.
                        DstObj = Nothing
                    End If
            End Select
            Return DstObj
        End Function

        ''' <summary>
        ''' Inserts the key or overwrites its existing value, so repeated calls keep the last value
        ''' written. A Nothing key makes ContainsKey throw.
        ''' </summary>
        Public Sub AddToDic(di As Dictionary(Of String, Object), Key As String, Value As Object)
            If di Is Nothing Then di = New Dictionary(Of String, Object)
            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If
        End Sub

        ''' <summary>
        ''' Same insert-or-overwrite rule for byte-array values; the array is stored as the
        ''' reference passed in.
        ''' </summary>
        Public Sub AddToDic(di As Dictionary(Of String, Byte()), Key As String, Value As Byte())
            If di Is Nothing Then di = New Dictionary(Of String, Byte())
            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If
        End Sub
        ''' <summary>
        ''' Same insert-or-overwrite rule for string values.
        ''' </summary>
        Public Sub AddToDic(di As Dictionary(Of String, String), Key As String, Value As String)
            If di Is Nothing Then di = New Dictionary(Of String, String)
            If Not di.ContainsKey(Key) Then
                di.Add(Key, Value)
            Else
                di.Item(Key) = Value
            End If
        End Sub


        ''' <summary>
        ''' Searches the form's instance properties, public or not, ignoring case, and returns the
        ''' value only when it is a Control; otherwise it returns Nothing. Controls declared
        ''' WithEvents in Visual Basic are exposed as properties, so that is how they are found by
        ''' name. Plain fields are not searched.
        ''' </summary>
        Public Function FindControl(BaseForm As System.Windows.Forms.Form, Name As String) As System.Windows.Forms.Control
            Dim p = BaseForm.GetType().GetProperty(Name, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic)
            If Not p Is Nothing Then
                Dim r = p.GetValue(BaseForm, Nothing)
                If TypeOf r Is System.Windows.Forms.Control Then Return CType(r, System.Windows.Forms.Control)
            End If
            Return Nothing
        End Function


        ''' <summary>
        ''' Makes a deep copy by serializing to memory and deserializing at once, so the copy shares
        ''' no references with the source. Every object in the graph must be serializable.
        ''' </summary>
        Public Sub CloneObject(SrcObject As Object, ByRef DstObject As Object)
            Dim s As New MemoryStream()
            Dim f As New BinaryFormatter()
            f.Serialize(s, SrcObject)
            s.Seek(0, SeekOrigin.Begin)
            DstObject = f.Deserialize(s)
            s.Close()
        End Sub


        ''' <summary>
        ''' Fades the form in on the calling thread, raising Opacity by 0.1 whenever the
        ''' Milliseconds component of the elapsed time reaches 20. Starting from 0.1, that takes
        ''' about nine steps. The final assignment makes sure Opacity ends at exactly 1, whatever
        ''' rounding the single-precision steps produce.
        ''' </summary>
        Public Sub ShowForm(Form As Form)
            With Form
                .Opacity = 0.1
                Const OpacitySteps As Single = 0.1
                Const AniSpeed As Integer = 20
                Dim LastAction As Date = Now
                Do Until .Opacity >= 1
                    If Now.Subtract(LastAction).Milliseconds >= AniSpeed Then
                        LastAction = Now
                        .Opacity += OpacitySteps
                    End If
                Loop
                .Opacity = 1
            End With
        End Sub
        ''' <summary>
        ''' Fades the form out in steps of 0.05 every 200 ms of the elapsed Milliseconds component,
        ''' which is about twenty steps, and returns when Opacity reaches 0. The form is only made
        ''' transparent and is neither hidden nor closed.
        ''' </summary>
        Public Sub HideForm(Form As Form)
            Const OpacitySteps As Single = 0.05
            Const AniSpeed As Integer = 200
            Dim LastAction As Date = Now
            With Form
                Do Until .Opacity <= 0
                    If Now.Subtract(LastAction).Milliseconds >= AniSpeed Then
                        LastAction = Now
                        .Opacity -= OpacitySteps
                    End If
                Loop
            End With
        End Sub

        ''' <summary>
        ''' Recursively collects descendants of BaseControl whose Name matches Key, ignoring case,
        ''' into L. A Nothing key matches every control. "*suffix" matches the end of the name,
        ''' "prefix*" matches its start, and any other key needs an exact match. With
        ''' ReturnAtFirstElement the search stops at the first match, at every level of the
        ''' recursion.
        ''' </summary>
        Public Function MyGetControl(BaseControl As Control, Key As String, ByRef L As List(Of Control), Optional ReturnAtFirstElement As Boolean = False) As Boolean
            If L Is Nothing Then L = New List(Of Control)
            Dim Ein As Boolean = False
            Dim Add As Boolean
            If Not Key Is Nothing Then Key = Key.ToLower
            If BaseControl.HasChildren Then
                For i As Integer = 0 To BaseControl.Controls.Count - 1
                    Dim c As Control = BaseControl.Controls(i)
                    Add = False
                    If Key Is Nothing Then
                        Add = True
                    ElseIf c.Name.Length >= Key.Length Then
                        Key = Key.ToLower
                        If Key.StartsWith("*") Then
                            ' The suffix is cut from the end of the lowered name. For "*ok" and
                            ' "btnOK", Substring(3, 2) gives "ok", which matches.
                            If Key.Substring(1) = c.Name.ToLower.Substring(c.Name.Length - (Key.Length - 1), Key.Length - 1) Then
                                Add = True
                            End If
                        ElseIf Key.EndsWith("*") Then
                            If Key.Substring(0, Key.Length - 1) = c.Name.ToLower.Substring(0, Key.Length - 1) Then
                                Add = True
                            End If
                        Else
                            If Key = c.Name.ToLower Then Add = True
                        End If
                    End If
                    If Add Then
                        L.Add(c)
                        If ReturnAtFirstElement Then
                            Ein = True
                        End If
                    End If
                    ' Children of a matching control are searched too. Without
                    ' ReturnAtFirstElement the AndAlso keeps Ein False, so the whole tree is
                    ' walked. With it, a True from any descendant stops the remaining siblings.
                    If Ein = False Then Ein = MyGetControl(c, Key, L, ReturnAtFirstElement) AndAlso ReturnAtFirstElement
                    If Ein Then Exit For
                Next
            End If
            ' True whenever L holds anything, including entries the caller had already placed in
            ' it before the call.
            If L.Count - 1 > -1 Then
                Return True
            Else
                Return False
            End If
        End Function

    End Module

End Namespace
