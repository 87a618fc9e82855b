' Draws scaled technical and structural sketches as Excel shapes inside a chosen worksheet range.
' Setting destinationRange clears shapes named after that range and resets the canvas. setBorder
' and setCanvas then fix a user coordinate window and the points-per-unit scales that transform
' uses to map every drawing call into sheet points, with y growing downward. Each draw method
' styles its shape from the shared pen, fill and font, then passes it to setName, which names it
' after the range and records it for group to merge. Composite routines such as drawXS,
' drawRafter_1 and drawGirder set their own canvas, combine the primitives and finish by grouping.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' The ProgId, Guid and AutoDual class interface expose the class to COM clients, so a VBA macro
''' can create it by the ProgId and call its members.
''' </summary>
<ProgIdAttribute("miroVik.c_MiroVik")>
<GuidAttribute("9C17793D-C57E-4FD3-9A4B-CD7165251D67")>
<ClassInterfaceAttribute(ClassInterfaceType.AutoDual)>
Public Class c_MiroVik

#Region "Konstanten"
    ''' <summary>
    ''' Prefix of the fallback names setName uses when 1000 range-based names fail. flush deletes
    ''' every shape whose name starts with it, whichever range drew that shape.
    ''' </summary>
    Private Const TEMP_NAME As String = "WM§Temp_"
    ''' <summary>
    ''' Single-precision pi, used in every degree-to-radian conversion here as angle * PI / 180.
    ''' </summary>
    Private Const PI As Single = 3.14159265
    ''' <summary>
    ''' Format for computed dimension texts and lengths, so 2.5 prints as "2.50".
    ''' </summary>
    Private Const NUMBERFORMAT_1 As String = "0.00"
    ''' <summary>
    ''' The alignment values are distinct bits, so a caller combines one horizontal and one vertical
    ''' value with Or. drawText tests left before hcenter/midpoint before right, and top before
    ''' vcenter/midpoint before bottom, so the first match wins. midpoint centres in both
    ''' directions.
    ''' </summary>
    Public Enum e_miroVikAlign
        miroVikAlign_left = 2
        miroVikAlign_hcenter = 4
        miroVikAlign_right = 8
        miroVikAlign_top = 16
        miroVikAlign_vcenter = 32
        miroVikAlign_bottom = 64
        miroVikAlign_midpoint = 128
    End Enum
    ''' <summary>
    ''' Chooses what drawDimensionLine measures: aligned uses the distance between the two points,
    ''' horizontal only the x difference, vertical only the y difference.
    ''' </summary>
    Public Enum e_miroVikDimLineType
        aligned
        vertical
        horizontal
    End Enum
    ''' <summary>
    ''' Bit flags for setCanvas. A set noFit bit wins over everything else. fitWidth and fitHeight
    ''' may be combined, which keeps the smaller of the two scales.
    ''' </summary>
    Public Enum e_miroVikFit
        noFit = &H2
        fitWidth = &H4
        fitHeight = &H8
    End Enum
    ''' <summary>
    ''' selfWeight and snow push load bands along canvas -y, which is up on the sheet because y
    ''' grows downward. wind pushes them perpendicular to the loaded line. Snow also levels the band
    ''' at the y of the end point.
    ''' </summary>
    Public Enum e_miroVikLoadType
        selfWeight
        snow
        wind
    End Enum
    ''' <summary>
    ''' Selects the default line weight in drawArrow: 2 for singleLoadArrow and 1 for the others.
    ''' </summary>
    Public Enum e_miroVikStandardArrowType
        singleLoadArrow
        uniformLoadArrow
        userdefinedArrow
    End Enum
    ''' <summary>
    ''' supportFixed is drawn by drawSupport as a bare triangle; SupportPinned adds a line beneath
    ''' the triangle.
    ''' </summary>
    Public Enum e_miroVikSupportType
        supportFixed
        SupportPinned
    End Enum
#End Region

#Region "Lokale Variabeln"
    ''' <summary>
    ''' Range whose rectangle receives the drawing. The address of its top-left cell also forms the
    ''' prefix of the shape names.
    ''' </summary>
    Private p_destinationRange As Excel.Range
    Private p_scale As Single
    ''' <summary>
    ''' Running counter for shape names. It only grows, and it is shared by every range this
    ''' instance draws to.
    ''' </summary>
    Private p_shapeIndex As Long
    ''' <summary>
    ''' Margins in points between the range edge and the drawing area; setBorder converts them from
    ''' mm. setCanvas reads them when computing the scales, and transform reads them on every call
    ''' for the offset.
    ''' </summary>
    Private p_border As New c_border
    ''' <summary>
    ''' User coordinate window. Its x and y are the canvas units that map onto the top-left corner
    ''' of the drawing area.
    ''' </summary>
    Private p_canvas As New c_rectangle
    Private p_canvasScaling As e_miroVikFit
    ''' <summary>
    ''' Sheet points per canvas unit along x; together with the y value it drives transform. It
    ''' stays zero until setCanvas receives a nonzero width.
    ''' </summary>
    Private p_canvasScaleX As Single
    Private p_canvasScaleY As Single
    ''' <summary>
    ''' Names of the shapes drawn since the last group call. setName appends to it and group
    ''' consumes it.
    ''' </summary>
    Private p_shapeArray() As Object
#End Region

#Region "Subscript Konstanten"
#If (MsoButtonSize) = 0 Then
    ''' <summary>
    ''' These constants are compiled in only when the conditional compilation constant MsoButtonSize
    ''' is 0 or not defined.
    ''' </summary>
    Const msoAutoSizeShapeToFitText = 1
    Const msoFalse = 0
#End If
#End Region

#Region "Lokale Objekte"
    ''' <summary>
    ''' Shared style objects, read at draw time: pen by applyPen and the arrow and dimension
    ''' routines, fill by applyFill, font by drawText. A change to them affects only later drawing
    ''' calls.
    ''' </summary>
    Public pen As New c_pen
    Public fill As New c_fill
    Public font As New c_font
