Imports System.Threading
Imports System.Windows.Forms
Imports Xunit
Imports Shape = Microsoft.Office.Interop.Excel.Shape
Imports Worksheet = Microsoft.Office.Interop.Excel.Worksheet

Public Class DrawTests
    ''' <summary>
    ''' Runs draw while a background thread waits for the message box that it shows and presses
    ''' its OK button, as a user would; the box must have been there.
    ''' </summary>
    Private Function pressingOk(ByVal draw As Func(Of Object)) As Object
        Dim pressed As Boolean
        Dim closer As New Thread(Sub()
                                     ' Polls every 100 ms for up to 300 rounds and takes the first
                                     ' visible open form as the box.
                                     For i = 1 To 300
                                         Thread.Sleep(100)
                                         Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Visible)
                                         Try
                                             ' The click goes through Invoke to the thread that
                                             ' owns the box; a box disposed between lookup and
                                             ' click raises ObjectDisposedException, which is
                                             ' swallowed so that the next round tries again.
                                             box?.Invoke(Sub() box.Controls.OfType(Of Button)().Single().PerformClick())
                                             pressed = box IsNot Nothing
                                         Catch ex As ObjectDisposedException
                                         End Try
                                         If pressed Then Return
                                     Next
                                 End Sub)
        closer.IsBackground = True
        closer.Start()
        pressingOk = draw()
        ' Fails if the closer is still running 5 s after draw returns, or if it never pressed a
        ' box.
        Assert.True(closer.Join(5000) And pressed)
    End Function

    Private Function texts(ByVal shapes As IEnumerable(Of Shape)) As String()
        ' Only labels count, in the group's item order, so the expected arrays follow the drawing
        ' order.
        Return shapes.Where(Function(s) s.Kind = "label").Select(Function(s) s.TextFrame.Characters().Text).ToArray()
    End Function

    <Fact>
    Public Sub DrawsTheBeamAndItsLoads()
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.defineBeam(1.5, New Double() {4, 4}, 0)
        Dim g As Object = dutr.addLC(10, "g")
        g.addq(1, 10)
        g.addq(2, 10)
        g.addq(3, 0)
        dutr.addLC(21, "n").addF(3, 1.0, 20)
        dutr.addLC(22, "n").addq(2, 5)
        dutr.addLC(33, "s").addF(2, 2.0, 0)
        dutr.addLC(41, "w").addq(3, 2)
        Dim sheet As New Worksheet
        Dim group As Shape = pressingOk(Function() dutr.draw(sheet.Range("B2:K12")))

        Assert.Same(group, sheet.Shapes.Cast(Of Shape)().Single())
        Dim items As List(Of Shape) = group.GroupItems
        Assert.Equal("msoShapeRectangle", items(0).Kind)
        ' The zero loads, g's q on beam 3 and s's point load, give no value label.
        Assert.Equal(New String() {"1.50", "4.00", "4.00", "G", "10.00", "10.00", "N", "   20.00", "5.00", "S", "W", "2.00"}, texts(items))

        ' Supports under x = 1.5, 5.5 and 9.5, none under the cantilever's free end.
        Dim scale As Double = (480 - 10 * 72 / 25.4) / 9.5, x0 As Double = 48 + 5 * 72 / 25.4
        Dim supports = items.Where(Function(s) s.Kind = "freeform" And s.Points.Count = 4).Select(Function(s) Math.Round(s.Points(1)(0), 2))
        Assert.Equal(New Double() {1.5, 5.5, 9.5}.Select(Function(x) Math.Round(x0 + x * scale, 2)), supports)
        Assert.Equal(2, items.Where(Function(s) s.Kind = "line" AndAlso s.Points(0)(1) = s.Points(1)(1) And s.Line.Weight = 0.25F).Count())

        ' The second case of group N is dashed, the others solid.
        Dim bands = items.Where(Function(s) s.Kind = "freeform" And s.Points.Count = 5).ToList()
        Assert.Equal(New Integer() {1, 1, 4, 1}, bands.Select(Function(s) CInt(s.Line.DashStyle)))
        ' bands(3) is group W's load on beam 3, the second span, so it starts at 1.5 + 4 = 5.5 m.
        Assert.Equal(Math.Round(x0 + 5.5 * scale, 2), Math.Round(bands(3).Points(0)(0), 2))
        Dim header As Shape = items.First(Function(s) s.TextFrame.Characters().Text = "N")
        Assert.True(header.TextFrame.Characters().Font.Bold)
        Assert.Equal(RGB(0, 0, 0), header.TextFrame.Characters().Font.Color)
        Dim value As Shape = items.First(Function(s) s.TextFrame.Characters().Text = "5.00")
        Assert.Equal(RGB(90, 90, 90), value.TextFrame.Characters().Font.Color)
        Assert.Equal(7.0F, value.TextFrame.Characters().Font.Size)
    End Sub

    <Fact>
    Public Sub OnlyClearsTheDrawingArea()
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.defineBeam(0, New Double() {4, 4}, 0)
        dutr.addLC(10, "g").addq(1, 10)
        ' A key past the letter list is drawn under an empty header.
        dutr.addLC(51, "x").addq(2, 5)
        Dim sheet As New Worksheet
        Dim other As Shape = sheet.Shapes.AddLine(0, 0, 1, 1)
        Dim group As Shape = pressingOk(Function() dutr.draw(sheet.Range("B2:K12"), False, ""))
        ' With no cantilevers, only the two span lengths come before the load labels.
        Assert.Equal(New String() {"4.00", "4.00", "G", "10.00", "", "5.00"}, texts(group.GroupItems))
        Assert.Equal(2, sheet.Shapes.Count)
        ' With True, the call returns Nothing yet still removes the earlier group, so only the
        ' line that was drawn outside it remains.
        Assert.Null(pressingOk(Function() dutr.draw(sheet.Range("B2:K12"), True)))
        Assert.Same(other, sheet.Shapes.Cast(Of Shape)().Single())
    End Sub
End Class
