' Stand-in for Excel, the host program: a worksheet with a cell grid, its ranges and its shapes.
' It renders nothing; it records each shape's kind, name, position, size, line, fill and text, so
' that a run can print what was drawn. Only the members that the parts and the example use.
Imports System.Globalization
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.Excel
    Public Enum XlReferenceStyle
        xlA1 = 1
    End Enum
    Public Enum XlVAlign
        xlVAlignBottom = -4107
    End Enum

    Public Class Application
        ''' <summary>
        ''' Always 16.0 in this stub; Excel reports the version of the host that is running.
        ''' </summary>
        Public Version As String = "16.0"
    End Class

    Public Class Workbook
        Public ReadOnly Application As New Application
    End Class

    ''' <summary>
    ''' A sheet whose columns are 48 pt wide and whose rows are 15 pt high, as in a new workbook.
    ''' </summary>
    Public Class Worksheet
        Public ReadOnly Parent As New Workbook
        Public ReadOnly Shapes As New Shapes

        ''' <summary>
        ''' The range of an A1 address such as "B2" or "B2:K20".
        ''' </summary>
        Public Function Range(ByVal Cell1 As String) As Range
            Dim p() As String = Cell1.Replace("$", "").ToUpperInvariant().Split(":"c)
            Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
            parseCell(p(0), r1, c1)
            parseCell(p(p.Length - 1), r2, c2)
            Return New Range(Me, Math.Min(r1, r2), Math.Min(c1, c2), Math.Abs(r2 - r1) + 1, Math.Abs(c2 - c1) + 1)
        End Function

        ''' <summary>
        ''' Takes any run of letters followed by digits; Excel raises an error for a column past XFD
        ''' or a row past 1048576, which this stub does not check.
        ''' </summary>
        Private Shared Sub parseCell(ByVal cell As String, ByRef row As Integer, ByRef col As Integer)
            Dim i As Integer = 0
            col = 0
            Do While i < cell.Length AndAlso Char.IsLetter(cell(i))
                col = col * 26 + AscW(cell(i)) - 64
                i += 1
            Loop
            row = Integer.Parse(cell.Substring(i), CultureInfo.InvariantCulture)
        End Sub
    End Class

    Public Class Range
        Public ReadOnly Parent As Worksheet
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer
        Private ReadOnly p_rows As Integer
        Private ReadOnly p_cols As Integer

        Friend Sub New(ByVal sheet As Worksheet, ByVal row As Integer, ByVal col As Integer, ByVal rows As Integer, ByVal cols As Integer)
            Parent = sheet
            Me.Row = row
            Column = col
            p_rows = rows
            p_cols = cols
        End Sub

        Public ReadOnly Property Left As Double
            Get
                Return (Column - 1) * 48.0
            End Get
        End Property
        Public ReadOnly Property Top As Double
            Get
                Return (Row - 1) * 15.0
            End Get
        End Property
        Public ReadOnly Property Width As Double
            Get
                Return p_cols * 48.0
            End Get
        End Property
        Public ReadOnly Property Height As Double
            Get
                Return p_rows * 15.0
            End Get
        End Property

        ''' <summary>
        ''' The index-th cell, counted along the rows from 1.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal index As Integer) As Range
            Get
                Return New Range(Parent, Row + (index - 1) \ p_cols, Column + (index - 1) Mod p_cols, 1, 1)
            End Get
        End Property

        ''' <summary>
        ''' ReferenceStyle is ignored, so the text is always in A1 style; Excel gives R1C1 text when
        ''' xlR1C1 is passed.
        ''' </summary>
        Public Function Address(Optional ByVal RowAbsolute As Boolean = True, Optional ByVal ColumnAbsolute As Boolean = True, Optional ByVal ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1) As String
            Address = cellAddress(Row, Column, RowAbsolute, ColumnAbsolute)
            If p_rows > 1 Or p_cols > 1 Then
                Address &= ":" & cellAddress(Row + p_rows - 1, Column + p_cols - 1, RowAbsolute, ColumnAbsolute)
            End If
        End Function

        Private Shared Function cellAddress(ByVal row As Integer, ByVal col As Integer, ByVal rowAbs As Boolean, ByVal colAbs As Boolean) As String
            Dim letters As String = ""
            Do While col > 0
                letters = ChrW(65 + (col - 1) Mod 26) & letters
                col = (col - 1) \ 26
            Loop
            Return If(colAbs, "$", "") & letters & If(rowAbs, "$", "") & row
        End Function
    End Class

    ''' <summary>
    ''' The shapes of a sheet. Walking them walks a copy, so shapes may be deleted on the way.
    ''' </summary>
    Public Class Shapes
        Implements IEnumerable

        Private ReadOnly p_list As New List(Of Shape)
        Private p_added As Integer

        Public ReadOnly Property Count As Integer
            Get
                Return p_list.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return p_list.ToArray().GetEnumerator()
        End Function

        Friend Function Add(ByVal kind As String, ByVal left As Single, ByVal top As Single, ByVal width As Single, ByVal height As Single) As Shape
            p_added += 1
            Dim s As New Shape(Me, kind, kind & " " & p_added)
            s.Left = left
            s.Top = top
            s.Width = width
            s.Height = height
            p_list.Add(s)
            Return s
        End Function

        Friend Sub Remove(ByVal s As Shape)
            p_list.Remove(s)
        End Sub

        ''' <summary>
        ''' The shape of that name, also inside a group, or Nothing.
        ''' </summary>
        Friend Function Named(ByVal name As String, Optional ByVal list As List(Of Shape) = Nothing) As Shape
            For Each s In If(list, p_list)
                If s.Name = name Then Return s
                Dim inner As Shape = Named(name, s.GroupItems)
                If inner IsNot Nothing Then Return inner
            Next
            Return Nothing
        End Function

        Public Function AddShape(ByVal Type As MsoAutoShapeType, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Return Add(Type.ToString(), Left, Top, Width, Height)
        End Function

        Public Function AddLine(ByVal BeginX As Single, ByVal BeginY As Single, ByVal EndX As Single, ByVal EndY As Single) As Shape
            Dim s As Shape = Add("line", Math.Min(BeginX, EndX), Math.Min(BeginY, EndY), Math.Abs(EndX - BeginX), Math.Abs(EndY - BeginY))
            s.Points.Add({BeginX, BeginY})
            s.Points.Add({EndX, EndY})
            Return s
        End Function

        Public Function AddLabel(ByVal Orientation As MsoTextOrientation, ByVal Left As Single, ByVal Top As Single, ByVal Width As Single, ByVal Height As Single) As Shape
            Dim s As Shape = Add("label", Left, Top, Width, Height)
            s.Orientation = Orientation
            Return s
        End Function

        Public Function BuildFreeform(ByVal EditingType As MsoEditingType, ByVal X1 As Single, ByVal Y1 As Single) As FreeformBuilder
            Return New FreeformBuilder(Me, X1, Y1)
        End Function

        ''' <summary>
        ''' The shapes of the given names; a name that no shape has raises an error.
        ''' </summary>
        Public Function Range(ByVal Index As Object) As ShapeRange
            Dim r As New ShapeRange(Me)
            ' Index is walked with For Each, so it must be an array of names: a single name string
            ' is walked letter by letter and an index number is not accepted, where Excel takes
            ' one name, one index or an array.
            For Each n In Index
                Dim s As Shape = Named(n)
                If s Is Nothing Then Throw New ArgumentException("No shape is named " & n)
                r.Items.Add(s)
            Next
            Return r
        End Function
    End Class

    Public Class ShapeRange
        Private ReadOnly p_owner As Shapes
        Friend ReadOnly Items As New List(Of Shape)

        Friend Sub New(ByVal owner As Shapes)
            p_owner = owner
        End Sub

        ''' <summary>
        ''' One group shape around the shapes of the range; they leave the sheet's list for its
        ''' GroupItems.
        ''' </summary>
        Public Function Group() As Shape
            Dim l As Single = Single.MaxValue, t As Single = Single.MaxValue
            Dim r As Single = Single.MinValue, b As Single = Single.MinValue
            For Each s In Items
                l = Math.Min(l, s.Left)
                t = Math.Min(t, s.Top)
                r = Math.Max(r, s.Left + s.Width)
                b = Math.Max(b, s.Top + s.Height)
                p_owner.Remove(s)
            Next
            Dim g As Shape = p_owner.Add("group", l, t, r - l, b - t)
            g.GroupItems.AddRange(Items)
            Return g
        End Function
    End Class

    Public Class FreeformBuilder
        Private ReadOnly p_owner As Shapes
        Private ReadOnly p_points As New List(Of Single())

        Friend Sub New(ByVal owner As Shapes, ByVal x As Single, ByVal y As Single)
            p_owner = owner
            p_points.Add({x, y})
        End Sub

        ''' <summary>
        ''' The segment and editing types are ignored and only X1, Y1 are taken, so every node is a
        ''' straight corner; Excel also takes control points for curve segments.
        ''' </summary>
        Public Sub AddNodes(ByVal SegmentType As MsoSegmentType, ByVal EditingType As MsoEditingType, ByVal X1 As Single, ByVal Y1 As Single)
            p_points.Add({X1, Y1})
        End Sub

        Public Function ConvertToShape() As Shape
            Dim xs = p_points.Select(Function(p) p(0)), ys = p_points.Select(Function(p) p(1))
            Dim s As Shape = p_owner.Add("freeform", xs.Min(), ys.Min(), xs.Max() - xs.Min(), ys.Max() - ys.Min())
            s.Points.AddRange(p_points)
            Return s
        End Function
    End Class

    Public Class Shape
        Private ReadOnly p_owner As Shapes
        Private p_name As String
        Private p_width As Single
        Private p_height As Single
        ''' <summary>
        ''' "line", "label", "freeform", "group" or the autoshape type.
        ''' </summary>
        Public ReadOnly Kind As String
        Public Left As Single
        Public Top As Single
        Public Rotation As Single
        Public Orientation As MsoTextOrientation = MsoTextOrientation.msoTextOrientationHorizontal
        Public ReadOnly Line As New LineFormat
        Public ReadOnly Fill As New FillFormat
        Public ReadOnly TextFrame As New TextFrame
        Public ReadOnly TextFrame2 As New TextFrame2
        ''' <summary>
        ''' A line's begin and end point, a freeform's nodes, each as {x, y} in pt.
        ''' </summary>
        Public ReadOnly Points As New List(Of Single())
        Public ReadOnly GroupItems As New List(Of Shape)

        Friend Sub New(ByVal owner As Shapes, ByVal kind As String, ByVal name As String)
            p_owner = owner
            Me.Kind = kind
            p_name = name
        End Sub

        ''' <summary>
        ''' A name that another shape of the sheet has raises an error.
        ''' </summary>
        Public Property Name As String
            Get
                Return p_name
            End Get
            Set(ByVal value As String)
                Dim other As Shape = p_owner.Named(value)
                If other IsNot Nothing AndAlso other IsNot Me Then Throw New ArgumentException("The name " & value & " is in use")
                p_name = value
            End Set
        End Property

        Private ReadOnly Property fitsText As Boolean
            Get
                Return TextFrame.AutoSize Or TextFrame2.AutoSize = MsoAutoSize.msoAutoSizeShapeToFitText
            End Get
        End Property

        ''' <summary>
        ''' A label that sizes to its text is 0.6 of the font size wide per character and 1.2 of it
        ''' high, plus a margin of 7.2 pt; written upward the two swap.
        ''' </summary>
        Private Function textSize(ByVal across As Boolean) As Single
            Dim f As Font = TextFrame.Characters().Font
            Dim upward As Boolean = Orientation = MsoTextOrientation.msoTextOrientationUpward
            ' For "N" at 7 pt this gives 0.6 * 7 * 1 + 7.2 = 11.4 pt wide and 1.2 * 7 + 7.2 = 15.6
            ' pt high, where Excel measures the real glyphs.
            If across Xor upward Then Return 0.6F * f.Size * Len(TextFrame.Characters().Text) + 7.2F
            Return 1.2F * f.Size + 7.2F
        End Function

        Public Property Width As Single
            Get
                Return If(fitsText, textSize(True), p_width)
            End Get
            Set(ByVal value As Single)
                p_width = value
            End Set
        End Property

        Public Property Height As Single
            Get
                Return If(fitsText, textSize(False), p_height)
            End Get
            Set(ByVal value As Single)
                p_height = value
            End Set
        End Property

        Public Sub Delete()
            p_owner.Remove(Me)
        End Sub

        ''' <summary>
        ''' One line of what was drawn: kind, name, position and size in pt, line colour, dash style
        ''' and weight, fill colour, text, and the points of a line or freeform.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As String = String.Format(CultureInfo.InvariantCulture, "{0} {1} at ({2:0.0}, {3:0.0}) size {4:0.0} x {5:0.0} line {6} dash {7} weight {8:0.00}",
                                            Kind, Name, Left, Top, Width, Height, If(Line.Visible = MsoTriState.msoFalse, "none", colour(Line.ForeColor.RGB)), CInt(Line.DashStyle), Line.Weight)
            If Fill.Visible <> MsoTriState.msoFalse Then s &= " fill " & colour(Fill.ForeColor.RGB)
            If TextFrame.Characters().Text <> "" Then s &= " text """ & TextFrame.Characters().Text & """"
            For Each p In Points
                s &= String.Format(CultureInfo.InvariantCulture, " ({0:0.0}, {1:0.0})", p(0), p(1))
            Next
            Return s
        End Function

        Private Shared Function colour(ByVal rgb As Integer) As String
            Return String.Format("rgb({0},{1},{2})", rgb And &HFF, (rgb >> 8) And &HFF, (rgb >> 16) And &HFF)
        End Function
    End Class

    Public Class ColorFormat
        Public RGB As Integer
        Public SchemeColor As Integer
    End Class

    Public Class LineFormat
        Public ReadOnly ForeColor As New ColorFormat
        Public DashStyle As MsoLineDashStyle = MsoLineDashStyle.msoLineSolid
        Public Weight As Single = 0.75
        Public Style As MsoLineStyle = MsoLineStyle.msoLineSingle
        Public Visible As MsoTriState = MsoTriState.msoTrue
        Public BeginArrowheadLength As MsoArrowheadLength
        Public BeginArrowheadWidth As MsoArrowheadWidth
        Public BeginArrowheadStyle As MsoArrowheadStyle = MsoArrowheadStyle.msoArrowheadNone
        Public EndArrowheadLength As MsoArrowheadLength
        Public EndArrowheadWidth As MsoArrowheadWidth
        Public EndArrowheadStyle As MsoArrowheadStyle = MsoArrowheadStyle.msoArrowheadNone
    End Class

    ''' <summary>
    ''' Pattern 0 is a solid fill.
    ''' </summary>
    Public Class FillFormat
        Public Visible As MsoTriState = MsoTriState.msoTrue
        Public ReadOnly ForeColor As New ColorFormat With {.RGB = &HFFFFFF}
        Public ReadOnly BackColor As New ColorFormat With {.RGB = &HFFFFFF}
        Public Transparency As Single
        Public Pattern As Integer

        Public Sub Solid()
            Pattern = 0
        End Sub

        Public Sub Patterned(ByVal Pattern As Integer)
            Me.Pattern = Pattern
        End Sub
    End Class

    Public Class TextFrame
        Private ReadOnly p_characters As New Characters
        Public AutoSize As Boolean
        Public VerticalAlignment As XlVAlign

        ''' <summary>
        ''' All the text of the frame with its font.
        ''' </summary>
        Public Function Characters() As Characters
            Return p_characters
        End Function
    End Class

    Public Class TextFrame2
        Public WordWrap As MsoTriState = MsoTriState.msoTrue
        Public AutoSize As MsoAutoSize
    End Class

    Public Class Characters
        Public Text As String = ""
        Public ReadOnly Font As New Font
    End Class

    Public Class Font
        Public Name As String = "Calibri"
        Public Size As Single = 11
        Public Bold As Boolean
        Public Color As Integer
    End Class
End Namespace
