Imports Xunit
Imports CylaTro

Public Class BeamTests
    <Fact>
    Public Sub DefinesTheBeamAndItsLengths()
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        ' Left cantilever 1, spans 4 and 5, right cantilever 2: nodes at the running sums 0, 1, 5,
        ' 10 and 12, four beams, free ends that are not supports, and beam 3 is the 5 m span.
        dutr.defineBeam(1, New Double() {4, 5}, 2)
        Assert.Equal(New Object() {1, 2, 3, 4, 5}, dutr.nodes.keys)
        Assert.Equal(New Double() {0, 1, 5, 10, 12}, New Double() {dutr.nodes.itemByKey(1).x, dutr.nodes.itemByKey(2).x, dutr.nodes.itemByKey(3).x, dutr.nodes.itemByKey(4).x, dutr.nodes.itemByKey(5).x})
        Assert.False(dutr.nodes.itemByKey(1).isSupport Or dutr.nodes.itemByKey(5).isSupport)
        Assert.Equal(4, dutr.beams.count)
        Assert.Equal(5.0, dutr.beamLength(3))
        dutr.verifySystem()

        ' A single span, no cantilevers.
        dutr = CreateObject("cylaTro.c_Dutr")
        ' A bare Double in place of the span array is taken as one span.
        dutr.defineBeam(0, 6.0, 0)
        Assert.Equal(1, dutr.beams.count)
        Assert.Equal(6.0, dutr.beamLength(1))
    End Sub

    <Fact>
    Public Sub VerifySystemRaisesForABeamThatIsNotOneConnectedBeam()
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.addNode(1, 0, 0, True)
        dutr.addNode(2, 4, 0, False)
        dutr.addNode(3, 8, 0, True)
        dutr.addBeam(1, 1, 2)
        dutr.addBeam(2, 2, 3)
        ' Err.Number is read inside the Catch, where Visual Basic fills Err from the exception
        ' that the late-bound call raised.
        Dim raised As Integer
        Try
            dutr.verifySystem()
        Catch ex As Exception
            raised = Err.Number
        End Try
        Assert.Equal(c_Dutr.CDT_ErrorConstants.CDT_ErrInvalidSystem, raised)

        ' A last beam that starts at a free node fails too.
        dutr = CreateObject("cylaTro.c_Dutr")
        dutr.addNode(1, 0, 0, False)
        dutr.addNode(2, 4, 0, False)
        dutr.addBeam(1, 1, 2)
        Assert.ThrowsAny(Of Exception)(Sub() dutr.verifySystem())
    End Sub

    <Fact>
    Public Sub LoadCasesHoldPointAndUniformLoads()
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.defineBeam(0, New Double() {4, 4}, 0)
        Dim lc As Object = dutr.addLC(10, "self weight", 1.35, 0.6)
        Assert.Same(lc, dutr.loadCases.itemByKey(10))
        Assert.Equal("self weight", lc.name)
        Assert.Equal(0.6, lc.kmod)
        lc.addF(2, 1.0, 20)
        lc.addq(1, 10)
        Assert.Equal(c_loadItem.wm_ltypes.wm_ltype_F, lc.loadItems.itemByIndex(0).lType)
        ' Each item keeps its arguments in call order: the beam key as an Integer, then position
        ' and value as Doubles, so 20 comes back as 20.0.
        Assert.Equal(New Object() {2, 1.0, 20.0}, lc.loadItems.itemByIndex(0).data)
        Assert.Equal(c_loadItem.wm_ltypes.wm_ltype_q, lc.loadItems.itemByIndex(1).lType)
        Assert.Equal(New Object() {1, 10.0}, lc.loadItems.itemByIndex(1).data)
        ' With both factors left out, GAMMA still defaults to 1.35.
        Assert.Equal(1.35, dutr.addLC(20, "snow").GAMMA)
    End Sub

    <Fact>
    Public Sub SolvesTwoUniformlyLoadedSpans()
        Dim dutr As Object = Beam.Solved(0, New Double() {4, 4}, 0, Sub(d)
                                                                        Dim g = d.addLC(10, "g")
                                                                        g.addq(1, 10)
                                                                        g.addq(2, 10)
                                                                    End Sub)
        Dim lc As Object = dutr.loadCases.itemByKey(10)
        ' With q = 10 on two 4 m spans, element 2 follows the moment: -q * 4^2 / 8 = -20 over the
        ' middle support and 15 * 2 - 10 * 2^2 / 2 = 10 at midspan; element 1 follows the shear,
        ' from 15 down to 15 - 40 = -25.
        Assert.Equal(-20.0, Beam.Res(lc, 1, 1.0, 2), 9)
        Assert.Equal(-20.0, Beam.Res(lc, 2, 0.0, 2), 9)
        Assert.Equal(10.0, Beam.Res(lc, 1, 0.5, 2), 9)
        Assert.Equal(0.0, Beam.Res(lc, 1, 0.0, 2), 9)
        Assert.Equal(15.0, Beam.Res(lc, 1, 0.0, 1), 9)
        Assert.Equal(-25.0, Beam.Res(lc, 1, 1.0, 1), 9)
        ' 40/3 equals both 10 * 4^4 / 192 and 10 * 4^3 / 48, the midspan deflection and the end
        ' slope per unit EI of a span held fixed by symmetry at the middle support.
        Assert.Equal(13.333333, Beam.Res(lc, 2, 0.5, 4), 5)
        Assert.Equal(0.0, Beam.Res(lc, 2, 1.0, 4), 9)
        Assert.Equal(13.333333, Beam.Res(lc, 2, 1.0, 5), 5)
        ' The reactions 3qL/8, 10qL/8 and 3qL/8 add up to the whole load of 10 * 8 = 80.
        Assert.Equal(New Double() {15, 50, 15}, New Double() {lc.res_nodes.itemByKey(1)(0), lc.res_nodes.itemByKey(2)(0), lc.res_nodes.itemByKey(3)(0)})
        ' Twenty-two rows fit 11 stations per beam, with x running from 0 to 1 in steps of 0.1.
        Assert.Equal(22, lc.res_beams.count)

        ' Rows 0 and 2 are identity rows; the inverse leaves the matrix as it was assembled.
        Dim k(,) As Double = dutr.getMtx(), inv(,) As Double = dutr.getMtxInv()
        ' The middle row is the three-moment equation, with L1, 2(L1 + L2), L2 = 4, 16, 4; its
        ' right side of -6 * 2 * 10 * 4^3 / 24 = -320 gives the -20 above.
        Assert.Equal(New Double(,) {{1, 0, 0}, {4, 16, 4}, {0, 0, 1}}, k)
        For i = 0 To 2
            For j = 0 To 2
                Dim sum As Double = 0
                For m = 0 To 2
                    sum += k(i, m) * inv(m, j)
                Next
                Assert.Equal(If(i = j, 1.0, 0.0), sum, 12)
            Next
        Next
    End Sub

    <Fact>
    Public Sub ACantileverMomentReachesTheNextSupport()
        Dim dutr As Object = Beam.Solved(1.5, New Double() {4, 4}, 0, Sub(d)
                                                                          Dim g = d.addLC(10, "g")
                                                                          g.addq(1, 10)
                                                                          g.addq(2, 10)
                                                                          g.addq(3, 10)
                                                                      End Sub)
        Dim lc As Object = dutr.loadCases.itemByKey(10)
        Assert.Equal(-11.25, Beam.Res(lc, 1, 1.0, 2), 9)
        Assert.Equal(-11.25, Beam.Res(lc, 2, 0.0, 2), 9)
        ' The cantilever fixes M0 = -10 * 1.5^2 / 2 = -11.25, so 4 * (-11.25) + 16 * M1 = -320 and
        ' M1 = -275 / 16.
        Assert.Equal(-17.1875, Beam.Res(lc, 2, 1.0, 2), 9)
        ' Falls to zero at the free end, with no shear there.
        Assert.Equal(-2.8125, Beam.Res(lc, 1, 0.5, 2), 9)
        Assert.Equal(0.0, Beam.Res(lc, 1, 0.0, 1), 9)
        Dim sum As Double = 0
        For Each key In lc.res_nodes.keys
            sum += lc.res_nodes.itemByKey(key)(0)
        Next
        ' The reactions balance the whole load, 10 * (1.5 + 4 + 4) = 95, and free node 1 has no
        ' row.
        Assert.Equal(95.0, sum, 9)
        Assert.False(lc.res_nodes.keyExists(1))
    End Sub

    <Fact>
    Public Sub SolvesPointLoadsInASpanAndOnARightCantilever()
        Dim dutr As Object = Beam.Solved(0, New Double() {4, 4}, 2, Sub(d)
                                                                        d.addLC(10, "n").addF(2, 1.0, 20)
                                                                        Dim snow = d.addLC(20, "s")
                                                                        snow.addF(3, 1.0, 20)
                                                                        snow.addq(3, 5)
                                                                    End Sub)
        Dim n As Object = dutr.loadCases.itemByKey(10)
        ' The load lies 1 m into span 2, 3 m from its far end: 16 * M1 = -20 * 3 * (16 - 9) / 4 =
        ' -105.
        Assert.Equal(-6.5625, Beam.Res(n, 2, 0.0, 2), 9)
        ' Shear jumps by the load at x = 0.25: 16.64 left of it and -3.36 right of it.
        Assert.Equal(16.640625, Beam.Res(n, 2, 0.2, 1), 9)
        Assert.Equal(-3.359375, Beam.Res(n, 2, 0.3, 1), 9)
        ' Span 1 carries nothing, so node 1 takes only M1 / 4.
        Assert.Equal(-1.640625, n.res_nodes.itemByKey(1)(0), 9)

        Dim s As Object = dutr.loadCases.itemByKey(20)
        ' For the 2 m cantilever, the support moment is -(20 * 1 + 5 * 2^2 / 2) = -30 and the
        ' support shear is 20 + 10 = 30; at its middle only the outer 1 m of q acts, giving -5 *
        ' 1^2 / 2 = -2.5.
        Assert.Equal(-30.0, Beam.Res(s, 3, 0.0, 2), 9)
        ' With M2 = -30, the middle support gives 16 * M1 + 4 * (-30) = 0.
        Assert.Equal(7.5, Beam.Res(s, 2, 0.0, 2), 9)
        Assert.Equal(-2.5, Beam.Res(s, 3, 0.5, 2), 9)
        Assert.Equal(30.0, Beam.Res(s, 3, 0.0, 1), 9)
        ' The tip moves with the end rotation of the span beside it: 26.67 of its own plus 2 * 35.
        Assert.Equal(96.666667, Beam.Res(s, 3, 1.0, 4), 5)
    End Sub

    <Fact>
    Public Sub NodeAndPenHelpers()
        Dim node As Object = CreateObject("cylaTro.c_Node")
        node.i = 7
        node.xy(2.5, 1, False)
        node.xy(3.5, 2)
        ' The second call leaves out the flag, which then comes back True, and it overwrites x and
        ' y.
        Assert.Equal(New Object() {7, 3.5, 2.0, True}, New Object() {node.i, node.x, node.Y, node.isSupport})
        Dim pen As Object = CreateObject("miroVik.c_pen")
        pen.color = &H336699
        Dim r, g, b As Integer
        Assert.True(pen.getRGB(r, g, b))
        ' getRGB takes red from the low byte, as VBA's RGB packs it, so &H336699 splits into 99,
        ' 66 and 33 hex.
        Assert.Equal(New Integer() {&H99, &H66, &H33}, New Integer() {r, g, b})
    End Sub
End Class
