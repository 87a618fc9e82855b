Imports Xunit
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test builds its drawers late-bound through drawer(), draws on the one sheet field and then
''' reads the results back from that sheet's Shapes collection.
''' </summary>
Public Class MiroVikTests
    ''' <summary>
    ''' Bit flags for the first argument of setCanvas, combined with Or; 0 means no flag, so each
    ''' axis gets its own scale.
    ''' </summary>
    Private Const noFit = 2, fitWidth = 4, fitHeight = 8
    ''' <summary>
    ''' Bit flags for the fourth argument of drawText; the alignment tests show how conflicting bits
    ''' resolve.
    ''' </summary>
    Private Const alignLeft = 2, hcenter = 4, alignRight = 8, alignTop = 16, vcenter = 32, alignBottom = 64, midpoint = 128
    ''' <summary>
    ''' 72 points per inch divided by 25.4 mm per inch, about 2.8346 points per millimetre.
    ''' </summary>
    Private Const ptPerMm As Double = 72 / 25.4
    ''' <summary>
    ''' Every drawer in a test draws on this one sheet, so counts and indexes from drawn() include
    ''' shapes from earlier steps of the same test. xUnit creates a new class instance for each test
    ''' method, so the field is not shared across tests.
    ''' </summary>
    Private ReadOnly sheet As New Worksheet

    ''' <summary>
    ''' A c_MiroVik drawing on a range of the sheet, made by ProgId as VBA makes it.
    ''' </summary>
    Private Function drawer(ByVal address As String) As Object
        ' Held as Object so that members such as destinationRange and drawLine are resolved at run
        ' time, as in VBA.
        Dim m As Object = CreateObject("miroVik.c_MiroVik")
        ' Assigning the range places the canvas; FlushRemovesOnlyThisRangesShapes shows that the
        ' assignment also removes shapes carrying the new range's name prefix.
        m.destinationRange = sheet.Range(address)
        Return m
    End Function

    Private Function drawn() As List(Of Shape)
        ' Returns the shapes in sheet order, so Last() is the newest shape and Skip(before)
        ' isolates the shapes added after a count was taken.
        Return sheet.Shapes.Cast(Of Shape)().ToList()
    End Function

    Private Function kinds(ByVal shapes As IEnumerable(Of Shape)) As String
        ' Produces a comma list such as "line,line,label", which lets one assertion check both the
        ' number of shapes a call produced and their order.
        Return String.Join(",", shapes.Select(Function(s) s.Kind))
    End Function

    <Fact>
    Public Sub SizesTheCanvasToTheRangeAndScales()
        ' Columns B to K and rows 2 to 20 give a rectangle at (48,15) that is 480 by 285 points,
        ' as the RefRect assertion below expects.
        Dim m As Object = drawer("B2:K20")
        ' The prefix is the top-left address plus an underscore, and drawn shapes are named B2_1,
        ' B2_2 and so on.
        Assert.Equal("B2_", m.shapeNamePrefix)
        Assert.Equal("$B$2", m.refRange.Address)
        Assert.Same(sheet, m.RefSheet)
        Dim r As Object = m.RefRect
        Assert.Equal(New Single() {48, 15, 480, 285}, New Single() {r.x, r.y, r.w, r.h})
        ' Without a border one canvas unit is one mm on paper.
        Assert.Equal(ptPerMm, m.scaleX, 4)
        Assert.Equal(1.0, m.Mx, 4)
        ' Canvas height in units is 285 pt / 2.8346 ≈ 100.54, which is the range height in
        ' millimetres.
        Assert.Equal(285 / ptPerMm, m.canvas.h, 3)
        Assert.Equal(25.4, m.ptToMm(72), 4)
        Assert.Equal(ptPerMm * 10, m.mmToPt(10), 4)

        ' The expected scale subtracts 10 mm from the width, so the border of 5 is taken off both
        ' sides.
        m.setBorder(5)
        m.setCanvas(fitWidth Or fitHeight, 0, 0, 1000, 500)
        ' (480 − 28.35) / 1000 ≈ 0.4517 points per unit; with both fit flags set, both axes share
        ' this value.
        Dim s As Double = (480 - 10 * ptPerMm) / 1000
        Assert.Equal(s, m.scaleX, 5)
        Assert.Equal(s, m.scaleY, 5)
        ' Usable height divided by the scale: (285 − 28.35) / 0.4517 ≈ 568.2 units.
        Assert.Equal((285 - 10 * ptPerMm) / s, m.RefHeight, 2)
        ' 1:6.28 snaps to 1:10, where one mm on paper is ten units.
        m.setStandardScale()
        Assert.Equal(10.0, m.Mx, 3)
        Assert.Equal(10.0, m.My, 3)
        ' At Mx 10, 1 mm on paper converts to 10 units and 2 mm to 20 units.
        Assert.Equal(10.0, m.mmToUser_X(1), 3)
        Assert.Equal(20.0, m.mmToUser_Y(2), 3)
    End Sub

    <Fact>
    Public Sub FitFlagsChooseTheCommonScale()
        Dim m As Object = drawer("B2:K20")
        ' Width 100 across 480 points gives 4.8; the same value is applied to Y even though a
        ' height of 1000 would not fit.
        m.setCanvas(fitWidth, 0, 0, 100, 1000)
        Assert.Equal(4.8, m.scaleX, 4)
        Assert.Equal(4.8, m.scaleY, 4)
        ' Here the height governs: 285 / 1000 = 0.285 points per unit, applied to both axes.
        m.setCanvas(fitHeight, 0, 0, 100, 1000)
        Assert.Equal(0.285, m.scaleX, 4)
        ' Width would allow 4.8 and height 28.5; the expected 4.8 is the smaller of the two, so
        ' the whole canvas fits.
        m.setCanvas(fitWidth Or fitHeight, 0, 0, 100, 10)
        Assert.Equal(4.8, m.scaleY, 4)
        ' Without a fit flag each axis keeps its own scale; noFit takes the whole range in mm.
        m.setCanvas(0, 0, 0, 100, 10)
        ' 480 / 100 = 4.8 and 285 / 10 = 28.5, each axis scaled on its own.
        Assert.Equal(New Double() {4.8, 28.5}, New Double() {Math.Round(m.scaleX, 4), Math.Round(m.scaleY, 4)})
        m.setCanvas(noFit, 0, 0, 100, 10)
        ' With noFit the scale returns to one unit per millimetre, as on a fresh drawer.
        Assert.Equal(ptPerMm, m.scaleY, 4)
    End Sub

    <Fact>
    Public Sub StandardScaleSnapsToOneTwoOrFive()
        Dim m As Object = drawer("B2:K20")
        ' The width is chosen so that Mx comes out at exactly 3.7 units per mm; the default snap
        ' then raises it to 5.
        m.setCanvas(fitWidth, 0, 0, 480 / ptPerMm * 3.7, 1)
        m.setStandardScale()
        Assert.Equal(5.0, m.Mx, 3)
        m.setCanvas(fitWidth, 0, 0, 480 / ptPerMm * 3.7, 1)
        ' With the arguments (1, 0.5) the same 3.7 snaps to 2 instead of 5.
        m.setStandardScale(1, 0.5)
        Assert.Equal(2.0, m.Mx, 3)
        ' 0.037 snaps to 0.05, so the snap works within each power of ten.
        m.setCanvas(fitWidth, 0, 0, 480 / ptPerMm * 0.037, 1)
        m.setStandardScale()
        Assert.Equal(0.05, m.Mx, 5)
        ' Axes at different scales are left alone.
        m.setCanvas(noFit)
        ' The width and height are chosen so that Mx is 3.7 and My is 1.5.
        m.setCanvas(0, 0, 0, 480 / ptPerMm * 3.7, 285 / ptPerMm * 1.5)
        m.setStandardScale()
        Assert.Equal(3.7, m.Mx, 3)
        Assert.Equal(1.5, m.My, 3)
    End Sub

    <Fact>
    Public Sub DrawsPrimitivesWithPenFillAndFont()
        Dim m As Object = drawer("B2:K20")
        ' Pen settings carry over to the lines drawn after them; the arrow below also picks up the
        ' colour.
        m.pen.color = RGB(200, 0, 0)
        m.pen.weight = 2
        m.drawLine(0, 0, 10, 20)
        Dim line As Shape = drawn().Last()
        Assert.Equal("B2_1", line.Name)
        ' Canvas (0,0) lands on the range's top-left corner at (48,15), and x runs right at
        ' ptPerMm points per unit.
        Assert.Equal(New Single() {48, 15}, line.Points(0))
        Assert.Equal(48 + 10 * ptPerMm, line.Points(1)(0), 3)
        Assert.Equal(RGB(200, 0, 0), line.Line.ForeColor.RGB)
        Assert.Equal(2.0F, line.Line.Weight)

        m.fill.foreColor = RGB(0, 0, 200)
        ' The returned shape starts at the canvas origin and is 20 mm wide, and it takes the fill
        ' colour set above.
        Dim rect As Shape = m.drawRect(20, 10, 0, 0)
        Assert.Equal(New Single() {48, 15}, New Single() {rect.Left, rect.Top})
        Assert.Equal(20 * ptPerMm, rect.Width, 3)
        Assert.Equal(RGB(0, 0, 200), rect.Fill.ForeColor.RGB)
        m.fill.visible = False
        ' With the fill hidden, the default autoshape is an unfilled oval.
        m.drawAutoShape(0, 0, 10, 10)
        Assert.Equal(Microsoft.Office.Core.MsoTriState.msoFalse, drawn().Last().Fill.Visible)
        Assert.Equal("msoShapeOval", drawn().Last().Kind)
        ' Passing True with three corners yields four points, so the closing point is appended.
        m.drawPoly(New Object() {New MiroVik.c_point(0, 0), New MiroVik.c_point(10, 0), New MiroVik.c_point(10, 10)}, True)
        Assert.Equal(4, drawn().Last().Points.Count)

        ' Default arrow: no start head, end head style 3 and weight 1 even though the pen weight
        ' is 2; the colour comes from the pen.
        m.drawArrow(0, 0, 50, 0)
        Dim arrow As Shape = drawn().Last()
        Assert.Equal(Microsoft.Office.Core.MsoArrowheadStyle.msoArrowheadNone, arrow.Line.BeginArrowheadStyle)
        Assert.Equal(3, CInt(arrow.Line.EndArrowheadStyle))
        Assert.Equal(1.0F, arrow.Line.Weight)
        Assert.Equal(RGB(200, 0, 0), arrow.Line.ForeColor.RGB)
        ' The ninth and tenth arguments override the line weight and colour for this arrow only.
        m.drawArrow(0, 0, 50, 0, 0, , , , 0.5, RGB(0, 200, 0))
        Assert.Equal(0.5F, drawn().Last().Line.Weight)
        Assert.Equal(RGB(0, 200, 0), drawn().Last().Line.ForeColor.RGB)

        m.font.color = RGB(1, 2, 3)
        m.font.size = 12
        m.drawText(0, 0, "font")
        Dim label As Shape = drawn().Last()
        Assert.Equal(RGB(1, 2, 3), label.TextFrame.Characters().Font.Color)
        Assert.Equal(12.0F, label.TextFrame.Characters().Font.Size)
        ' The eighth argument sets this label's colour in place of the font colour.
        m.drawText(0, 0, "red", , , , , RGB(255, 0, 0))
        Assert.Equal(RGB(255, 0, 0), drawn().Last().TextFrame.Characters().Font.Color)

        Dim before As Integer = sheet.Shapes.Count
        ' Points (0,50) and (100,80) with offset 5 and mode 2 give three lines and a label showing
        ' the horizontal distance 100.00. The line sits at y 50 + 5 = 55, so y grows downward on
        ' the sheet.
        m.drawDimensionLine(0, 50, 100, 80, , 5, 2)
        Dim dimension = drawn().Skip(before).ToList()
        Assert.Equal("line,line,line,label", kinds(dimension))
        Assert.Equal("100.00", dimension(3).TextFrame.Characters().Text)
        ' Horizontal: forced level, 5 mm below the first point.
        Assert.Equal(15 + 55 * ptPerMm, dimension(0).Points(0)(1), 3)
        Assert.Equal(dimension(0).Points(0)(1), dimension(0).Points(1)(1))
        ' A fifth argument replaces the measured text.
        m.drawDimensionLine(0, 0, 30, 40, "given")
        Assert.Equal("given", drawn().Last().TextFrame.Characters().Text)
        ' With no mode the true length is shown: sqrt(30² + 40²) = 50.
        m.drawDimensionLine(0, 0, 30, 40)
        Assert.Equal("50.00", drawn().Last().TextFrame.Characters().Text)
        m.drawDimensionLine(0, 0, 30, 40, , 5, 1)
        Assert.Equal("40.00", drawn().Last().TextFrame.Characters().Text)
        ' The last four shapes are this dimension's line, line, line and label, so Count − 4 is
        ' its first line.
        Dim vertical As Shape = drawn()(sheet.Shapes.Count - 4)
        Assert.Equal(48 - 5 * ptPerMm, vertical.Points(1)(0), 3)
        Assert.Equal(vertical.Points(0)(0), vertical.Points(1)(0))

        before = sheet.Shapes.Count
        ' The cross gives three labels, two lines and an oval; the first label shows the first
        ' point as "(10/10)".
        m.drawCoordCross(10, 10, 30, 30)
        Assert.Equal("label,label,label,line,line,msoShapeOval", kinds(drawn().Skip(before)))
        Assert.Equal("(10/10)", drawn()(before).TextFrame.Characters().Text)

        before = sheet.Shapes.Count
        ' The scale bar adds 23 shapes, and the first is its title label.
        m.drawScale(1, 100)
        Assert.Equal("M 1:1.00", drawn()(before).TextFrame.Characters().Text)
        Assert.Equal(1 + 22, sheet.Shapes.Count - before)

        Dim count As Integer = sheet.Shapes.Count
        ' Grouping takes every shape on the sheet into one, and the group gets the next number in
        ' the series, count + 1.
        Dim group As Shape = m.group()
        Assert.Equal(1, sheet.Shapes.Count)
        Assert.Equal(count, group.GroupItems.Count)
        Assert.Equal("B2_" & (count + 1), group.Name)
    End Sub

    <Fact>
    Public Sub AlignsTextOnItsAnchor()
        Dim m As Object = drawer("A1:J20")
        ' The assertions compare edges with point 100, so with the fifth and sixth arguments False
        ' the anchor lands at sheet point (100,100); bottom plus right puts the lower-right corner
        ' there.
        m.drawText(100, 100, "anchor", alignBottom Or alignRight, False, False)
        Dim s As Shape = drawn().Last()
        Assert.Equal(New Single() {100, 100}, New Single() {s.Left + s.Width, s.Top + s.Height})
        ' midpoint centres the label on the anchor.
        m.drawText(100, 100, "anchor", midpoint, False, False)
        s = drawn().Last()
        Assert.Equal(New Single() {100, 100}, New Single() {s.Left + s.Width / 2, s.Top + s.Height / 2})
        ' left beats the others, top beats vcenter.
        m.drawText(100, 100, "anchor", alignLeft Or alignRight Or alignTop Or vcenter, False, False)
        s = drawn().Last()
        Assert.Equal(New Single() {100, 100}, New Single() {s.Left, s.Top})
        ' hcenter wins over right and vcenter over bottom, so the label is centred; the fifth
        ' argument True gives it a visible fill.
        m.drawText(100, 100, "anchor", hcenter Or alignRight Or vcenter Or alignBottom, True, False)
        s = drawn().Last()
        Assert.Equal(New Single() {100, 100}, New Single() {s.Left + s.Width / 2, s.Top + s.Height / 2})
        Assert.Equal(Microsoft.Office.Core.MsoTriState.msoTrue, s.Fill.Visible)
    End Sub

    <Fact>
    Public Sub FlushRemovesOnlyThisRangesShapes()
        Dim a As Object = drawer("B3:D5")
        ' These become B3_1 and B3_2.
        a.drawLine(0, 0, 10, 10)
        a.drawLine(0, 0, 10, 10)
        Dim b As Object = drawer("B30:D35")
        b.drawLine(0, 0, 10, 10)
        ' A shape with a name from another series is removed by a's flush as well, which is why
        ' flush reports 3 for a's two lines.
        sheet.Shapes.AddLine(0, 0, 1, 1).Name = "WM§Temp_7"
        ' A line with the default name Excel assigns survives the flush.
        Dim own As Shape = sheet.Shapes.AddLine(0, 0, 1, 1)
        Assert.Equal(3, a.flush())
        Assert.Equal(New String() {"B30_1", own.Name}, drawn().Select(Function(s) s.Name).ToArray())
        ' A new range flushes its own prefix on the way in.
        b.destinationRange = sheet.Range("B30")
        ' Only the line named by Excel is left; B30_1 was removed by the reassignment.
        Assert.Equal(1, sheet.Shapes.Count)
        Dim none As Object = CreateObject("miroVik.c_MiroVik")
        ' Without a destination range, flush returns -1 and drawing returns False.
        Assert.Equal(-1, none.flush())
        Assert.False(none.drawLine(0, 0, 1, 1))
    End Sub

    <Fact>
    Public Sub PiesAreClampedToAFullOrAnEmptyCircle()
        Dim m As Object = drawer("B2:K20")
        ' A fraction of 1.5 clamps to a full oval whose width is 20 mm; the fifth argument True
        ' adds a percentage label.
        Dim full As Shape = m.drawPie(50, 50, 20, 1.5, True)
        Assert.Equal("msoShapeOval", full.Kind)
        Assert.Equal(20 * ptPerMm, full.Width, 3)
        Assert.Equal("100%", drawn().Last().TextFrame.Characters().Text)
        ' A quarter is a freeform of 15 points; its third point lies at x 40, which is 10 left of
        ' the centre at 50.
        Dim quarter As Shape = m.drawPie(50, 50, 20, 0.25)
        Assert.Equal("freeform", quarter.Kind)
        Assert.Equal(15, quarter.Points.Count)
        ' The quarter runs from the left of the centre up to the top.
        Assert.Equal(48 + 40 * ptPerMm, quarter.Points(2)(0), 3)
        ' A negative fraction clamps to an empty pie, labelled 0%.
        m.drawPie(50, 50, 20, -1, True)
        Assert.Equal("0%", drawn().Last().TextFrame.Characters().Text)
    End Sub

    <Fact>
    Public Sub DrawsSupportsAndLoads()
        Dim m As Object = drawer("A1:J20")
        ' A width of 480 across 480 points makes one unit one point, so the coordinates below read
        ' directly as sheet points from A1.
        m.setCanvas(fitWidth, 0, 0, 480, 1)
        ' The fixed support is a four-point freeform with its second point on the support and its
        ' first point below it.
        m.drawSupport(100, 100, 5, 0, 0)
        Dim fixedSupport As Shape = drawn().Last()
        Assert.Equal(4, fixedSupport.Points.Count)
        Assert.Equal(New Single() {100, 100}, fixedSupport.Points(1))
        Assert.True(fixedSupport.Points(0)(1) > 100)
        ' Support type 1 is a single line placed 5 mm below the point; the size stays in paper
        ' millimetres while the units are points.
        m.drawSupport(200, 100, 5, 1, 0)
        Assert.Equal("line", drawn().Last().Kind)
        Assert.Equal(100 + 5 * ptPerMm, drawn().Last().Points(0)(1), 3)

        Dim before As Integer = sheet.Shapes.Count
        ' The band lies 5 above the member at y 200 (195) and is 20 high (175), followed by two
        ' lines and the label.
        m.drawUniformLoad(20, "q = 5", 0, 200, 100, 200, 5, 0)
        Dim band = drawn().Skip(before).ToList()
        Assert.Equal("freeform,line,line,label", kinds(band))
        Assert.Equal(New Single() {0, 195}, band(0).Points(0))
        Assert.Equal(New Single() {0, 175}, band(0).Points(3))
        Assert.Equal(New Single() {0, 195}, band(1).Points(1))

        ' The arrow runs 30 from (300,170) down to the load point (300,200); the label is the text
        ' with three leading spaces.
        m.drawSingleLoad(30, "F", 300, 200, 0, 1, 0, 1)
        Dim arrow As Shape = drawn()(drawn().Count - 2)
        Assert.Equal(New Single() {300, 170}, arrow.Points(0))
        Assert.Equal(New Single() {300, 200}, arrow.Points(1))
        Assert.Equal("   F", drawn().Last().TextFrame.Characters().Text)

        ' Without a right value the band keeps one height.
        before = sheet.Shapes.Count
        ' The top edge sits 5 + 2 = 7 mm above y 300 at both corners.
        m.drawLoad2(5, 0, 300, 100, 300, 2, 0)
        Dim load2 As Shape = drawn()(before)
        Assert.Equal(load2.Points(2)(1), load2.Points(3)(1))
        Assert.Equal(300 - 7 * ptPerMm, load2.Points(2)(1), 2)
        before = sheet.Shapes.Count
        ' The top corners end 25 and 15 above y 400, so the two ends get different heights.
        m.drawLoad(10, 0, 400, 100, 400, 5, 0, True, 20, "left", "right")
        Dim load As Shape = drawn()(before)
        Assert.Equal(New Single() {375, 385}, New Single() {load.Points(2)(1), load.Points(3)(1)})
        Assert.Equal("freeform,label,label,line,line,line,line", kinds(drawn().Skip(before)))

        before = sheet.Shapes.Count
        m.drawSingleLoad2(10, "F2", 100, 100, 1, 1, 2, 0, 1)
        m.drawSingleLoad3(10, "F3", 100, 100, 0, 1, 2, 2, 0, 1, True)
        ' Each of these two calls adds one line and one label.
        Assert.Equal("line,label,line,label", kinds(drawn().Skip(before)))
    End Sub

    ''' <summary>
    ''' The material name decides the hatching: "" and " c24" give two lines, GL24h seven and S235
    ''' none. An angle of 30 adds the dimension shapes.
    ''' </summary>
    <Theory>
    <InlineData("", 0, "line,line,label,msoShapeRectangle")>
    <InlineData(" c24", 0, "line,line,label,msoShapeRectangle")>
    <InlineData("GL24h", 0, "line,line,line,line,line,line,line,label,msoShapeRectangle")>
    <InlineData("S235", 0, "label,msoShapeRectangle")>
    <InlineData("C24", 30, "line,line,label,line,line,line,label,line,line,line,label,label,line,line,line,line")>
    Public Sub DrawsCrossSectionsByMaterial(ByVal matName As String, ByVal alpha As Single, ByVal expected As String)
        Dim m As Object = drawer("B2:D8")
        ' Everything drawXS produces ends up grouped as a single shape on the sheet.
        m.drawXS(12, 24, matName, alpha, alpha <> 0)
        Assert.Equal(1, sheet.Shapes.Count)
        Assert.Equal(expected, kinds(drawn()(0).GroupItems))
        ' The same drawer goes on with a new default pen.
        m.drawLine(0, 0, 10, 20)
        ' 0.25 is the pen weight the next line gets after drawXS.
        Assert.Equal(0.25F, drawn()(1).Line.Weight)
    End Sub

    <Fact>
    Public Sub CrossSectionDimensionsSitFiveMmOff()
        Dim m As Object = drawer("B2:D8")
        m.drawXS(12, 24, "C24", 0, True)
        Dim items As List(Of Shape) = drawn()(0).GroupItems
        Dim outline As Shape = items.Last()
        ' Horizontal lines are found by equal y at both ends, rounded to two places so that
        ' floating-point noise does not hide a match.
        Dim level = items.Where(Function(s) s.Kind = "line" AndAlso s.Points(0)(1) = s.Points(1)(1)).Select(Function(s) Math.Round(s.Points(0)(1), 2))
        ' The horizontal dimension lies 5 mm below the outline's bottom edge and the vertical one
        ' 5 mm left of its left edge.
        Assert.Contains(Math.Round(outline.Top + outline.Height + 5 * ptPerMm, 2), level)
        Dim upright = items.Where(Function(s) s.Kind = "line" AndAlso s.Points(0)(0) = s.Points(1)(0)).Select(Function(s) Math.Round(s.Points(0)(0), 2))
        Assert.Contains(Math.Round(outline.Left - 5 * ptPerMm, 2), upright)
    End Sub

    <Fact>
    Public Sub DrawsAGirderAndARafter()
        Dim m As Object = drawer("B2:K12")
        m.drawGirder(1.5, 5, 0.5, 10, New Double() {4, 5}, New Double() {10, 8}, New Double() {2, 1}, New Double() {0, 20}, 1, 2, 0.5, 5)
        Dim shapes = drawn()
        ' Three four-point freeforms are expected; the labels are the values 1.5, 4, 5 and 1 from
        ' the arguments, formatted to two places.
        Assert.Equal(3, shapes.Where(Function(s) s.Kind = "freeform" And s.Points.Count = 4).Count())
        Assert.Equal(New String() {"1.50", "4.00", "5.00", "1.00"}, shapes.Where(Function(s) s.Kind = "label").Select(Function(s) s.TextFrame.Characters().Text).ToArray())
        Assert.Equal(4, shapes.Where(Function(s) s.Kind = "line" And s.Line.Weight = 2).Count())

        Dim r As Object = drawer("B20:K40")
        ' The rafter call leaves one group; its five-point freeforms carry grey, grey, red-tinted,
        ' blue-tinted and green-tinted fills, the label shows the angle 30 and the first item has
        ' weight 3.
        r.drawRafter_1(New Double() {2, 3}, 30, New Double() {1, 1.5}, 2, 3, 1.5, 2, 0.8)
        Dim rafter As Shape = drawn().Last()
        Assert.Equal("group", rafter.Kind)
        Dim fills = rafter.GroupItems.Where(Function(s) s.Kind = "freeform" And s.Points.Count = 5).Select(Function(s) s.Fill.ForeColor.RGB)
        Assert.Equal(New Integer() {RGB(210, 210, 210), RGB(210, 210, 210), RGB(255, 210, 210), RGB(210, 210, 255), RGB(210, 255, 210)}, fills.ToArray())
        Assert.Equal("α = 30.00°", rafter.GroupItems(1).TextFrame.Characters().Text)
        Assert.Equal(3.0F, rafter.GroupItems(0).Line.Weight)
    End Sub
End Class