#End Region

    Public Sub New()
        pen = New c_pen
    End Sub


    ''' <summary>
    ''' Assigning a range first deletes the shapes whose names start with that range's prefix, plus
    ''' any temporary ones. It then resets the canvas to the range size in mm, using the current
    ''' border. Reassigning the same range therefore clears its earlier drawing, while shapes drawn
    ''' for a different, earlier range stay on the sheet.
    ''' </summary>
    Public Property destinationRange As Excel.Range
        Get
            destinationRange = p_destinationRange
        End Get
        Set(ByVal value As Excel.Range)
            p_destinationRange = value
            flush()
            setCanvas(e_miroVikFit.noFit)
        End Set
    End Property

    '--- Einheiten umrechnung (pt=0.3528mm) ---
    Public Function ptToMm(point As Single) As Single
        ' Divides by 2.8346 pt per mm, which is 72 pt per 25.4 mm; for example 28.35 pt gives 10
        ' mm.
        ptToMm = point * (1 / 2.83464566929134)
    End Function
    Public Function mmToPt(mm As Single) As Single
        ' 0.1 * 28.3465 equals the 2.8346 pt per mm used by ptToMm, so the two functions are
        ' inverses; for example 3 mm gives 8.50 pt.
        mmToPt = mm * 0.1 * 28.3464566929134
    End Function
    Public Function mmToUser_X(size_mm As Single) As Single
        '--- warnung !!!
        '--- richtung  abhängige umrechungsfaktoren !!
        ' Paper mm to canvas units along x: mm to pt, then divided by pt per unit. Example: at 0.5
        ' pt per unit, 2 mm is 5.67 pt, so 11.34 units. Needs a nonzero x scale from setCanvas.
        mmToUser_X = size_mm / p_canvasScaleX * mmToPt(1)
    End Function
    Public Function mmToUser_Y(size_mm As Single) As Single
        '--- warnung !!!
        '--- richtung  abhängige umrechungsfaktoren !!
        ' Same as mmToUser_X but with the y scale. The two differ unless setCanvas equalised them
        ' with a fit flag.
        mmToUser_Y = size_mm / p_canvasScaleY * mmToPt(1)
    End Function


    '--- gibt Referenz Range obere, linke Ecke zurück
    Public ReadOnly Property refRange As Excel.Range
        Get
            If Not destinationRange Is Nothing Then
                ' Cells(1) is the top-left cell, even for a range of many cells.
                refRange = p_destinationRange.Cells(1)
            Else
                refRange = Nothing
            End If
        End Get
    End Property
    '--- gibt Referenz Worksheet zurück
    Public ReadOnly Property RefSheet As Excel.Worksheet
        Get
            If Not destinationRange Is Nothing Then
                ' The parent of a Range is its worksheet.
                RefSheet = p_destinationRange.Parent
            Else
                RefSheet = Nothing
            End If
        End Get
    End Property
    '--- gibt Referenz-Rechteck zurück (Referenz Range dimensionen) [pt]
    Public ReadOnly Property RefRect As c_rectangle
        Get
            If Not destinationRange Is Nothing Then
                RefRect = New c_rectangle
                With destinationRange
                    ' Range position and size in sheet points. This is the frame that transform
                    ' and setCanvas work in.
                    RefRect.xywh(.Left, .Top, .Width, .Height)
                End With
            Else
                RefRect = Nothing
            End If
        End Get
    End Property
    '--- gibt Höhe des Canvas [pt] zurück
    Public ReadOnly Property RefHeight As Single
        Get
            RefHeight = 0
            If p_canvasScaleY <> 0 Then
                ' Number of canvas units that fit into the drawable height. Example: a range 300
                ' pt high with borders of 8.5 pt each and 2 pt per unit gives (300 - 17) / 2 =
                ' 141.5 units. drawGirder uses it to size its drawing once the scale is fixed.
                RefHeight = (destinationRange.Height - p_border.borderTop - p_border.borderBottom) / p_canvasScaleY
            End If
        End Get
    End Property
    '--- gibt Namen Präfix aufgrund Lage des Referenz zurück
    Public ReadOnly Property shapeNamePrefix As String
        Get
            If Not destinationRange Is Nothing Then
                ' Address of the top-left cell without $ signs, plus an underscore, for example
                ' "B3_". The underscore keeps flush from matching the names of a range that starts
                ' at B30.
                shapeNamePrefix = Replace(Me.refRange.Address(, , Excel.XlReferenceStyle.xlA1), "$", "") & "_"
            Else
                '--- Damit die MiroVik-Objekte hinten anstehen ...
                '--- damit man bei Unit Notationen erste Ziffer <>0 ist
                '--- erst recht nicht hoch setzen, da Zählung auf TEMP Nummern vorbehalten bleiben
                shapeNamePrefix = "_"
            End If
        End Get
    End Property
    '--- neuer Index für Shape Namenverteilung
    Private ReadOnly Property shapeNameIndex As String
        Get
            ' Each read increments the counter, so every read yields a new number. setName relies
            ' on this when it retries a name.
            p_shapeIndex = p_shapeIndex + 1
            shapeNameIndex = p_shapeIndex
        End Get
    End Property

    '--- Property Canvas abrufen und später überschreiben (danach muss flush() ausgeführt werden)
    Public Property canvas As c_rectangle
        Get
            canvas = p_canvas
        End Get
        Set(ByVal value As c_rectangle)
            ' Only the window is replaced; the scales remain as the last setCanvas computed them.
            p_canvas = value
        End Set
    End Property


    ''' <summary>
    ''' Rounds the drawing scale to a standard ratio of 1, 2, 5 or 10 times a power of ten, and
    ''' writes the matching points-per-unit back into both scales. It does nothing unless both axes
    ''' already share the same scale.
    ''' </summary>
    Public Sub setStandardScale(Optional factor As Single = 1, Optional maxAllowedUpscalingFactor As Single = 0)
        Dim scale_x, scale_y As Single          'mm
        Dim nn_int As Integer
        Dim nn_Sng As Single
        Dim nn_cd As Integer
        Dim nn_list, mm1, mm2 As Object
        Dim nn_ud_sng As Single
        Dim nn_ud_cd As Integer
        Dim nn_od_sng As Single
        Dim nn_od_cd As Integer

        ' Canvas units per paper millimetre times factor, which is the N of a 1:N scale. Example:
        ' 0.5 pt per unit gives 1 / 0.5 / 0.3528 = 5.67.
        scale_x = 1 / Me.p_canvasScaleX / ptToMm(1) * factor
        scale_y = 1 / Me.p_canvasScaleY / ptToMm(1) * factor
        nn_list = New Double() {1, 2, 5, 10}

        If scale_x = scale_y Then
            ' Splits the ratio into a power of ten and a mantissa from 1 to under 10. For example,
            ' 5.67 gives nn_int 0 and nn_Sng 5.67, while 56.7 gives nn_int 1 and nn_Sng 5.67.
            nn_int = Int(Math.Log(scale_x) / Math.Log(10))  '10er-Logarithmus, auf ganze Zahl abgerundet
            nn_Sng = scale_x / (10 ^ nn_int)                    '[1, 10]
            '--- Find best Value
            '--- Difference
            '--- unterhalb von nn_Sng
            '--- oberhalb von nn_Sng
            For nn_cd = LBound(nn_list, 1) To UBound(nn_list, 1)
                ' Tracks the nearest list value at or below nn_Sng (its gap in nn_ud_sng, its
                ' index in nn_ud_cd) and the nearest value above it (nn_od_*). The list ascends,
                ' so the last value not above nn_Sng is the nearest one below. Example: for nn_Sng
                ' 3.7, the value below is 2 with gap 1.7, and the value above is 5 with gap 1.3.
                mm1 = nn_list(nn_cd)
                If nn_cd = LBound(nn_list, 1) Then
                    If mm1 > nn_Sng Then
                        nn_od_sng = mm1 - nn_Sng
                        nn_od_cd = nn_cd
                    Else
                        nn_ud_sng = nn_Sng - mm1
                        nn_ud_cd = nn_cd
                    End If
                Else
                    '--- Vergleich mit bisherigem Bestwert
                    If mm1 > nn_Sng Then
                        ' nn_od_sng equal to 0 means no value above nn_Sng has been seen yet.
                        If nn_od_sng = 0 Or mm1 - nn_Sng < nn_od_sng Then
                            nn_od_sng = mm1 - nn_Sng
                            nn_od_cd = nn_cd
                        End If
                    Else
                        If mm1 - nn_Sng < nn_ud_sng Then
                            nn_ud_sng = nn_Sng - mm1
                            nn_ud_cd = nn_cd
                        End If
                    End If
                End If
            Next nn_cd

            ' The lower standard value enlarges the drawing, so it is taken only if its relative
            ' gap is within maxAllowedUpscalingFactor; with the default of 0, only an exact match
            ' qualifies. For 3.7 with a limit of 0.5, 1.7 / 3.7 = 0.46 picks 2. With a limit of 0
            ' it picks 5, which shrinks the drawing so it still fits.
            If (nn_ud_sng / nn_Sng) <= maxAllowedUpscalingFactor Then
                nn_cd = nn_ud_cd
            Else
                nn_cd = nn_od_cd
            End If
            ' Rebuilds the full ratio from mantissa and power of ten, for example 5 * 10^1 = 50
            ' for a 1:50 scale.
            scale_x = nn_list(nn_cd) * (10 ^ nn_int)
            scale_y = nn_list(nn_cd) * (10 ^ nn_int)

            '--- Messstab finalisieren ---
            Me.p_canvasScaleX = (1 / scale_x / ptToMm(1)) * factor
            ' Inverts the formula from the start of the method, so both scales become the points
            ' per unit of the rounded ratio.
            Me.p_canvasScaleY = (1 / scale_y / ptToMm(1)) * factor
        Else
            '--- Eingestellter Faktor und Reihenfolge der Streckung beim Einpassen (siehe Optionen im E-Element)
        End If
    End Sub
    ''' <summary>
    ''' Sheet points per canvas unit, as last set by setCanvas or setStandardScale.
    ''' </summary>
    Public ReadOnly Property scaleX As Single
        Get
            scaleX = (p_canvasScaleX)
        End Get
    End Property
    Public ReadOnly Property scaleY As Single
        Get
            scaleY = (p_canvasScaleY)
        End Get
    End Property
    ''' <summary>
    ''' Unrounded 1:N ratio per axis, multiplied by factor. It uses the same formula that
    ''' setStandardScale and drawScale start from.
    ''' </summary>
    Public ReadOnly Property Mx(Optional factor As Single = 1) As Single
        Get
            Mx = 1 / Me.p_canvasScaleX / ptToMm(1) * factor
        End Get
    End Property
    Public ReadOnly Property [My](Optional factor As Single = 1) As Single
        Get
            [My] = 1 / Me.p_canvasScaleY / ptToMm(1) * factor
        End Get
    End Property

    ''' <summary>
    ''' Sets the canvas window and both scales. With the noFit bit, w and h are ignored: the canvas
    ''' becomes the range size in mm starting at x,y, so one unit is 1 mm on paper without borders
    ''' and a little less with them. Otherwise the window is x,y,w,h, and each axis gets (range size
    ''' - borders) / window size, which the fit flags may then equalise. A zero w or h leaves that
    ''' axis at its old scale. A destination range must be set.
    ''' </summary>
    Public Function setCanvas(miroVikFit As e_miroVikFit, Optional x As Single = 0, Optional y As Single = 0, Optional w As Single = 0, Optional h As Single = 0) As c_rectangle
        Dim myW, myH As Single
        '--- ist kein Rechteck angegeben, die Gesamtfläche der Referenzrange übernehmen ---
        If miroVikFit And e_miroVikFit.noFit Then
            setCanvas = New c_rectangle
            setCanvas.xywh(x, y, Me.ptToMm(Me.RefRect.w), Me.ptToMm(Me.RefRect.h))
            '--- Abbildungsmaßstab gleich ---
            canvas = setCanvas
            If canvas.w <> 0 Then
                Me.p_canvasScaleX = (Me.RefRect.w - Me.p_border.borderLeft - Me.p_border.borderRight) / canvas.w
            End If
            If canvas.h <> 0 Then
                Me.p_canvasScaleY = (Me.RefRect.h - Me.p_border.borderTop - Me.p_border.borderBottom) / canvas.h
            End If
        Else
            '--- Canvas als Default übernehmen ---
            setCanvas = New c_rectangle
            setCanvas.xywh(x, y, w, h)
            '--- Abbildungsmaßstab abhängig vom Fit ---
            canvas = setCanvas
            If canvas.w <> 0 Then
                Me.p_canvasScaleX = (Me.RefRect.w - Me.p_border.borderLeft - Me.p_border.borderRight) / canvas.w
            End If
            If canvas.h <> 0 Then
                Me.p_canvasScaleY = (Me.RefRect.h - Me.p_border.borderTop - Me.p_border.borderBottom) / canvas.h
            End If

            If (miroVikFit And e_miroVikFit.fitWidth) <> 0 And (miroVikFit And e_miroVikFit.fitHeight) <> 0 Then
                ' Keeps the smaller scale, so the whole window fits in both directions with equal
                ' aspect. Example: a drawable area of 300 x 150 pt and a window of 100 x 100 give
                ' 3 and 1.5 pt per unit. Both become 1.5, so the drawing uses 150 x 150 pt.
                If Me.p_canvasScaleX < Me.p_canvasScaleY Then
                    Me.p_canvasScaleY = Me.p_canvasScaleX
                Else
                    Me.p_canvasScaleX = Me.p_canvasScaleY
                End If
                setCanvas = canvas
            ElseIf miroVikFit And e_miroVikFit.fitWidth Then
                Me.p_canvasScaleY = Me.p_canvasScaleX
                setCanvas = canvas
            ElseIf miroVikFit And e_miroVikFit.fitHeight Then
                Me.p_canvasScaleX = Me.p_canvasScaleY
                setCanvas = canvas
            End If

        End If

    End Function
    ''' <summary>
    ''' Borders are given in mm and stored in points. A value of -9999 marks an omitted side, which
    ''' copies bLeft, so setBorder(3) gives 8.5 pt on all sides. setCanvas reads the border only
    ''' when it runs, so call setBorder first; transform reads the border on every call.
    ''' </summary>
    Public Sub setBorder(bLeft As Single, Optional bTop As Single = -9999, Optional bRight As Single = -9999, Optional bBottom As Single = -9999)
        If bTop = -9999 Then bTop = bLeft
        If bRight = -9999 Then bRight = bLeft
        If bBottom = -9999 Then bBottom = bLeft
        p_border.setLTRB(mmToPt(bLeft), mmToPt(bTop), mmToPt(bRight), mmToPt(bBottom))
    End Sub

    ''' <summary>
    ''' Deletes every shape on the sheet whose name begins with this range's prefix or with the
    ''' temporary prefix. Returns the number deleted, or -1 without a destination range. Once any
    ''' deletion raises an error it returns -2, and later successes no longer change that.
    ''' </summary>
    Public Function flush() As Integer
        Dim s As Excel.Shape
        Dim sN As String

        If Not destinationRange Is Nothing Then
            flush = 0
            sN = shapeNamePrefix
            '--- Alles löschen was mit meinem Präfix
            On Error Resume Next
            For Each s In RefSheet.Shapes
                ' InStr returning 1 means the name starts with that prefix.
                If InStr(1, s.Name, sN) = 1 Or InStr(1, s.Name, TEMP_NAME) = 1 Then
                    On Error Resume Next
                    s.Delete()
                    '-- Prüfen ob alle weg sind
                    If Err.Number <> 0 Then
                        '--- nicht alle löschbar
                        flush = -2
                    ElseIf flush >= 0 Then
                        flush = flush + 1
                    End If
                End If
            Next s
            On Error GoTo 0
        Else
            flush = -1
        End If
    End Function

#Region "Transformation"
    ''' <summary>
    ''' Maps canvas units to sheet points: range origin plus border plus the offset from the canvas
    ''' origin times the scale. Sheet y grows downward, so a larger canvas y lands lower on the
    ''' sheet. Example: range left 100, left border 8.5, canvas.x 0 and 2 pt per unit turn x = 10
    ''' into 128.5.
    ''' </summary>
    Private Function transform(myP As c_point) As c_point
        transform = New c_point
        '--- r.w größen beziehen sich auf Pt !!!!
        transform.x = Me.RefRect.x + Me.p_border.borderLeft + (myP.x - Me.canvas.x) * Me.p_canvasScaleX
        transform.y = Me.RefRect.y + Me.p_border.borderTop + (myP.y - Me.canvas.y) * Me.p_canvasScaleY
    End Function
    ''' <summary>
    ''' Inverse of transform. An axis with zero scale yields 0 instead of dividing by zero.
    ''' drawScale uses this to turn a sheet position back into canvas units.
    ''' </summary>
    Private Function backTransform(myP As c_point) As c_point
        backTransform = New c_point
        '--- r.w größen beziehen sich auf Pt !!!!
        If Me.p_canvasScaleX <> 0 Then
            backTransform.x = ((myP.x - Me.RefRect.x - Me.p_border.borderLeft) / Me.p_canvasScaleX + Me.canvas.x)
        End If
        If Me.p_canvasScaleY <> 0 Then
            backTransform.y = ((myP.y - Me.RefRect.y - Me.p_border.borderTop) / Me.p_canvasScaleY + Me.canvas.y)
        End If
    End Function
#End Region

    '--- Neustes Shape möglichst eindeutig benennen
    Private Function setName(myShape As Excel.Shape)
        Dim n As Integer   'Anzahl Versuche
        Dim i As Long       'UBound
        On Error Resume Next
        ' Grows the tracking array by one slot. An error 9 from UBound is taken to mean no array
        ' exists yet, so the first shape starts a one-slot array.
        i = UBound(p_shapeArray, 1)
        If Err.Number = 9 Then
            '--- erstes Element
            On Error GoTo 0
            ReDim p_shapeArray(0)
        Else
            On Error GoTo 0
            ReDim Preserve p_shapeArray(UBound(p_shapeArray, 1) + 1)
        End If
        On Error GoTo 0

        On Error Resume Next
        ' Each attempt reads shapeNameIndex and so tries a fresh number, such as B3_7 and then
        ' B3_8. It stops when Excel accepts the name or after 1000 failed attempts.
        n = 0          '--- 1000 Versuche
        Do
            Err.Clear()
            myShape.Name = shapeNamePrefix & shapeNameIndex
            n = n + 1 'up
        Loop Until Err.Number = 0 Or n >= 1000
        ' After 1000 failures, random names of TEMP_NAME plus a number from 1 to 2^31 are tried,
        ' again at most 1000 times. flush removes such names for every range.
        If n >= 1000 Then
            '--- Versuche eindeutigen temporären Namen zu finden
            n = 0             '--- 1000 Versuche
            Do
                Err.Clear()
                i = (2147483647.0# * Rnd + 1)
                myShape.Name = TEMP_NAME & i
                n = n + 1 'up
                '--- Versuche einen gültigen temporären Namen zu geben
            Loop Until Err.Number = 0 Or n >= 1000
        End If
        On Error GoTo 0
        '--- erfassen und tracken
        p_shapeArray(UBound(p_shapeArray, 1)) = myShape.Name
    End Function
    '--- Getrackte Shapes gruppieren
    Public Function group() As Excel.Shape
        ' The shapes that setName tracked become one group shape, which is then tracked in their
        ' place.
        group = RefSheet.Shapes.Range(p_shapeArray).Group()
        ' Shapes.Range accepts the array of names. Setting the list to Nothing makes setName start
        ' a fresh one-slot array, so repeated group calls build groups of groups.
        p_shapeArray = Nothing
        Call setName(group)
    End Function
    '--- Zeichnungsstift aufs Shape anwenden
    Private Sub applyPen(myShape As Excel.Shape)
        With myShape
            ' Each line takes its colour, dash style and weight from the current pen.
            .Line.ForeColor.RGB = pen.color
            .Line.DashStyle = pen.dashStyle
            .Line.Weight = pen.weight
        End With
    End Sub
    '--- Füllung aufs Shape anwenden (ohne Rücksicht auf Namensgebung, etc.
    Private Sub applyFill(myShape As Excel.Shape)
        With myShape
            ' With a visible fill, the fore and back colours are set first, then either a solid
            ' fill or the pattern from fill.pattern.
            If fill.visible Then
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                .Fill.ForeColor.RGB = Me.fill.foreColor
                .Fill.BackColor.RGB = Me.fill.backColor
                If Me.fill.isSolid Then
                    .Fill.Solid()

                Else
                    '--- Pattern
                    .Fill.Patterned(Me.fill.pattern)
                End If
                ' A transparency of exactly 1 is not written, so the shape keeps the value Excel
                ' gave it.
                If Me.fill.transparency <> 1 Then
                    .Fill.Transparency = Me.fill.transparency
                End If
            Else
                .Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End If
        End With
    End Sub

    '--- Koordinatenkreuz zeichnen und bemaßen
    Public Function drawCoordCross(Optional ByVal x1 As Single = 0, _
            Optional ByVal y1 As Single = 0, Optional ByVal sizeX As Single = 1, _
            Optional ByVal sizeY As Single = 1, _
            Optional ByVal arrowSize_mm As Single = 2, _
            Optional draw00 As Boolean = True, _
            Optional ByVal text00 As String = "", _
            Optional numberformat00 As String = "0", _
            Optional textX As Object = Nothing, _
            Optional textY As Object = Nothing, _
            Optional drawArrows As Boolean = True, _
            Optional ByVal overwritePenWeight As Single = 1) As Boolean
        Dim myShape00 As Excel.Shape
        Dim lA, lE As New c_point
        Dim myShapeI As Excel.Shape
        Dim oldWeight As Single
        '--- Default

        lA.xy(x1, y1)
        ' lE is the far corner; its x ends the x axis and its y ends the y axis.
        lE.xy(x1 + sizeX, y1 + sizeY)

        If Me.destinationRange Is Nothing Then
            drawCoordCross = False
            Exit Function
        Else
            ' Both corners go through transform once here, so every helper below gets sheet points
            ' and is called with transformCoordinates False.
            lA = Me.transform(lA)
            lE = Me.transform(lE)

            '--- text00
            If draw00 Then
                If text00 = "" Then
                    ' Default origin label built from the canvas coordinates, for example "(0/0)"
                    ' with the format "0".
                    text00 = "(" & Format(x1, numberformat00) & "/" & Format(y1, numberformat00) & ")"
                End If
                ' Bottom-right alignment places the origin label above and to the left of the
                ' origin.
                Call Me.drawText(lA.x, lA.y, text00, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_right, , False)
            End If
            '--- textX, textY
            If IsNothing(textX) Then textX = "x"
            ' Nothing means "x", while an empty string suppresses the label. The label is
            ' bottom-aligned at the end of the x axis.
            If textX <> "" Then
                Call Me.drawText(lE.x, lA.y, textX, e_miroVikAlign.miroVikAlign_bottom, , False)
            End If
            If IsNothing(textY) Then textY = "y"
            If textY <> "" Then
                ' The y label runs upward and is right-aligned, so it sits left of the y axis end.
                Call Me.drawText(lA.x, lE.y, textY, e_miroVikAlign.miroVikAlign_right, , False, Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward)
            End If

            ' overwritePenWeight is a Single, so IsNothing is false here. The pen weight is
            ' therefore always replaced by it, and restored after the origin circle is drawn.
            If Not IsNothing(overwritePenWeight) Then
                oldWeight = Me.pen.weight
                Me.pen.weight = overwritePenWeight
            End If

            '--- Achsenlinien
            '--- änderung 20140407
            If drawArrows Then
                ' Both axes start at the origin, and drawArrow puts the arrowhead at the far end.
                Me.drawArrow(lA.x, lA.y, lE.x, lA.y, , , , , , , False)
                Me.drawArrow(lA.x, lA.y, lA.x, lE.y, , , , , , , False)
            Else
                Me.drawLine(lA.x, lA.y, lE.x, lA.y, False)
                Me.drawLine(lA.x, lA.y, lA.x, lE.y, False)
            End If
            '--- änderung 20140409
            '--- Koordinatenursprung als Kreis
            myShape00 = RefSheet.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval, (lA.x - mmToPt(arrowSize_mm) / 2), (lA.y - mmToPt(arrowSize_mm) / 2), mmToPt(arrowSize_mm), mmToPt(arrowSize_mm))
            ' The origin circle has a diameter of arrowSize_mm and is centred on the origin,
            ' because its box starts half a diameter to the left of and above that point.
            Call Me.applyPen(myShape00)
            Call setName(myShape00)

            If Not IsNothing(overwritePenWeight) Then
                Me.pen.weight = oldWeight
            End If
            drawCoordCross = True
        End If
    End Function

    '--- Strecke mit pen-attributen zeichnen
    Public Function drawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, Optional transformCoordinates As Boolean = True) As Boolean
        Dim myShape As Excel.Shape
        Dim l01, l02 As New c_point

        l01.xy(x1, y1)
        l02.xy(x2, y2)

        If Me.destinationRange Is Nothing Then
            drawLine = False
            Exit Function
        Else
            ' Passing transformCoordinates False lets a caller supply sheet points that are
            ' already transformed, as drawCoordCross does.
            If transformCoordinates Then
                l01 = Me.transform(l01)
                l02 = Me.transform(l02)
            End If

            myShape = RefSheet.Shapes.AddLine(l01.x, l01.y, l02.x, l02.y)
            Call Me.applyPen(myShape)
            Call setName(myShape)
            drawLine = True
        End If
    End Function

    ''' <summary>
    ''' Width and height are the transformed far corner minus the transformed near corner, so each
    ''' is scaled on its own axis. The created shape is also returned through shpObject, which is
    ''' how drawPie obtains its full circle.
    ''' </summary>
    Public Function drawAutoShape(x1 As Single, y1 As Single, w As Single, h As Single, Optional shpType As Microsoft.Office.Core.MsoAutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeOval, Optional ByRef shpObject As Excel.Shape = Nothing) As Boolean
        Dim myShape As Excel.Shape
        Dim l01, l02 As New c_point

        l01.xy(x1, y1)
        l02.xy(x1 + w, y1 + h)

        If Me.destinationRange Is Nothing Then
            drawAutoShape = False
            Exit Function
        Else
            l01 = Me.transform(l01)
            l02 = Me.transform(l02)

            myShape = RefSheet.Shapes.AddShape(shpType, l01.x, l01.y, l02.x - l01.x, l02.y - l01.y)
            Call Me.applyPen(myShape)
            Call Me.applyFill(myShape)
            Call setName(myShape)
            '--- Referenz hinzufügen !
            drawAutoShape = True
            shpObject = myShape
        End If
    End Function


    '--- Pie zeichnen - Tortenstück ---
    Public Function drawPie(x As Single, y As Single, d As Single, percent As Single, Optional showPercentage As Boolean = False) As Excel.Shape  '--- Winkel in degrees
        Dim alpha As Single
        Dim i, [iS], iM As Long
        ' percent is the share of a full circle and is clamped to the range 0 to 1.
        If percent > 1 Then
            percent = 1
        End If
        If percent < 0 Then
            percent = 0
        End If
        ' alpha is the start angle in degrees, measured clockwise from the top; the slice runs
        ' from alpha to 360. Example: 0.25 gives 270, a slice from 9 o'clock to 12 o'clock.
        alpha = 360 * (1 - percent)
        [iS] = 0      'Startindex
        iM = 12     'Anzahl Linien für Kreis

        '--- NodesArray
        Dim myNodes(2 + iM - [iS]) As c_point
        ' An array bound of 14 gives 15 nodes: the top point, the centre, then 13 arc points for
        ' 12 segments.
        myNodes(0) = New c_point
        myNodes(0).xy(x, y - d / 2)       '--- Node0 
        myNodes(1) = New c_point
        myNodes(1).xy(x, y)               '--- Node1

        ' With percent 1 the start angle is 0, so a full oval is drawn instead. drawAutoShape
        ' hands that oval back into drawPie by reference.
        If alpha = 0 Then
            '--- circle
            drawAutoShape(x - d / 2, y - d / 2, d, d, , drawPie)
        Else
            '--- partial circle
            Dim myAlpha As Single
            For i = [iS] To iM
                ' The angles step evenly from alpha to 360 over iM segments, so the last arc point
                ' equals node 0 at the top. The open polygon top, centre, arc therefore closes on
                ' itself.
                myAlpha = alpha + (360 - alpha) / iM * (i) ' relativ zu node1
                myNodes(2 + i - [iS]) = New c_point
                '                        x='        mitte              radius               drehwinkel
                myNodes(2 + i - [iS]).xy(x + (d / 2) * Math.Sin(myAlpha * PI / 180), y - (d / 2) * Math.Cos(myAlpha * PI / 180))
            Next
            '--- Zeichnung
            drawPie = drawPoly(myNodes, False)
        End If
        ' The percentage label, such as "25%", is centred on the circle centre.
        If showPercentage Then
            '--- Prozentanzeige setzen
            Call drawText(x, y, Format(percent, "0%"), e_miroVikAlign.miroVikAlign_midpoint)
        End If
    End Function

    ''' <summary>
    ''' Draws a line from (x1,y1) to (x2,y2) with an arrowhead only at the end point (x2,y2).
    ''' </summary>
    Public Function drawArrow(x1 As Single, y1 As Single, x2 As Single, y2 As Single, _
                              Optional standardArrow As e_miroVikStandardArrowType = e_miroVikStandardArrowType.userdefinedArrow, _
                              Optional arrow_Style As Integer = 3, _
                              Optional arrow_Width As Integer = 3, _
                              Optional arrow_Length As Integer = 3, _
                              Optional line_Weight As Object = Nothing, _
                              Optional lineColorOverwrite As Object = Nothing, _
                              Optional transformCoordinates As Boolean = True) As Boolean
        '--- Voreinstellungen
        '--- Überschriebene Eigenschaften in der Parameterliste werden hier voreingestellt,
        '    sodass individuell entgegen den Vorgaben angeordnet werden kann.
        '--- es kann weniger als , die fehlenden Werte werden automatisch mit Fallbacks gefüllt.
        '    es kann aber in jeder erkannten Liniart mehr als angegeben überschrieben werden.
        '    alle weiteren Werte werden einfach an den Consumer (MS-API) übertragen
        Select Case standardArrow
            Case e_miroVikStandardArrowType.singleLoadArrow
                ' Only line_Weight is an Object and can be Nothing. The Integer arrowhead settings
                ' always keep their passed or declared values, so these branches in effect set
                ' only the weight: 2 for single loads and 1 otherwise.
                If IsNothing(line_Weight) Then line_Weight = 2
                If IsNothing(arrow_Style) Then arrow_Style = 3
                If IsNothing(arrow_Width) Then arrow_Width = 3
                If IsNothing(arrow_Length) Then arrow_Length = 3
            Case e_miroVikStandardArrowType.uniformLoadArrow
                If IsNothing(line_Weight) Then line_Weight = 1
                If IsNothing(arrow_Style) Then arrow_Style = 3
                If IsNothing(arrow_Width) Then arrow_Width = 3
                If IsNothing(arrow_Length) Then arrow_Length = 2
            Case Else
                If IsNothing(line_Weight) Then line_Weight = 1
                If IsNothing(arrow_Style) Then arrow_Style = 3
                If IsNothing(arrow_Width) Then arrow_Width = 3
                If IsNothing(arrow_Length) Then arrow_Length = 2
        End Select

        '--- eigentliche Funktion
        Dim myShape As Excel.Shape
        Dim l01, l02 As New c_point

        l01.xy(x1, y1)
        l02.xy(x2, y2)

        If Me.destinationRange Is Nothing Then
            drawArrow = False
            Exit Function
        Else
            If transformCoordinates Then
                l01 = Me.transform(l01)
                l02 = Me.transform(l02)
            End If

            myShape = RefSheet.Shapes.AddLine(l01.x, l01.y, l02.x, l02.y)
            ' lineColorOverwrite replaces the pen colour for this arrow only.
            If IsNothing(lineColorOverwrite) Then
                myShape.Line.ForeColor.RGB = Me.pen.color
            Else
                myShape.Line.ForeColor.RGB = lineColorOverwrite
            End If
            myShape.Line.DashStyle = Me.pen.dashStyle
            ' The Select Case above has already filled line_Weight, so the weight comes from it
            ' rather than from the pen.
            If IsNothing(line_Weight) Then
                myShape.Line.Weight = Me.pen.weight
            Else
                myShape.Line.Weight = line_Weight
            End If
            myShape.Line.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
            myShape.Line.BeginArrowheadLength = Microsoft.Office.Core.MsoArrowheadLength.msoArrowheadLengthMedium
            myShape.Line.BeginArrowheadWidth = Microsoft.Office.Core.MsoArrowheadWidth.msoArrowheadWidthMedium
            myShape.Line.BeginArrowheadStyle = Microsoft.Office.Core.MsoArrowheadStyle.msoArrowheadNone
            ' The Integer arrowhead values go straight into Excel's end-arrowhead length, width
            ' and style. The start of the line has no arrowhead.
            myShape.Line.EndArrowheadLength = arrow_Length
            myShape.Line.EndArrowheadWidth = arrow_Width
            myShape.Line.EndArrowheadStyle = arrow_Style
            Call setName(myShape)

            drawArrow = True
        End If
    End Function
    '--- Rechteck zeichnen ---
    Public Function drawRect(x1 As Single, y1 As Single, x2 As Single, y2 As Single) As Excel.Shape
        Dim myRect, myShape As Excel.Shape
        Dim l01, l02 As New c_point

        l01.xy(x1, y1)
        l02.xy(x2, y2)

        If Me.destinationRange Is Nothing Then
            drawRect = Nothing
            Exit Function
        Else
            l01 = Me.transform(l01)
            l02 = Me.transform(l02)

            ' The corners may come in any order. The smaller transformed x and y give the top-left
            ' corner, and absolute differences give the size. Example: sheet points (20,0) and
            ' (0,10) give left 0, top 0, width 20 and height 10.
            myShape = RefSheet.Shapes.AddShape(Microsoft.Office.Core.MsoAutoShapeType.msoShapeRectangle, IIf(l01.x < l02.x, l01.x, l02.x), IIf(l01.y < l02.y, l01.y, l02.y), Math.Abs(l02.x - l01.x), Math.Abs(l02.y - l01.y))
            Call Me.applyPen(myShape)
            Call Me.applyFill(myShape)
            Call setName(myShape)

            drawRect = myShape
        End If
    End Function

    '--- Polygon zeichnen ---
    Public Function drawPoly(nodes As Object, closed As Boolean) As Excel.Shape
        Dim dp As New c_point
        Dim firstNode As Boolean = True
        Dim pp As Object

        ' Only arrays are accepted, meaning TypeName ends in "()", such as the c_point() returned
        ' by ToArray; anything else returns Nothing without drawing. Every node is transformed, so
        ' the nodes are in canvas units.
        If Right(TypeName(nodes), 2) = "()" Then
            '--- es ist ein Nodearray (untergeordneter Objekttype autohandled)
            Dim i As Integer
            For i = LBound(nodes, 1) To UBound(nodes, 1)
                dp = nodes(i)
                dp = Me.transform(dp)
                If firstNode Then
                    ' The first node opens a freeform builder, and each later node adds a straight
                    ' segment.
                    pp = RefSheet.Shapes.BuildFreeform(Microsoft.Office.Core.MsoEditingType.msoEditingAuto, dp.x, dp.y)
                    firstNode = False
                Else
                    pp.AddNodes(Microsoft.Office.Core.MsoSegmentType.msoSegmentLine, Microsoft.Office.Core.MsoEditingType.msoEditingAuto, dp.x, dp.y)
                End If
            Next
            ' Closing the polygon repeats node 0 at the end, which requires at least one node.
            If closed And Not firstNode Then
                dp = nodes(0)
                dp = Me.transform(dp)
                pp.AddNodes(Microsoft.Office.Core.MsoSegmentType.msoSegmentLine, Microsoft.Office.Core.MsoEditingType.msoEditingAuto, dp.x, dp.y)
            End If
            '--- Zu einem Shape umwandeln
            drawPoly = pp.ConvertToShape
            ' ConvertToShape turns the built path into a shape. Pen, fill and name tracking then
            ' apply as for any other shape.
            Call Me.applyPen(drawPoly)
            Call Me.applyFill(drawPoly)
            Call setName(drawPoly)
        Else
            Exit Function
        End If

    End Function


    '--- Text zeichnen - mit alignment
    Public Function drawText(x1 As Single, y1 As Single, myText As String, _
                             Optional tAlign As e_miroVikAlign = e_miroVikAlign.miroVikAlign_midpoint, _
                             Optional filled As Boolean = False, _
                             Optional transformCoordinates As Boolean = True, _
                             Optional orientation As Microsoft.Office.Core.MsoTextOrientation = Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, _
                             Optional fontColorOverwrite As Object = Nothing, _
                             Optional rotation As Single = 0) As Boolean
        Dim myShape As Excel.Shape
        Dim l01 As New c_point
        Dim nn_xl_Version As String
        Dim nn_xl As Long
        Dim nn_int As Integer

        l01.xy(x1, y1)

        If Me.destinationRange Is Nothing Then
            drawText = False
            Exit Function
        Else
            ' After transform, (x1,y1) is the point the alignment flags refer to. The label is
            ' first created with its top-left corner there and shifted further down in the method.
            If transformCoordinates Then
                l01 = Me.transform(l01)
            End If

            '--- Version prüfen
            On Error Resume Next
            nn_xl_Version = "11.0"
            ' Reads the Excel version through worksheet, workbook and application, keeping "11.0"
            ' if that read fails. Only the number before the dot is used, so "14.0" gives 14.
            nn_xl_Version = Me.RefSheet.Parent.Application.version       'app.version: 11.0 = Excel 2003
            nn_int = InStr(1, nn_xl_Version, ".")
            If nn_int > 0 Then
                nn_xl = Val(Left(nn_xl_Version, nn_int - 1))
            Else
                nn_xl = Val(nn_xl_Version)
            End If
            '--- 12=2007	14=2010
            On Error GoTo 0
            Select Case nn_xl
                    '--- nur die Varianten von 2007 auf, sonst geht verzerrung teils total schief!
                Case Is >= 12
                    ' From major version 12 on, the label starts 10 pt wide and grows with its
                    ' text without word wrap. It gets bottom vertical alignment, the requested
                    ' rotation and no outline. Errors in these settings are skipped.
                    On Error Resume Next
                    myShape = RefSheet.Shapes.AddLabel(orientation, l01.x, l01.y, 10, 0)
                    myShape.TextFrame.AutoSize = True
                    '--- keinen Wort Umbruch bei zusätzlichem Canvas-Teilen
                    myShape.TextFrame2.WordWrap = Microsoft.Office.Core.MsoTriState.msoFalse
                    myShape.TextFrame2.AutoSize = Microsoft.Office.Core.MsoAutoSize.msoAutoSizeShapeToFitText
                    myShape.TextFrame.VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    myShape.Rotation = rotation
                    myShape.Line.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
                    On Error GoTo 0

                Case Else
                    ' Older versions get a zero-sized autosizing label with bottom alignment and
                    ' the requested rotation.
                    On Error Resume Next
                    myShape = RefSheet.Shapes.AddLabel(orientation, l01.x, l01.y, 0, 0)
                    myShape.TextFrame.VerticalAlignment = Excel.XlVAlign.xlVAlignBottom
                    myShape.TextFrame.AutoSize = True
                    myShape.Rotation = rotation
                    On Error GoTo 0
            End Select

            '--- Text
            myShape.TextFrame.Characters().Text = myText
            myShape.TextFrame.Characters().Font.Name = Me.font.name
            myShape.TextFrame.Characters().Font.Size = Me.font.size
            myShape.TextFrame.Characters().Font.Bold = Me.font.bold
            ' fontColorOverwrite replaces font.color for this label only.
            If IsNothing(fontColorOverwrite) Then
                myShape.TextFrame.Characters().Font.Color = Me.font.color      'Fontfarbe = Standardfarbe = Anwendungsfarbe
            Else
                myShape.TextFrame.Characters().Font.Color = fontColorOverwrite
            End If

            '--- Text ausrichten
            '--- MS-Fehler bei Space Footer
            On Error Resume Next
            ' The horizontal shift leaves the anchor at the label's left edge, centre or right
            ' edge. Example: a 40 x 12 pt label created at (100,50) with right and bottom
            ' alignment ends with left 60 and top 38.
            If tAlign And e_miroVikAlign.miroVikAlign_left Then
                '--- kein Verschub
            ElseIf (tAlign And e_miroVikAlign.miroVikAlign_hcenter) <> 0 Or (tAlign And e_miroVikAlign.miroVikAlign_midpoint) <> 0 Then
                '--- hcenter-Shift
                myShape.Left = myShape.Left - myShape.Width / 2
            ElseIf tAlign And e_miroVikAlign.miroVikAlign_right Then
                myShape.Left = myShape.Left - myShape.Width
            End If

            ' The vertical shift works the same way: top leaves the anchor at the upper edge,
            ' vcenter or midpoint at the middle, and bottom at the lower edge, so bottom-aligned
            ' text sits above the point.
            If tAlign And e_miroVikAlign.miroVikAlign_top Then
                '--- kein Verschub
            ElseIf (tAlign And e_miroVikAlign.miroVikAlign_vcenter) <> 0 Or (tAlign And e_miroVikAlign.miroVikAlign_midpoint) <> 0 Then
                '--- vcenter-Shift
                myShape.Top = myShape.Top - myShape.Height / 2
            ElseIf tAlign And e_miroVikAlign.miroVikAlign_bottom Then
                myShape.Top = myShape.Top - myShape.Height
            End If
            On Error GoTo 0

            '--- Füllung (Farbe)
            If filled Then
                ' A filled label gets an opaque solid background in scheme colour 65.
                ' drawDimensionLine asks for this by default.
                myShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoTrue
                myShape.Fill.Solid()
                myShape.Fill.Transparency = 0
                myShape.Fill.ForeColor.SchemeColor = 65
            Else
                myShape.Fill.Visible = Microsoft.Office.Core.MsoTriState.msoFalse
            End If

            Call setName(myShape)
            drawText = True
        End If
    End Function

    '--- Bemaßungslinie zeichnen ---
    Public Function drawDimensionLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, _
            Optional myText As String = "", _
            Optional d As Single = 0, _
            Optional dType As e_miroVikDimLineType = e_miroVikDimLineType.aligned, _
            Optional textFilled As Boolean = True, _
            Optional lineWeight As Single = 1) As Boolean
        Dim myShape As Excel.Shape
        Dim l01, l02, l03, l04, l_S As New c_point
        Dim dL As Single
        Dim oriL As Long

        If Me.destinationRange Is Nothing Then
            drawDimensionLine = False
            Exit Function
        Else
            '--- Vektorieren *****************************************************************
            Select Case dType
                ' l_S first holds the measuring direction: the vector between the two points, or
                ' the x or y axis. nVect then turns it into the unit normal (y, -x), so (1,0)
                ' becomes (0,-1).
                Case e_miroVikDimLineType.aligned
                    l_S.xy(x2 - x1, y2 - y1)
                Case e_miroVikDimLineType.horizontal
                    l_S.xy(1, 0)
                Case e_miroVikDimLineType.vertical
                    l_S.xy(0, 1)
            End Select
            l_S = nVect(l_S)

            '--- Verschieben *****************************************************************
            l01.xy(x1, y1)
            l02.xy(x2, y2)
            ' The offsets are applied in sheet points after transform, so d is in paper mm
            ' whatever the scale. Subtracting d times the normal moves a horizontal dimension d mm
            ' down and a vertical one d mm to the left.
            l03 = Me.transform(l01)
            l04 = Me.transform(l02)
            '--- Pfeilmittelpunkte ---
            l03.xy(l03.x - Me.mmToPt(d) * l_S.x, _
                   l03.y - Me.mmToPt(d) * l_S.y)
            l04.xy(l04.x - Me.mmToPt(d) * l_S.x, _
                   l04.y - Me.mmToPt(d) * l_S.y)

            Select Case dType
                Case e_miroVikDimLineType.horizontal
                    ' Horizontal and vertical types snap the second end to the first end's y or x.
                    ' The line stays parallel to its axis even when the points differ in the other
                    ' coordinate.
                    l04.y = l03.y
                Case e_miroVikDimLineType.vertical
                    l04.x = l03.x
                Case e_miroVikDimLineType.aligned

            End Select

            '--- Zeichnet die Linie ***************************************************************
            myShape = RefSheet.Shapes.AddLine(l03.x, l03.y, _
                                              l04.x, l04.y)
            myShape.Line.ForeColor.RGB = Me.pen.color
            myShape.Line.DashStyle = Me.pen.dashStyle
            ' lineWeight is a Single, so IsNothing on it is false and the given weight is always
            ' used; the pen weight does not apply here.
            If IsNothing(lineWeight) Then
                myShape.Line.Weight = 0.5
            Else
                myShape.Line.Weight = lineWeight
            End If
            myShape.Line.Style = Microsoft.Office.Core.MsoLineStyle.msoLineSingle
            ' Both ends of the dimension line get long, narrow triangle arrowheads.
            myShape.Line.BeginArrowheadLength = Microsoft.Office.Core.MsoArrowheadLength.msoArrowheadLong
            myShape.Line.BeginArrowheadWidth = Microsoft.Office.Core.MsoArrowheadWidth.msoArrowheadNarrow
            myShape.Line.BeginArrowheadStyle = Microsoft.Office.Core.MsoArrowheadStyle.msoArrowheadTriangle
            myShape.Line.EndArrowheadLength = Microsoft.Office.Core.MsoArrowheadLength.msoArrowheadLong
            myShape.Line.EndArrowheadWidth = Microsoft.Office.Core.MsoArrowheadWidth.msoArrowheadNarrow
            myShape.Line.EndArrowheadStyle = Microsoft.Office.Core.MsoArrowheadStyle.msoArrowheadTriangle
            Call setName(myShape)
            '--- Bezugshinweise in grau
            myShape = RefSheet.Shapes.AddLine(l03.x + Me.mmToPt(d) * 0.7 * l_S.x, _
                                              l03.y + Me.mmToPt(d) * 0.7 * l_S.y, _
                                              l03.x - Me.mmToPt(d) * 0.3 * l_S.x, _
                                              l03.y - Me.mmToPt(d) * 0.3 * l_S.y)
            ' Grey extension lines run along the normal from 0.7 d back toward the measured point
            ' to 0.3 d beyond the dimension line. Each therefore stops 0.3 d short of the object.
            myShape.Line.ForeColor.RGB = RGB(150, 150, 150)
            Call setName(myShape)
            myShape = RefSheet.Shapes.AddLine(l04.x + Me.mmToPt(d) * 0.7 * l_S.x, _
                                              l04.y + Me.mmToPt(d) * 0.7 * l_S.y, _
                                              l04.x - Me.mmToPt(d) * 0.3 * l_S.x, _
                                              l04.y - Me.mmToPt(d) * 0.3 * l_S.y)
            myShape.Line.ForeColor.RGB = RGB(150, 150, 150)
            Call setName(myShape)

            '--- Zeichnet die Bemaßung ***************************************************************
            If myText = "" Then
                '--- Bemaßung suchen - wenn Leer
                Select Case dType
                    Case e_miroVikDimLineType.aligned
                        ' Without a caption, the length is measured in canvas units from the
                        ' untransformed points: the full distance for aligned, or the absolute x
                        ' or y difference. Example: (0,0) to (3,4) aligned gives "5.00".
                        dL = Math.Sqrt((l02.x - l01.x) ^ 2 + (l02.y - l01.y) ^ 2)
                        ' oriL is passed to drawText as the text orientation. It stays 0 when a
                        ' caption was supplied.
                        oriL = 1
                    Case e_miroVikDimLineType.horizontal
                        dL = Math.Abs(l02.x - l01.x)
                        oriL = 1
                    Case e_miroVikDimLineType.vertical
                        dL = Math.Abs(l02.y - l01.y)
                        oriL = 2
                End Select
                myText = Format(dL, NUMBERFORMAT_1)
            End If

            On Error Resume Next
            '--- Neu in 2010-19-1
            drawDimensionLine = Me.drawText((l03.x + l04.x) / 2, (l03.y + l04.y) / 2 + IIf(textFilled, 0, -Me.mmToPt(1)), myText, e_miroVikAlign.miroVikAlign_midpoint, textFilled, False, oriL)
            ' Any error from the first attempt leads to a second attempt with drawText's default
            ' horizontal orientation.
            If Err.Number <> 0 Then
                '--- Fallback: Zeichnung
                '--- Neu in 2010-19-1
                drawDimensionLine = Me.drawText((l03.x + l04.x) / 2, (l03.y + l04.y) / 2 + IIf(textFilled, 0, -Me.mmToPt(1)), myText, e_miroVikAlign.miroVikAlign_midpoint, textFilled, False)
            End If
            On Error GoTo 0
        End If
    End Function

    ''' <summary>
    ''' Formats a ratio. A value below 1 but not 0 is shown as an enlargement, so 0.5 gives
    ''' "2.00:1". Other values are shown as a reduction, so 50 gives "1:50.00".
    ''' </summary>
    Private Function MText(M As Single) As String
        '--- Rückfuhr als Text
        MText = ""

        If M < 1 And M <> 0 Then
            MText = Format(1 / M, "0.00") & ":1"
        Else
            MText = "1:" & Format(M, "0.00")
        End If
    End Function

    '--- Maßstab (optimiert) als Text ins Referenzgebiet schreiben (untenrechts) ---
    Public Function drawScale(Optional factor As Single = 1, Optional drawRulerLength As Object = Nothing, Optional drawRulerTicks As Object = Nothing) As Boolean
        ' Writes the scale text at the bottom-right corner of the range and can add a ruler above
        ' it.
        Dim myShape As Excel.Shape
        Dim p01, p02 As New c_point
        Dim w_Shape, h_Shape As Single
        Dim l_Text As String
        Dim cd_i As Integer

        If Me.destinationRange Is Nothing Then
            drawScale = False
            Exit Function
        Else
            ' p01 is the bottom-right corner of the range in sheet points.
            p01.x = Me.RefRect.x + Me.RefRect.w
            p01.y = Me.RefRect.y + Me.RefRect.h

            '--- Text suchen ---
            l_Text = String.Empty
            Dim scale_x, scale_y As Single          'mm
            ' The ratios are rounded to two decimals before they are compared, so tiny
            ' floating-point differences still print a single "M" value.
            scale_x = Math.Round(1 / Me.p_canvasScaleX / ptToMm(1) * factor, 2)
            scale_y = Math.Round(1 / Me.p_canvasScaleY / ptToMm(1) * factor, 2)

            ' Equal ratios give text such as "M 1:50.00"; unequal ones give "Mx 1:50.00, My
            ' 1:20.00".
            If scale_x = scale_y Then
                If Me.p_canvasScaleX <> 0 Then
                    l_Text = "M " & MText(scale_x)
                End If
            Else
                If Me.p_canvasScaleX <> 0 Then
                    l_Text = "Mx " & MText(scale_x)
                End If
                If Me.p_canvasScaleY <> 0 Then
                    l_Text = l_Text & ", My " & MText(scale_y)
                End If
            End If

            '--- änderung 20140416
            myShape = RefSheet.Shapes.AddLabel(Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, Me.RefRect.x, p01.y - 20, 0, 0)
            myShape.TextFrame.Characters().Text = l_Text
            myShape.TextFrame.AutoSize = True
            w_Shape = myShape.Width
            h_Shape = myShape.Height
            ' After autosizing, the label is moved so that its bottom-right corner touches the
            ' corner of the range.
            myShape.Left = p01.x - w_Shape
            myShape.Top = p01.y - h_Shape
            '--- Schriftname ändern
            myShape.TextFrame.Characters().Font.Name = "Tahoma"
            Call setName(myShape)

            '--- Optional  änderung 20140416
            '--- Maßstablinie ab unterer rechten Ecke aufwärts zeichnen
            If Not IsNothing(drawRulerLength) Then
                ' drawRulerLength is in canvas units. The ruler starts at the label's left edge,
                ' 1.2 label heights above the bottom, and is converted back to canvas units so
                ' that drawLine can transform it again.
                If drawRulerLength > 0 Then
                    '--- newlocation for Line
                    p01.x = p01.x - w_Shape
                    p01.y = p01.y - h_Shape * 1.2
                    p02 = Me.backTransform(p01)
                    ' Tick spacing defaults to a tenth of the length, giving 11 ticks from 0 to
                    ' the full length. For each tick, the main line is redrawn from the start to
                    ' that tick, so those segments overlap, and a 1 mm tick is drawn upward.
                    If IsNothing(drawRulerTicks) Then
                        drawRulerTicks = drawRulerLength / 10
                    End If
                    '--- zeichnen
                    For cd_i = 0 To Int(drawRulerLength / drawRulerTicks)
                        '--- Hauptlinie
                        Call Me.drawLine(p02.x, p02.y, p02.x + cd_i * drawRulerTicks, p02.y)
                        '--- Strich
                        Call Me.drawLine(p02.x + cd_i * drawRulerTicks, p02.y, p02.x + cd_i * drawRulerTicks, p02.y - Me.mmToUser_Y(1))
                    Next
                End If
            End If

            drawScale = True
        End If
    End Function


    '--- Querschnitt zeichnend ---
    Public Function drawXS(b As Single, h As Single, Optional matName As String = "", Optional alpha As Single = 0, Optional drawDimensions As Boolean = False) As Boolean
        Dim f As Single, mVect, dx_f, dy_f As Single

        '--- mvect ausrechnen (neue diagonale)
        If alpha <> 0 Then
            dx_f = b * Math.Cos(alpha * PI / 180) + h * Math.Sin(alpha * PI / 180)
            dy_f = h * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180)
        End If

        '--- Canvas setzen
        Me.pen.color = RGB(150, 150, 150)
        ' A border of 3 mm on every side; both fit flags keep the section undistorted. Without
        ' rotation, the canvas is exactly b by h.
        If alpha = 0 Then
            Call Me.setBorder(3, 3, 3, 3)
            Me.setCanvas(e_miroVikFit.fitWidth Or e_miroVikFit.fitHeight, 0, 0, b, h)
        Else
            ' alpha is negated here, so every later formula, including the angle label, uses the
            ' negative value. The rectangle's corners are (0,0), (b cos, b sin), (b cos - h sin, b
            ' sin + h cos) and (-h sin, h cos) for this negated angle.
            alpha = -alpha
            Call Me.setBorder(3, 3, 3, 3)
            Me.setCanvas(e_miroVikFit.fitWidth Or e_miroVikFit.fitHeight, _
                -h * Math.Sin(alpha * PI / 180), _
                0, _
                -h * Math.Sin(alpha * PI / 180) + b * Math.Cos(alpha * PI / 180), _
                h * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180))
        End If

        ' An empty name, or one starting with C, draws both diagonals. A name starting with GL
        ' draws horizontal lines every 4 units. Any other name draws no hatching. Trim and UCase
        ' make the test ignore leading blanks and letter case.
        If matName = "" Or UCase(Left(Trim(matName), 1)) = "C" Then
            '--- Holzquerschnitt
            If alpha = 0 Then
                Me.drawLine(0, 0, b, h)
                Me.drawLine(0, h, b, 0)
            Else
                Me.drawLine(0, 0, _
                            -h * Math.Sin(alpha * PI / 180) + b * Math.Cos(alpha * PI / 180), _
                            h * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180))
                Me.drawLine(-h * Math.Sin(alpha * PI / 180), h * Math.Cos(alpha * PI / 180), _
                          b * Math.Cos(alpha * PI / 180), b * Math.Sin(alpha * PI / 180))
            End If
        ElseIf UCase(Left(Trim(matName), 2)) = "GL" Then
            '--- Brettschichtholz-Querschnitt
            Dim i As Integer
            ' Draws lines at y = 0, 4, 8 and so on up to Int(h/4) * 4, so h = 10 gives lines at 0,
            ' 4 and 8.
            For i = 0 To Int(h / 4)
                If alpha = 0 Then
                    Me.drawLine(0, 4 * i, b, 4 * i)
                Else
                    '--- Vorsicht Formel noch nicht überprüft
                    Me.drawLine(-(4 * i * Math.Sin(alpha * PI / 180)), _
                                 4 * i * Math.Cos(alpha * PI / 180), _
                                -(4 * i * Math.Sin(alpha * PI / 180)) + b * Math.Cos(alpha * PI / 180), _
                                 4 * i * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180))
                End If
            Next i
        End If

        '--- Querschnitt
        '--- draw DimensionLine (h, b)
        Me.font.size = 8
        '--- Querschnittslinien
        '--- Einfügen Querschnitt / Maßlinien
        If alpha = 0 Then
            ' Font size 8 and this grey colour remain in effect after the routine returns.
            Me.font.color = RGB(150, 150, 150)
            ' The material name runs upward from a point 1 mm, in canvas units, above the
            ' bottom-left corner of the unrotated section.
            Me.drawText(0, h - Me.mmToUser_Y(1), matName, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left, , , Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward)

            If drawDimensions Then
                Me.font.color = RGB(0, 0, 0)
                ' The width is dimensioned 5 mm below the bottom edge and the height 5 mm left of
                ' the left edge, with lengths computed by drawDimensionLine.
                Call drawDimensionLine(0, h, b, h, , 5, e_miroVikDimLineType.horizontal)
                Call drawDimensionLine(0, 0, 0, h, , 5, e_miroVikDimLineType.vertical)
            End If
        Else
            Me.font.color = RGB(150, 150, 150)
            '--- Diagonalstrecke als Referenz
            Me.drawText(Me.mmToUser_Y(5), h * Math.Cos(alpha * PI / 180) - Me.mmToUser_Y(3), matName, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left, , , Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationUpward)

            If drawDimensions Then
                Me.font.color = RGB(0, 0, 0)
                ' The rotated sides get explicit captions: b and h rounded to whole numbers.
                Call drawDimensionLine(-h * Math.Sin(alpha * PI / 180), _
                                       h * Math.Cos(alpha * PI / 180), _
                                       -h * Math.Sin(alpha * PI / 180) + b * Math.Cos(alpha * PI / 180), _
                                       h * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180), _
                                       Format(b, "0"), _
                                       5, e_miroVikDimLineType.aligned)
                Call drawDimensionLine(0, 0, -h * Math.Sin(alpha * PI / 180), _
                                       h * Math.Cos(alpha * PI / 180), _
                                       Format(h, "0"), _
                                       5, e_miroVikDimLineType.aligned)
            End If

            '--- winkel abtragen
            Call Me.drawText(b * Math.Cos(alpha * PI / 180), b * Math.Sin(alpha * PI / 180), Format(-alpha, "0°"), e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left, , , Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal)

        End If

        '--- Querschnittshöhen / Winkel
        Me.pen.color = RGB(0, 0, 0)
        ' The outline is drawn in black without fill, and last, so it lies on top of the hatching
        ' and labels.
        Me.fill.visible = False

        If alpha = 0 Then
            Me.drawRect(0, 0, b, h)
        Else
            Me.drawLine(0, 0, b * Math.Cos(alpha * PI / 180), b * Math.Sin(alpha * PI / 180))
            Me.drawLine(b * Math.Cos(alpha * PI / 180), b * Math.Sin(alpha * PI / 180), _
                             -h * Math.Sin(alpha * PI / 180) + _
                                        b * Math.Cos(alpha * PI / 180), _
                             h * Math.Cos(alpha * PI / 180) + _
                                        b * Math.Sin(alpha * PI / 180))
            Me.drawLine(-h * Math.Sin(alpha * PI / 180) + b * Math.Cos(alpha * PI / 180), _
                         h * Math.Cos(alpha * PI / 180) + b * Math.Sin(alpha * PI / 180), _
                        -h * Math.Sin(alpha * PI / 180), h * Math.Cos(alpha * PI / 180))
            Me.drawLine(-h * Math.Sin(alpha * PI / 180), h * Math.Cos(alpha * PI / 180), _
                      0, 0)
        End If
        ' The pen is reset to a new default pen. Then every shape tracked since the previous group
        ' call, including any drawn before drawXS, becomes one group.
        Me.pen = New c_pen
        Me.group()

        drawXS = True
    End Function
    ''' <summary>
    ''' Draws a support triangle with its apex at (x,y) in canvas units; size_mm is converted with
    ''' the x scale. For orientation 0, the base corners lie 0.571 size left and right and 0.857
    ''' size below the apex, so size 10 gives (x - 5.71, y + 8.57) and (x + 5.71, y + 8.57).
    ''' orientation turns this figure in degrees. SupportPinned adds a line of length size at depth
    ''' size.
    ''' </summary>
    Public Function drawSupport(x As Single, y As Single, size_mm As Single, sType As e_miroVikSupportType, orientation As Single) As Boolean
        Dim mySize As Single
        Dim myNodes As New List(Of c_point)

        mySize = size_mm / Me.p_canvasScaleX * Me.mmToPt(1)

        myNodes.Add(New c_point(x - mySize * 0.571 * Math.Cos(orientation * PI / 180) + mySize * 0.857 * Math.Sin(orientation * PI / 180), y + mySize * 0.571 * Math.Sin(orientation * PI / 180) + mySize * 0.857 * Math.Cos(orientation * PI / 180)))
        myNodes.Add(New c_point(x, y))
        myNodes.Add(New c_point(x + mySize * 0.571 * Math.Cos(orientation * PI / 180) + mySize * 0.857 * Math.Sin(orientation * PI / 180), y - mySize * 0.571 * Math.Sin(orientation * PI / 180) + mySize * 0.857 * Math.Cos(orientation * PI / 180)))

        Me.drawPoly(myNodes.ToArray(), True)

        If sType = e_miroVikSupportType.SupportPinned Then
            '--- horizontal draw
            Me.drawLine(x - mySize / 2 * Math.Cos(orientation * PI / 180) + mySize * 1 * Math.Sin(orientation * PI / 180), _
                        y + mySize / 2 * Math.Sin(orientation * PI / 180) + mySize * 1 * Math.Cos(orientation * PI / 180), _
                        x + mySize / 2 * Math.Cos(orientation * PI / 180) + mySize * 1 * Math.Sin(orientation * PI / 180), _
                        y - mySize / 2 * Math.Sin(orientation * PI / 180) + mySize * 1 * Math.Cos(orientation * PI / 180))
        End If

        drawSupport = True
    End Function
    ''' <summary>
    ''' Draws a distributed load as a band offset by d from the member line (x1,y1) to (x2,y2), with
    ''' base and outer lines, an optional filled polygon, arrows and captions. q is the band height
    ''' at the start and q_right the height at the end when given, which produces a trapezoid. All
    ''' lengths are canvas units.
    ''' </summary>
    Public Function drawLoad(q As Single, x1 As Single, y1 As Single, _
                           x2 As Single, y2 As Single, d As Single, _
                           loadType As e_miroVikLoadType, _
                           Optional filled As Boolean = True, _
                           Optional q_right As Object = Nothing, _
                           Optional captionLeft As String = "", Optional captionRight As String = "")
        Dim lV As New c_point
        Dim q1 As Single
        Dim myLoad As List(Of c_point)

        '--- Lastvektor definieren
        Select Case loadType
            Case e_miroVikLoadType.selfWeight
                ' (0,-1) points up on the sheet, so self-weight and snow bands sit above the
                ' member with their arrows pointing down onto it.
                lV.xy(0, -1)
            Case e_miroVikLoadType.snow
                lV.xy(0, -1)
            Case e_miroVikLoadType.wind
                ' Wind acts perpendicular to the member. nVect of (dx,dy) is (dy,-dx) divided by
                ' the length, so a member running left to right gets (0,-1).
                lV.xy(x2 - x1, y2 - y1)
                lV = nVect(lV)
        End Select

        myLoad = New List(Of c_point)  'Was immer kommt, die Zeichnung ist gleich -> nur Zuordnung ändert sich
        ' q_right is an Object, so Nothing can mean "same as q"; when a value is given it is
        ' converted to Single.
        If IsNothing(q_right) Then
            q1 = q
        Else
            q1 = q_right
        End If

        Select Case loadType
            Case e_miroVikLoadType.snow
                ' Snow measures both base points from y2, so the band is level at the height of
                ' the end point and covers the horizontal projection from x1 to x2.
                myLoad.Add(New c_point(x1, y2 + d * lV.y))
                myLoad.Add(New c_point(x2, y2 + d * lV.y))
                myLoad.Add(New c_point(myLoad(1).x + (q1 * lV.x), myLoad(1).y + (q1 * lV.y)))
                myLoad.Add(New c_point(myLoad(0).x + (q * lV.x), myLoad(0).y + (q * lV.y)))

            Case Else
                ' Nodes 0 and 1 form the base near the member and nodes 2 and 3 the outer edge, so
                ' 0-1-2-3 traces the band once around. Example: q 5, d 2 and a member from (0,10)
                ' to (20,10) give (0,8), (20,8), (20,3) and (0,3).
                myLoad.Add(New c_point(x1 + d * lV.x, y1 + d * lV.y))
                myLoad.Add(New c_point(x2 + d * lV.x, y2 + d * lV.y))
                myLoad.Add(New c_point(myLoad(1).x + (q1 * lV.x), myLoad(1).y + (q1 * lV.y)))
                myLoad.Add(New c_point(myLoad(0).x + (q * lV.x), myLoad(0).y + (q * lV.y)))
        End Select

        If filled Then
            '--- Bezier -> Buildfreeform
            Me.drawPoly(myLoad.ToArray(), True)
        End If

        '--- append Caption Left, Right
        If captionLeft <> "" Then
            ' Captions sit at mid-height of each end edge. The left caption extends right from
            ' node 0, and the right caption ends at node 1.
            Me.drawText(myLoad(0).x, (myLoad(0).y + myLoad(3).y) / 2, captionLeft, e_miroVikAlign.miroVikAlign_vcenter Or e_miroVikAlign.miroVikAlign_left)
        End If
        If captionRight <> "" Then
            Me.drawText(myLoad(1).x, (myLoad(1).y + myLoad(2).y) / 2, captionRight, e_miroVikAlign.miroVikAlign_vcenter Or e_miroVikAlign.miroVikAlign_right)
        End If

        '---------------------------------------------------
        '--- Lastpfeile
        Me.drawLine(myLoad(0).x, myLoad(0).y, myLoad(1).x, myLoad(1).y)
        Me.drawLine(myLoad(3).x, myLoad(3).y, myLoad(2).x, myLoad(2).y)
        ' Arrows run from the outer edge to the base at both ends, with their heads touching the
        ' base line.
        Me.drawArrow(myLoad(3).x, myLoad(3).y, myLoad(0).x, myLoad(0).y, e_miroVikStandardArrowType.uniformLoadArrow)
        Me.drawArrow(myLoad(2).x, myLoad(2).y, myLoad(1).x, myLoad(1).y, e_miroVikStandardArrowType.uniformLoadArrow)

    End Function
#Region "Zusatzfunktionen Lastfall-Einbau"
    '--- make miroVik cleaner
    Public Function drawLoad2(q_mm As Single, x1 As Single, y1 As Single, _
                           x2 As Single, y2 As Single, d_mm As Single, _
                           loadType As e_miroVikLoadType, _
                           Optional filled As Boolean = True, _
                           Optional q_right_mm As Object = Nothing, _
                           Optional captionLeft As String = "", Optional captionRight As String = "", _
                           Optional ByRef xText As Single = 0, Optional ByRef yText As Single = 0)
        Dim lV As New c_point
        Dim q1 As Single
        Dim d As Single
        Dim q As Single
        Dim q_right As Single
        Dim myLoad As List(Of c_point)

        '--- Lastvektor definieren
        Select Case loadType
            ' Unlike drawLoad, q, d and q_right arrive in paper mm and are converted with the y
            ' scale for every load type. A missing q_right_mm converts to 0, but that value is
            ' then not used.
            Case e_miroVikLoadType.selfWeight
                lV.xy(0, -1)
                d = Me.mmToUser_Y(d_mm)
                q = Me.mmToUser_Y(q_mm)
                q_right = Me.mmToUser_Y(q_right_mm)

            Case e_miroVikLoadType.snow
                lV.xy(0, -1)
                d = Me.mmToUser_Y(d_mm)
                q = Me.mmToUser_Y(q_mm)
                q_right = Me.mmToUser_Y(q_right_mm)

            Case e_miroVikLoadType.wind
                lV.xy(x2 - x1, y2 - y1)
                lV = nVect(lV)
                d = mmToUser_Y(d_mm)
                q = mmToUser_Y(q_mm)
                q_right = mmToUser_Y(q_right_mm)
        End Select

        myLoad = New List(Of c_point)  'Was immer kommt, die Zeichnung ist gleich -> nur Zuordnung ändert sich
        If IsNothing(q_right_mm) Then
            q1 = q
        Else
            q1 = q_right
        End If

        Select Case loadType
            Case e_miroVikLoadType.snow
                ' Snow here also shifts x by d times lV.x. That is 0 for the (0,-1) vector, so the
                ' points match those of drawLoad.
                myLoad.Add(New c_point(x1 + d * lV.x, y2 + d * lV.y))
                myLoad.Add(New c_point(x2 + d * lV.x, y2 + d * lV.y))
                myLoad.Add(New c_point(myLoad(1).x + (q1 * lV.x), myLoad(1).y + (q1 * lV.y)))
                myLoad.Add(New c_point(myLoad(0).x + (q * lV.x), myLoad(0).y + (q * lV.y)))

            Case Else
                myLoad.Add(New c_point(x1 + d * lV.x, y1 + d * lV.y))
                myLoad.Add(New c_point(x2 + d * lV.x, y2 + d * lV.y))
                myLoad.Add(New c_point(myLoad(1).x + (q1 * lV.x), myLoad(1).y + (q1 * lV.y)))
                myLoad.Add(New c_point(myLoad(0).x + (q * lV.x), myLoad(0).y + (q * lV.y)))
        End Select

        If filled Then
            '--- Bezier -> Buildfreeform
            Me.drawPoly(myLoad.ToArray(), True)
        End If

        '--- append Caption Left, Right
        If captionRight <> "" Then
            ' xText and yText return the caption anchor. The left caption is handled last, so when
            ' both captions are given the left anchor is reported.
            Me.drawText(myLoad(1).x, (myLoad(1).y + myLoad(2).y) / 2, captionRight, e_miroVikAlign.miroVikAlign_vcenter Or e_miroVikAlign.miroVikAlign_right)
            xText = myLoad(1).x
            yText = (myLoad(1).y + myLoad(2).y) / 2
        End If
        If captionLeft <> "" Then
            Me.drawText(myLoad(0).x, (myLoad(0).y + myLoad(3).y) / 2, captionLeft, e_miroVikAlign.miroVikAlign_vcenter Or e_miroVikAlign.miroVikAlign_left)
            xText = myLoad(0).x
            yText = (myLoad(0).y + myLoad(3).y) / 2
        End If

        '---------------------------------------------------
        '--- Lastpfeile
        Me.drawLine(myLoad(0).x, myLoad(0).y, myLoad(1).x, myLoad(1).y)
        Me.drawLine(myLoad(3).x, myLoad(3).y, myLoad(2).x, myLoad(2).y)
        Me.drawArrow(myLoad(3).x, myLoad(3).y, myLoad(0).x, myLoad(0).y, e_miroVikStandardArrowType.uniformLoadArrow)
        Me.drawArrow(myLoad(2).x, myLoad(2).y, myLoad(1).x, myLoad(1).y, e_miroVikStandardArrowType.uniformLoadArrow)

    End Function


    ''' <summary>
    ''' Draws a point-load arrow of length FDraw in canvas units, with an optional label. The
    ''' direction (dirX, dirY) is normalised by eVect, and the arrow points along (-dirX, dirY) in
    ''' canvas units. So (0,1) points down on the sheet and (1,0) points left.
    ''' </summary>
    Public Function drawSingleLoad(FDraw As Single, FText As String, _
                                    x1 As Single, y1 As Single, _
                                    dirX As Single, dirY As Single, _
                                    loadType As e_miroVikLoadType, _
                                    arrowSize_mm As Single, _
                            Optional xyIsArrowpoint As Boolean = False)
        Dim p01 As New c_point

        p01.x = dirX
        p01.y = dirY
        p01 = eVect(p01)

        ' With xyIsArrowpoint, the arrow starts at (x1,y1) and its head lies FDraw further on.
        ' Otherwise the arrow ends with its head on (x1,y1).
        If xyIsArrowpoint Then
            Me.drawArrow(x1, y1, _
                         x1 - p01.x * FDraw, y1 + p01.y * FDraw, _
                         e_miroVikStandardArrowType.singleLoadArrow, , 1, 2)
        Else
            '--- xy are point of attack of arrow !
            Me.drawArrow(x1 + p01.x * FDraw, y1 - p01.y * FDraw, _
                                 x1, y1, _
                                 e_miroVikStandardArrowType.singleLoadArrow, , 1, 2)
        End If

        ' In both cases, the label sits at the arrow end away from (x1,y1). Three leading spaces
        ' keep the text clear of the line.
        If FText <> "" Then
            If xyIsArrowpoint Then
                Me.drawText(x1 - p01.x * FDraw, y1 + p01.y * FDraw, "   " & FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            Else
                '--- xy are point of attack of arrow !
                Me.drawText(x1 + p01.x * FDraw, _
                             y1 - p01.y * FDraw, _
                             "   " & FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            End If

        End If
    End Function
    '--- single Load 2: Dimensionieren mit Pfeilabstand
    Public Function drawSingleLoad2(FDraw_mm As Single, FText As String, _
                                    x1 As Single, y1 As Single, _
                                    dirX As Single, dirY As Single, _
                                    d_mm As Single, _
                                    loadType As e_miroVikLoadType, _
                                    arrowSize_mm As Single, _
                            Optional xyIsArrowpoint As Boolean = False, _
                            Optional weightOverwrite As Object = Nothing, _
                            Optional colorOverwrite As Object = Nothing)

        ' FDraw arrives in mm and is converted to canvas units with the y scale.
        Dim FDraw As Single = Me.mmToUser_Y(FDraw_mm)

        Dim p01 As New c_point

        p01.x = dirX
        p01.y = dirY
        p01 = eVect(p01)

        '--- get centerdistance of Arrows
        Dim dx As Single = Me.mmToUser_X(d_mm)
        ' dx and dy express the same gap d_mm in x and y canvas units. The arrow is pulled back
        ' from (x1,y1) by dx * dirX and dy * dirY, which equals d_mm only for a direction of unit
        ' length.
        Dim dy As Single = Me.mmToUser_Y(d_mm)

        ' Here the arrow points along +p01. With xyIsArrowpoint its head lies at the shifted
        ' point; otherwise its tail does.
        If xyIsArrowpoint Then
            '--- xy are tip of arrow !
            Me.drawArrow(x1 - p01.x * FDraw - dx * dirX, _
                         y1 - p01.y * FDraw - dy * dirY, _
                         x1 - dx * dirX, _
                         y1 - dy * dirY, _
                         e_miroVikStandardArrowType.singleLoadArrow, , 1, 2, _
                         weightOverwrite, colorOverwrite)
        Else
            '--- xy are point of attack of arrow !
            Me.drawArrow(x1 - dx * dirX, _
                         y1 - dy * dirY, _
                         x1 + p01.x * FDraw - dx * dirX, _
                         y1 + p01.y * FDraw - dy * dirY, _
                         e_miroVikStandardArrowType.singleLoadArrow, , 1, 2, _
                         weightOverwrite, colorOverwrite)
        End If

        '--- Ausrichtung text
        Dim oriText As Single
        ' Label rotation in degrees from atan(dirY / dirX): (1,1) gives 45, (-1,1) gives -45, and
        ' a vertical direction gives 90.
        If dirX <> 0 Then
            oriText = Math.Atan(dirY / dirX) * 180 / Math.PI
        Else
            oriText = 90
        End If

        '--- Darstellungstext
        If FText <> "" Then
            ' In both cases, the label starts at the arrow's tail.
            If xyIsArrowpoint Then
                Me.drawText(x1 - p01.x * FDraw - dx * dirX, _
                             y1 - p01.y * FDraw - dy * dirY, _
                             FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left, , , Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, , oriText)
            Else
                Me.drawText(x1 - dx * dirX, _
                             y1 - dy * dirY, _
                             FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left, , , Microsoft.Office.Core.MsoTextOrientation.msoTextOrientationHorizontal, , oriText)
            End If

        End If
    End Function

    Public Function drawSingleLoad3(FDraw_mm As Single, FText As String, _
                                    x1 As Single, y1 As Single, _
                                    dirX As Single, dirY As Single, _
                                    dx_mm As Single, _
                                    dy_mm As Single, _
                                    loadType As e_miroVikLoadType, _
                                    arrowSize_mm As Single, _
                            Optional xyIsArrowpoint As Boolean = False, _
                            Optional weightOverwrite As Object = Nothing, _
                            Optional colorOverwrite As Object = Nothing)

        Dim FDraw As Single = Me.mmToUser_Y(FDraw_mm)

        Dim p01 As New c_point

        p01.x = dirX
        p01.y = dirY
        p01 = eVect(p01)

        '--- get Distance orthogonal to Arrows
        Dim dx As Single = Me.mmToUser_X(dx_mm)
        ' dx_mm and dy_mm shift the arrow independently in x and y rather than along its
        ' direction, each converted with the scale of its own axis.
        Dim dy As Single = Me.mmToUser_Y(dy_mm)

        ' As in drawSingleLoad2, the arrow points along +p01.
        If xyIsArrowpoint Then
            '--- xy are tip of arrow !
            Me.drawArrow(x1 - p01.x * FDraw - dx, _
                         y1 - p01.y * FDraw - dy, _
                         x1 - dx, _
                         y1 - dy, _
                         e_miroVikStandardArrowType.singleLoadArrow, , 1, 2, _
                         weightOverwrite, colorOverwrite)
        Else
            '--- xy are point of attack of arrow !
            Me.drawArrow(x1 - dx, _
                         y1 - dy, _
                         x1 + p01.x * FDraw - dx, _
                         y1 + p01.y * FDraw - dy, _
                         e_miroVikStandardArrowType.singleLoadArrow, , 1, 2, _
                         weightOverwrite, colorOverwrite)
        End If

        ' The label positions use their own sign combinations of the FDraw and offset terms, and
        ' the text is padded with three spaces.
        If FText <> "" Then
            If xyIsArrowpoint Then
                Me.drawText(x1 + p01.x * FDraw + dx, _
                             y1 - p01.y * FDraw - dy, _
                             "   " & FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            Else
                Me.drawText(x1 - p01.x * FDraw + dx, _
                             y1 + p01.y * FDraw - dy, _
                             "   " & FText, e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            End If

        End If
    End Function

    ''' <summary>
    ''' Uses the same band geometry as drawLoad, with the equal height qDraw at both ends in canvas
    ''' units. Unfilled, it draws only the base and outer lines. The label goes at the middle of the
    ''' start edge, and the function returns nothing.
    ''' </summary>
    Public Function drawUniformLoad(qDraw As Single, qText As String, x1 As Single, y1 As Single, _
                           x2 As Single, y2 As Single, d As Single, _
                           loadType As e_miroVikLoadType, _
                           Optional filled As Boolean = True) As Object
        Dim lV As New c_point
        Dim myLoad() As c_point

        '--- Lastvektor definieren
        Select Case loadType
            Case e_miroVikLoadType.selfWeight
                lV.xy(0, -1)
            Case e_miroVikLoadType.snow
                lV.xy(0, -1)
            Case e_miroVikLoadType.wind
                lV.xy(x2 - x1, y2 - y1)
                lV = nVect(lV)
        End Select

        ' Four new points are created first, because xy is then called on each element.
        ReDim myLoad(3)  'Was immer kommt, die Zeichnung ist gleich -> nur Zuordnung ändert sich
        Dim i As Integer
        For i = 0 To 3
            myLoad(i) = New c_point
        Next i

        Select Case loadType
            Case e_miroVikLoadType.snow
                myLoad(0).xy(x1, y2 + d * lV.y)
                myLoad(1).xy(x2, y2 + d * lV.y)
                myLoad(2).xy(myLoad(1).x + qDraw * lV.x, myLoad(1).y + qDraw * lV.y)
                myLoad(3).xy(myLoad(0).x + qDraw * lV.x, myLoad(0).y + qDraw * lV.y)

            Case Else
                myLoad(0).xy(x1 + d * lV.x, y1 + d * lV.y)
                myLoad(1).xy(x2 + d * lV.x, y2 + d * lV.y)
                myLoad(2).xy(myLoad(1).x + qDraw * lV.x, myLoad(1).y + qDraw * lV.y)
                myLoad(3).xy(myLoad(0).x + qDraw * lV.x, myLoad(0).y + qDraw * lV.y)
        End Select

        If filled Then
            '--- Bezier -> Buildfreeform
            Call Me.drawPoly(myLoad, True)
        Else
            Call Me.drawLine(myLoad(0).x, myLoad(0).y, myLoad(1).x, myLoad(1).y)
            Call Me.drawLine(myLoad(3).x, myLoad(3).y, myLoad(2).x, myLoad(2).y)
        End If

        '---------------------------------------------------
        '--- Lastpfeile
        Call Me.drawArrow(myLoad(3).x, myLoad(3).y, myLoad(0).x, myLoad(0).y, e_miroVikStandardArrowType.uniformLoadArrow)
        Call Me.drawArrow(myLoad(2).x, myLoad(2).y, myLoad(1).x, myLoad(1).y, e_miroVikStandardArrowType.uniformLoadArrow)

        '--- änderung 20120327 -> Lastbeschriftung global
        If qText <> "" Then
            '--- Position manuell setzen
            Me.drawText((myLoad(0).x + myLoad(3).x) / 2, _
                         (myLoad(0).y + myLoad(3).y) / 2, _
                         qText, _
                         e_miroVikAlign.miroVikAlign_vcenter Or e_miroVikAlign.miroVikAlign_left)
        End If

    End Function

    '--- Eigenvektor
    Private Function eVect(vect As c_point) As c_point
        '--- Gibt Einheitsvektor zurück - berechnet Lastrichtungsvektor
        '--- Einfachste Option

        With vect
            ' The length is rounded to 4 decimals, and a zero vector yields (0,-1), so a missing
            ' direction defaults to up on the sheet. Example: (3,4) gives (0.6, 0.8).
            If Math.Round(Math.Sqrt(.x ^ 2 + .y ^ 2), 4) = 0 Then
                eVect = New c_point
                eVect.x = 0
                eVect.y = -1
            Else
                eVect = New c_point
                eVect.x = .x / Math.Sqrt(.x ^ 2 + .y ^ 2)
                eVect.y = .y / Math.Sqrt(.x ^ 2 + .y ^ 2)
            End If
        End With
    End Function
    ''' <summary>
    ''' Turns the unit vector by a right angle, so (x,y) becomes (y,-x). Because sheet y points
    ''' down, a left-to-right direction (1,0) gives (0,-1), which points up on the sheet.
    ''' </summary>
    Private Function nVect(dirVect As c_point) As c_point
        '--- Normalvektor zurückgeben
        Dim n01 As New c_point
        Dim p01 As c_point

        p01 = eVect(dirVect)

        n01.x = p01.y
        n01.y = -p01.x

        nVect = n01
    End Function
#End Region

    ''' <summary>
    ''' Draws a sloped rafter with supports, a dimension chain and scaled load bands, then groups
    ''' it. l holds segment lengths and g per-segment dead loads with the same bounds. n and s are
    ''' distributed loads, NE and SE point loads, and wD a load perpendicular to the rafter; al is
    ''' the slope in degrees. All parameters are ByRef but are only read.
    ''' </summary>
    Public Function drawRafter_1(ByRef l As Object, ByRef al As Single, ByRef g As Object, ByRef n As Single, ByRef NE As Single, ByRef s As Single, ByRef SE As Single, ByRef wD As Single)
        Dim myMiroVik As New c_MiroVik
        Dim u, v As Long
        Dim i As Integer
        Dim x, x0, h0, qA, qE, FCl, FCr, m_wert As Single
        Dim pPen, ppen1, ppen2 As c_pen
        Dim myFont As New c_font
        Dim myFill As New c_fill

        '--- Init ---
        x = 0

        For u = LBound(l, 1) To UBound(l, 1)
            ' x becomes the total horizontal length, and h0 = x tan(al) is the rise. For example,
            ' lengths 2 and 3 at 30 degrees give x 5 and h0 2.89.
            x = x + l(u)                            'Berechnung der Gesamtlänge
        Next u
        '--- x-y-Kreuz absolut
        h0 = x * Math.Tan(al * PI / 180)

        '--- Maßstab - messstab ---
        Me.setCanvas(e_miroVikFit.fitWidth Or e_miroVikFit.fitHeight, 0, 0, x, h0)
        ' The first setCanvas only fixes a scale so that mmToUser_Y can convert. The second
        ' extends the window upward, into negative y, by 1.2 times 23 mm to make room for the load
        ' bands above the rafter, and rescales.
        Me.setCanvas(e_miroVikFit.fitWidth Or e_miroVikFit.fitHeight, 0, -Me.mmToUser_Y(23) * 1.2, x, h0 + Me.mmToUser_Y(23) * 1.2)

        '--- Alpha einzeichnen ---
        '--- ppen1 = dasselbe in fett zeichnen
        '--- ppen2 = Standardstift zum Zurückschreiben
        ppen1 = New c_pen
        ppen2 = New c_pen
        ppen1.weight = 3
        Me.pen = ppen1

        ' The rafter runs from (0,h0) at the lower left to (x,0) at the upper right, since y grows
        ' downward. It is drawn with the heavier pen; ppen2 restores a default pen afterwards.
        Call Me.drawLine(0, h0, x, 0)
        ' The angle label starts 5 mm right of the end of the first segment, on the rafter line.
        ' In drawText, left wins over hcenter.
        Call Me.drawText(l(0) + Me.mmToUser_X(5), _
                     h0 - l(0) * Math.Tan(al * PI / 180), _
                     "α = " & Format(al, NUMBERFORMAT_1) & "°", _
                     e_miroVikAlign.miroVikAlign_left Or _
                     e_miroVikAlign.miroVikAlign_hcenter)
        Me.pen = ppen2

        '-- Auflager zeichnen ---
        myFont.size = 10
        myFont.bold = True
        Me.font = myFont
        i = 0
        ' A support goes at each inner joint, at the cumulative sums l(0), l(0) + l(1) and so on,
        ' excluding both ends. The supports are labelled A, B, C and so on, 5 mm below.
        For u = LBound(l, 1) + 1 To UBound(l, 1)
            x0 = 0
            For v = LBound(l, 1) To u - 1
                x0 = x0 + l(v)
            Next v
            Call Me.drawSupport(x0, h0 - x0 * Math.Tan(al * PI / 180), 5, e_miroVikSupportType.supportFixed, 0)
            Call Me.drawText(x0, h0 - x0 * Math.Tan(al * PI / 180) + Me.mmToUser_Y(5), _
                         Chr(65 + i), _
                         e_miroVikAlign.miroVikAlign_top)
            i = i + 1
        Next u
        '--- Font in Originalzustand zurückschreiben ---
        myFont.size = 8
        myFont.bold = False
        Me.font = myFont

        '--- Sprengwerkslinien ---
        '--- Maßkette
        Dim x1 As Single
        i = 0
        x0 = 0
        x1 = 0
        ' u runs one past UBound, so x1 reaches the total length. Each pass dimensions x0 to x1 at
        ' 7 mm below the rafter's lower end, skipping segments of zero length.
        For u = LBound(l, 1) + 1 To UBound(l, 1) + 1
            x0 = x1
            x1 = 0
            For v = LBound(l, 1) To u - 1
                x1 = x1 + l(v)
            Next v
            If x1 - x0 <> 0 Then Call Me.drawDimensionLine(x0, h0, x1, h0, , 7, e_miroVikDimLineType.horizontal)
            i = i + 1
        Next u


        '--- Maximale Höhe der Laste ---
        m_wert = 0
        ' m_wert is the largest distributed load, which is drawn 6 mm high; the others scale
        ' linearly, so g 1 and s 2 give 3 mm and 6 mm.
        If m_wert < n Then m_wert = n
        If m_wert < s Then m_wert = s
        If m_wert < wD Then m_wert = wD
        For u = LBound(g, 1) To UBound(g, 1)
            If m_wert < g(u) Then m_wert = g(u)
        Next u
        '--- Maximale Höhe der Einzellaste ---
        '--- einzellasten in deren repräsentativer höhe
        FCl = 0
        ' FCl is the largest point load, which is drawn 8 mm long.
        If FCl < SE Then FCl = SE
        If FCl < NE Then FCl = NE

        '--- einzeichnen ----
        myFill.foreColor = RGB(210, 210, 210)
        Me.fill = myFill

        i = 0
        x0 = 0
        x1 = 0
        ' Each segment with nonzero length and nonzero g gets a self-weight band 3 mm above its
        ' stretch of the rafter line. The label " g" marks the end of the last segment.
        For u = LBound(l, 1) To UBound(l, 1)
            x0 = x1
            x1 = 0
            For v = LBound(l, 1) To u
                x1 = x1 + l(v)
            Next v
            If l(u) <> 0 And g(u) <> 0 Then
                Call Me.drawLoad(g(u) / m_wert * Me.mmToUser_Y(6), x0, h0 - x0 * Math.Tan(al * PI / 180), x1, h0 - x1 * Math.Tan(al * PI / 180), Me.mmToUser_Y(3), e_miroVikLoadType.selfWeight)
                Me.font.color = RGB(55, 55, 55)
                If u = UBound(l, 1) Then
                    Me.drawText(x1, _
                                 h0 - x1 * Math.Tan(al * PI / 180), _
                                 " g", _
                                 e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
                End If
                Me.font.color = RGB(0, 0, 0)
            End If
            i = i + 1
        Next u

        If n <> 0 Then
            myFill.foreColor = RGB(255, 210, 210)
            Me.fill = myFill

            ' n and s are drawn as snow loads 10 mm and 17 mm above y 0, the top of the rafter,
            ' spanning 0 to x. Their point loads NE and SE hang at x 0 at the same heights,
            ' pointing down.
            Me.drawLoad(n / m_wert * Me.mmToUser_Y(6), 0, 0, x, 0, Me.mmToUser_Y(10), e_miroVikLoadType.snow)
            '--- font color
            Me.font.color = RGB(155, 55, 55)
            Me.drawText(x, -Me.mmToUser_Y(10), " n", e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            '--- Font in Originalzustand zurückschreiben
            Me.font.color = RGB(0, 0, 0)
        End If

        ' ppen1 is reused with weight 1 and the load colour for the arrow; the default pen returns
        ' afterwards.
        If NE <> 0 Then
            '--- change Pen
            ppen1.weight = 1
            ppen1.color = RGB(155, 55, 55)
            Me.pen = ppen1

            '--- font
            Me.font.color = RGB(155, 55, 55)
            Call Me.drawSingleLoad(NE / FCl * Me.mmToUser_Y(8), " N", 0, -1 * Me.mmToUser_Y(10), 0, 1, e_miroVikLoadType.snow, 4, False)
            '--- font
            Me.font.color = RGB(0, 0, 0)

            Me.pen = ppen2
        End If

        If s <> 0 Then
            myFill.foreColor = RGB(210, 210, 255)
            Me.fill = myFill

            Me.drawLoad(s / m_wert * Me.mmToUser_Y(6), 0, 0, x, 0, Me.mmToUser_Y(17), e_miroVikLoadType.snow)
            '--- font color
            Me.font.color = RGB(55, 55, 155)
            Me.drawText(x, -Me.mmToUser_Y(17), " s", e_miroVikAlign.miroVikAlign_bottom Or e_miroVikAlign.miroVikAlign_left)
            '--- Font in Originalzustand zurückschreiben
            Me.font.color = RGB(0, 0, 0)
        End If

        If SE <> 0 Then
            '--- change Pen
            ppen1.weight = 1
            ppen1.color = RGB(55, 55, 155)
            Me.pen = ppen1

            '--- font
            Me.font.color = RGB(55, 55, 155)
            Call Me.drawSingleLoad(SE / FCl * Me.mmToUser_Y(8), " S", 0, -Me.mmToUser_Y(17), 0, 1, e_miroVikLoadType.snow, 4, False)
            '--- font
            Me.font.color = RGB(0, 0, 0)

            Me.pen = ppen2
        End If

        If wD <> 0 Then
            myFill.foreColor = RGB(210, 255, 210)
            Me.fill = myFill

            ' Wind acts perpendicular to the rafter line from (0,h0) to (x,0), offset by 12 mm.
            Me.drawLoad(wD / m_wert * Me.mmToUser_Y(6), 0, h0, x, 0, Me.mmToUser_Y(12), e_miroVikLoadType.wind)
        End If

        '--- Group finalizing ---
        Me.group()
    End Function

    ''' <summary>
    ''' Draws a continuous beam: an optional left cantilever lCl, spans from the Double arrays ls,
    ''' qs, xs and Fs (which share bounds), and an optional right cantilever lCr. Each part can
    ''' carry a distributed load q and a point load F at distance x from the part's start; supports
    ''' and dimensions are added. Arrays that are not Double() are ignored.
    ''' </summary>
    Public Function drawGirder(lCl As Single, qCl As Single, xCl As Single, FCl As Single, ByRef ls As Object, ByRef qs As Object, ByRef xs As Object, ByRef Fs As Object, lCr As Single, qCr As Single, xCr As Single, FCr As Single)
        Dim ls_sum, qs_max, Fs_max As Single                 'Längen der Spannweitenarray + cantilever
        Dim qs_max_l, qs_max_r, Fs_max_l, Fs_max_r, hMin, cW As Single
        Dim i As Integer

        '--- Init
        ls_sum = lCl        'Spannweiten Summe


        '--- Maßstab bestimmen -- Breite, Höhe
        qs_max = 0
        ' qs_max and Fs_max scale all loads: a band for q is 5 hTr * q / qs_max high, and an arrow
        ' for F is 10 hTr * F / Fs_max long.
        If qs_max < qCl Then qs_max = qCl
        Fs_max = 0
        If Fs_max < FCl Then Fs_max = FCl
        '--- Maximale Lastzuganhöhe im Feld ---
        If TypeName(ls) = "Double()" Then
            For i = LBound(ls) To UBound(ls)
                ls_sum = ls_sum + CSng(ls(i))
                If qs_max < qs(i) Then qs_max = qs(i)
                If Fs_max < Fs(i) Then Fs_max = Fs(i)
            Next i
        End If

        '--- Maximale Lastzuganhöhe im Kragarm ---
        ls_sum = ls_sum + lCr
        If qs_max < qCr Then qs_max = qCr
        If Fs_max < FCr Then Fs_max = FCr


        ' A canvas height of 1 with both fit flags lets the smaller scale win. The width decides
        ' whenever the drawable width in points divided by ls_sum is below the drawable height.
        ' RefHeight then yields how many units of height are really available.
        Call Me.setCanvas(e_miroVikFit.fitWidth Or e_miroVikFit.fitHeight, 0, 0, ls_sum, 1)

        '--- NeigungsLINIE ---------------------------
        '--- Unterkante Trägersockeln
        '--- Trägerhöhen ermitteln !
        Dim rH = Me.RefHeight
        Dim hLinie As Single = rH * 0.9             '--- ptorientation auf auflagershöhe
        Dim hTr As Single = rH * 0.05               '--- trägerhöhe

        ' With rH of 100 units, hTr is 5 and hLinie becomes 0.9 rH - 4 hTr = 70. The beam
        ' rectangle spans 65 to 70, and the loads start 15 units above the line.
        hLinie = hLinie - 4 * hTr
        Call Me.drawRect(0, hLinie - hTr, ls_sum, hLinie)


        '--- Kragarm links ---
        Dim x, x0 As Single                 'Hilsvariablen für Auslesen der Spannweiten

        x0 = 0
        '--- Prüfen ob KR linker Kragarm !
        If lCl > 0 Then
            '--- Kragarmlänge
            Me.drawDimensionLine(0, hLinie, lCl, hLinie, Format(lCl, NUMBERFORMAT_1), 12)
            '--- Kragarmlast
            If qCl <> 0 And qs_max <> 0 Then
                ' The cantilever load band runs from 0 to lCl, offset 3 hTr above the line; its
                ' dimension is drawn 12 mm below.
                Call Me.drawLoad(qCl / qs_max * 5 * hTr, 0, hLinie, lCl, hLinie, 3 * hTr, e_miroVikLoadType.selfWeight)

            End If
            '--- Knotenlast
            If Fs_max <> 0 Then
                ' The point-load arrow sits at xCl from the start and ends 3 hTr above the line.
                Me.drawArrow(0 + xCl, _
                               hLinie - 3 * hTr - 10 * hTr * FCl / Fs_max, _
                               0 + xCl, _
                               hLinie - 3 * hTr, _
                               e_miroVikStandardArrowType.singleLoadArrow)

            End If
            x0 = lCl
        End If

        '--- Stützstellen zeichnen -> Auflager, Lasten ... ---
        If TypeName(ls) = "Double()" Then
            Dim myLeftSupport As Boolean = True
            For i = LBound(ls) To UBound(ls)
                ' For each span: a dimension, a support at the span start, a band load, and a
                ' point load at xs(i) from the span start. The first span's start gets a bare
                ' triangle; later spans get the pinned symbol.
                x = ls(i)
                Dim qL As Single = qs(i)
                Dim xL As Single = xs(i)
                Dim qF As Single = Fs(i)
                '-- Bemaßung der Welsung
                Call Me.drawDimensionLine(x0, hLinie, x0 + x, hLinie, Format(x, NUMBERFORMAT_1), 12)

                '--- Auflager zeichnen
                '--- Overriden mit Triangle
                '--- 2017-09-18
                If myLeftSupport Then
                    Call Me.drawSupport(x0, hLinie, 10, e_miroVikSupportType.supportFixed, 0)
                    myLeftSupport = False
                Else
                    Call Me.drawSupport(x0, hLinie, 10, e_miroVikSupportType.SupportPinned, 0)
                End If

                '--- Zeichnung Feldlast
                If qL <> 0 And qs_max <> 0 Then
                    Call Me.drawLoad(qL / qs_max * 5 * hTr, x0, hLinie, x0 + x, hLinie, 3 * hTr, e_miroVikLoadType.selfWeight)

                End If
                '--- Knotenlast
                If Fs_max <> 0 Then
                    Call Me.drawArrow(x0 + xL, _
                                             hLinie - 3 * hTr - 10 * hTr * qF / Fs_max, _
                                             x0 + xL, _
                                             hLinie - 3 * hTr, _
                                             e_miroVikStandardArrowType.singleLoadArrow)

                End If

                x0 = x0 + x
            Next i
        End If

        '--- Feldlängenagabe schreiben
        If lCr > 0 Then
            ' x0 is now the end of the last span, or lCl when there are no spans. That is where
            ' the final pinned support is drawn, after the right cantilever.
            Call Me.drawDimensionLine(x0, hLinie, x0 + lCr, hLinie, Format(lCr, NUMBERFORMAT_1), 12)

            '--- Kragarmlast
            If qCr <> 0 And qs_max <> 0 Then
                Me.drawLoad(qCr / qs_max * 5 * hTr, x0, hLinie, x0 + lCr, hLinie, 3 * hTr, e_miroVikLoadType.selfWeight)

            End If
            '--- Knotenlast
            If Fs_max <> 0 Then
                Me.drawArrow(x0 + xCr, _
                               hLinie - 3 * hTr - 10 * hTr * FCr / Fs_max, _
                               x0 + xCr, _
                               hLinie - 3 * hTr, _
                               e_miroVikStandardArrowType.singleLoadArrow)

            End If
        End If

        '--- case 20100617  Was ist wenn Cr ohne last und lastfrei -> Zeichne Auflager ---
        '--- case 20170521  Auflagersicherung
        Me.drawSupport(x0, hLinie, 10, e_miroVikSupportType.SupportPinned, 0)

        x0 = x0 + lCr
    End Function

End Class
