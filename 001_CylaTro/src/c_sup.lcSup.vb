' Merges one source load case's beam and node results into the running superposition tables
' sup_beam and sup_nodes, and appends this case's caption to the composition string. The source is
' late bound; it must expose res_beams, res_nodes, GAMMA, kmod and short. Each stored row holds a
' scaled value (PSI·GAMMA·source GAMMA), a kmod, and an HTML caption; node rows also hold the
' unscaled effect. The rule decides the merge: always add (wmd_add), add only when it raises the
' maximum or lowers the minimum (wmd_addif), or replace when the new case alone governs (wmd_or).
' Callers invoke it once per case, so sup_beam, sup_nodes and composition build up across calls.
Partial Public Class c_sup

    ''' <summary>
    ''' Initializes the superposition with the results
    ''' </summary>
    ''' <param name="sourceLc">Source load class from which results will be added</param>
    ''' <param name="lcIdx">Index of load combination</param>
    ''' <param name="rule">Superposition rule</param>
    ''' <param name="PSI">Multiplicator factor</param>
    ''' <param name="GAMMA">Safety multiply factor (e.g. conservative values or mean depending on the effect)</param>
    ''' <param name="initWithZeros">Initialize results with 0 ?</param>
    Public Sub lcSup(ByVal sourceLc As Object, _
                      ByVal lcIdx As Integer, _
                      ByVal rule As c_Dutr.wmd_rule, _
                      Optional ByVal PSI As Double = 1.0, _
                      Optional ByVal GAMMA As Double = 1.0, _
                      Optional ByVal initWithZeros As Boolean = True, _
                      Optional ByVal combStr As String = "", _
                      Optional ByVal psiCaption As String = Nothing, _
                      Optional ByVal isSpanwise As Boolean = False)
        'constant cases solved by case (we solve only for MSd , VSd and NSd). Should be extended in future (fatigue, extra results,..)
        Const G As Integer = 0
        Const P1 As Integer = 1
        Const P2 As Integer = 2
        Const P3 As Integer = 3
        Const W As Integer = 3
        Const N As Integer = 1 'same as P1
        Const S As Integer = 2 'same as P2

        'loop control
        Dim kk As Object, ll As Object
        Dim loadName As String

        'vars
        Dim lcRes
        Dim currIdx As Integer
        Dim currCode As Object
        ' Beam row buffer: rows 0–5 are three max/min pairs (0/1, 2/3, 4/5); column 0 is the
        ' scaled value, column 1 the kmod, column 2 the HTML caption of its terms.
        Dim res(5, 2)
        Dim i As Integer, k As Integer
        Dim continueSup As Boolean
        Dim itemAdded As Boolean
        Dim nKey As Object, nItem As Object
        ' Node row buffer: rows 0–9 are five max/min pairs (0/1 base, then 2/3 up to 8/9 selected
        ' by calceVarFix); columns are scaled value, kmod, caption and the unscaled effect.
        Dim maxnodeMatrix(9, 3)
        Dim scaleAddDot As String 'Indica si se pone un punto entre el efecto inicial y el añadido debido a combinacion
        Dim conditionMet As Boolean
        Dim calceVar As Object
        Dim calceVarFix As Integer = -1
        ' combStr is upper-cased, so "p2" and "P2" both pick the same node row pair.
        Dim estSupStr As String = UCase(combStr)
        ' Maps combStr to a node pair index: "G"→0 (rows 2/3), "P1"/"N"→1 (rows 4/5), "P2"/"S"→2
        ' (rows 6/7), "P3"/"W"→3 (rows 8/9); any other text leaves −1, which writes only the base
        ' rows 0/1.
        Select Case estSupStr
            Case "G"
                calceVarFix = 0
            Case "P1", "N"
                calceVarFix = 1
            Case "P2", "S"
                calceVarFix = 2
            Case "P3", "W"
                calceVarFix = 3
        End Select

        With sourceLc
            ' First pass: when initWithZeros is set, every beam key pair from the source that is
            ' missing gets an all-zero entry, so the second pass always merges. Each new zero
            ' entry also clears composition, so the caption text starts over.
            For Each kk In .res_beams.keys(True, True)
                For Each ll In .res_beams.keys2ForKey(kk)
                    If Not sup_beam.keyPairExists(kk, ll) And initWithZeros Then 'superpose if result not exist it's initialized to zero
                        'init
                        For i = 0 To 5
                            res(i, 0) = 0.0
                            ' 0.6 is the starting kmod. Merges only raise column 1 when the stored
                            ' value is at most the source kmod, so a zero entry takes the first
                            ' source kmod of 0.6 or more.
                            res(i, 1) = 0.6
                            res(i, 2) = ""
                            composition = ""
                        Next
                        sup_beam.Add(res, kk, ll)
                    End If
                Next
            Next
            ' Second pass: merges each source beam result into sup_beam. After the first pass, the
            ' repeated init check here only fires if the pair is still missing.
            For Each kk In .res_beams.keys(True, True)
                For Each ll In .res_beams.keys2ForKey(kk)
                    If Not sup_beam.keyPairExists(kk, ll) And initWithZeros Then 'superpose if result not exist it's initialized to zero
                        'init
                        For i = 0 To 5
                            res(i, 0) = 0.0
                            res(i, 1) = 0.6
                            res(i, 2) = ""
                        Next
                        sup_beam.Add(res, kk, ll)
                    End If
                    'sup
                    If Not sup_beam.keyPairExists(kk, ll) Then
                        lcRes = .res_beams.itemByKeyPair(kk, ll)
                        loadName = ""
                        ' The caption prefix starts with PSI only when it differs from 1,
                        ' formatted to two decimals (0.7 gives "0.70"). In VB an empty psiCaption
                        ' also equals Nothing, so "" takes the plain "psi" branch, which has no
                        ' trailing "·".
                        If PSI <> 1.0 Then
                            If psiCaption = Nothing Then
                                loadName = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                            Else
                                loadName = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                            End If
                        End If
                        ' One "gam·" is added for a non-unit GAMMA argument and another for a
                        ' non-unit source GAMMA, so both factors can show.
                        If GAMMA <> 1.0 Then
                            loadName = loadName & "gam·"
                        End If
                        If .GAMMA <> 1 Then
                            loadName = loadName & "gam·"
                        End If
                        loadName = loadName & getDutrLcCaption(lcIdx, isSpanwise)

                        ' Each pair starts with max = min = the same scaled source value. For
                        ' example, lcRes(1) = 10, PSI = 0.7, GAMMA = 1.5 and source GAMMA = 1 give
                        ' 10.5 in rows 0 and 1, while the caption shows the unscaled 10.00.
                        res(0, 0) = (lcRes(1) * PSI) * GAMMA * .GAMMA

                        res(0, 1) = .kmod
                        res(0, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(1), "0.00") & "}</div>"
                        res(1, 0) = (lcRes(1) * PSI) * GAMMA * .GAMMA

                        res(1, 1) = .kmod
                        res(1, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(1), "0.00") & "}</div>"

                        res(2, 0) = (lcRes(2) * PSI) * GAMMA * .GAMMA

                        res(2, 1) = .kmod
                        res(2, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(2), "0.00") & "}</div>"
                        res(3, 0) = (lcRes(2) * PSI) * GAMMA * .GAMMA

                        res(3, 1) = .kmod
                        res(3, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(2), "0.00") & "}</div>"
                        res(4, 0) = (lcRes(4) * PSI) * GAMMA * .GAMMA

                        res(4, 1) = .kmod
                        res(4, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(4), "0.00") & "}</div>"
                        res(5, 0) = (lcRes(4) * PSI) * GAMMA * .GAMMA

                        res(5, 1) = .kmod
                        res(5, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(4), "0.00") & "}</div>"

                        sup_beam.Add(res, kk, ll)

                    Else
                        ' Existing entry: the stored array is merged in place, and it is written
                        ' back only if at least one row changed.
                        itemAdded = False

                        lcRes = .res_beams.itemByKeyPair(kk, ll)
                        currCode = sup_beam.itemByKeyPair(kk, ll)

                        'Support cases MSd, VSd and NsD as array



                        For Each calceVar In New Integer() {1, 2, 4}

                            ' Source index 1 updates rows 0/1, 2 updates rows 2/3 and 4 updates
                            ' rows 4/5. Only the first two pairs use kmod-normalised comparisons
                            ' and keep the larger kmod (continueSup); the last pair compares raw
                            ' values.
                            Select Case calceVar

                                Case 1
                                    currIdx = G
                                    continueSup = True
                                Case 2
                                    currIdx = 2
                                    continueSup = True
                                Case 4
                                    currIdx = 4
                                    continueSup = False
                            End Select


                            loadName = ""
                            If PSI <> 1.0 Then
                                If psiCaption = Nothing Then
                                    loadName = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                                Else
                                    loadName = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                                End If
                            End If
                            If GAMMA <> 1.0 Then
                                loadName = loadName & "gam·"
                            End If
                            If .GAMMA <> 1 Then
                                loadName = loadName & "gam·"
                            End If
                            loadName = loadName & getDutrLcCaption(lcIdx, isSpanwise)
                            ' In each rule, k = 0 is the maximum row and k = 1 the minimum row of
                            ' the current pair.
                            Select Case rule
                                Case c_Dutr.wmd_rule.wmd_add
                                    ' wmd_add always accumulates into both rows, whatever the
                                    ' sign. The caption gets a "+" joiner only when it already has
                                    ' text.
                                    For k = 0 To 1
                                        currCode(currIdx + k, 0) += lcRes(calceVar) * PSI * GAMMA * .GAMMA ' acumula el efecto de la carga principal y las variables con simultaneidad
                                        If continueSup Then
                                            ' Keeps the larger of the stored and source kmod, so a
                                            ' pair's kmod only rises under addition.
                                            If currCode(currIdx + k, 1) <= .kmod Then
                                                currCode(currIdx + k, 1) = .kmod
                                            End If
                                        Else
                                            ' For the raw-compared pair, the kmod column is reset
                                            ' to 0.6 on every addition.
                                            currCode(currIdx + k, 1) = 0.6
                                        End If
                                        If currCode(currIdx + k, 2) <> "" Then scaleAddDot = "+" Else scaleAddDot = ""
                                        currCode(currIdx + k, 2) = currCode(currIdx + k, 2) & scaleAddDot & loadName & "<div id=""valdiv"">{" & Format(lcRes(calceVar), "0.00") & "}</div>"
                                    Next
                                    itemAdded = True
                                ' wmd_addif adds the case only when the sum, divided by the source
                                ' kmod, beats the stored value divided by its stored kmod. For
                                ' example, stored 10 at kmod 0.6 gives 16.67, and adding 2 at kmod
                                ' 0.9 gives 12/0.9 = 13.33, so the max row skips it even though
                                ' the raw sum grew.
                                Case c_Dutr.wmd_rule.wmd_addif
                                    For k = 0 To 1
                                        conditionMet = False
                                        If k = 0 Then
                                            If continueSup Then
                                                If (currCode(currIdx + k, 0) + lcRes(calceVar) * PSI * GAMMA * .GAMMA) / .kmod > currCode(currIdx + k, 0) / currCode(currIdx + k, 1) Then conditionMet = True
                                            Else
                                                ' Without normalisation the test reduces to the new
                                                ' term being positive (max row) or negative (min
                                                ' row).
                                                If currCode(currIdx + k, 0) + lcRes(calceVar) * PSI * GAMMA * .GAMMA > currCode(currIdx + k, 0) Then conditionMet = True
                                            End If
                                        Else
                                            If continueSup Then
                                                If (currCode(currIdx + k, 0) + lcRes(calceVar) * PSI * .GAMMA * GAMMA) / .kmod < currCode(currIdx + k, 0) / currCode(currIdx + k, 1) Then conditionMet = True
                                            Else
                                                If currCode(currIdx + k, 0) + lcRes(calceVar) * PSI * GAMMA * .GAMMA < currCode(currIdx + k, 0) Then
                                                    conditionMet = True
                                                End If
                                            End If
                                        End If
                                        If conditionMet Then
                                            currCode(currIdx + k, 0) = currCode(currIdx + k, 0) + lcRes(calceVar) * PSI * GAMMA * .GAMMA ' acumula el efecto de la carga principal y las variables con simultaneidad
                                            ' On a match the kmod is raised here for all three
                                            ' pairs, including the raw-compared one, unlike
                                            ' wmd_add.
                                            If currCode(currIdx + k, 1) <= .kmod Then
                                                currCode(currIdx + k, 1) = .kmod
                                            End If
                                            If currCode(currIdx + k, 2) <> "" Then scaleAddDot = "+" Else scaleAddDot = ""
                                            currCode(currIdx + k, 2) = currCode(currIdx + k, 2) & scaleAddDot & loadName & "<div id=""valdiv"">{" & Format(lcRes(calceVar), "0.00") & "}</div>"
                                            itemAdded = True
                                        End If
                                    Next
                                ' wmd_or replaces a row when the new case alone governs. With
                                ' stored 10 at kmod 0.6 (16.67) and new 12 at kmod 0.9 (13.33),
                                ' the max row keeps the old value.
                                Case c_Dutr.wmd_rule.wmd_or
                                    For k = 0 To 1
                                        conditionMet = False
                                        If k = 0 Then
                                            If continueSup Then
                                                If (lcRes(calceVar) * PSI * GAMMA * .GAMMA) / .kmod > currCode(currIdx + k, 0) / currCode(currIdx + k, 1) Then conditionMet = True
                                            Else
                                                If lcRes(calceVar) * PSI * GAMMA * .GAMMA > currCode(currIdx + k, 0) Then conditionMet = True
                                            End If
                                        Else
                                            If continueSup Then
                                                If (lcRes(calceVar) * PSI * .GAMMA * GAMMA) / .kmod < currCode(currIdx + k, 0) / currCode(currIdx + k, 1) Then conditionMet = True
                                            Else
                                                If lcRes(calceVar) * PSI * GAMMA * .GAMMA < currCode(currIdx + k, 0) Then conditionMet = True
                                            End If
                                        End If
                                        If conditionMet Then
                                            currCode(currIdx + k, 0) = lcRes(calceVar) * PSI * GAMMA * .GAMMA
                                            currCode(currIdx + k, 1) = .kmod
                                            ' Replacement overwrites the caption instead of
                                            ' joining it, so the row names only the governing
                                            ' case.
                                            currCode(currIdx + k, 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(calceVar), "0.00") & "}</div>"
                                            itemAdded = True
                                        End If
                                    Next
                            End Select
                        Next
                        ' Unchanged entries are not written back, so rows where no condition held
                        ' keep their prior content.
                        If itemAdded Then
                            sup_beam.SetByKeyPair(currCode, kk, ll)
                        End If

                    End If
                Next
            Next
            '''''''''''''''
            '  --NODES--  '
            '''''''''''''''

            For Each nKey In .res_nodes.keys(True, True)
                ' Node zero-initialisation mirrors the beam pass: ten rows with kmod 0.6, empty
                ' caption and zero unscaled effect, and it also clears composition.
                If Not sup_nodes.keyExists(nKey) And initWithZeros Then 'superpose if result not exist it's initialized to zero
                    'init
                    For i = 0 To 9
                        maxnodeMatrix(i, 0) = 0.0
                        maxnodeMatrix(i, 1) = 0.6
                        maxnodeMatrix(i, 3) = 0.0
                        maxnodeMatrix(i, 2) = ""
                        composition = ""
                    Next
                    sup_nodes.Add(maxnodeMatrix, nKey)
                End If
            Next
            For Each nKey In .res_nodes.keys(True, True)
                ' Fresh node entry, reached only when initWithZeros is False and the node is
                ' missing.
                If Not sup_nodes.keyExists(nKey) Then 'superpose if result not exist it's initialized to zero
                    lcRes = .res_nodes.itemByKey(nKey)
                    loadName = ""
                    If PSI <> 1.0 Then
                        If psiCaption = Nothing Then
                            loadName = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                        Else
                            loadName = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                        End If
                    End If
                    If GAMMA <> 1.0 Then
                        loadName = loadName & "gam·"
                    End If
                    If .GAMMA <> 1 Then
                        loadName = loadName & "gam·"
                    End If
                    ' This branch captions with the lower-cased source short name instead of
                    ' getDutrLcCaption, so new node entries read differently from merged ones.
                    loadName = loadName & " " & LCase(.short)
                    ' i = −1 fills the base pair (rows 0/1), and i = calceVarFix fills its pair.
                    ' With calceVarFix = 1, rows 0, 1, 4 and 5 get the value; the loop writes no
                    ' other rows.
                    For i = -1 To 3
                        If i = -1 Or i = calceVarFix Then
                            maxnodeMatrix(0 + 2 * (i + 1), 0) = lcRes(0) * PSI * GAMMA * .GAMMA
                            maxnodeMatrix(0 + 2 * (i + 1), 1) = .kmod
                            maxnodeMatrix(0 + 2 * (i + 1), 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(0), "0.00") & "}</div>"
                            ' Column 3 keeps the effect before PSI and the gammas, so the raw load
                            ' effect can be read back beside the factored value.
                            maxnodeMatrix(0 + 2 * (i + 1), 3) = lcRes(0)
                            maxnodeMatrix(1 + 2 * (i + 1), 0) = lcRes(0) * PSI * GAMMA * .GAMMA
                            maxnodeMatrix(1 + 2 * (i + 1), 1) = .kmod
                            maxnodeMatrix(1 + 2 * (i + 1), 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(0), "0.00") & "}</div>"
                            maxnodeMatrix(1 + 2 * (i + 1), 3) = lcRes(0)
                        End If
                    Next
                    sup_nodes.Add(maxnodeMatrix, nKey)
                Else
                    'check-sup
                    itemAdded = False
                    ' Merge into an existing node entry; nItem is changed in place and written
                    ' back at the end.
                    lcRes = .res_nodes.itemByKey(nKey)
                    nItem = sup_nodes.itemByKey(nKey)
                    ' Nodes always compare kmod-normalised values and keep the larger kmod.
                    continueSup = True
                    loadName = ""
                    If PSI <> 1.0 Then
                        If psiCaption = Nothing Then
                            loadName = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                        Else
                            loadName = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                        End If
                    End If
                    If GAMMA <> 1.0 Then
                        loadName = loadName & "gam·"
                    End If
                    If .GAMMA <> 1 Then
                        loadName = loadName & "gam·"
                    End If
                    loadName = loadName & getDutrLcCaption(lcIdx, isSpanwise)
                    Select Case rule
                        Case c_Dutr.wmd_rule.wmd_add
                            For k = 0 To 1
                                ' The step visits only −1 and calceVarFix. With −1 the loop runs
                                ' once (base rows). With 2 the step is 3, giving i = −1 then 2,
                                ' which updates rows k and k+6. With 0 the step is 1, giving rows
                                ' k and k+2.
                                For i = -1 To calceVarFix Step IIf(calceVarFix = -1, 1, calceVarFix + 1)
                                    ' Column 3 accumulates the unscaled effect alongside the
                                    ' scaled value in column 0.
                                    nItem(k + 2 * (i + 1), 3) += lcRes(0) 'guardamos el efecto puro de la accion
                                    nItem(k + 2 * (i + 1), 0) += lcRes(0) * PSI * GAMMA * .GAMMA 'acumula el efecto de la carga principal y las variables con simultaneidad
                                    If continueSup Then
                                        If nItem(k + 2 * (i + 1), 1) <= .kmod Then 'check-sup,se comprueban código
                                            nItem(k + 2 * (i + 1), 1) = .kmod
                                        End If
                                    Else
                                        nItem(k + 2 * (i + 1), 1) = 0.6
                                    End If
                                    If nItem(k + 2 * (i + 1), 2) <> "" Then scaleAddDot = "+" Else scaleAddDot = ""
                                    nItem(k + 2 * (i + 1), 2) = nItem(k + 2 * (i + 1), 2) & scaleAddDot & loadName & "<div id=""valdiv"">{" & Format(lcRes(0), "0.00") & "}</div>"
                                    itemAdded = True
                                Next
                            Next
                        Case c_Dutr.wmd_rule.wmd_addif
                            'NSd
                            'VSDG
                            For k = 0 To 1
                                ' The addif test reads only the base rows 0/1; when it holds, the
                                ' same update is also applied to the calceVarFix pair, whose own
                                ' value is not checked.
                                conditionMet = False
                                If k = 0 Then
                                    If continueSup Then
                                        ' Same normalised test as for beams: for example, stored
                                        ' 20 at kmod 0.8 gives 25, and adding 4 at kmod 0.8 gives
                                        ' 30, so the max row accepts it.
                                        If (nItem(k, 0) + lcRes(0) * PSI * GAMMA * .GAMMA) / .kmod > nItem(k, 0) / nItem(k, 1) Then conditionMet = True

                                    Else
                                        If nItem(k, 0) + lcRes(0) * PSI * GAMMA * .GAMMA > nItem(k, 0) Then conditionMet = True

                                    End If
                                Else
                                    If continueSup Then
                                        If (nItem(k, 0) + lcRes(0) * PSI * .GAMMA * GAMMA) / .kmod < nItem(k, 0) / nItem(k, 1) Then conditionMet = True

                                    Else
                                        If nItem(k, 0) + lcRes(0) * PSI * GAMMA * .GAMMA < nItem(k, 0) Then
                                            conditionMet = True

                                        End If
                                    End If
                                End If
                                If conditionMet Then
                                    For i = -1 To calceVarFix Step IIf(calceVarFix = -1, 1, calceVarFix + 1)
                                        nItem(k + 2 * (i + 1), 3) += lcRes(0) 'guardamos el efecto puro de la accion
                                        nItem(k + 2 * (i + 1), 0) += lcRes(0) * PSI * GAMMA * .GAMMA 'acumula el efecto de la carga principal y las variables con simultaneidad
                                        If nItem(k + 2 * (i + 1), 1) <= .kmod Then 'check-sup,se comprueban código
                                            nItem(k + 2 * (i + 1), 1) = .kmod
                                        End If
                                        If nItem(k + 2 * (i + 1), 2) <> "" Then scaleAddDot = "+" Else scaleAddDot = ""
                                        nItem(k + 2 * (i + 1), 2) = nItem(k + 2 * (i + 1), 2) & scaleAddDot & loadName & "<div id=""valdiv"">{" & Format(lcRes(0), "0.00") & "}</div>"
                                        itemAdded = True
                                    Next
                                End If
                            Next
                        Case c_Dutr.wmd_rule.wmd_or
                            'NSd
                            'VSDG
                            For k = 0 To 1
                                conditionMet = False
                                If k = 0 Then
                                    If continueSup Then
                                        ' For nodes, wmd_or also decides on the base rows only and
                                        ' then overwrites both the base pair and the calceVarFix
                                        ' pair.
                                        If (lcRes(0) * PSI * GAMMA * .GAMMA) / .kmod > nItem(k, 0) / nItem(k, 1) Then conditionMet = True
                                    Else
                                        If lcRes(0) * PSI * GAMMA * .GAMMA > nItem(k, 0) Then conditionMet = True
                                    End If
                                Else
                                    If continueSup Then
                                        If (lcRes(0) * PSI * .GAMMA * GAMMA) / .kmod < nItem(k, 0) / nItem(k, 1) Then conditionMet = True
                                    Else
                                        If lcRes(0) * PSI * GAMMA * .GAMMA < nItem(k, 0) Then
                                            conditionMet = True
                                        End If
                                    End If
                                End If
                                If conditionMet Then
                                    For i = -1 To calceVarFix Step IIf(calceVarFix = -1, 1, calceVarFix + 1)
                                        ' Replacement resets the unscaled column too, so it
                                        ' matches the single governing case.
                                        nItem(k + 2 * (i + 1), 3) = lcRes(0) 'guardamos el efecto puro de la accion
                                        nItem(k + 2 * (i + 1), 0) = lcRes(0) * PSI * GAMMA * .GAMMA
                                        nItem(k + 2 * (i + 1), 1) = .kmod
                                        nItem(k + 2 * (i + 1), 2) = loadName & "<div id=""valdiv"">{" & Format(lcRes(0), "0.00") & "}</div>"
                                        itemAdded = True
                                    Next
                                End If
                            Next
                    End Select
                    ' The node entry is written back only when some row changed.
                    If itemAdded Then sup_nodes.SetByKey(nItem, nKey)
                End If
            Next

        End With
        ' Before the new caption is appended, a joiner naming this call's rule is added, unless
        ' composition is empty (first term or just reset by a zero-initialisation).
        If composition <> "" Then
            Select Case rule
                Case c_Dutr.wmd_rule.wmd_add
                    composition += " +"
                Case c_Dutr.wmd_rule.wmd_addif
                    composition += " +if+"
                Case c_Dutr.wmd_rule.wmd_or
                    composition += " <or>"
            End Select
        End If
        loadName = ""
        If PSI <> 1.0 Then
            If psiCaption = Nothing Then
                loadName = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
            Else
                loadName = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
            End If
        End If
        If GAMMA <> 1.0 Then
            loadName = loadName & "gam·"
        End If
        ' This line is outside the With block, so it reads sourceLc directly; it applies the same
        ' "gam·" rule as the row captions.
        If sourceLc.GAMMA <> 1 Then
            loadName = loadName & "gam·"
        End If
        loadName = loadName & getDutrLcCaption(lcIdx, isSpanwise)
        ' composition grows by one term per call, such as "psi{0.70}·gam·<caption> +" followed by
        ' the next case's caption.
        composition += loadName
    End Sub


End Class
