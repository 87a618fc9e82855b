Imports Xunit

''' <summary>
''' Load cases are solved on a beam, superposed into c_sup objects under add, add-if and or rules,
''' and then read back as result and support tables.
''' </summary>
Public Class SupTests
    ''' <summary>
    ''' Combine modes for lcSup and SupSup. The tests show add always adding, add-if adding only
    ''' where a row becomes more extreme, and or replacing a row with the case alone.
    ''' </summary>
    Private Const wmd_add = 0, wmd_addif = 1, wmd_or = 2
    ''' <summary>
    ''' Bit flags that choose the result kind for getMaxResultArray and getResultArray.
    ''' </summary>
    Private Const wm_ULS = 2, wm_SLS = 4, wm_FIRE = 8
    ''' <summary>
    ''' Cantilever 1.5 followed by two spans of 4, matching solved().
    ''' </summary>
    Private Shared ReadOnly ls() As Double = {1.5, 4, 4}
    Private Shared ReadOnly idxL() As Integer = {0, 0, 1, 2}
    Private Shared ReadOnly lNameIdx() As Integer = {0, 1, 2}
    ''' <summary>
    ''' Row labels for the result tables; the cantilever rows show KL.
    ''' </summary>
    Private Shared ReadOnly spannames() As String = {"KL", "1", "2"}

    ''' <summary>
    ''' A left cantilever and two spans: self weight everywhere (10), a point load on the last
    ''' span (21) and snow on the first span (32).
    ''' </summary>
    Private Function solved() As Object
        Return Beam.Solved(1.5, New Double() {4, 4}, 0, Sub(d)
                                                             ' The third argument is the partial factor (design
                                                             ' values equal characteristic × 1.35) and the fourth
                                                             ' is the kmod stored with each row.
                                                             Dim g = d.addLC(10, "g", 1.35, 0.6)
                                                             g.addq(1, 10)
                                                             g.addq(2, 10)
                                                             g.addq(3, 10)
                                                             ' A point load of 20 at 1.0 on the last element.
                                                             d.addLC(21, "n", 1.5, 0.9).addF(3, 1.0, 20)
                                                             d.addLC(32, "s", 1.5, 0.9).addq(2, 4)
                                                         End Sub)
    End Function

    ''' <summary>
    ''' g always, n where it governs with psi 0.7 and combStr N, s instead where it governs more.
    ''' </summary>
    Private Function combined(ByVal dutr As Object) As Object
        ' Starts from self weight, so g is present in every row.
        Dim sup As Object = selfWeight(dutr)
        sup.name = "A"
        sup.short = "A"
        ' The ninth argument True puts the span from the units digit of 21 into the caption,
        ' giving n<sub>1,k</sub>.
        sup.lcSup(dutr.loadCases.itemByKey(21), 21, wmd_addif, 0.7, 1.0, True, "N", Nothing, True)
        sup.lcSup(dutr.loadCases.itemByKey(32), 32, wmd_or, 1.0, 1.0, True, "S")
        Return sup
    End Function

    Private Function selfWeight(ByVal dutr As Object) As Object
        Dim sup As Object = CreateObject("cylaTro.c_sup")
        ' Forwards by load case number; the tests elsewhere call lcSup on the c_sup with the case
        ' object and number themselves.
        dutr.lcSup(10, sup, wmd_add)
        Return sup
    End Function

    Private Function valdiv(ByVal v As String) As String
        ' Expected texts carry each characteristic value, formatted to two places, inside this
        ' div.
        Return "<div id=""valdiv"">{" & v & "}</div>"
    End Function

    <Fact>
    Public Sub SuperposesALoadCase()
        Dim dutr As Object = solved()
        Dim sup As Object = selfWeight(dutr)
        ' Key pair (element 2, relative position 1.0), the end of the first span. Column 0 holds
        ' the design value, column 1 kmod, column 2 the text and column 3 the characteristic
        ' value.
        Dim row = sup.sup_beam.itemByKeyPair(2, 1.0)
        ' With one case the maximum row 2 and minimum row 3 are equal; −23.203125 / 1.35 =
        ' −17.1875, shown as −17.19.
        Assert.Equal(-23.203125, row(2, 0), 9)
        Assert.Equal(-23.203125, row(3, 0), 9)
        Assert.Equal(0.6, row(2, 1))
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("-17.19"), row(2, 2))
        Dim node = sup.sup_nodes.itemByKey(2)
        Assert.Equal(33.515625 * 1.35, node(0, 0), 9)
        Assert.Equal(33.515625, node(1, 3), 9)
        ' Row 2 stays 0 because self weight was added without a combination string.
        Assert.Equal(0.0, node(2, 0))
        Assert.Equal("gam·g<sub>k</sub>", sup.composition)
        ' Three elements with 11 positions each (0, 0.1 … 1.0) give 33 entries.
        Assert.Equal(33, sup.sup_beam.count)
    End Sub

    <Fact>
    Public Sub EachRuleActsOnTheMaximumAndMinimumRows()
        Dim sup As Object = combined(solved())
        Dim row = sup.sup_beam.itemByKeyPair(2, 0.5)
        ' add-if: n lowers the minimum moment, so only that row takes it.
        Assert.Equal(7.8046875, row(2, 0), 9)
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("5.78"), row(2, 2))
        ' 7.8046875 − 0.7 × 1.5 × 3.28125 = 4.359375, and the row takes n's kmod 0.9.
        Assert.Equal(7.8046875 - 0.7 * 1.5 * 3.28125, row(3, 0), 9)
        Assert.Equal(0.9, row(3, 1))
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("5.78") & "+psi" & valdiv("0.70") & "gam·n<sub>1,k</sub>" & valdiv("-3.28"), row(3, 2))
        ' or: s alone gives the larger deflection and the larger shear per kmod, and replaces them.
        Assert.Equal(14.0, row(4, 0), 9)
        Assert.Equal("gam·s<sub>k</sub>" & valdiv("9.33"), row(4, 2))
        Assert.Equal(-1.5, row(0, 0), 9)
        ' Row 1 takes g's minimum plus the factored n in the same way.
        Assert.Equal(-1.484375 * 1.35 - 0.7 * 1.5 * 1.640625, row(1, 0), 9)
        ' The composition appends " +if+" and " <or>" markers in the order the cases were applied.
        Assert.Equal("gam·g<sub>k</sub> +if+psi" & valdiv("0.70") & "gam·n<sub>1,k</sub> <or>gam·s<sub>k</sub>", sup.composition)
        ' Nodes: n lowers the minimum reaction and goes to rows 1 and 5 (N); s replaces row 1 and
        ' goes to row 7 (S).
        Dim node = sup.sup_nodes.itemByKey(3)
        ' 45.78125 × 1.35 = 61.8046875, the maximum reaction from g alone.
        Assert.Equal(45.78125 * 1.35, node(0, 0), 9)
        Assert.Equal(15.0, node(1, 0), 9)
        ' 0.7 × 1.5 × 18.28125 = 19.1953125.
        Assert.Equal(0.7 * 1.5 * 18.28125, node(5, 0), 9)
        Assert.Equal(18.28125, node(5, 3), 9)
        Assert.Equal(0.0, node(4, 0))
        Assert.Equal(15.0, node(7, 0), 9)
        Assert.Equal(0.0, node(6, 0))
    End Sub

    <Fact>
    Public Sub AddIfComparesEffectsPerKmod()
        ' One span of 4 and no cantilever; g and s have kmod 0.6 and n has 0.9.
        Dim dutr As Object = Beam.Solved(0, New Double() {4}, 0, Sub(d)
                                                                     d.addLC(10, "g", 1, 0.6).addq(1, 10)
                                                                     d.addLC(20, "n", 1, 0.9).addq(1, 1)
                                                                     d.addLC(30, "s", 1, 0.6).addq(1, 1)
                                                                 End Sub)
        Dim sup As Object = CreateObject("cylaTro.c_sup")
        dutr.lcSup(10, sup, wmd_add)
        ' 22 / 0.9 is less than 20 / 0.6: the larger moment is not taken.
        dutr.lcSup(20, sup, wmd_addif)
        ' g alone gives 10 × 4² / 8 = 20 at midspan.
        Assert.Equal(20.0, sup.sup_beam.itemByKeyPair(1, 0.5)(2, 0), 9)
        dutr.lcSup(30, sup, wmd_addif)
        ' For s, 22 / 0.6 exceeds 20 / 0.6, so this time the add-if takes it.
        Assert.Equal(22.0, sup.sup_beam.itemByKeyPair(1, 0.5)(2, 0), 9)
        ' add keeps the largest kmod, but deflection rows always get 0.6.
        dutr.lcSup(20, sup, wmd_add)
        Dim row = sup.sup_beam.itemByKeyPair(1, 0.5)
        ' Adding n to 22 gives 24, and the row takes kmod 0.9.
        Assert.Equal(24.0, row(2, 0), 9)
        Assert.Equal(0.9, row(2, 1))
        Assert.Equal(0.6, row(4, 1))
    End Sub

    <Fact>
    Public Sub CaptionsFollowTheLoadCaseNumber()
        Dim dutr As Object = Beam.Solved(0, New Double() {4}, 0, Sub(d)
                                                                     d.addLC(23, "n", 1).addq(1, 1)
                                                                     d.addLC(110, "G", 1).addq(1, 1)
                                                                     d.addLC(250, "x", 1).addq(1, 1)
                                                                 End Sub)
        Dim sup As Object = CreateObject("cylaTro.c_sup")
        ' Arguments: case, number, mode, factor, partial factor, flag, combination string, factor
        ' label and span flag.
        sup.lcSup(dutr.loadCases.itemByKey(23), 23, wmd_add, 1, 1.5, True, "", Nothing, True)
        sup.lcSup(dutr.loadCases.itemByKey(110), 110, wmd_addif, 0.6, 1, True, "", "ψ0")
        sup.lcSup(dutr.loadCases.itemByKey(250), 250, wmd_or)
        ' With a factor label, "ψ0" stands in place of "psi"; case 250 with defaults contributes
        ' only its number.
        Assert.Equal("gam·n<sub>3,k</sub> +if+ψ0" & valdiv("0.60") & "·G<sub>k</sub> <or>250", sup.composition)
        ' Units digits 0 and 8 name the cantilevers.
        Dim spanwise As Object = CreateObject("cylaTro.c_sup")
        ' Case 23 filed under 30 and 38 is captioned s, not n, so the letter follows the number
        ' passed rather than the case's name.
        spanwise.lcSup(dutr.loadCases.itemByKey(23), 30, wmd_add, 1, 1, True, "", Nothing, True)
        spanwise.lcSup(dutr.loadCases.itemByKey(23), 38, wmd_add, 1, 1, True, "", Nothing, True)
        Assert.Equal("s<sub>KL,k</sub> +s<sub>KR,k</sub>", spanwise.composition)
        ' combStr G sends the case to node rows 2 and 3 as well; other rows keep their zeros.
        Dim g As Object = CreateObject("cylaTro.c_sup")
        g.lcSup(dutr.loadCases.itemByKey(110), 110, wmd_add, 1, 1, True, "g")
        Dim node = g.sup_nodes.itemByKey(1)
        ' One span of 4 under load 1 gives a support value of 2.0, which here also lands in rows 2
        ' and 3.
        Assert.Equal(2.0, node(2, 0), 9)
        Assert.Equal(2.0, node(3, 3), 9)
        Assert.Equal(0.0, node(4, 0))
        ' Without zero rows a new node entry is labelled with the load case's short name.
        Dim lc As Object = dutr.loadCases.itemByKey(23)
        lc.short = "N"
        Dim fresh As Object = CreateObject("cylaTro.c_sup")
        ' The sixth argument False is the no-zero-rows form.
        fresh.lcSup(lc, 23, wmd_add, 1, 1, False)
        ' The short name was set to "N", while the expected label reads " n".
        Assert.Equal(" n" & valdiv("2.00"), fresh.sup_nodes.itemByKey(2)(1, 2))
        Assert.Equal(2.0, fresh.sup_beam.itemByKeyPair(1, 0.0)(0, 0), 9)
    End Sub

    <Fact>
    Public Sub MergesSuperpositions()
        Dim dutr As Object = solved()
        Dim a As Object = combined(dutr)
        Dim b As Object = selfWeight(dutr)
        b.name = "B"
        ' Factor 0.9 and 1.1 act on a's values together as 0.99.
        b.SupSup(a, wmd_add, 0.9, 1.1)
        Dim row = b.sup_beam.itemByKeyPair(2, 0.5)
        ' 4.359375 is a's minimum moment at this point; 7.8046875 + 0.99 × 4.359375 ≈ 12.12.
        Assert.Equal(7.8046875 + 0.99 * 4.359375, row(3, 0), 9)
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("5.78") & "+psi" & valdiv("0.90") & "gam· a" & valdiv("4.36") & "[" & a.sup_beam.itemByKeyPair(2, 0.5)(3, 2) & "]", row(3, 2))
        ' Node text keeps the receiver's own part and appends the source's.
        Dim node = b.sup_nodes.itemByKey(3)
        ' 61.8046875 + 0.99 × 61.8046875 = 45.78125 × 1.35 × 1.99.
        Assert.Equal(45.78125 * 1.35 * 1.99, node(0, 0), 9)
        ' Characteristic values add unscaled.
        Assert.Equal(45.78125 + 45.78125, node(0, 3), 9)
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("45.78") & "+psi" & valdiv("0.90") & "gam· a" & valdiv("61.80") & "[gam·g<sub>k</sub>" & valdiv("45.78") & "]", node(0, 2))
        ' The composition names a by its name "A" after the two factors.
        Assert.Equal("gam·g<sub>k</sub> +0.90· 1.10·  A", b.composition)
    End Sub

    ''' <summary>
    ''' Snow (31) on the middle one of three spans of 6, superposed as S.
    ''' </summary>
    Private Function snow() As Object
        ' The middle span of 6 carries snow 5 with partial factor 1.5: 13.5 × 1.5 = 20.25 at
        ' midspan, and the reaction is 16.5 × 1.5 = 24.75.
        Dim dutr As Object = Beam.Solved(0, New Double() {6, 6, 6}, 0, Sub(d) d.addLC(31, "s", 1.5, 0.9).addq(2, 5))
        Dim c As Object = CreateObject("cylaTro.c_sup")
        dutr.lcSup(31, c, wmd_add)
        c.name = "S"
        c.short = "S"
        Return c
    End Function

    <Fact>
    Public Sub MergesIntoAnEmptySuperpositionWithoutZeroRows()
        Dim c As Object = snow()
        Dim h As Object = CreateObject("cylaTro.c_sup")
        ' Merging into an empty h with the fifth argument False copies c's design values.
        h.SupSup(c, wmd_add, 1, 1, False)
        Assert.Equal(20.25, h.sup_beam.itemByKeyPair(2, 0.5)(2, 0), 9)
        Dim node = h.sup_nodes.itemByKey(2)
        Assert.Equal(24.75, node(0, 0), 9)
        Assert.Equal(" s" & valdiv("24.75") & "[gam·s<sub>k</sub>" & valdiv("16.50") & "]", node(0, 2))
        ' Each row of the new node entry shows its own value.
        Assert.Equal(" s" & valdiv("0.00") & "[]", node(9, 2))
        ' The source keeps its own texts.
        Assert.Equal({"gam·s<sub>k</sub>" & valdiv("13.50"), "gam·s<sub>k</sub>" & valdiv("16.50")},
                     {c.sup_beam.itemByKeyPair(2, 0.5)(2, 2), c.sup_nodes.itemByKey(2)(0, 2)})
        ' PSI scales the new entries' values, and every row is labelled.
        Dim p As Object = CreateObject("cylaTro.c_sup")
        ' Factor 0.7 gives 20.25 × 0.7 = 14.175 and 24.75 × 0.7 = 17.325.
        p.SupSup(c, wmd_add, 0.7, 1, False)
        Dim beamRow = p.sup_beam.itemByKeyPair(2, 0.5)
        Assert.Equal(20.25 * 0.7, beamRow(3, 0), 9)
        Assert.Equal("psi" & valdiv("0.70") & " s" & valdiv("20.25") & "[gam·s<sub>k</sub>" & valdiv("13.50") & "]", beamRow(3, 2))
        Assert.Equal(24.75 * 0.7, p.sup_nodes.itemByKey(2)(1, 0), 9)
    End Sub

    <Fact>
    Public Sub MergingKeepsTheCompositionAndTakesASourceOfNodesAlone()
        Dim c As Object = snow()
        ' A receiver from a one-span beam lacks spans 2 and 3.
        Dim one As Object = Beam.Solved(0, New Double() {6}, 0, Sub(d) d.addLC(10, "g", 1).addq(1, 1))
        Dim r As Object = CreateObject("cylaTro.c_sup")
        one.lcSup(10, r, wmd_add)
        ' The merge adds span 2 from c even though r's beam had only one span.
        r.SupSup(c, wmd_add)
        Assert.Equal("g<sub>k</sub> + S", r.composition)
        Assert.Equal(20.25, r.sup_beam.itemByKeyPair(2, 0.5)(2, 0), 9)

        Dim n As Object = CreateObject("cylaTro.c_sup")
        n.name = "R"
        ' n holds a single node entry from c and no beam entries.
        n.sup_nodes.Add(c.sup_nodes.itemByKey(2), 2)
        Dim h As Object = CreateObject("cylaTro.c_sup")
        h.SupSup(n, wmd_add)
        Assert.Equal(24.75, h.sup_nodes.itemByKey(2)(0, 0), 9)
        ' With no composition of its own, h shows only the source's name.
        Assert.Equal(" R", h.composition)
    End Sub

    <Fact>
    Public Sub MergesUnderAddIfAndOrAndSkipsAZeroFactor()
        Dim dutr As Object = solved()
        Dim a As Object = combined(dutr)
        Dim b As Object = selfWeight(dutr)
        ' The seventh argument False and the eighth True limit the merge to the maximum row, as
        ' the next assertions show.
        b.SupSup(a, wmd_addif, 1, 1, True, Nothing, False, True)
        Dim row = b.sup_beam.itemByKeyPair(2, 0.5)
        ' a's maximum moment raises the maximum row; its minimum, 4.36, would raise the minimum row.
        Assert.Equal(7.8046875 * 2, row(2, 0), 9)
        Assert.Equal(7.8046875, row(3, 0), 9)
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("5.78") & "+ a" & valdiv("7.80"), row(2, 2))

        Dim c As Object = selfWeight(dutr)
        ' The or merge replaces row 4 with a's value from s alone and leaves the maximum moment
        ' row unchanged.
        c.SupSup(a, wmd_or, 1, 1, True, Nothing, True, False)
        row = c.sup_beam.itemByKeyPair(2, 0.5)
        Assert.Equal(14.0, row(4, 0), 9)
        Assert.Equal("gam·g<sub>k</sub>" & valdiv("4.90") & "gam·s<sub>k</sub>" & valdiv("9.33"), row(4, 2))
        Assert.Equal(7.8046875, row(2, 0), 9)

        Dim before = c.sup_beam.itemByKeyPair(2, 0.5)(2, 0)
        ' A factor of 0 leaves every value unchanged.
        c.SupSup(a, wmd_add, 0, 1)
        Assert.Equal(before, c.sup_beam.itemByKeyPair(2, 0.5)(2, 0))
    End Sub

    <Fact>
    Public Sub ReadsTheResultTablesBack()
        Dim a As Object = combined(solved())
        ' Columns: value, span name, relative position, kmod and span length.
        Dim uls = a.getMaxResultArray(-1, -1, wm_ULS, ls, idxL, lNameIdx, spannames)
        Assert.Equal(New Object() {50.2734375, "2", 0.0, 0.9, 4.0}, row(uls, 0))
        Assert.Equal(New Object() {-29.00390625, "1", 1.0, 0.6, 4.0}, row(uls, 1))
        Assert.Equal(New Object() {-23.203125, "1", 1.0, 0.6, 4.0}, row(uls, 3))
        Dim fire = a.getMaxResultArray(-1, -1, wm_FIRE, ls, idxL, lNameIdx, spannames)
        Assert.Equal(New Object() {20.46375, "2", 0.4, "-", 4.0}, row(fire, 2))

        Dim table = a.getResultArray(-1, -1, wm_ULS, ls, idxL, lNameIdx, spannames)
        ' One row per beam entry. Row 12 is the first span at 0.1, and its fourth column 1.9 = 1.5
        ' + 0.1 × 4 is measured from the cantilever's free end.
        Assert.Equal(33, UBound(table, 1) + 1)
        Assert.Equal(New Object() {"1", 4.0, 0.1, 1.9}, New Object() {table(12, 0), table(12, 1), table(12, 2), table(12, 3)})
        Assert.Equal(a.sup_beam.itemByKeyPair(2, 0.1)(2, 0), table(12, 6))
        Dim sls = a.getResultArray(-1, -1, wm_SLS, ls, idxL, lNameIdx, spannames)
        ' Row 16 is entry 11 + 5, the first span at 0.5, and the SLS table reads row 5 of that
        ' entry.
        Assert.Equal(a.sup_beam.itemByKeyPair(2, 0.5)(5, 0), sls(16, 1))
        ' Without loads the load and H columns stay 0; SLS needs none of the lookups.
        Dim bare = a.getResultArray(-1, -1, wm_ULS, Nothing, idxL, lNameIdx, spannames)
        Assert.Equal(New Object() {"1", 0.0, 0.1, 0.0}, New Object() {bare(12, 0), bare(12, 1), bare(12, 2), bare(12, 3)})
        Assert.Equal(sls(16, 1), a.getResultArray(-1, -1, wm_SLS)(16, 1))
        Assert.Equal("A.html", a.htmlFilename)
        ' With True, the file name is placed in the directory of the CylaTro assembly.
        Assert.Equal(IO.Path.GetDirectoryName(GetType(CylaTro.c_sup).Assembly.Location) & "\A.html", a.htmlFilename(True))
    End Sub

    <Fact>
    Public Sub ResultTablesCompareEachSpanByItsLength()
        ' Spans 4 and 8: the short span governs when its value per length is larger.
        Dim dutr As Object = Beam.Solved(0, New Double() {4, 8}, 0, Sub(d)
                                                                        ' The first span gets load 10 over length 4, the
                                                                        ' second 3 over length 8.
                                                                        Dim g = d.addLC(10, "g", 1, 0.6)
                                                                        g.addq(1, 10)
                                                                        g.addq(2, 3)
                                                                        Dim q = d.addLC(20, "q", 1, 0.6)
                                                                        q.addq(1, 10)
                                                                        q.addq(2, 1.5)
                                                                    End Sub)
        Dim lengths() As Double = {4, 8}, idx() As Integer = {0, 0, 1}, nameIdx() As Integer = {0, 1}, names() As String = {"1", "2"}
        Dim strength As Object = CreateObject("cylaTro.c_sup")
        dutr.lcSup(10, strength, wmd_add)
        Dim uls = strength.getMaxResultArray(-1, -1, wm_ULS, lengths, idx, nameIdx, names)
        ' The support moment is −(10·64 + 3·512)/(8·12) = −22.667, so the first span's end value
        ' is 20 − 22.667 / 4 = 14.333.
        Assert.Equal(New Object() {14.333333333, "1", 0.0, 0.6, 4.0}, row(uls, 0))
        Assert.Equal(New Object() {10.133333333, "1", 0.4, 0.6, 4.0}, row(uls, 2))
        Dim fire = strength.getMaxResultArray(-1, -1, wm_FIRE, lengths, idx, nameIdx, names)
        Assert.Equal("1", fire(2, 1))
        Dim service As Object = CreateObject("cylaTro.c_sup")
        dutr.lcSup(20, service, wmd_add)
        Dim sls = service.getMaxResultArray(-1, -1, wm_SLS, lengths, idx, nameIdx, names)
        Assert.Equal(New Object() {18.666666667, "1", 0.5, 4.0}, row(sls, 0, 3))
    End Sub

    <Fact>
    Public Sub SlsKeepsTheCantileverApart()
        Dim a As Object = combined(solved())
        ' The first argument 1 adds columns 4 to 7 holding the cantilever's own governing value,
        ' span KL, position 0 and length 1.5.
        Dim sls = a.getMaxResultArray(1, -1, wm_SLS, ls, idxL, lNameIdx, spannames)
        Assert.Equal(New Object() {34.15625, "2", 0.5, 4.0, 15.01171875, "KL", 0.0, 1.5}, row(sls, 0, 7))
        Assert.Equal(New Object() {-6.144, "2", 0.4, 4.0, -18.0, "KL", 0.0, 1.5}, row(sls, 1, 7))
        ' An empty superposition gives the default rows.
        Dim empty As Object = CreateObject("cylaTro.c_sup")
        ' The default row is value 0, name 0, position 0, kmod 1 and length 0.
        Assert.Equal(New Object() {0.0, 0, 0.0, 1.0, 0.0}, row(empty.getMaxResultArray(), 0))
    End Sub

    <Fact>
    Public Sub SupportTablesSelectRowHalves()
        Dim a As Object = combined(solved())
        Dim lK() As String = {"g", "n", "s", "w"}
        ' Mode 0 gives one row per node, with the maximum entry in columns 0 to 5 and the minimum
        ' entry in columns 6 to 11.
        Dim both = a.getMaxSupportArray(lK, 0)
        Assert.Equal(3, UBound(both, 1) + 1)
        Assert.Equal(New Object() {"B d", 61.8046875, 45.78125, "", 0.6, 1.35, "B d", 15.0, 10.0, "", 0.9, 1.5}, row(both, 1, 11))
        Dim maxima = a.getMaxSupportArray(lK, 1)
        ' Mode 1 returns only the six maximum columns.
        Assert.Equal(New Object() {"C d", 21.19921875, 15.703125, "", 0.6, 1.35}, row(maxima, 2, 5))
        Dim minima = a.getMaxSupportArray(lK, -1)
        ' Mode −1 lists characteristic entries, such as A N,k and A S,k, with their letter from
        ' lK.
        Assert.Equal(9, UBound(minima, 1) + 1)
        Assert.Equal(New Object() {"A N,k", "", -1.640625, "n", 0.9, 1.05}, row(minima, 0, 5))
        Assert.Equal(New Object() {"A S,k", "", 7.0, "s", 0.9, 1.5}, row(minima, 1, 5))
    End Sub

    Private Shared Function row(ByVal table As Object, ByVal i As Integer, Optional ByVal last As Integer = 4) As Object()
        ' Copies columns 0 to last of row i and rounds Doubles to 9 places so that Assert.Equal
        ' can compare whole object arrays exactly.
        Dim r(last) As Object
        For j = 0 To last
            r(j) = table(i, j)
            If TypeOf r(j) Is Double Then r(j) = Math.Round(r(j), 9)
        Next
        Return r
    End Function
End Class
