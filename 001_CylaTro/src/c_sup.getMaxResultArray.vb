' Finds, among the nested entries of sup_beam, the ones with the largest and smallest results
' relative to a per-entry scale, and returns them as a small Object table. One method serves three
' modes chosen by the resType flags: ULS, SLS and FIRE. Each mode walks every outer key of
' sup_beam and every inner key under it, fetches a matrix with itemByKeyPair, and divides chosen
' matrix values by a scale taken from ls. It keeps a running extreme per result row and rewrites
' that row whenever a new extreme appears. The caller's idxL and lNameIdx arrays map an outer key
' to its entry in ls and to its name in spannames.
Partial Public Class c_sup

    ''' <summary>
    ''' Returns a two-dimensional Object array. Each outer key k is mapped to its scale ls(idxL(k))
    ''' and its name spannames(lNameIdx(idxL(k))). These lookups are not error-trapped, so whenever
    ''' sup_beam has entries, ls, idxL, lNameIdx and spannames must all be passed even though they
    ''' are Optional. klKey and krKey are used only in the SLS branch.
    ''' </summary>
    Public Function getMaxResultArray(Optional ByVal klKey As Integer = -1, Optional ByVal krKey As Integer = -1, Optional ByVal resType As wm_supResType = wm_supResType.wm_ULS, Optional ls As Object = Nothing, Optional idxL As Object = Nothing, Optional lNameIdx As Object = Nothing, Optional spannames As Object = Nothing)
        Dim res(,) As Object
        Dim load_vals As Boolean = False
        ' load_vals is set only when ls is a Double array, and only then is the ls value copied
        ' into the result rows. The scale lookups read ls either way.
        If TypeName(ls) = "Double()" Then load_vals = True
        ' The flags are tested with a bitwise And in the order ULS, SLS, FIRE, and each branch
        ' ends with Exit Function, so when several flags are set only the first one is handled.
        If (resType And wm_supResType.wm_ULS) Then
            Dim ja As Integer

            ' Four result rows, one per matrix row 0 to 3, each with five columns: raw value, span
            ' name, inner key, matrix column 1 and the ls value. Column 3 starts at 1.0 and the
            ' others at zero, which is what a row returns if it never finds an extreme.
            ReDim res(3, 4)
            For ja = LBound(res, 1) To UBound(res, 1)
                res(ja, 0) = 0.0#
                res(ja, 1) = 0
                res(ja, 2) = 0.0#
                res(ja, 3) = 1.0
                res(ja, 4) = 0.0
            Next
            ' invalid or empty sup_beam
            If sup_beam.count = 0 Then GoTo skeletonResults

            Dim scale_1 As Double = 0.0#
            Dim scale_2 As Double = 0.0#

            ' Running extremes of scaled values all start at zero. A maximum is recorded only once
            ' a scaled value rises above zero, and a minimum only once one falls below zero, so a
            ' row whose values are all of one sign keeps its defaults.
            Dim overallmVert_1 As Double = 0.0#
            Dim overallmin_1 As Double = 0.0#
            Dim overallmVert_2 As Double = 0.0#
            Dim overallmin_2 As Double = 0.0#

            Dim idVL_1, idVL_2
            Dim thisscale As Double

            ' Outer keys come from sup_beam.keys(True, True). Because the comparisons are strict,
            ' when two entries give equal scaled values the one reached first in this order is
            ' kept.
            For Each idVL_1 In sup_beam.keys(True, True)
                ' The scale is ls at the key's index, doubled when the span name starts with K.
                ' Example: name K1 with ls 2.5 gives scale 5, so a value of 10 compares as 2. Name
                ' F2 with ls 3 and a value of 9 compares as 3 and wins the maximum.
                If Left(spannames(lNameIdx(idxL(idVL_1))), 1) = "K" Then
                    thisscale = 2 * ls(idxL(idVL_1))
                Else
                    thisscale = ls(idxL(idVL_1))
                End If
                ' Each key's values are compared divided by its scale. The divisor is forced to 1.0
                ' when it is zero, so the comparisons never divide by zero.
                scale_1 = thisscale
                ' scale_1 serves result rows 0 and 1 and scale_2 serves rows 2 and 3. Both are set
                ' from the same value.
                scale_2 = thisscale
                If scale_1 = 0.0 Then scale_1 = 1.0
                If scale_2 = 0.0 Then scale_2 = 1.0
                ' Each inner key under the outer key yields one matrix. In that matrix, column 0
                ' holds the value being compared.
                For Each idVL_2 In sup_beam.keys2ForKey(idVL_1)
                    ' the matrix...
                    Dim thismat
                    thismat = sup_beam.itemByKeyPair(idVL_1, idVL_2)
                    '           1 2 3 4 5
                    '           1 2 3 4 5
                    For ja = LBound(res, 1) To UBound(res, 1)
                        Dim thisitem As Integer
                        Dim changed As Boolean
                        ' In this branch, matrix row ja feeds result row ja directly.
                        thisitem = ja
                        changed = False
                        Select Case ja
                            Case 0 To 1
                                ' for max and min Mz we need those that lie in the positive
                                If ja Mod 2 = 0 Then
                                    ' Even rows (0 and 2) keep the largest scaled value and odd
                                    ' rows (1 and 3) the smallest. Rows 0 and 1 have trackers
                                    ' separate from rows 2 and 3, so each pair is independent.
                                    If thismat(thisitem, 0) / scale_1 > overallmVert_1 Then
                                        overallmVert_1 = thismat(thisitem, 0) / scale_1
                                        changed = True
                                    End If
                                Else
                                    If thismat(thisitem, 0) / scale_1 < overallmin_1 Then
                                        overallmin_1 = thismat(thisitem, 0) / scale_1
                                        changed = True
                                    End If
                                End If
                            Case 2 To 3
                                ' for max and min My we need those that lie in the positive
                                If ja Mod 2 = 0 Then
                                    If thismat(thisitem, 0) / scale_2 > overallmVert_2 Then
                                        overallmVert_2 = thismat(thisitem, 0) / scale_2
                                        changed = True
                                    End If
                                Else
                                    If thismat(thisitem, 0) / scale_2 < overallmin_2 Then
                                        overallmin_2 = thismat(thisitem, 0) / scale_2
                                        changed = True
                                    End If
                                End If
                        End Select
                        ' On a new extreme the whole result row is overwritten, so all its columns
                        ' describe the same entry.
                        If changed Then
                            ' The raw value is stored, not the scaled value that won the
                            ' comparison.
                            res(ja, 0) = thismat(thisitem, 0)
                            res(ja, 1) = spannames(lNameIdx(idxL(idVL_1)))
                            res(ja, 2) = idVL_2
                            res(ja, 3) = thismat(thisitem, 1)
                            If load_vals Then
                                ' Errors are ignored only for this copy. If it fails, column 4
                                ' keeps its previous content.
                                On Error Resume Next
                                res(ja, 4) = ls(idxL(idVL_1))
                                On Error GoTo 0
                            End If
                        End If
                    Next ja
                Next
            Next
            ' The ULS table is returned here without reaching skeletonResults.
            getMaxResultArray = res
            Exit Function
        End If
        ' CYLATRO
        '       !   also adds k- and l- named items
        '           1 2 3 4 5
        '           1 2 3 4 5 6 7 8
        '           ~ ~ ~ ~ ~ ~ ~ ~
        '           1 2 3 4 5 6 7 8
        '                                                     _l bzw _k at ULS
        If (resType And wm_supResType.wm_SLS) Then
            ' SLS compares matrix rows 4 and 5 and splits the entries into two groups by outer
            ' key: keys other than klKey and krKey, and those two keys themselves.
            Dim ka, ja, stored_items As Integer


            ' Row 0 holds the maximum from matrix row 4 and row 1 the minimum from matrix row 5.
            ' Columns 0 to 3 hold value, span name, inner key and ls value for the first group,
            ' and columns 4 to 7 hold the same for the klKey/krKey group.
            ReDim res(1, 8)

            For ja = LBound(res, 1) To UBound(res, 1)
                res(ja, 0) = 0.0#
                res(ja, 1) = 0
                res(ja, 2) = 0.0#
                res(ja, 3) = 0.0
                res(ja, 4) = 0.0
                res(ja, 5) = 0
                res(ja, 6) = 0.0
                res(ja, 7) = 0.0
            Next
            ' invalid or empty sup_beam
            If sup_beam.count = 0 Then GoTo skeletonResults
            ' arithmetic res
            '.    calc maximum
            '       a) calc max value / scale
            '       b) select maximum
            '.    scale omax

            Dim scale_3 As Double = 0.0#   ' LS Rechner
            Dim overallmVert_1s As Double = 0.0#
            Dim overallmVert_2s As Double = 0.0#
            Dim overallmin_1s As Double = 0.0#
            Dim overallmin_2s As Double = 0.0#

            Dim idVL_3, idVL_4
            Dim thisscale As Double

            stored_items = 0
            For Each idVL_3 In sup_beam.keys(True, True)
                ' The scale is derived as in the ULS branch, with a single divisor for both rows.
                If Left(spannames(lNameIdx(idxL(idVL_3))), 1) = "K" Then
                    thisscale = 2 * ls(idxL(idVL_3))
                Else
                    thisscale = ls(idxL(idVL_3))
                End If

                scale_3 = thisscale
                ' A zero scale is replaced by 1 so the divisions below stay defined.
                If scale_3 = 0.0 Then scale_3 = 1.0

                For Each idVL_4 In sup_beam.keys2ForKey(idVL_3)
                    Dim thismat
                    thismat = sup_beam.itemByKeyPair(idVL_3, idVL_4)
                    '           1 2 3 4 5
                    '           1 2 3 4 5
                    '           1 2 3 4 5 6
                    '           1 2 3 4 5 6
                    For ka = 0 To 1
                        ' ka picks the group and ja picks maximum (0) or minimum (1). For example,
                        ' ka = 1 with ja = 1 writes the klKey/krKey minimum of matrix row 5 into
                        ' res(1, 4) through res(1, 7).
                        For ja = 0 To 1

                            Dim thisitem As Integer
                            Dim changed As Boolean

                            ' Matrix rows 4 and 5 are read, while the result row is ja.
                            thisitem = 4 + ja

                            ' KLuI
                            If ka = 0 Then
                                ' Group 0 skips the two given keys and group 1 keeps only them.
                                ' With both keys left at -1, group 1 collects only an outer key
                                ' equal to -1; otherwise its columns stay zero.
                                If idVL_3 = klKey Or idVL_3 = krKey Then
                                    GoTo containue_modified
                                End If
                            ElseIf ka = 1 Then
                                If Not (idVL_3 = klKey Or idVL_3 = krKey) Then
                                    GoTo containue_modified
                                End If
                            End If
                            ' changed is reset after the group test, because a skipped pass jumps
                            ' past every use of it.
                            changed = False
                            If ja Mod 2 = 0 Then
                                ' IIf picks the current group's tracker. Each group has its own
                                ' maximum and minimum, both starting at zero, so the two groups
                                ' never compete.
                                If thismat(thisitem, 0) / scale_3 > IIf(ka = 1, overallmVert_2s, overallmVert_1s) Then
                                    If ka = 1 Then
                                        overallmVert_2s = thismat(thisitem, 0) / scale_3
                                    Else
                                        overallmVert_1s = thismat(thisitem, 0) / scale_3
                                    End If
                                    changed = True
                                End If
                            Else
                                If thismat(thisitem, 0) / scale_3 < IIf(ka = 1, overallmin_2s, overallmin_1s) Then
                                    If ka = 1 Then
                                        overallmin_2s = thismat(thisitem, 0) / scale_3
                                    Else
                                        overallmin_1s = thismat(thisitem, 0) / scale_3
                                    End If
                                    changed = True
                                End If
                            End If
                            If changed Then
                                ' ka * 4 offsets into the group's four columns: 0 for the first
                                ' group and 4 for the second. Matrix column 1 is not copied in
                                ' this branch.
                                res(ja, ka * 4) = thismat(thisitem, 0)
                                res(ja, ka * 4 + 1) = spannames(lNameIdx(idxL(idVL_3)))
                                res(ja, ka * 4 + 2) = idVL_4
                                If load_vals Then
                                    On Error Resume Next
                                    res(ja, ka * 4 + 3) = ls(idxL(idVL_3))
                                    On Error GoTo 0
                                End If
                            End If
