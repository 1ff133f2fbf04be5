Imports System.Drawing.Drawing2D
Imports CMon.TB.Controls

Public Class ControlsTests
    <Fact>
    Public Sub SerializeToString_RoundTripsAndClones()
        Dim src As New List(Of String) From {"a", "b"}
        ' The test relies only on DeserializeFromString turning this text back into an equal list,
        ' not on the text's form.
        Dim text As String = modControls.SerializeToString(src)
        Assert.Equal(src, CType(modControls.DeserializeFromString(text, Nothing), List(Of String)))
        ' Nothing passes through as Nothing, and reading Nothing gives back the default argument
        ' instead.
        Assert.Null(modControls.SerializeToString(Nothing))
        Assert.Equal("dflt", modControls.DeserializeFromString(Nothing, "dflt"))
        Dim copy As Object = Nothing
        ' CloneObject fills its second, ByRef argument with a separate object of equal content, so
        ' the copy does not share src.
        modControls.CloneObject(src, copy)
        Assert.NotSame(src, copy)
        Assert.Equal(src, CType(copy, List(Of String)))
    End Sub

    <Fact>
    Public Sub SettingsStrings_RoundTrip()
        ' With an object as the target, StringToType both returns the value and writes it back
        ' into v, which the check after next confirms. With a Type, as for Point, it only returns
        ' the value.
        Dim v As Object = New Rectangle(0, 0, 0, 0)
        Dim r As New Rectangle(1, -2, 30, 40)
        ' A Rectangle is written as X;Y;Width;Height with a ";" after each field, negative numbers
        ' included.
        Assert.Equal("1;-2;30;40;", modControls.TypeToString(r))
        Assert.Equal(r, modControls.StringToType(modControls.TypeToString(r), v))
        Assert.Equal(r, v)
        Assert.Equal(New Point(3, 4), modControls.StringToType(modControls.TypeToString(New Point(3, 4)), GetType(Point)))
        Assert.Equal(1.25F, modControls.StringToType(modControls.TypeToString(1.25F), GetType(Single)))
        Assert.Equal(True, modControls.StringToType(modControls.TypeToString(True), GetType(Boolean)))
        ' A list comes back with its own elements, not one more for the closing separator.
        Dim lst As Object = New List(Of Integer)
        modControls.StringToType(modControls.TypeToString(New List(Of Integer) From {1, 2}), lst)
        Assert.Equal(New List(Of Integer) From {1, 2}, lst)
        ' lst still holds 1 and 2 from the step before. Reading an empty list leaves it empty, so
        ' the target is cleared rather than appended to.
        modControls.StringToType(modControls.TypeToString(New List(Of Integer)), lst)
        Assert.Empty(CType(lst, List(Of Integer)))
    End Sub

    <Fact>
    Public Sub TypeToString_EachKind()
        Assert.Equal("", modControls.TypeToString(Nothing))
        ' Scalars are written as numbers: False as 0, a Char as its code (A is 65), and a Color as
        ' its ToArgb value (opaque red, &HFFFF0000 read as a signed 32-bit integer, is -65536). An
        ' enum is written as its underlying value (DashStyle.Dot is 2), and a Date as its ticks.
        Assert.Equal("0", modControls.TypeToString(False))
        Assert.Equal("-7", modControls.TypeToString(-7L))
        Assert.Equal("0.5", modControls.TypeToString(0.5))
        Assert.Equal("65", modControls.TypeToString("A"c))
        Assert.Equal("-65536", modControls.TypeToString(Color.Red))
        ' A PointF has no trailing separator, unlike Rectangle, and its decimals use a dot.
        Assert.Equal("1.5;2", modControls.TypeToString(New PointF(1.5, 2)))
        Assert.Equal("5", modControls.TypeToString(CType(5, Integer?)))
        Assert.Equal("2", modControls.TypeToString(DashStyle.Dot))
        Assert.Equal(#1/2/2003#.Ticks.ToString, modControls.TypeToString(#1/2/2003#))
        ' Each list element, and each dictionary key and value, is followed by "|".
        Assert.Equal("1|2|", modControls.TypeToString(New List(Of Integer) From {1, 2}))
        Assert.Equal("a|1|b|x|", modControls.TypeToString(New Dictionary(Of String, Object) From {{"a", 1}, {"b", "x"}}))
        ' A pen is written as colour;width;dash style, here -65536, 2 and DashStyle.Dash = 1. A
        ' solid brush is written as just its colour.
        Assert.Equal("-65536;2;1", modControls.TypeToString(New Pen(Color.Red, 2) With {.DashStyle = DashStyle.Dash}))
        Assert.Equal("-65536", modControls.TypeToString(New SolidBrush(Color.Red)))
        Using gp As New GraphicsPath
            gp.AddLines({New PointF(0, 0), New PointF(10, 0), New PointF(10, 10)})
            ' A GraphicsPath is written as the x;y pairs of its points, in order.
            Assert.Equal("0;0;10;0;10;10", modControls.TypeToString(gp))
        End Using
    End Sub

    <Fact>
    Public Sub StringToType_EachKind()
        Assert.Null(modControls.StringToType(Nothing, GetType(String)))
        ' 300 does not fit in a Byte and comes back as 300 − 256 = 44 instead of raising an
        ' overflow.
        Assert.Equal(CByte(44), modControls.StringToType("300", GetType(Byte)))
        Assert.Equal(12, modControls.StringToType("12", GetType(Integer?)))
        Assert.Equal(123L, modControls.StringToType("123", GetType(Long)))
        ' Reading accepts a comma as the decimal mark ("1,5" is 1.5). A Rectangle accepts commas
        ' between its fields as well as ";".
        Assert.Equal(1.5, modControls.StringToType("1,5", GetType(Double)))
        Assert.Equal(New Rectangle(1, 2, 3, 4), modControls.StringToType("1,2,3,4", GetType(Rectangle)))
        Assert.Equal(New SizeF(1.5, 2), modControls.StringToType("1.5;2", GetType(SizeF)))
        Assert.Equal(7L, CType(modControls.StringToType("7", GetType(IntPtr)), IntPtr).ToInt64)
        Assert.Equal("A"c, modControls.StringToType("65", GetType(Char)))
        ' TimeSpan and Date are read from ticks. Text that is not a number gives the Date with 0
        ' ticks rather than an error.
        Assert.Equal(New TimeSpan(10), modControls.StringToType("10", GetType(TimeSpan)))
        Assert.Equal(#1/2/2003#, modControls.StringToType(#1/2/2003#.Ticks.ToString, GetType(Date)))
        Assert.Equal(New Date(0), modControls.StringToType("abc", GetType(Date)))
        ' Colours: "A;R;G;B", "A,R,G,B" or the ARGB integer.
        Assert.Equal(Color.FromArgb(255, 255, 0, 0), modControls.StringToType("255;255;0;0", GetType(Color)))
        Assert.Equal(Color.FromArgb(255, 0, 255, 0), modControls.StringToType("255,0,255,0", GetType(Color)))
        ' The colours are compared by ToArgb because Color.Red is a known colour and Color
        ' equality also compares that state, so it does not equal a colour made from the same ARGB
        ' value.
        Assert.Equal(Color.Red.ToArgb, CType(modControls.StringToType("-65536", GetType(Color)), Color).ToArgb)

        Dim lst As Object = New List(Of Integer)
        modControls.StringToType("1|2", lst)
        Assert.Equal(New List(Of Integer) From {1, 2}, lst)
        Dim pts As Object = New List(Of PointF)
        modControls.StringToType("1;2|3.5;4", pts)
        Assert.Equal(New List(Of PointF) From {New PointF(1, 2), New PointF(3.5, 4)}, pts)
        Dim dic As Object = New Dictionary(Of String, Object)
        ' "a" appears twice. The keys and the values checked below show that the first pair is
        ' kept and the later "a|2" is dropped.
        modControls.StringToType("a|1|b|x|a|2|", dic)
        Assert.Equal({"a", "b"}, CType(dic, Dictionary(Of String, Object)).Keys.ToArray)
        ' The text carries no types: the values come back as their text.
        Assert.Equal({"1", "x"}, CType(dic, Dictionary(Of String, Object)).Values.ToArray)
        ' With only the type, lists, dictionaries, pens and brushes are read too.
        Assert.Equal(New List(Of Integer) From {1, 2}, modControls.StringToType("1|2|", GetType(List(Of Integer))))
        Assert.Equal({"a"}, CType(modControls.StringToType("a|1|", GetType(Dictionary(Of String, Object))), Dictionary(Of String, Object)).Keys.ToArray)
        Assert.Equal(DashStyle.Dash, CType(modControls.StringToType("-65536;2;1", GetType(Pen)), Pen).DashStyle)
        Assert.Equal(Color.Blue.ToArgb, CType(modControls.StringToType("-16776961", GetType(SolidBrush)), SolidBrush).Color.ToArgb)

        Dim pn As Object = New Pen(Color.Black)
        modControls.StringToType("-65536;2;1", pn)
        ' Reading into an existing Pen sets the colour, width and dash style on that same object.
        Assert.Equal(Color.Red.ToArgb, CType(pn, Pen).Color.ToArgb)
        Assert.Equal(2.0F, CType(pn, Pen).Width)
        Assert.Equal(DashStyle.Dash, CType(pn, Pen).DashStyle)
        Dim br As Object = New SolidBrush(Color.Black)
        modControls.StringToType("-16776961", br)
        Assert.Equal(Color.Blue.ToArgb, CType(br, SolidBrush).Color.ToArgb)
        ' An enum is read as its underlying value.
        Dim en As Object = DashStyle.Solid
        Assert.Equal(2, modControls.StringToType("2", en))

        Dim gp As GraphicsPath = CType(modControls.StringToType("0;0;10;0;10;10", GetType(GraphicsPath)), GraphicsPath)
        Assert.Equal({New PointF(0, 0), New PointF(10, 0), New PointF(10, 10)}, gp.PathPoints)
        ' A type with no rule here, such as Form, gives Nothing, and so does a Nothing target.
        Assert.Null(modControls.StringToType("x", GetType(Form)))
        Assert.Null(modControls.StringToType("x", CType(Nothing, Object)))
    End Sub

    <Fact>
    Public Sub AddToDic_AddsOrReplaces()
        Dim o As New Dictionary(Of String, Object)
        modControls.AddToDic(o, "k", 1)
        modControls.AddToDic(o, "k", 2)
        ' A second AddToDic with the same key replaces the value instead of throwing, as
        ' Dictionary.Add would.
        Assert.Equal(2, o("k"))
        Dim b As New Dictionary(Of String, Byte())
        modControls.AddToDic(b, "k", {1})
        modControls.AddToDic(b, "k", {2})
        Assert.Equal(New Byte() {2}, b("k"))
        Dim s As New Dictionary(Of String, String)
        modControls.AddToDic(s, "k", "a")
        modControls.AddToDic(s, "j", "b")
        ' Different keys are all kept, and the values come out in the order they were added.
        Assert.Equal({"a", "b"}, s.Values.ToArray)
    End Sub

    ''' <summary>
    ''' Only btnOk is WithEvents. txtNameBox and lblName sit inside pnlMain, so the form holds four
    ''' controls on two levels.
    ''' </summary>
    Private Class TestForm
        Inherits Form
        Friend WithEvents btnOk As New Button With {.Name = "btnOk"}
        Friend pnlMain As New Panel With {.Name = "pnlMain"}
        Friend txtNameBox As New TextBox With {.Name = "txtNameBox"}
        Friend lblName As New Label With {.Name = "lblName"}

        Public Sub New()
            pnlMain.Controls.Add(txtNameBox)
            pnlMain.Controls.Add(lblName)
            Controls.Add(pnlMain)
            Controls.Add(btnOk)
        End Sub
    End Class

    <Fact>
    Public Sub FindingControls()
        Using f As New TestForm
            ' FindControl reads a property of the form: WithEvents members are properties.
            Assert.Same(f.btnOk, modControls.FindControl(f, "BTNOK"))
            ' pnlMain is a plain field, not a property, and Text is a property but not a control,
            ' so both give Nothing. "BTNOK" shows that the name is matched without regard to case.
            Assert.Null(modControls.FindControl(f, "pnlMain"))
            Assert.Null(modControls.FindControl(f, "Text"))

            Dim l As List(Of Control) = Nothing
            ' "*Box" finds txtNameBox inside pnlMain, so the search goes into child controls; "*"
            ' stands for any text at the start or the end.
            Assert.True(modControls.MyGetControl(f, "*Box", l))
            Assert.Equal({CType(f.txtNameBox, Control)}, l)
            l = Nothing
            Assert.True(modControls.MyGetControl(f, "lbl*", l))
            Assert.Equal({CType(f.lblName, Control)}, l)
            l = Nothing
            Assert.True(modControls.MyGetControl(f, "btnok", l))
            Assert.Equal({CType(f.btnOk, Control)}, l)
            l = Nothing
            ' With no match the result is False, and l is an empty list rather than Nothing.
            Assert.False(modControls.MyGetControl(f, "nothing*", l))
            Assert.Empty(l)
            l = Nothing
            modControls.MyGetControl(f, Nothing, l)
            ' A Nothing pattern matches every control: pnlMain, its two children and btnOk.
            Assert.Equal(4, l.Count)
            ' Stopping at the first match.
            l = Nothing
            modControls.MyGetControl(f, Nothing, l, True)
            ' pnlMain comes first because it was added to the form before btnOk and is visited
            ' before its own children.
            Assert.Equal({CType(f.pnlMain, Control)}, l)
        End Using
    End Sub

    <Fact>
    Public Sub ShowAndHideForm_Fade()
        Using f As New Form With {.StartPosition = FormStartPosition.Manual, .Location = New Point(10, 10)}
            f.Show()
            ' The form is shown before the calls, so the fade runs on a visible window. After
            ' ShowForm, Opacity sits at 1; after HideForm, it sits at 0.
            modControls.ShowForm(f)
            Assert.Equal(1.0, f.Opacity)
            modControls.HideForm(f)
            Assert.Equal(0.0, f.Opacity)
        End Using
    End Sub
End Class
