' Builds a straight continuous beam, made of spans between supports plus optional free cantilevers
' at either end, solves its support moments with the three-moment method, and draws the system
' with its loads through the miroVik library. defineBeam (or addNode and addBeam) fills the nodes
' and beams containers, and addLC fills loadCases. The calls must then run in this order:
' assembleMatrixK (coefficient matrix plus the support-row table nodeIndexTable), invertMatrix,
' assembleMatricesLC (one load vector per load case) and solveMatricesLC. solveMatricesLC
' multiplies the inverse by each load vector and writes shear, moment, deflection and rotation at
' eleven points per beam, plus support reactions, into the load case. Every step shares the
' containers and the mtx/mtxInv fields held by the class.
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual exposes the public members to COM clients through a dual interface, and the ProgId lets
''' late-bound callers create the class by name with CreateObject.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("cylaTro.c_Dutr")>
<Guid("4DA5735F-A96B-4A6A-8EE9-EE5E22A58EAA")>
Public Class c_Dutr
    'internal constants
    Private Const noFit = 2
    Private Const fitWidth = 4
    Private Const fitHeight = 8
    Private Const supportFixed = 0
    Private Const SupportPinned = 1
    Private Const aligned = 0
    Private Const vertical = 1
    Private Const horizontal = 2
    Private Const selfWeight = 0
    Private Const snow = 1
    Private Const wind = 2
    'external constants
    Public Const wm_ltype_F = 0 'Punktlast
    Public Const wm_ltype_q = 1 'Gleichlast
    'Align properties of drawings
    Private Const miroVikAlign_bottom = 64 '  in   ref:   0100 0000
    Private Const miroVikAlign_hcenter = 4 '  in   ref:   0000 0100
    Private Const miroVikAlign_left = 2    '  in   ref:   0000 0010
    Private Const miroVikAlign_midpoint = 128 '   in   ref:   1000 0000  'in order to be able to write single alignment values this value is in the way lower than you would expect, though it acts like a byte-shift in relationship to the other constants
    Private Const miroVikAlign_right = 8   '  in   ref:   0000 1000
    Private Const miroVikAlign_top = 16    '  in   ref:   0001 0000
    Private Const miroVikAlign_vcenter = 32    '  in   ref:   0010 0000
    Private Const singleLoadArrow = 0
    Private Const uniformLoadArrow = 1

    ''' <summary>
    ''' Handed unchanged to c_sup.lcSup by lcSup.
    ''' </summary>
    Enum wmd_rule
        wmd_add = 0
        wmd_addif = 1
        wmd_or = 2
    End Enum

    Public Enum CDT_ErrorConstants
        ''' <summary>
        ''' Raised by verifySystem when the beam layout is not accepted.
        ''' </summary>
        CDT_ErrInvalidSystem = vbObjectError + 10101
    End Enum

    ''' <summary>
    ''' Nodes and beams are keyed by their number i, as given to addNode and addBeam. Calculations
    ''' walk beams in stored order and expect consecutive beams to share a node.
    ''' </summary>
    Public nodes 'collection of c_Node objects
    Public beams 'collection of c_Beam objects
    Public loadCases 'collection of c_LoadCase objects
    ''' <summary>
    ''' Maps each support node key to its row in the coefficient matrix and load vectors. Rebuilt by
    ''' refreshNodeIndexTable.
    ''' </summary>
    Private nodeIndexTable
    ''' <summary>
    ''' Three-moment coefficient matrix from assembleMatrixK, with rows and columns 0..FIELDS.
    ''' </summary>
    Private mtx(,) As Double
    ''' <summary>
    ''' Inverse of mtx from invertMatrix, read by solveMatricesLC through getMtxInv.
    ''' </summary>
    Private mtxInv(,) As Double
    ''' <summary>
    ''' Lays nodes along the x axis with cumulative lengths: cl is the left cantilever, ls one span
    ''' length or an array of them, cr the right cantilever. Example: cl = 1.5, ls = {4, 5}, cr = 2
    ''' gives nodes 1..5 at 0 (free), 1.5, 5.5, 10.5 and 12.5 (free), joined by beams 1..4.
    ''' </summary>
    Public Sub defineBeam(cl As Double, ls As Object, cr As Double)
        Dim n As Object, beamIndex As Integer, L As Double, i As Integer
        n = CreateObject("CylaTro.c_Node")
        beamIndex = 0
        L = 0#
        If cl > 0 Then
            beamIndex = beamIndex + 1
            addNode(beamIndex, 0, 0, False)
            L = L + cl
            beamIndex = beamIndex + 1
            addNode(beamIndex, L, 0, True)
        End If
        ' Without a left cantilever, the beam starts directly on a support at x = 0.
        If beamIndex = 0 Then
            beamIndex = beamIndex + 1
            addNode(beamIndex, 0, 0, True)
        End If
        Dim li
        ' Each entry of an array adds one span ending on a new support; a single number adds one
        ' span.
        If IsArray(ls) Then 'there are multiple supports in the beam
            For Each li In ls
                L = L + li
                beamIndex = beamIndex + 1
                addNode(beamIndex, L, 0, True)
            Next
        Else
            L = L + ls
            beamIndex = beamIndex + 1
            addNode(beamIndex, L, 0, True)
        End If
        If cr > 0 Then
            L = L + cr
            beamIndex = beamIndex + 1
            addNode(beamIndex, L, 0, False)
        End If
        ' Beam i joins node i to node i + 1, so n nodes give n - 1 beams.
        For i = 1 To beamIndex - 1
            addBeam(i, i, i + 1)
        Next
    End Sub
    Public Sub addNode(i As Integer, x As Double, Y As Double, Optional isSupport As Boolean = True)
        Dim n As Object
        n = CreateObject("CylaTro.c_Node")
        With n
            .x = x
            .Y = Y
            .i = i
            .isSupport = isSupport
        End With
        nodes.Add(n, i)
    End Sub
    Public Sub addBeam(i As Integer, ni As Integer, nj As Integer)
        Dim n As Object
        n = CreateObject("CylaTro.c_Beam")
        With n
            .i = i
            .ni = ni
            .nj = nj
        End With
        beams.Add(n, i)
    End Sub
    ''' <summary>
    ''' Returns the stored load case so the caller can go on to fill its load items.
    ''' </summary>
    Public Function addLC(key As Integer, name As String, Optional GAMMA As Double = 1.35, Optional kmod As Double = 1) As Object
        Dim n As Object
        n = CreateObject("CylaTro.c_LoadCase")
        With n
            .name = name
            .GAMMA = GAMMA
            .kmod = kmod
        End With
        loadCases.Add(n, key)
        addLC = loadCases.itemByKey(key)
    End Function
    ''' <summary>
    ''' Raises CDT_ErrInvalidSystem unless only the first beam starts on a free node and only the
    ''' last may end on one. Any other beam with a free start fails, which also rejects a free end
    ''' in the middle, because the following beam would start on it.
    ''' </summary>
    Sub verifySystem()
        Dim b As Object, n1 As Object, n2 As Object, key
        Dim firstLoop As Boolean: firstLoop = True
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        For Each key In beams.keys
            b = beams.itemByKey(key)
            n1 = nodes.itemByKey(b.ni)
            n2 = nodes.itemByKey(b.nj)
            If Not (n1.isSupport And n2.isSupport) Then
                ' A free start node is tolerated only on the first beam, where it forms a left
                ' cantilever.
                If Not firstLoop And Not n1.isSupport Then 'Fehlermeldung falls kein System
                    Err.Raise(CDT_ErrorConstants.CDT_ErrInvalidSystem)
                    Exit Sub
                End If
            End If
            firstLoop = False
        Next
        'If nach oben nicht abgebrochen wurde, d.h. der preconditon Balken verbunden sind erfüllt ist.
        If Not (n1.isSupport And n2.isSupport) Then
            If Not n1.isSupport Then
                'Fehlermeldung falls der letzte Balken nicht in einer Stütze endet
                Err.Raise(CDT_ErrorConstants.CDT_ErrInvalidSystem)
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Position in beams order of the first beam with supports at both ends; this is where the span
    ''' rows of the matrix begin.
    ''' </summary>
    Private ReadOnly Property cfrom() As Integer
        Get
            Dim b As Object, n As Integer
            b = CreateObject("CylaTro.c_Beam")
            For n = 0 To beams.count - 1
                b = beams.itemByIndex(n)
                If beamHasTwoSupports(beams.keyAtIndex(n)) Then cfrom = n: Exit For
            Next
        End Get
    End Property
    ''' <summary>
    ''' Position of the last beam with supports at both ends, since later matches overwrite earlier
    ''' ones.
    ''' </summary>
    Private ReadOnly Property cto() As Integer
        Get
            Dim b As Object, n As Integer
            b = CreateObject("CylaTro.c_Beam")
            For n = 0 To beams.count - 1
                b = beams.itemByIndex(n)
                If beamHasTwoSupports(beams.keyAtIndex(n)) Then cto = n
            Next
        End Get
    End Property
    ''' <summary>
    ''' Largest xsI among spans, used as the reference value that scales every span length in
    ''' assembleMatrixK. It stays 0 when there are no spans.
    ''' </summary>
    Private ReadOnly Property ic() As Double
        Get
            Dim n As Integer, b As Object
            b = CreateObject("CylaTro.c_Beam")
            For n = 0 To beams.count - 1
                b = beams.itemByIndex(n)
                If beamHasTwoSupports(beams.keyAtIndex(n)) Then
                    If b.xsI > ic Then ic = b.xsI
                End If
            Next
        End Get
    End Property
    ''' <summary>
    ''' Numbers the support nodes from 0 in the order they first appear along the beams, skipping
    ''' nodes already listed. With nodes 1 (free), 2, 3, 4 and 5 (free), nodes 2, 3 and 4 get rows
    ''' 0, 1 and 2.
    ''' </summary>
    Private Sub refreshNodeIndexTable()
        Dim beamIndex As Integer, b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        Dim niIndex As Integer: niIndex = 0
        nodeIndexTable = CreateObject("CylaTro.c_wmarray")
        For beamIndex = 0 To beams.count - 1
            b = beams.itemByIndex(beamIndex)
            n1 = nodes.itemByKey(b.ni)
            n2 = nodes.itemByKey(b.nj)
            If n1.isSupport Then
                If Not nodeIndexTable.keyExists(b.ni) Then
                    nodeIndexTable.Add(niIndex, b.ni)
                    niIndex = niIndex + 1
                End If
            End If
            If n2.isSupport Then
                If Not nodeIndexTable.keyExists(b.nj) Then
                    nodeIndexTable.Add(niIndex, b.nj)
                    niIndex = niIndex + 1
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Number of spans (beams with supports at both ends). The matrix and vectors therefore have
    ''' FIELDS + 1 rows, one per support of a contiguous run of spans.
    ''' </summary>
    Private ReadOnly Property FIELDS() As Integer
        Get
            Dim n As Integer, i As Integer
            Dim b As Object
            b = CreateObject("CylaTro.c_Beam")
            For n = 0 To beams.count - 1
                b = beams.itemByIndex(n)
                If beamHasTwoSupports(beams.keyAtIndex(n)) Then FIELDS = FIELDS + 1
            Next
        End Get
    End Property
    ''' <summary>
    ''' Builds each load case's right-hand vector of the three-moment equations and stores it in
    ''' lc.mtx. A key other than -1 limits the work to that one load case. It reads nodeIndexTable
    ''' and FIELDS, so assembleMatrixK must run first.
    ''' </summary>
    Public Sub assembleMatricesLC(Optional thisLCKeyOnly As Integer = -1)
        ' This local mtx hides the class field, so the coefficient matrix is not touched here.
        Dim i As Integer, k As Integer, mtx() As Double, b As Object, lc As Object, bItem As Object, n1 As Object, n2 As Object, field As Integer
        Dim data() As Object, L As Double
        Dim xF As Double, q As Double
        Dim lastX1 As Double, lastX2 As Double
        Dim x1 As Double, x2 As Double, a As Double, lam As Double, mu As Double
        Dim keys, lckey
        lc = CreateObject("CylaTro.c_LoadCase")
        bItem = CreateObject("CylaTro.c_loadItem")
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        If thisLCKeyOnly <> -1 Then
            ReDim keys(0)
            keys(0) = thisLCKeyOnly
        Else
            keys = loadCases.keys
        End If
        For Each lckey In keys
            lc = loadCases.itemByKey(lckey)
            lastX1 = 0
            lastX2 = 0
            ' Starts each load case from a zeroed vector with one entry per matrix row.
            ReDim mtx(FIELDS)
            For field = 0 To lc.loadItems.count - 1
                bItem = lc.loadItems.itemByIndex(field)
                x1 = 0
                x2 = 0
                data = bItem.data
                Select Case bItem.lType
                    Case wm_ltype_F
                        i = data(0)
                        k = beams.keyIndex(i)
                        L = beamLength(i)
                        xF = data(1)
                        a = data(2)
                        lam = data(1) / L
                        mu = 1 - lam
                        ' Load terms of the three-moment equation for a point load a at distance
                        ' xF. With a = 10, xF = 2 and L = 5: lam = 0.4, mu = 0.6, x1 = -96 and x2 =
                        ' -84.
                        x1 = -(1 + mu) * lam * mu * a * L * L
                        x2 = -(1 + lam) * lam * mu * a * L * L
                        ' The moment of a cantilever load about its support is collected
                        ' separately. A left cantilever of length 1.5 with a = 4 at xF = 0.5 adds
                        ' -4 * 1.0 = -4.
                        If beamIsLeftCantilever(i) Then
                            lastX1 = lastX1 - a * (L - xF)
                        ElseIf beamIsRightCantilever(i) Then
                            lastX2 = lastX2 - a * xF
                        End If
                    Case wm_ltype_q
                        i = data(0)
                        k = beams.keyIndex(i)
                        L = beamLength(i)
                        q = data(1)
                        ' A uniform load gives equal terms -q·L³/4 at both ends; q = 2 and L = 4
                        ' give -32 each. On a cantilever of length 1.5, q = 2 adds -2·1.5²/2 =
                        ' -2.25 to the collected support moment.
                        x1 = -q * L ^ 2 / 4 * L
                        x2 = -q * L ^ 2 / 4 * L
                        If beamIsLeftCantilever(i) Then
                            lastX1 = lastX1 - q * L ^ 2 / 2
                        ElseIf beamIsRightCantilever(i) Then
                            lastX2 = lastX2 - q * L ^ 2 / 2
                        End If
                End Select
                ' Each term goes to the row of the support at the matching beam end, so an inner
                ' support collects terms from the spans on both sides.
                b = beams.itemByKey(i)
                mtx(nodeIndexTable.itemByKey(b.ni)) = mtx(nodeIndexTable.itemByKey(b.ni)) + x1
                mtx(nodeIndexTable.itemByKey(b.nj)) = mtx(nodeIndexTable.itemByKey(b.nj)) + x2
            Next
            ' Rows 0 and FIELDS of the coefficient matrix are identity rows, so the collected
            ' cantilever moments written here come back unchanged as the end support moments. Any
            ' span terms added to these rows above are replaced.
            mtx(0) = lastX1
            mtx(UBound(mtx)) = lastX2
            lc.mtx = mtx
        Next
    End Sub
    ''' <summary>
    ''' Sets every element of an array to zero and leaves non-array values alone. Used to reset the
    ''' reused result records.
    ''' </summary>
    Private Sub initData(ByRef data)
        Dim d As Integer
        If IsArray(data) Then
            For d = LBound(data) To UBound(data)
                data(d) = 0
            Next
        End If
    End Sub
    ''' <summary>
    ''' Turns each load case's load vector into results, written to lc.res_beams under (beam key,
    ''' relative position x) and to lc.res_nodes. Record slots are 1 shear, 2 moment, 4 deflection
    ''' and 5 end rotation, as the formulas filling them show; slot 0 of a node record is the
    ''' support reaction. Requires assembleMatrixK, invertMatrix and assembleMatricesLC to have run.
    ''' </summary>
    Public Sub solveMatricesLC(Optional thisLCKeyOnly As Integer = -1)
        Dim loadItem As Object, lc As Object, lcIndex As Integer, sprungIndex As Integer, i As Integer, n1 As Object, n2 As Object, b As Object, n As Object, n2Index As Integer, x As Double
        Dim w As Object, F As Double
        Dim xq1 As Double, xq2 As Double
        Dim xF1 As Double, xF2 As Double
        Dim LeX As Double
        Dim mtx1(5) As Double, mtx2(5) As Double
        Dim mtx() As Double
        Dim c1 As Double, c2 As Double, MF As Double, MK As Double
        Dim keys, lckey
        Dim field As Integer, n1Index As Integer, key, a As Double, lam As Double
        Dim neighbourKey As Integer, phi As Double
        Dim ite As Integer, dtx As Double, m1 As Double, m2 As Double
        lc = CreateObject("CylaTro.c_LoadCase")
        b = CreateObject("CylaTro.c_Beam")
        Dim bItem As Object: bItem = CreateObject("CylaTro.c_loadItem")
        Dim lType As Integer
        Dim data() As Object
        Dim q As Double
        Dim lc_fac As Double
        Dim L As Double
        Dim x1 As Double, x2 As Double
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        'Select loadcases
        On Error Resume Next
        lc_fac = 1
        On Error GoTo 0
        If thisLCKeyOnly <> -1 Then
            ReDim keys(0)
            keys(0) = thisLCKeyOnly
        Else
            keys = loadCases.keys
        End If
        For Each lckey In keys
            lc = loadCases.itemByKey(lckey)
            ' Support moments, ordered like the rows of nodeIndexTable.
            mtx = alib_MatrixInverse.MMult(getMtxInv(), lc.mtx)
            'Loop through nodes (we only need SLS and State II)
            lc.res_beams.allowMultipleKeys = True
            lc.res_beams.allowMultipleKeys2 = True
            lc.res_beams.allowMultipleKeyPairs = False
            ' Each support moment is stored in slot 2 at x = 0 of every beam starting at that node
            ' and at x = 1 of every beam ending there.
            For i = 0 To nodeIndexTable.count - 1
                'calculate multiplyer w for SLS
                n1Index = nodeIndexTable.keyAtIndex(i)
                For Each key In beams.keys(True)
                    b = beams.itemByKey(key)
                    L = beamLength(key)
                    If b.ni = n1Index Then
                        initData(mtx1)
                        mtx1(2) = mtx(i) * lc_fac
                        lc.res_beams.Add(mtx1, key, 0#)
                    End If
                    If b.nj = n1Index Then
                        initData(mtx1)
                        mtx1(2) = mtx(i) * lc_fac
                        lc.res_beams.Add(mtx1, key, 1#)
                    End If
                Next
            Next
            For Each key In beams.keys(True, True)
                b = beams.itemByKey(key)
                L = beamLength(key)
                w = lc.res_beams.itemByKeyPair(key, 0#)
                ' A missing end record means a free cantilever end, whose moment is zero.
                If TypeName(w) = "Nothing" Then
                    m1 = 0 '0 if Nothing
                Else
                    m1 = w(2) 'Momentenanteil von mtx
                End If
                w = lc.res_beams.itemByKeyPair(key, 1#)
                If TypeName(w) = "Nothing" Then
                    m2 = 0 '0 if Nothing
                Else
                    m2 = w(2) 'Momentenanteil von mtx + 'äußere Momente...
                End If
                ' Cantilever moments vary linearly from zero at the free end to the support
                ' moment. Only the tenth points not yet stored are added, which keeps the
                ' support-end record.
                If beamIsLeftCantilever(key) Or beamIsRightCantilever(key) Then
                    'calculate loadcases for left cantilever for LF
                    For ite = 0 To 10
                        x = ite / 10
                        w = lc.res_beams.itemByKeyPair(key, x)
                        If TypeName(w) = "Nothing" Then
                            initData(mtx1)
                            If beamIsLeftCantilever(key) Then
                                mtx1(2) = m2 * x * lc_fac 'from end point: m2 * x 'from start node: m1*(1-x)   -  the correct Solution stand in between (in the left Cantilever case this is simple x)
                            Else
                                mtx1(2) = m1 * (1 - x) * lc_fac
                            End If
                            lc.res_beams.Add(mtx1, key, x)
                        End If
                    Next
                Else
                    'if not a cantilver, than properly analyze the beam with the known moments to have a more  exact solution:
                    c1 = (m2 - m1) / L
                    c2 = (m2 - m1) / L
                    For ite = 0 To 10
                        x = ite / 10
                        ' End points already hold a record from the support loop, so only the
                        ' shear and end rotation are set there. Interior tenth points get a new
                        ' record.
                        If x = 0# Or x = 1# Then
                            w = lc.res_beams.itemByKeyPair(key, x)
                            If x = 0# Then
                                w(1) = c1 * lc_fac
                                w(5) = (-(2 * m1 + m2) / (6 * b.emod * b.xsI) * L) * lc_fac
                            ElseIf x = 1# Then
                                w(1) = c2 * lc_fac
                                w(5) = ((m1 + 2 * m2) / (6 * b.emod * b.xsI) * L) * lc_fac
                            End If
                            lc.res_beams.SetByKeyPair(w, key, x)
                        Else
                            initData(mtx1)
                            mtx1(1) = c1
                            mtx1(2) = ((1 - x) * m1 + x * m2)
                            ' Deflection of the span from its end moments, with EI = emod·xsI. At
                            ' x = 0.5 both factors are 0.375, giving 0.375·(m1 + m2)·L²/(6EI).
                            mtx1(4) = ((1 - x - (1 - x) ^ 3) * m1 + (x - x ^ 3) * m2) / (6 * b.emod * b.xsI / L ^ 2)
                            lc.res_beams.Add(mtx1, key, x)
                        End If
                    Next
                End If
            Next
            'Calculate externe forces if given in loadcase (per field)
            For field = 0 To lc.loadItems.count - 1
                bItem = lc.loadItems.itemByIndex(field)
                data = bItem.data
                Select Case bItem.lType
                    Case wm_ltype_F
                        n = data(0)
                        b = beams.itemByKey(n)
                        L = beamLength(n)
                        x1 = data(1)
                        a = data(2)
                        For ite = 0 To 10
                            x = ite / 10
                            ' lam is the load position as a fraction of the beam length, matching
                            ' the 0..1 keys.
                            lam = x1 / L
                            'Check if a "point" exists at x (hence the real field point where it acts)
                            If lc.res_beams.keyPairExists(n, x) Then
                                w = lc.res_beams.itemByKeyPair(n, x)
                                ' Simple-span shear and moment for a point load. With a = 10, L =
                                ' 5 and xF = 2 (lam = 0.4), x = 0.2 gains shear 6 and moment 6,
                                ' and x = 0.6 loses shear 4 and gains moment 8.
                                If x <= lam Then
                                    w(1) = w(1) + (1 - lam) * a
                                    w(2) = w(2) + x * (1 - lam) * a * L
                                Else
                                    w(1) = w(1) - lam * a
                                    w(2) = w(2) + (1 - x) * lam * a * L
                                End If
                                If beamIsNormalSpan(n) Then
                                    If x <= lam Then
                                        w(4) = w(4) + ((1 - (1 - lam) ^ 2 - x ^ 2) * (1 - lam) * x * a * L ^ 3) / (6 * b.emod * b.xsI)
                                    Else
                                        w(4) = w(4) + ((1 - lam ^ 2 - (1 - x) ^ 2) * lam * (1 - x) * a * L ^ 3) / (6 * b.emod * b.xsI)
                                    End If
                                ElseIf beamIsLeftCantilever(n) Then
                                    w(1) = w(1) - (1 - lam) * a
                                    If x <= lam Then
                                        w(4) = w(4) + ((lam - 1) ^ 2 * L ^ 3 * a * (lam - 3 * x + 2)) / (6 * b.emod * b.xsI)
                                    Else
                                        w(4) = w(4) + ((x - 1) ^ 2 * L ^ 3 * a * (x - 3 * lam + 2)) / (6 * b.emod * b.xsI)
                                    End If
                                ElseIf beamIsRightCantilever(n) Then
                                    w(1) = w(1) + lam * a
                                    If x <= lam Then
                                        w(4) = w(4) + (L ^ 3 * a * (3 * x ^ 2 * lam - x ^ 3)) / (6 * b.emod * b.xsI)
                                    Else
                                        w(4) = w(4) + (L ^ 3 * a * (3 * lam ^ 2 * x - lam ^ 3)) / (6 * b.emod * b.xsI)
                                    End If
                                End If
                                'add dehnung/meter für links, ganz links, rechts, ganz rechts
                                If x = 0# Then
                                    w(5) = w(5) - (lam * (1 - lam) * a * L ^ 2 * (1 + (1 - lam))) / (6 * b.emod * b.xsI)
                                ElseIf x = 1# Then
                                    w(5) = w(5) + (lam * (1 - lam) * a * L ^ 2 * (1 + lam)) / (6 * b.emod * b.xsI)
                                End If
                                lc.res_beams.SetByKeyPair(w, n, x)
                            End If
                        Next
                    Case wm_ltype_q
                        n = data(0)
                        b = beams.itemByKey(n)
                        L = beamLength(n)
                        q = data(1)
                        For ite = 0 To 10
                            x = ite / 10
                            dtx = q / L
                            If lc.res_beams.keyPairExists(n, x) Then
                                w = lc.res_beams.itemByKeyPair(n, x)
                                ' For q = 2 and L = 4 at x = 0.5, the shear gains 0 and the moment
                                ' gains 4, the midspan value q·L²/8.
                                w(1) = w(1) + ((1 / 2 - x) * q * L)
                                w(2) = w(2) + (x * (1 - x) / 2 * q * L ^ 2)
                                'äußere Momente beachten
                                If beamIsNormalSpan(n) Then
                                    ' At x = 0.5 the factor becomes 5/384, the midspan deflection
                                    ' 5·q·L⁴/(384EI) of a simply supported span.
                                    w(4) = w(4) + (((1 + x * (1 - x)) / (24 * b.emod * b.xsI)) * x * (1 - x) * q * L ^ 4)
                                ElseIf beamIsLeftCantilever(n) Then
                                    w(1) = w(1) - (1 / 2 * q * L)
                                    w(4) = w(4) + ((1 - x) ^ 2 * L ^ 4 * q * (3 + 2 * x + (x ^ 2))) / (24 * b.emod * b.xsI)
                                ElseIf beamIsRightCantilever(n) Then
                                    w(1) = w(1) + (1 / 2 * q * L)
                                    w(4) = w(4) + (L ^ 4 * q * (6 * x ^ 2 - (4 * x ^ 3) + (x ^ 4))) / (24 * b.emod * b.xsI)
                                End If
                                If x = 0# Then
                                    ' Simply supported end rotations under a uniform load are
                                    ' -q·L³/(24EI) at the start and +q·L³/(24EI) at the end.
                                    w(5) = w(5) - (q * L ^ 3) / (24 * b.emod * b.xsI)
                                ElseIf x = 1# Then
                                    w(5) = w(5) + (q * L ^ 3) / (24 * b.emod * b.xsI)
                                End If
                                lc.res_beams.SetByKeyPair(w, n, x)
                            End If
                        Next
                End Select
            Next
            'add the deflection from the end rotation of the neighbouring span to the cantilevers
            For Each n In beams.keys(True, True)
                If beamIsRightCantilever(n) Then
                    neighbourKey = beams.keyAtIndex(beams.keyIndex(n) - 1)
                    b = beams.itemByKey(neighbourKey)
                    w = lc.res_beams.itemByKeyPair(neighbourKey, 1#)
                    phi = w(5)
                    L = beamLength(n)
                    For ite = 0 To 10
                        x = ite / 10
                        If x > 0# Then
                            w = lc.res_beams.itemByKeyPair(n, x)
                            ' With phi = 0.002 and L = 1.5, the free end (x = 1) moves by -0.003.
                            ' The support point at x = 0 is left unchanged.
                            w(4) = w(4) - phi * x * L
                            lc.res_beams.SetByKeyPair(w, n, x)
                        End If
                    Next
                ElseIf beamIsLeftCantilever(n) Then
                    neighbourKey = beams.keyAtIndex(beams.keyIndex(n) + 1)
                    b = beams.itemByKey(neighbourKey)
                    w = lc.res_beams.itemByKeyPair(neighbourKey, 0#)
                    phi = w(5)
                    L = beamLength(n)
                    For ite = 0 To 10
                        x = ite / 10
                        If x < 1# Then
                            w = lc.res_beams.itemByKeyPair(n, x)
                            w(4) = w(4) + phi * (1 - x) * L
                            lc.res_beams.SetByKeyPair(w, n, x)
                        End If
                    Next
                End If
            Next
            ' Orders each beam's records by position x after the inserts above.
            lc.res_beams.sortByKey2
            'Calculate external loads
            For Each n In beams.keys(True, True)
                b = beams.itemByKey(n)
                n1 = nodes.itemByKey(b.ni)
                n2 = nodes.itemByKey(b.nj)
                If n1.isSupport Then
                    w = lc.res_beams.itemByKeyPair(n, 0#)
                    initData(mtx1)
                    If lc.res_nodes.keyExists(b.ni) Then
                        mtx1(0) = lc.res_nodes.itemByKey(b.ni)(0) + w(1)
                        lc.res_nodes.SetByKey(mtx1, b.ni)
                    Else
                        mtx1(0) = w(1)
                        lc.res_nodes.Add(mtx1, b.ni)
                    End If
                End If
                If n2.isSupport Then
                    w = lc.res_beams.itemByKeyPair(n, 1#)
                    initData(mtx2)
                    If lc.res_nodes.keyExists(b.nj) Then
                        mtx2(0) = lc.res_nodes.itemByKey(b.nj)(0) - w(1)
                        lc.res_nodes.SetByKey(mtx2, b.nj)
                    Else
                        mtx2(0) = -w(1)
                        lc.res_nodes.Add(mtx2, b.nj)
                    End If
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds the three-moment coefficient matrix. Each inner support row holds k1, 2·(k1 + k2) and
    ''' k2, where k = L·ic/xsI of the span on each side. Spans of 4 and 5 with equal xsI give 4, 18,
    ''' 5. The end rows are identity rows whose values come from the cantilever moments.
    ''' </summary>
    Public Sub assembleMatrixK()
        Dim b As Object, n1 As Object, n2 As Object, i As Integer, k1 As Double, k2 As Double, field As Integer
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        ReDim mtx(FIELDS, FIELDS)
        mtx(0, 0) = 1
        field = 1
        ' Steps over each pair of neighbouring spans, writing one inner support row per pair.
        For i = cfrom To cto - 1
            b = beams.itemByIndex(i)
            k1 = (beamLength(beams.keyAtIndex(i)) * ic / b.xsI)
            b = beams.itemByIndex(i + 1)
            k2 = (beamLength(beams.keyAtIndex(i + 1)) * ic / b.xsI)
            mtx(field, field - 1) = k1
            mtx(field, field) = 2 * (k1 + k2)
            mtx(field, field + 1) = k2
            field = field + 1
        Next
        mtx(field, field) = 1
        ' Rebuilds the support-to-row mapping used by assembleMatricesLC and solveMatricesLC, so
        ' this method has to run before them.
        refreshNodeIndexTable()
    End Sub
    Public Sub invertMatrix()
        '-- get inverse
        mtxInv = mtx
        ' The size passed is the number of rows of the square matrix, FIELDS + 1.
        CreateObject("CylaTro.alib_MatrixInverse").alib_MINV(mtxInv, UBound(mtxInv) - LBound(mtxInv) + 1)
    End Sub
    ''' <summary>
    ''' True when both end nodes are supports, so the beam is a span.
    ''' </summary>
    Private Function beamHasTwoSupports(beamKey As Integer) As Boolean
        Dim b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        b = beams.itemByKey(beamKey)
        n1 = nodes.itemByKey(b.ni)
        n2 = nodes.itemByKey(b.nj)
        beamHasTwoSupports = n1.isSupport And n2.isSupport
    End Function
    ''' <summary>
    ''' Straight distance between the end nodes; nodes at (0, 0) and (3, 4) give 5.
    ''' </summary>
    Function beamLength(beamKey As Integer) As Double
        Dim b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        b = beams.itemByKey(beamKey)
        n1 = nodes.itemByKey(b.ni)
        n2 = nodes.itemByKey(b.nj)
        beamLength = Math.Sqrt((n2.x - n1.x) ^ 2 + (n2.Y - n1.Y) ^ 2)
    End Function
    ''' <summary>
    ''' Same test as beamHasTwoSupports; it selects the span formulas in solveMatricesLC.
    ''' </summary>
    Private Function beamIsNormalSpan(beamKey As Integer) As Boolean
        Dim b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        b = beams.itemByKey(beamKey)
        n1 = nodes.itemByKey(b.ni)
        n2 = nodes.itemByKey(b.nj)
        beamIsNormalSpan = (n1.isSupport = True) And (n2.isSupport = True)
    End Function
    ''' <summary>
    ''' Free start node and supported end node.
    ''' </summary>
    Private Function beamIsLeftCantilever(beamKey As Integer) As Boolean
        Dim b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        b = beams.itemByKey(beamKey)
        n1 = nodes.itemByKey(b.ni)
        n2 = nodes.itemByKey(b.nj)
        beamIsLeftCantilever = (n1.isSupport = False) And (n2.isSupport = True)
    End Function
    ''' <summary>
    ''' Supported start node and free end node.
    ''' </summary>
    Private Function beamIsRightCantilever(beamKey As Integer) As Boolean
        Dim b As Object, n1 As Object, n2 As Object
        b = CreateObject("CylaTro.c_Beam")
        n1 = CreateObject("CylaTro.c_Node")
        n2 = CreateObject("CylaTro.c_Node")
        b = beams.itemByKey(beamKey)
        n1 = nodes.itemByKey(b.ni)
        n2 = nodes.itemByKey(b.nj)
        beamIsRightCantilever = (n2.isSupport = False) And (n1.isSupport = True)
    End Function
    Public Function getMtx()
        getMtx = mtx
    End Function
    Public Function getMtxInv()
        getMtxInv = mtxInv
    End Function
    ''' <summary>
    ''' Looks up the load case by key and hands it, with the rule, factors and init flag, to
    ''' sup.lcSup, which does the combining.
    ''' </summary>
    Public Sub lcSup(lcIdx As Integer, ByRef sup As c_sup, rule As wmd_rule, Optional PSI As Double = 1, Optional GAMMA As Double = 1, Optional initWithZeros As Boolean = True)
        Dim lc As Object
        lc = CreateObject("CylaTro.c_LoadCase")
        lc = loadCases.itemByKey(lcIdx)
        sup.lcSup(lc, lcIdx, rule, PSI, GAMMA, initWithZeros)
    End Sub
    ''' <summary>
    ''' Creates the empty keyed containers that every other method expects to exist.
    ''' </summary>
    Sub New()
        nodes = CreateObject("CylaTro.c_wmarray")
        beams = CreateObject("CylaTro.c_wmarray")
        loadCases = CreateObject("CylaTro.c_wmarray")
        nodeIndexTable = CreateObject("CylaTro.c_wmarray")
    End Sub
    '###############################################################################################################
    '#########################################    miroVik Library   #################################################
    '###############################################################################################################
    Function draw(destinationRange As Object, Optional onlyClearDrawingArea As Boolean = False, Optional combsToDrawDasehd As String = "N")
        Dim b As Object, LX As Double, beamIndex As Object, beamPositions() As Double, lc As Object, lckey As Object, field As Object, w As Object
        Dim data() As Object, dataArray() As Object, dataArrayIndex As Object
        Dim bItem As Object, xF As Double, a As Double, q As Double
        b = CreateObject("CylaTro.c_Beam")
        lc = CreateObject("CylaTro.c_LoadCase")
        bItem = CreateObject("CylaTro.c_loadItem")
        Dim lc_letters() As Object: lc_letters = {"", "G", "N", "S", "W"}
        Dim wmd As Object: wmd = CreateObject("miroVik.c_miroVik")
        MsgBox(TypeName(wmd))
        Dim DrX As Double, DrY As Double, RHeight As Double, RWidth As Double
        Dim ym
        Dim beamLengthTemp As Double, lcLeft As Integer, lcRight As Integer, mmTemp As Double
        LX = 0
        ' Start x of each beam by its position; beams of 1.5 and 4 start at 0 and 1.5, with total
        ' length LX = 5.5.
        ReDim beamPositions(beams.count - 1)
        For Each beamIndex In beams.keys
            beamPositions(beams.keyIndex(beamIndex)) = LX
            LX = LX + beamLength(beamIndex)
        Next
        'paint a frame/border and write beam numbers and lengths
        wmd.destinationRange = destinationRange
        wmd.setBorder(5)
        ' The canvas spans the user x range 0..LX, so beam positions can be drawn in beam units.
        wmd.setCanvas(fitWidth, 0, 0, LX, 1)
        If Not onlyClearDrawingArea Then
            RHeight = wmd.RefHeight
            ' Keeps a 5 % margin at top and bottom of the reference height.
            DrY = RHeight * 0.05
            RHeight = RHeight - 2 * DrY
            wmd.drawRect(0, RHeight - DrY, LX, RHeight)
            DrX = 0#
            mmTemp = wmd.mmToUser_X(5)
            For Each beamIndex In beams.keys
                beamLengthTemp = beamLength(beamIndex)
                wmd.drawDimensionLine(DrX, RHeight + mmTemp, DrX + beamLengthTemp, RHeight + mmTemp, , 3, horizontal)
                ' Each beam except a left cantilever gets a support symbol at its start.
                If Not beamIsLeftCantilever(beamIndex) Then wmd.drawSupport(DrX, RHeight, 5, SupportPinned, 0)
                DrX = DrX + beamLengthTemp
                ' The last beam gets a closing support at its end unless it is a right cantilever.
                If beams.keyIndex(beamIndex) = beams.count - 1 AndAlso Not beamIsRightCantilever(beamIndex) Then wmd.drawSupport(DrX, RHeight, 5, supportFixed, 0)
            Next
            'paint loads
            Dim count As Integer: count = 0
            Dim lc_letter As String
            Dim lc_letterIndexLB As Integer, lc_letterIndexLBLast As Integer: lc_letterIndexLBLast = -1
            mmTemp = wmd.mmToUser_X(4)
            'Set font
            wmd.Font.Bold = False
            wmd.Font.Size = 7
            wmd.Font.Color = RGB(90, 90, 90)
            For Each lckey In loadCases.keys
                lc = loadCases.itemByKey(lckey)
                ' The tens digit of the key picks the row and letter. Key 23 gives index 1 and
                ' letter "N"; key 112 gives index 0 and letter "G". Each index moves the row down
                ' by 2.5·mmTemp.
                lc_letterIndexLB = Int((lckey Mod 100) / 10) - 1
                If lc_letterIndexLBLast <> lc_letterIndexLB Then
                    'if new letter then write haeder of loadcombinations
                    wmd.Font.Bold = True
                    wmd.Font.Color = RGB(0, 0, 0)
                    wmd.Font.Size = 10
                    ' Indices outside the letter table give an empty header.
                    lc_letter = If(lc_letterIndexLB + 1 < LBound(lc_letters) Or lc_letterIndexLB + 1 > UBound(lc_letters), "", lc_letters(lc_letterIndexLB + 1))
                    wmd.drawText(LX + wmd.mmToUser_X(3), RHeight - mmTemp - lc_letterIndexLB * 2 * mmTemp * 1.25, lc_letter, miroVikAlign_bottom)
                    wmd.Font.Bold = False
                    wmd.Font.Size = 7
                    wmd.Font.Color = RGB(90, 90, 90)
                End If
                ' In combinations named in combsToDrawDasehd, the first load case of a group is
                ' drawn solid and the following ones with dash style 4.
                If InStr(1, combsToDrawDasehd, lc_letter, vbBinaryCompare) > 0 Then
                    If lc_letterIndexLBLast <> lc_letterIndexLB Then
                        wmd.pen.DashStyle = 1
                    Else
                        wmd.pen.DashStyle = 4
                    End If
                Else
                    wmd.pen.DashStyle = 1
                End If
                For dataArrayIndex = 0 To lc.loadItems.count - 1
                    bItem = lc.loadItems.itemByIndex(dataArrayIndex)
                    dataArray = bItem.data
                    Select Case bItem.lType
                        Case wm_ltype_F
                            field = dataArray(0)
                            beamIndex = beams.keyIndex(field)
                            beamLengthTemp = beamLength(field)
                            xF = dataArray(1)
                            a = dataArray(2)
                            ' Loads of value 0 are not drawn. A point load is drawn at the beam
                            ' start plus its distance xF.
                            If a <> 0 Then wmd.drawSingleLoad(2 * mmTemp, Format(a, "0.00"), beamPositions(beamIndex) + xF, RHeight - mmTemp - lc_letterIndexLB * 2 * mmTemp * 1.25, 0, 1, selfWeight, 1)
                        Case wm_ltype_q
                            field = dataArray(0)
                            beamIndex = beams.keyIndex(field)
                            beamLengthTemp = beamLength(field)
                            q = dataArray(1)
                            ' A uniform load is drawn over the full length of its beam, at the row
                            ' of its load case.
                            If q <> 0 Then wmd.drawUniformLoad(mmTemp, Format(q, "0.00"), beamPositions(beamIndex), RHeight - mmTemp - lc_letterIndexLB * 2 * mmTemp * 1.25, beamPositions(beamIndex) + beamLengthTemp, RHeight - mmTemp - lc_letterIndexLB * 2 * mmTemp * 1.25, 0, selfWeight)
                    End Select
                Next
                lc_letterIndexLBLast = lc_letterIndexLB
            Next
            ' The group of drawn shapes is the function's result.
            draw = wmd.Group
        End If
    End Function
End Class