containue_modified:
                        Next
                    Next
                    stored_items = stored_items + 1
                Next
            Next
            ' The SLS table is returned directly.
            getMaxResultArray = res
            Exit Function
        End If
        '   also adds k- and l- named items
        ' SLS ENDE              .
        If (resType And wm_supResType.wm_FIRE) Then
            Dim ja As Integer


            ' FIRE uses the ULS layout and comparisons. Only column 3 differs: it starts as an
            ' empty string and is set to a dash for any row that finds an extreme, instead of
            ' taking matrix column 1.
            ReDim res(3, 4)
            For ja = LBound(res, 1) To UBound(res, 1)
                res(ja, 0) = 0.0#
                res(ja, 1) = 0
                res(ja, 2) = 0.0#
                res(ja, 3) = ""
                res(ja, 4) = 0.0
            Next
            ' invalid or empty sup_beam
            If sup_beam.count = 0 Then GoTo skeletonResults

            Dim scale_1 As Double = 0.0#
            Dim scale_2 As Double = 0.0#

            Dim overallmVert_1 As Double = 0.0#
            Dim overallmVert_2 As Double = 0.0#
            Dim overallmin_1 As Double = 0.0#
            Dim overallmin_2 As Double = 0.0#

            Dim idVL_1, idVL_2
            Dim thisscale As Double

            ' The same scale, zero fallback and key-order rules as in the ULS loop apply here.
            For Each idVL_1 In sup_beam.keys(True, True)
                If Left(spannames(lNameIdx(idxL(idVL_1))), 1) = "K" Then
                    thisscale = 2 * ls(idxL(idVL_1))
                Else
                    thisscale = ls(idxL(idVL_1))
                End If

                scale_1 = thisscale
                scale_2 = thisscale
                If scale_1 = 0.0 Then scale_1 = 1.0
                If scale_2 = 0.0 Then scale_2 = 1.0

                For Each idVL_2 In sup_beam.keys2ForKey(idVL_1)
                    Dim thismat
                    thismat = sup_beam.itemByKeyPair(idVL_1, idVL_2)

                    '           1 2 3 4 5
                    '           1 2 3 4 5
                    '           1 2 3 4 5
                    '           1 2 3 4 5
                    For ja = LBound(res, 1) To UBound(res, 1)
                        Dim thisitem As Integer
                        Dim changed As Boolean

                        thisitem = ja

                        changed = False
                        Select Case ja
                            Case 0 To 1
                                ' for max and min Mz we need those that lie in the positive
                                If ja Mod 2 = 0 Then
                                    ' Even rows keep the maximum and odd rows the minimum, each
                                    ' pair with its own trackers, as in the ULS branch.
                                    If thismat(thisitem, 0) / scale_1 > overallmVert_1 Then
                                        overallmVert_1 = thismat(thisitem, 0) / scale_1
                                        changed = True
                                    End If
                                Else
                                    If thismat(thisitem, 0) / scale_1 < overallmin_1 Then
                                        overallmin_1 = thismat(thisitem, 0) / scale_1
                                        changed = True
                                    End If
                                End If
                            Case 2 To 3
                                ' for max and min My we need those that lie in the positive
                                If ja Mod 2 = 0 Then
                                    If thismat(thisitem, 0) / scale_2 > overallmVert_2 Then
                                        overallmVert_2 = thismat(thisitem, 0) / scale_2
                                        changed = True
                                    End If
                                Else
                                    If thismat(thisitem, 0) / scale_2 < overallmin_2 Then
                                        overallmin_2 = thismat(thisitem, 0) / scale_2
                                        changed = True
                                    End If
                                End If
                        End Select
                        If changed Then
                            res(ja, 0) = thismat(thisitem, 0)
                            res(ja, 1) = spannames(lNameIdx(idxL(idVL_1)))
                            res(ja, 2) = idVL_2
                            res(ja, 3) = "-"  ' löscht SLSc messages
                            If load_vals Then
                                On Error Resume Next
                                res(ja, 4) = ls(idxL(idVL_1))
                                On Error GoTo 0
                            End If
                        End If
                    Next ja
                Next
            Next
            ' The FIRE table is returned directly.
            getMaxResultArray = res
            Exit Function
        End If

' Reached by GoTo when sup_beam is empty, which returns the branch's default table. It is also
' reached by falling through when resType has none of the three flags; in that case res was never
' dimensioned and the returned array is unallocated.
skeletonResults:
        getMaxResultArray = res
    End Function
End Class
