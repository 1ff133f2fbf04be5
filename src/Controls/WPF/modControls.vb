' Converts values to and from a flat text form, so that numbers, colours, drawing geometry, dates,
' pens, brushes, paths and some lists and dictionaries can be stored as strings and read back.
' TypeToString picks a format from the value's short type name and recurses into list items,
' dictionary entries, path points and pen parts. StringToType reverses this, again choosing by
' short type name and recursing for each element. The two share separators: ';' between the parts
' of one value, and '|' between list items and dictionary fields. System.Windows types share short
' names with System.Drawing ones and are told apart by TypeOf checks.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls.Primitives

Namespace Controls.WPF
Friend Module modControls

    ''' <summary>
    ''' Serialises one value into the text that StringToType reads back. Nested parts come from
    ''' recursive calls to this function, and any value without its own case falls back to ToString.
    ''' </summary>
    Public Function TypeToString(ByVal Src As Object) As String
        If Src Is Nothing Then Return String.Empty

        Dim retS As String = String.Empty
        ' Enum values are written as their underlying number, so an Integer-based enum member with
        ' value 2 becomes "2".
        If Src.GetType.IsEnum Then Src = Convert.ChangeType(Src, [Enum].GetUnderlyingType(Src.GetType))
        Dim tn As String = Src.GetType.Name
        If Src.GetType.IsGenericType AndAlso Src.GetType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then tn = Src.GetType.GetGenericArguments(0).Name
        ' Cases compare short type names only. System.Windows.Point and Size therefore fall into
        ' the Drawing.Point and Drawing.Size cases, and Media.Color into the Drawing.Color case,
        ' where TypeOf checks pick the right conversion.
        Select Case tn
            Case GetType(String).Name : retS = CType(Src, String)
            ' Booleans become "1" or "0", not "True" or "False".
            Case GetType(Boolean).Name : retS = If(CType(Src, Boolean), "1", "0")
            Case GetType(Byte).Name : retS = CType(Src, Byte).ToString("0")
            Case GetType(Integer).Name : retS = CType(Src, Integer).ToString("0")
            Case GetType(Long).Name : retS = CType(Src, Long).ToString("0")
            ' The "r" round-trip format keeps every digit needed to read the same Single back. The
            ' modMath.DecimalPoint text is then replaced with '.', so 1.5 is written as "1.5" even
            ' where that text is a comma.
            Case GetType(Single).Name : retS = CType(Src, Single).ToString("r").Replace(Math.modMath.DecimalPoint, ".") : If retS.Length = 0 Then retS = "0"
            Case GetType(Double).Name : retS = CType(Src, Double).ToString("r").Replace(Math.modMath.DecimalPoint, ".")
            Case GetType(Drawing.Point).Name
                If TypeOf Src Is Point Then
                    Dim dest As Point = CType(Src, Point)
                    ' WPF Point coordinates are Doubles and the "0" format rounds them, so (3.6,
                    ' 2) becomes "4;2".
                    retS = String.Format("{0:0};{1:0}", dest.X, dest.Y)
                Else
                    Dim dest As Drawing.Point = CType(Src, Drawing.Point)
                    retS = String.Format("{0:0};{1:0}", dest.X, dest.Y)
                End If
            Case GetType(Drawing.PointF).Name
                Dim dest As Drawing.PointF = CType(Src, Drawing.PointF)
                ' Each coordinate goes through the Single case and keeps its fraction: PointF(1.5,
                ' 2) gives "1.5;2".
                retS = TypeToString(dest.X) & ";" & TypeToString(dest.Y)
            Case GetType(Drawing.Rectangle).Name
                Dim dest As Drawing.Rectangle = CType(Src, Drawing.Rectangle)
                ' A trailing ';' is appended, so Rectangle(1, 2, 3, 4) gives "1;2;3;4;". That
                ' splits into five parts, and the reader only needs four or more.
                retS = String.Format("{0:0};{1:0};{2:0};{3:0};", dest.X, dest.Y, dest.Width, dest.Height)
            Case GetType(Drawing.RectangleF).Name
                Dim dest As Drawing.RectangleF = CType(Src, Drawing.RectangleF)
                ' These fixed decimals use the current culture, unlike the Single case. The reader
                ' splits on ';' first, so a comma decimal separator inside a part does not change
                ' the split.
                retS = String.Format("{0:0.00000000};{1:0.00000000};{2:0.000000000};{3:0.00000000};", dest.X, dest.Y, dest.Width, dest.Height)
            Case GetType(Drawing.Size).Name
                If TypeOf Src Is Size Then
                    Dim dest As Size = CType(Src, Size)
                    retS = String.Format("{0:0};{1:0}", dest.Width, dest.Height)
                Else
                    Dim dest As Drawing.Size = CType(Src, Drawing.Size)
                    retS = String.Format("{0:0};{1:0}", dest.Width, dest.Height)
                End If

            Case GetType(Drawing.SizeF).Name
                Dim dest As Drawing.SizeF = CType(Src, Drawing.SizeF)
                retS = String.Format("{0:0.00000000};{1:0.00000000}", dest.Width, dest.Height)
            Case GetType(IntPtr).Name
                Dim dest As IntPtr = CType(Src, IntPtr)
                retS = dest.ToInt64.ToString("0")
            Case GetType(Drawing.Color).Name
                If TypeOf Src Is Media.Color Then
                    Dim srcMed As Media.Color = CType(Src, Media.Color)
                    ' A WPF colour is first copied channel by channel into a Drawing.Color, so
                    ' both colour types share one integer format.
                    Src = Drawing.Color.FromArgb(srcMed.A, srcMed.R, srcMed.G, srcMed.B)
                End If
                Dim Dest As Drawing.Color = CType(Src, Drawing.Color)
                ' ToArgb packs A, R, G and B into one signed Integer, so opaque red (255, 255, 0,
                ' 0) is written as "-65536".
                retS = Dest.ToArgb.ToString("0")
            ' Dates are stored as their tick count; the DateTimeKind is not part of that number.
            Case GetType(Date).Name : retS = CType(Src, Date).Ticks.ToString("0")
            ' A Char is written as its UTF-16 code, so 'A' becomes "65".
            Case GetType(Char).Name : retS = AscW(CChar(Src)).ToString("0")
            Case GetType(Drawing.Drawing2D.GraphicsPath).Name
                Dim lst As New List(Of String)
                ' Only the points are kept, not the point types or fill mode. Each PointF adds its
                ' own "x;y", so a path through (0,0) and (10,5) gives "0;0;10;5".
                For Each point As Drawing.PointF In CType(Src, Drawing.Drawing2D.GraphicsPath).PathPoints
                    lst.Add(TypeToString(point))
                Next
                retS = String.Join(";", lst.ToArray)
            Case Else
                ' Each item is followed by '|', so a List(Of Integer) holding 1 and 2 gives
                ' "1|2|", and an empty list gives an empty string. Item text must not contain '|'
                ' if it is to read back as a single item.
                If TypeOf Src Is IList Then
                    Dim l As IList = CType(Src, IList)
                    Dim arr() As Object = New Object(l.Count - 1) {}
                    l.CopyTo(arr, 0)
                    For Each itm As Object In arr
                        retS &= TypeToString(itm) & "|"
                    Next
                ElseIf TypeOf Src Is IDictionary Then
                    If TypeOf Src Is Generic.Dictionary(Of String, Object) Then
                        Dim l As Generic.Dictionary(Of String, Object) = CType(Src, Generic.Dictionary(Of String, Object))
                        ' Each entry becomes three '|'-terminated fields: the key, the full type
                        ' name from Type.ToString, then the value. For example {"a": 5} gives
                        ' "a|System.Int32|5|". Keys and values must be free of '|' for the reader
                        ' to find the same triples.
                        For Each itm As String In l.Keys
                            Dim obj As Object = l(itm)
                            ' A Nothing value is written as System.Object, which reads back as Nothing.
                            Dim ot As String = If(obj Is Nothing, GetType(Object), obj.GetType).ToString
                            retS &= itm & "|" & ot & "|" & TypeToString(obj) & "|"
                        Next
                    Else
                        ' Other dictionaries have no format of their own and give only their
                        ' ToString text.
                        retS = Src.ToString
                    End If

                ElseIf TypeOf Src Is Drawing.Pen Then
                    Dim Dest As Drawing.Pen = CType(Src, Drawing.Pen)
                    ' Colour, width and dash style are joined with ';', the dash style as its enum
                    ' number. A black solid pen of width 2 therefore gives "-16777216;2;0".
                    retS = TypeToString(Dest.Color) & ";" & TypeToString(Dest.Width) & ";" & TypeToString(CInt(Dest.DashStyle))
                ElseIf TypeOf Src Is Drawing.SolidBrush Then
                    Dim Dest As Drawing.SolidBrush = CType(Src, Drawing.SolidBrush)
                    ' Only the brush colour is kept, in the same integer form as a Color.
                    retS = TypeToString(Dest.Color)
                Else
                    retS = Src.ToString
                End If
        End Select
        Return retS
    End Function

    ''' <summary>
    ''' With only a type, lists, dictionaries, pens and brushes start as a new one, and any other
    ''' destination as a plain Object, so the TypeOf checks for System.Windows.Point, Size and
    ''' Media.Color fail and the Drawing types are built. Enums and types with no case come back as
    ''' Nothing.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByVal DestinationType As Type) As Object
        ' There is no caller variable to update here, so the result reaches the caller only as the
        ' return value.
        Return StringToType(Src, Nothing, DestinationType)
    End Function
    ''' <summary>
    ''' Reads Src into the runtime type of DstObj, and returns Nothing when DstObj is Nothing.
    ''' Because DstObj is ByRef, the caller's variable is replaced too. A typed variable such as an
    ''' Integer gets the result copied back into it, which is how the list and pen branches below
    ''' receive their parsed items.
    ''' </summary>
    Public Function StringToType(ByVal Src As String, ByRef DstObj As Object) As Object
        If DstObj Is Nothing Then Return Nothing
        Return StringToType(Src, DstObj, DstObj.GetType)
    End Function

    ''' <summary>
    ''' DestinationType picks the case. DstObj, if given, is the existing value that TypeOf checks
    ''' use to choose between WPF and Drawing types, and it is returned unchanged when the text
    ''' cannot be parsed.
    ''' </summary>
    Private Function StringToType(ByVal Src As String, ByRef DstObj As Object, ByVal DestinationType As Type) As Object
        If Src Is Nothing Then Return Nothing
        Dim RemoveLetters As Boolean
        ' Lists and dictionaries with a parameterless constructor start empty so the Case Else
        ' TypeOf checks can match them. A list type without its own branch below comes back as
        ' that empty list.
        If DstObj Is Nothing AndAlso (GetType(IList).IsAssignableFrom(DestinationType) OrElse GetType(IDictionary).IsAssignableFrom(DestinationType)) AndAlso DestinationType.GetConstructor(Type.EmptyTypes) IsNot Nothing Then DstObj = Activator.CreateInstance(DestinationType)
        ' Pen and SolidBrush have no parameterless constructor, so they are created with
        ' Color.Empty just so the branches further down recognise them.
        If DstObj Is Nothing AndAlso (DestinationType Is GetType(Drawing.Pen) OrElse DestinationType Is GetType(Drawing.SolidBrush)) Then DstObj = Activator.CreateInstance(DestinationType, Drawing.Color.Empty)
        ' Every other destination starts as a plain Object. A case that cannot parse its text
        ' leaves that Object in place, and it is what gets returned.
        If DstObj Is Nothing Then DstObj = New Object
        ' This flag goes to myVal for the parts of compound values; single numbers pass False
        ' instead.
        RemoveLetters = True
        Dim tn As String = DestinationType.Name
        ' A Nullable destination is handled as its inner type, so GetType(Integer?) uses the Int32
        ' case and returns a boxed Integer.
        If DestinationType.IsGenericType AndAlso DestinationType.GetGenericTypeDefinition = GetType(Nullable(Of )) Then tn = DestinationType.GetGenericArguments(0).Name
        Select Case tn
            Case GetType(String).Name : DstObj = Src
            Case GetType(Boolean).Name : DstObj = CMon.TB.Math.modMath.BooleanConverter(Src)
            ' The value is floored and reduced modulo 256 before parsing, so text that myVal reads
            ' as 300 becomes 44.
            Case GetType(Byte).Name : DstObj = Byte.Parse(System.Math.Floor(CMon.TB.Math.modMath.myVal(Src, False)) Mod 256)
            ' Integer, Single and Double each pass their own type's bounds to myTrim before the
            ' value is stored.
            Case GetType(Integer).Name : DstObj = CInt(CMon.TB.Math.modMath.myTrim(CMon.TB.Math.modMath.myVal(Src, False), Integer.MinValue, Integer.MaxValue))
            ' Long is parsed with Long.TryParse directly, so text it cannot parse leaves 0.
            Case GetType(Long).Name : Dim tlng As Long = 0 : Long.TryParse(Src, tlng) : DstObj = tlng
            Case GetType(Single).Name : DstObj = CMon.TB.Math.modMath.myTrim(CMon.TB.Math.modMath.myVal(Src, False), Single.MinValue, Single.MaxValue)
            Case GetType(Double).Name : DstObj = CMon.TB.Math.modMath.myTrim(CMon.TB.Math.modMath.myVal(Src, False), Double.MinValue, Double.MaxValue)
            Case GetType(Drawing.Point).Name
                If TypeOf DstObj Is Point Then
                    ' Only a WPF Point passed in as DstObj reaches this branch. Text without ';'
                    ' leaves DstObj as it was.
                    If Src.Contains(";") Then DstObj = New Point(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                Else
                    If Src.Contains(";") Then DstObj = New Drawing.Point(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                End If
            Case GetType(Drawing.PointF).Name
                ' ';' is tried before ',', so "1.5;2" and "1.5,2" both give (1.5, 2). Only the
                ' first two parts are used.
                If Src.Split(";"c).Length >= 2 Then
                    DstObj = New Drawing.PointF(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                ElseIf Src.Split(","c).Length >= 2 Then
                    DstObj = New Drawing.PointF(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters))
                End If
            Case GetType(Drawing.Rectangle).Name
                ' At least four parts are needed. The trailing ';' that TypeToString writes adds a
                ' fifth, empty part, which is ignored.
                If Src.Split(";"c).Length >= 4 Then
                    DstObj = New Drawing.Rectangle(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(2), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(3), RemoveLetters))
                ElseIf Src.Split(","c).Length >= 4 Then
                    DstObj = New Drawing.Rectangle(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(2), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(3), RemoveLetters))
                End If
            Case GetType(Drawing.RectangleF).Name
                If Src.Split(";"c).Length >= 4 Then
                    DstObj = New Drawing.RectangleF(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(2), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(3), RemoveLetters))
                ElseIf Src.Split(","c).Length >= 4 Then
                    DstObj = New Drawing.RectangleF(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(2), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(3), RemoveLetters))
                End If
            Case GetType(Drawing.Size).Name
                ' As with Point, a WPF Size is only built when the caller passed one in.
                If TypeOf DstObj Is Size Then
                    If Src.Split(";"c).Length >= 2 Then
                        DstObj = New Size(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                    ElseIf Src.Split(","c).Length >= 2 Then
                        DstObj = New Size(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters))
                    End If
                Else
                    If Src.Split(";"c).Length >= 2 Then
                        DstObj = New Drawing.Size(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                    ElseIf Src.Split(","c).Length >= 2 Then
                        DstObj = New Drawing.Size(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters))
                    End If
                End If

            Case GetType(Drawing.SizeF).Name
                If Src.Split(";"c).Length >= 2 Then
                    DstObj = New Drawing.SizeF(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), RemoveLetters))
                ElseIf Src.Split(","c).Length >= 2 Then
                    DstObj = New Drawing.SizeF(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), RemoveLetters), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), RemoveLetters))
                End If
            ' Reducing modulo Integer.MaxValue keeps CInt from overflowing. Values already inside
            ' the Integer range pass through unchanged.
            Case GetType(IntPtr).Name : DstObj = New IntPtr(CInt(CMon.TB.Math.modMath.myVal(Src, False) Mod Integer.MaxValue))
            ' Media.Color and Drawing.Color share the short name "Color", so this case serves both
            ' and DstObj decides which one is built.
            Case GetType(Media.Color).Name
                If TypeOf DstObj Is Media.Color Then
                    If Src.Contains(";"c) Then
                        ' Separated text must hold all four parts, read in A, R, G, B order, so
                        ' "255;255;0;0" is opaque red.
                        DstObj = Media.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(2), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(3), True))
                    ElseIf Src.Contains(","c) Then
                        DstObj = Media.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(2), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(3), True))
                    Else
                        ' A single number is the ToArgb form. For example "-65536" stays -65536
                        ' after the modulo and gives A 255, R 255, G 0, B 0.
                        Dim srcC As Drawing.Color = Drawing.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src, False) Mod Integer.MaxValue)
                        DstObj = Media.Color.FromArgb(srcC.A, srcC.R, srcC.G, srcC.B)
                    End If
                Else
                    If Src.Contains(";"c) Then
                        DstObj = Drawing.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src.Split(";"c)(0), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(1), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(2), True), CMon.TB.Math.modMath.myVal(Src.Split(";"c)(3), True))
                    ElseIf Src.Contains(","c) Then
                        DstObj = Drawing.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src.Split(","c)(0), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(1), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(2), True), CMon.TB.Math.modMath.myVal(Src.Split(","c)(3), True))
                    Else
                        DstObj = Drawing.Color.FromArgb(CMon.TB.Math.modMath.myVal(Src, False) Mod Integer.MaxValue)
                    End If
                End If

            Case GetType(Date).Name
                Dim Ticks As Long = 0
                ' Text that is not a tick count gives Date(0), the earliest Date.
                If Long.TryParse(Src, Ticks) Then
                    DstObj = New Date(Ticks)
                Else
                    DstObj = New Date(0)

                End If
            Case GetType(TimeSpan).Name
                Dim Ticks As Long = 0
                If Long.TryParse(Src, Ticks) Then
                    ' TimeSpan is also read as ticks, falling back to zero.
                    DstObj = New TimeSpan(Ticks)
                Else
                    DstObj = New TimeSpan(0)

                End If
            ' The number is taken as a UTF-16 code, so "65" gives 'A'.
            Case GetType(Char).Name : DstObj = ChrW(CMon.TB.Math.modMath.myVal(Src, False) Mod Integer.MaxValue)
            Case GetType(Drawing.Drawing2D.GraphicsPath).Name
                Dim l As New List(Of Drawing.PointF)
                Dim point As Drawing.PointF
                ' Parts are taken in pairs as "x;y" and read through the PointF case, so
                ' "0;0;10;0;10;10" gives three points. The part count must be even, as
                ' TypeToString writes it, or the last pair indexes past the array.
                For i As Integer = 0 To Src.Split(";"c).Length - 1 Step 2
                    point = StringToType(Src.Split(";"c)(i) & ";" & Src.Split(";"c)(i + 1), point)
                    l.Add(point)
                Next
                Dim gp As New Drawing.Drawing2D.GraphicsPath
                ' AddLines joins the points into one connected figure of straight segments.
                gp.AddLines(l.ToArray)
                DstObj = gp


            Case Else
                ' Only the list types tested below are filled. Each branch builds a new list, so
                ' the caller's list object is replaced, not appended to.
                If TypeOf DstObj Is IList Then
                    If TypeOf DstObj Is Generic.List(Of Integer) Then
                        Dim l As New Generic.List(Of Integer)
                        ' RemoveEmptyEntries drops the empty part after the trailing '|' that
                        ' TypeToString writes.
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As Integer
                            ' The return value is ignored; itm receives the parsed number through
                            ' the ByRef copy-back.
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l
                    End If
                    ' Point here is System.Windows.Point, so each item goes through the WPF branch
                    ' of the Point case.
                    If TypeOf DstObj Is Generic.List(Of Point) Then
                        Dim l As New Generic.List(Of Point)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As Point
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                    If TypeOf DstObj Is Generic.List(Of Drawing.PointF) Then
                        Dim l As New Generic.List(Of Drawing.PointF)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As Drawing.PointF
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l
                    End If
                    If TypeOf DstObj Is Generic.List(Of Single) Then
                        Dim l As New Generic.List(Of Single)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As Single
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l
                    End If
                    If TypeOf DstObj Is Generic.List(Of Double) Then
                        Dim l As New Generic.List(Of Double)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As Double
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                    If TypeOf DstObj Is Generic.List(Of Drawing.Rectangle) Then
                        Dim l As New Generic.List(Of Drawing.Rectangle)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            ' Each item starts as an empty Rectangle, so text with fewer than four
                            ' parts adds Rectangle.Empty to the list.
                            Dim itm As New Drawing.Rectangle
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                    If TypeOf DstObj Is Generic.List(Of Drawing.RectangleF) Then
                        Dim l As New Generic.List(Of Drawing.RectangleF)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As New Drawing.RectangleF
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                    If TypeOf DstObj Is Generic.List(Of Size) Then
                        Dim l As New Generic.List(Of Size)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As New Size
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                    If TypeOf DstObj Is Generic.List(Of Drawing.SizeF) Then
                        Dim l As New Generic.List(Of Drawing.SizeF)
                        For Each tstr As String In Src.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                            Dim itm As New Drawing.SizeF
                            StringToType(tstr, itm)
                            l.Add(itm)
                        Next
                        DstObj = l

                    End If
                ElseIf TypeOf DstObj Is IDictionary Then
                    If TypeOf DstObj Is Generic.Dictionary(Of String, Object) Then
                        Dim lst As New Generic.Dictionary(Of String, Object)
                        If Src.Length > 0 Then
                            ' Fields come in triples, and the upper bound leaves room for i + 2.
                            ' "a|System.Int32|5|" splits into four parts, so only i = 0 runs, and
                            ' a trailing incomplete triple is skipped.
                            For i As Integer = 0 To Src.Split("|"c).Length - 1 - 2 Step 3
                                Dim Key As String = Src.Split("|"c)(i)
                                Dim sobj As String = Src.Split("|"c)(i + 1)
                                Dim Data As String = Src.Split("|"c)(i + 2)
                                Dim obj As Object = Nothing
                                ' Entries whose type name Type.GetType cannot resolve without an
                                ' assembly name are skipped.
                                Dim ot As Type = Type.GetType(sobj)
                                If ot Is Nothing Then Continue For
                                ' obj starts as Nothing, so the value is built from the stored
                                ' type alone, as in the Type overload.
                                StringToType(Data, obj, ot)
                                ' When a key repeats, the first value is kept.
                                If Not lst.ContainsKey(Key) Then lst.Add(Key, obj)

                            Next
                        End If
                        DstObj = lst

                    Else
                        ' Other dictionaries come back as the text itself, matching the ToString
                        ' form that TypeToString writes for them.
                        DstObj = Src.ToString

                    End If
                ElseIf TypeOf DstObj Is Drawing.Pen Then
                    Dim pnVal As Integer
                    Dim pnWidth As Single
                    ' The text must hold three ';' parts, or indexing the split fails. The new pen
                    ' replaces DstObj.
                    Dim pn As New Drawing.Pen(Drawing.Color.Empty)
                    ' Colour and dash style are read through an Integer, the width through a Single.
                    pn.Color = Drawing.Color.FromArgb(StringToType(Src.Split(";"c)(0), pnVal))
                    pn.Width = StringToType(Src.Split(";"c)(1), pnWidth)
                    pn.DashStyle = StringToType(Src.Split(";"c)(2), pnVal)
                    DstObj = pn
                ElseIf TypeOf DstObj Is Drawing.SolidBrush Then
                    Dim brVal As Integer
                    ' The whole text is one ARGB integer, read through the Integer case.
                    Dim br As New Drawing.SolidBrush(Drawing.Color.FromArgb(StringToType(Src, brVal)))
                    DstObj = br
                Else
                    If DstObj.GetType.IsEnum Then
                        ' An enum destination is swapped for its underlying number and parsed
                        ' through that numeric case, so the value returned is a number, not the
                        ' enum. A ByRef enum variable receives it through conversion on copy-back.
                        DstObj = Convert.ChangeType(DstObj, [Enum].GetUnderlyingType(DstObj.GetType))
                        DstObj = StringToType(Src, DstObj)
                    Else
                        ' Any other type gives Nothing, whatever the text.
                        DstObj = Nothing
                    End If

                End If
        End Select
        ' The same object is also left in the caller's ByRef variable.
        Return DstObj
    End Function

End Module
End Namespace
