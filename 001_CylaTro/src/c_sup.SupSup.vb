' Merges another support object's beam and node tables into this one. It scales the source values
' by PSI·GAMMA and combines them with the receiver's by the chosen rule: add, conditional add, or
' replace. Beam entries are 6×3 arrays under a key pair and node entries are 10×4 arrays under one
' key; column 0 holds a value, column 1 a divisor for ratio tests, column 2 formula text, and on
' nodes column 3 an extra value. Placeholder entries for keys the receiver lacks are added before
' merging, so the merge combines with them instead of copying. Each touched cell's text grows by a
' factor-and-name prefix, and the receiver's composition string records the rule, factors and
' source name.
Partial Public Class c_sup
#Region "***sup-level methods"
    ''' <summary>
    ''' Only this object is changed. sourceSup is read, and where its arrays are stored in the
    ''' receiver they are cloned first. The product PSI·GAMMA scales every stored column-0 value.
    ''' addOwnName chooses between a prefixed text (the factors, the unscaled value, and the source
    ''' formula in brackets when keepConstitutionHistory is set) and the source's own formula text
    ''' alone.
    ''' </summary>
    Public Sub SupSup(sourceSup As c_sup, rule As c_Dutr.wmd_rule,
                    Optional PSI As Double = 1, Optional GAMMA As Double = 1,
                    Optional initWithZeros As Boolean = True,
                    Optional psiCaption As String = Nothing, Optional keepConstitutionHistory As Boolean = True,
                    Optional addOwnName As Boolean = True)
        ' тут мы рассматриваем 2 случая: существуют элементы на балке и существуют элементы на узлах
        ' перебираем все ключ-пары и проверяем на наличие таких пар в текущем сапе(суппорт-приемник)
        ' если таких пар нет, выполняем сложение с добавлением пары в текущий суп
        ' суп-источник обрабатываем первым циклом
        Dim bm(5, 2), nm(9, 3) As Object, index, bm1, n1 As Integer, n2 As Integer
        ' PairExists is true for beam rows 0–3, false for rows 4–5, and forced true for node rows;
        ' it picks ratio tests over raw-value tests. changed gates the write-back of a merged
        ' receiver array.
        Dim PairExists As Boolean, changed As Boolean, key
        Dim wmda, keyPair, itemByKeyPair, n0 As Object
        Dim psiStr As String, cond As Boolean, signaddif As String
        With sourceSup
            ' Everything below runs when the source has beam or node entries. A source with neither
            ' changes nothing.
            If .sup_beam.count <> 0 Or .sup_nodes.count <> 0 Then
                ' Placeholder pass for the beam. It runs before any merging, so with initWithZeros
                ' every source pair is present in the receiver by the time the merge loop looks
                ' for it.
                For Each key In .sup_beam.keys(True, True) ' здесь проверяем, если на балке элементы, то проверяем не существует ли пустых узлов.
                    ' если попадается нужный(ни с кем не спаренный) ключ - создаем новую пару с ним, а парный ключ берем = 0
                    For Each keyPair In .sup_beam.keys2ForKey(key)
                        ' With initWithZeros False, a pair missing from the receiver is left to
                        ' the merge loop below. That loop adds the source array, scaled by
                        ' PSI·GAMMA, instead of combining by the rule.
                        If Not sup_beam.keyPairExists(key, keyPair) And initWithZeros Then
                            'в суппорт-приемник добавляем пару-нолик под пустой базовый узел. тип вмд = 0
                            For n1 = 0 To 5
                                ' A placeholder row has value 0, column 1 at 0.6 (the same value
                                ' the add rule gives rows 4 and 5) and empty formula text.
                                ' composition keeps its text.
                                bm(n1, 0) = 0.0
                                bm(n1, 1) = 0.6
                                bm(n1, 2) = ""
                            Next
                            ' Stores the placeholder under the source's key pair, so the merge
                            ' loop below takes the combining branch for this pair.
                            sup_beam.Add(bm, key, keyPair)
                        End If
                    Next
                Next
                'Then проверяем наличие элементов на балке у суп-источника. если есть, выполняем установленный тип вмд
                If PSI * GAMMA = 0 Then GoTo t1
                ' Reached only when PSI·GAMMA is nonzero. A zero product jumps to t1, which skips
                ' this merge, all node work and the composition update, while beam placeholders
                ' already added stay in the receiver.
                For Each key In .sup_beam.keys(True, True)
                    For Each keyPair In .sup_beam.keys2ForKey(key) 'добавляем трансформируемые полки
                        ' Receiver lacks this pair, which happens here only when initWithZeros is
                        ' False: the source array is stored whole, scaled, with no rule applied.
                        If Not sup_beam.keyPairExists(key, keyPair) Then
                            wmda = .sup_beam.itemByKeyPair(key, keyPair).Clone() ' a copy: the source keeps its texts
                            ' Builds the text prefix. With PSI 0.9, GAMMA 1.2, no caption and
                            ' source short "LIVE", it gives psi<div id="valdiv">{0.90}</div>gam·
                            ' live. GAMMA's value is not written, only the gam· marker. With both
                            ' factors equal to 1 the prefix is just a space and the lowercased
                            ' short name.
                            psiStr = ""
                            If PSI <> 1 Then
                                ' A VB string compared with = Nothing is also true for an empty
                                ' string, so an empty caption falls back to the plain psi prefix.
                                If psiCaption = Nothing Then
                                    psiStr = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                                Else
                                    psiStr = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                                End If
                            End If
                            If GAMMA <> 1 Then
                                psiStr = psiStr & "gam·"
                            End If
                            psiStr = psiStr & " " & LCase(.short)
                            ' Steps through row pairs (0,1), (2,3) and (4,5). Inside each, n2 = 0
                            ' is the even row and n2 = 1 the odd row.
                            For bm1 = LBound(wmda) To UBound(wmda) Step 2
                                If bm1 < 4 Then PairExists = True Else PairExists = False
                                For n2 = 0 To 1
                                    If addOwnName Then 'если указано поименное трансформирование
                                        If keepConstitutionHistory Then
                                            ' The text is the prefix, then the unscaled source value
                                            ' to two decimals, then the source's own formula in
                                            ' brackets. The stored value is scaled by PSI·GAMMA.
                                            wmda(bm1 + n2, 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>[" & wmda(bm1 + n2, 2) & "]"
                                        Else
                                            wmda(bm1 + n2, 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>"
                                        End If
                                    End If
                                    wmda(bm1 + n2, 0) = wmda(bm1 + n2, 0) * PSI * GAMMA
                                Next
                            Next
                            sup_beam.Add(wmda, key, keyPair)
                        Else
                            ' Reset for each key pair, so a pair is written back only if one of
                            ' its own rows changed.
                            changed = False ' показывает, что не меняли значения
                            ' Not cloned here because wmda is only read in this branch. Only the
                            ' receiver's array is modified.
                            wmda = .sup_beam.itemByKeyPair(key, keyPair)
                            ' Working array for the receiver's entry. It is stored back under the
                            ' same key pair once all three row pairs are processed.
                            itemByKeyPair = sup_beam.itemByKeyPair(key, keyPair)
                            For bm1 = LBound(wmda) To UBound(wmda) Step 2
                                If bm1 < 4 Then PairExists = True Else PairExists = False
                                ' The prefix depends only on PSI, GAMMA, the caption and the
                                ' source's short name, so every row pair gets the same text.
                                psiStr = ""
                                If PSI <> 1 Then
                                    If psiCaption = Nothing Then
                                        psiStr = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                                    Else
                                        psiStr = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                                    End If
                                End If
                                If GAMMA <> 1 Then
                                    psiStr = psiStr & "gam·"
                                End If
                                psiStr = psiStr & " " & LCase(.short)
                                Select Case rule
                                    ' Add: the scaled source value is summed into both rows.
                                    ' Example: receiver row 0 holds 10 with divisor 0.5, source
                                    ' row 0 holds 4 with divisor 0.6, PSI 1.5 and GAMMA 1. The
                                    ' result is 16 with divisor 0.6, the larger of the two. Rows 4
                                    ' and 5 take divisor 0.6 whatever either side held.
                                    Case c_Dutr.wmd_rule.wmd_add
                                        For n2 = 0 To 1
                                            itemByKeyPair(bm1 + n2, 0) = itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA
                                            If PairExists Then
                                                If itemByKeyPair(bm1 + n2, 1) <= wmda(bm1 + n2, 1) Then itemByKeyPair(bm1 + n2, 1) = wmda(bm1 + n2, 1)
                                            Else
                                                itemByKeyPair(bm1 + n2, 1) = 0.6
                                            End If
                                            ' A plus sign is added only when the receiver already
                                            ' has text, so a placeholder's empty text gets no
                                            ' leading plus.
                                            signaddif = If(itemByKeyPair(bm1 + n2, 2) <> "", "+", "")
                                            If addOwnName Then 'если указано поименное трансформирование
                                                If keepConstitutionHistory Then
                                                    itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                    & signaddif & psiStr _
                                                    & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>[" _
                                                    & wmda(bm1 + n2, 2) & "]"
                                                Else
                                                    itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                    & signaddif & psiStr _
                                                    & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>"
                                                End If
                                            Else
                                                ' Without addOwnName only the source formula is
                                                ' appended after the plus. The scaling factors leave
                                                ' no trace in the text.
                                                itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                & signaddif & wmda(bm1 + n2, 2)
                                            End If
                                        Next
                                        ' Add always counts as a change, so the pair is always
                                        ' written back.
                                        changed = True
                                    ' Conditional add: the sum is applied only if it moves the
                                    ' value-to-divisor ratio the right way. The even row must
                                    ' raise it and the odd row must lower it. The new ratio
                                    ' divides by the source's divisor, not by the receiver's.
                                    Case c_Dutr.wmd_rule.wmd_addif
                                        For n2 = 0 To 1
                                            cond = False
                                            If n2 = 0 Then
                                                If PairExists Then
                                                    ' Example for the even row: receiver 10/0.5 = 20,
                                                    ' scaled source 6 with divisor 0.6, so (10+6)/0.6 ≈
                                                    ' 26.67 > 20 and the sum is applied. Against a
                                                    ' placeholder (0 and 0.6) the old ratio is 0, so any
                                                    ' positive scaled source with positive divisor
                                                    ' qualifies.
                                                    If (itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA) _
                                                    / wmda(bm1 + n2, 1) > itemByKeyPair(bm1 + n2, 0) / itemByKeyPair(bm1 + n2, 1) Then cond = True
                                                Else
                                                    ' For rows 4 and 5 the test reduces to the scaled
                                                    ' source value being above zero for the even row.
                                                    If itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA > itemByKeyPair(bm1 + n2, 0) Then cond = True
                                                End If
                                            Else
                                                If PairExists Then
                                                    If (itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA) _
                                                    / wmda(bm1 + n2, 1) < itemByKeyPair(bm1 + n2, 0) / itemByKeyPair(bm1 + n2, 1) Then cond = True
                                                Else
                                                    ' Odd row of rows 4–5: applies only when the scaled
                                                    ' source value is below zero.
                                                    If itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA < itemByKeyPair(bm1 + n2, 0) Then cond = True
                                                End If
                                            End If
                                            ' On success the value is summed and the divisor
                                            ' raised to the source's if that is not smaller. This
                                            ' differs from add because rows 4–5 keep this max rule
                                            ' too instead of a fixed 0.6.
                                            If cond Then
                                                itemByKeyPair(bm1 + n2, 0) = itemByKeyPair(bm1 + n2, 0) + wmda(bm1 + n2, 0) * PSI * GAMMA ' сначала коэф изминения
                                                ' ну и как бы изменяем и высоту полки, иначе нафига тогда добавили условие с делением
                                                ' если только на создание ноля. выше добавлено условие на создание пустой полки
                                                If wmda(bm1 + n2, 1) >= itemByKeyPair(bm1 + n2, 1) Then itemByKeyPair(bm1 + n2, 1) = wmda(bm1 + n2, 1)
                                                signaddif = If(itemByKeyPair(bm1 + n2, 2) <> "", "+", "")
                                                If addOwnName Then 'если указано поименное трансформирование
                                                    If keepConstitutionHistory Then
                                                        itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                        & signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>[" _
                                                        & wmda(bm1 + n2, 2) & "]"
                                                    Else
                                                        itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                        & signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>"
                                                    End If
                                                Else
                                                    itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                    & signaddif & wmda(bm1 + n2, 2)
                                                End If
                                                changed = True
                                            End If
                                        Next
                                    ' Replace: the scaled source alone is compared with the
                                    ' receiver. Example: receiver 10/0.5 = 20 and scaled source
                                    ' 6/0.6 = 10 fail the even-row test, so the receiver row is
                                    ' kept. On success value and divisor are overwritten and, with
                                    ' addOwnName, the text starts afresh from the prefix, dropping
                                    ' earlier history.
                                    Case c_Dutr.wmd_rule.wmd_or
                                        For n2 = 0 To 1
                                            cond = False
                                            If n2 = 0 Then
                                                If PairExists Then
                                                    If (wmda(bm1 + n2, 0) * PSI * GAMMA) / wmda(bm1 + n2, 1) >
                                                    itemByKeyPair(bm1 + n2, 0) / itemByKeyPair(bm1 + n2, 1) Then cond = True
                                                Else
                                                    If wmda(bm1 + n2, 0) * PSI * GAMMA > itemByKeyPair(bm1 + n2, 0) Then cond = True
                                                End If
                                            Else
                                                If PairExists Then
                                                    If (wmda(bm1 + n2, 0) * PSI * GAMMA) / wmda(bm1 + n2, 1) <
                                                    itemByKeyPair(bm1 + n2, 0) / itemByKeyPair(bm1 + n2, 1) Then cond = True
                                                Else
                                                    If wmda(bm1 + n2, 0) * PSI * GAMMA < itemByKeyPair(bm1 + n2, 0) Then cond = True
                                                End If
                                            End If
                                            If cond Then
                                                ' сначала коэф изминения
                                                itemByKeyPair(bm1 + n2, 0) = wmda(bm1 + n2, 0) * PSI * GAMMA
                                                itemByKeyPair(bm1 + n2, 1) = wmda(bm1 + n2, 1)
                                                signaddif = ""
                                                If addOwnName Then 'если указано поименное трансформирование
                                                    If keepConstitutionHistory Then
                                                        itemByKeyPair(bm1 + n2, 2) = signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>[" _
                                                        & wmda(bm1 + n2, 2) & "]"
                                                    Else
                                                        itemByKeyPair(bm1 + n2, 2) = signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(bm1 + n2, 0), "0.00") & "}</div>"
                                                    End If
                                                Else
                                                    ' Without addOwnName the source formula is joined to
                                                    ' the existing text with no separator, because
                                                    ' signaddif is empty here.
                                                    itemByKeyPair(bm1 + n2, 2) = itemByKeyPair(bm1 + n2, 2) _
                                                    & signaddif & wmda(bm1 + n2, 2)
                                                End If
                                                changed = True
                                            End If
                                        Next
                                End Select
                            Next
                            ' Stores the working array back only if a row changed. Under replace
                            ' or conditional add an unchanged pair is left as it was.
                            If changed Then sup_beam.SetByKeyPair(itemByKeyPair, key, keyPair)
                        End If
                    Next
                Next
                'Then проверяем наличие элементов на узлах у суп-источника. если есть, выполняем
                'установленный тип вмд для каждого основного узла кроме нулевых отметок
                'При этом тип условия и базовый или полный ц.и. смысла не имеет, т.к. и так все приведено
                ' если элементов на узлах нет, выходим, во избежание ошибок
                If .sup_nodes.count <> 0 Then
                    ' Node placeholder pass: ten rows of value 0, divisor 0.6, empty text and
                    ' column 3 set to 0, added only with initWithZeros for keys the receiver
                    ' lacks.
                    For Each key In .sup_nodes.keys(True, True)
                        If Not sup_nodes.keyExists(key) And initWithZeros Then
                            'в суппорт-приемник добавляем пару-нолик под пустой узел-приемник. тип вмд = 0
                            For n1 = 0 To 9
                                nm(n1, 0) = 0.0
                                nm(n1, 1) = 0.6
                                nm(n1, 3) = 0.0
                                nm(n1, 2) = ""
                            Next
                            sup_nodes.Add(nm, key)
                        End If
                    Next
                    ' Node merge. Missing keys are copied scaled; present keys are combined by the
                    ' rule.
                    For Each key In .sup_nodes.keys(True, True)
                        If Not sup_nodes.keyExists(key) Then
                            wmda = .sup_nodes.itemByKey(key).Clone() ' a copy: the source keeps its texts
                            psiStr = ""
                            If PSI <> 1 Then
                                If psiCaption = Nothing Then
                                    psiStr = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                                Else
                                    psiStr = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                                End If
                            End If
                            If GAMMA <> 1 Then
                                psiStr = psiStr & "gam·"
                            End If
                            psiStr = psiStr & " " & LCase(.short)
                            ' index −1..3 maps to base rows 0, 2, 4, 6, 8, and each pair also
                            ' covers the next odd row, so all ten rows are visited. Column 3 is
                            ' copied as is, not scaled.
                            For index = -1 To 3
                                If addOwnName Then 'если указано поименное трансформирование
                                    If keepConstitutionHistory Then
                                        wmda(0 + 2 * (index + 1), 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(0 + 2 * (index + 1), 0), "0.00") & "}</div>[" & wmda(0 + 2 * (index + 1), 2) & "]"
                                        wmda(1 + 2 * (index + 1), 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(1 + 2 * (index + 1), 0), "0.00") & "}</div>[" & wmda(1 + 2 * (index + 1), 2) & "]"
                                    Else
                                        wmda(0 + 2 * (index + 1), 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(0 + 2 * (index + 1), 0), "0.00") & "}</div>"
                                        wmda(1 + 2 * (index + 1), 2) = psiStr & "<div id=""valdiv"">{" & Format(wmda(1 + 2 * (index + 1), 0), "0.00") & "}</div>"
                                    End If
                                End If
                                wmda(0 + 2 * (index + 1), 0) = wmda(0 + 2 * (index + 1), 0) * PSI * GAMMA
                                wmda(1 + 2 * (index + 1), 0) = wmda(1 + 2 * (index + 1), 0) * PSI * GAMMA
                            Next
                            sup_nodes.Add(wmda, key)
                        Else
                            changed = False
                            ' Read only, so no clone is taken. Changes go to n0, the receiver's
                            ' node array.
                            wmda = .sup_nodes.itemByKey(key)
                            n0 = sup_nodes.itemByKey(key)
                            ' Every node row is treated like beam rows 0–3: ratio tests, and
                            ' divisors kept by maximum.
                            PairExists = True
                            psiStr = ""
                            If PSI <> 1 Then
                                If psiCaption = Nothing Then
                                    psiStr = "psi<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>"
                                Else
                                    psiStr = Replace(psiCaption, C_PSI, C_PSI) & "<div id=""valdiv"">{" & Format(PSI, "0.00") & "}</div>·"
                                End If
                            End If
                            If GAMMA <> 1 Then
                                psiStr = psiStr & "gam·"
                            End If
                            psiStr = psiStr & " " & LCase(.short)
                            Select Case rule
                                ' Add on nodes: for all ten rows, column 3 is summed unscaled,
                                ' column 0 summed scaled, the divisor raised to the source's if
                                ' not smaller, and text appended as for the beam.
                                Case c_Dutr.wmd_rule.wmd_add
                                    For n2 = 0 To 1
                                        For index = -1 To 3
                                            n0(n2 + 2 * (index + 1), 3) = n0(n2 + 2 * (index + 1), 3) + wmda(n2 + 2 * (index + 1), 3)
                                            n0(n2 + 2 * (index + 1), 0) = n0(n2 + 2 * (index + 1), 0) + wmda(n2 + 2 * (index + 1), 0) * PSI * GAMMA
                                            If PairExists Then
                                                If n0(n2 + 2 * (index + 1), 1) <= wmda(n2 + 2 * (index + 1), 1) Then n0(n2 + 2 * (index + 1), 1) = wmda(n2 + 2 * (index + 1), 1)
                                            Else
                                                n0(n2 + 2 * (index + 1), 1) = 0.6
                                            End If
                                            signaddif = If(n0(n2 + 2 * (index + 1), 2) <> "", "+", "")
                                            If addOwnName Then 'если указано поименное трансформирование
                                                If keepConstitutionHistory Then
                                                    n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) & signaddif & psiStr _
                                                    & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>[" _
                                                    & wmda(n2 + 2 * (index + 1), 2) & "]"
                                                Else
                                                    n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) & signaddif & psiStr _
                                                    & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>"
                                                End If
                                            Else
                                                n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) _
                                                & signaddif & "" & wmda(n2 + 2 * (index + 1), 2) & ""
                                            End If
                                            changed = True
                                        Next
                                    Next
                                ' Conditional add on nodes: the decision is made once per parity
                                ' from row 0 (even) or row 1 (odd). It is then applied to all five
                                ' rows of that parity, so rows 2, 4, 6 and 8 follow row 0's test.
                                Case c_Dutr.wmd_rule.wmd_addif
                                    For n2 = 0 To 1
                                        cond = False
                                        If n2 = 0 Then
                                            If PairExists Then
                                                ' Same ratio test as the beam. Receiver 10/0.5 = 20
                                                ' against (10+6)/0.6 ≈ 26.67 passes for the even
                                                ' rows.
                                                If (n0(n2, 0) + wmda(n2, 0) * PSI * GAMMA) / wmda(n2, 1) > n0(n2, 0) / n0(n2, 1) Then cond = True
                                            Else
                                                If n0(n2, 0) + wmda(0) * PSI * GAMMA > n0(n2, 0) Then cond = True
                                            End If
                                        Else
                                            If PairExists Then
                                                If (n0(n2, 0) + wmda(n2, 0) * PSI * GAMMA) / wmda(n2, 1) < n0(n2, 0) / n0(n2, 1) Then cond = True
                                            Else
                                                If n0(n2, 0) + wmda(n2, 0) * PSI * GAMMA < n0(n2, 0) Then cond = True
                                            End If
                                        End If
                                        If cond Then
                                            For index = -1 To 3
                                                ' Column 3 is summed without PSI·GAMMA, while column
                                                ' 0 on the next line is scaled.
                                                n0(n2 + 2 * (index + 1), 3) = n0(n2 + 2 * (index + 1), 3) + wmda(n2 + 2 * (index + 1), 3)
                                                n0(n2 + 2 * (index + 1), 0) = n0(n2 + 2 * (index + 1), 0) + wmda(n2 + 2 * (index + 1), 0) * PSI * GAMMA
                                                If n0(n2 + 2 * (index + 1), 1) <= wmda(n2 + 2 * (index + 1), 1) Then n0(n2 + 2 * (index + 1), 1) = wmda(n2 + 2 * (index + 1), 1)
                                                signaddif = If(n0(n2 + 2 * (index + 1), 2) <> "", "+", "")
                                                If addOwnName Then 'если указано поименное трансформирование
                                                    If keepConstitutionHistory Then
                                                        n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) & signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>[" _
                                                        & wmda(n2 + 2 * (index + 1), 2) & "]"
                                                    Else
                                                        n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) & signaddif & psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>"
                                                    End If
                                                Else
                                                    n0(n2 + 2 * (index + 1), 2) = n0(n2 + 2 * (index + 1), 2) & signaddif _
                                                    & "" & wmda(n2 + 2 * (index + 1), 2) & ""
                                                End If
                                                changed = True
                                            Next
                                        End If
                                    Next
                                ' Replace on nodes: decided per parity from rows 0 and 1, then
                                ' value, divisor and column 3 of all five rows of that parity are
                                ' overwritten from the source, with only column 0 scaled.
                                Case c_Dutr.wmd_rule.wmd_or
                                    For n2 = 0 To 1
                                        cond = False
                                        If n2 = 0 Then
                                            If PairExists Then
                                                If (wmda(n2, 0) * PSI * GAMMA) / wmda(n2, 1) > n0(n2, 0) / n0(n2, 1) Then cond = True
                                            Else
                                                If wmda(0) * PSI * GAMMA > n0(n2, 0) Then cond = True
                                            End If
                                        Else
                                            If PairExists Then
                                                If (wmda(n2, 0) * PSI * GAMMA) / wmda(n2, 1) < n0(n2, 0) / n0(n2, 1) Then cond = True
                                            Else
                                                If wmda(n2, 0) * PSI * GAMMA < n0(n2, 0) Then cond = True
                                            End If
                                        End If
                                        If cond Then
                                            For index = -1 To 3
                                                n0(n2 + 2 * (index + 1), 3) = wmda(n2 + 2 * (index + 1), 3)
                                                n0(n2 + 2 * (index + 1), 0) = wmda(n2 + 2 * (index + 1), 0) * PSI * GAMMA
                                                n0(n2 + 2 * (index + 1), 1) = wmda(n2 + 2 * (index + 1), 1)
                                                signaddif = If(n0(n2 + 2 * (index + 1), 2) <> "", "+", "")
                                                If addOwnName Then 'если указано поименное трансформирование
                                                    If keepConstitutionHistory Then
                                                        n0(n2 + 2 * (index + 1), 2) = psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>[" _
                                                        & wmda(n2 + 2 * (index + 1), 2) & "]"
                                                    Else
                                                        n0(n2 + 2 * (index + 1), 2) = psiStr _
                                                        & "<div id=""valdiv"">{" & Format(wmda(n2 + 2 * (index + 1), 0), "0.00") & "}</div>"
                                                    End If
                                                Else
                                                    ' Without addOwnName the text becomes the source's
                                                    ' formula alone. The beam branch instead appends it
                                                    ' to the existing text.
                                                    n0(n2 + 2 * (index + 1), 2) = "" _
                                                    & "" & wmda(n2 + 2 * (index + 1), 2) & ""
                                                End If
                                                changed = True
                                            Next
                                        End If
                                    Next
                            End Select
                            ' Written back only when a parity passed its test or the rule was add.
                            If changed Then sup_nodes.SetByKey(n0, key)
                        End If
                    Next
                End If
                ' The rule marker is added only when a composition already exists, so the first
                ' source merged into an empty composition gets no leading operator.
                If composition <> "" Then
                    Select Case rule
                        Case c_Dutr.wmd_rule.wmd_add
                            composition = composition & " +"
                        Case c_Dutr.wmd_rule.wmd_addif
                            composition = composition & " +if+"
                        Case c_Dutr.wmd_rule.wmd_or
                            composition = composition & " <or>"
                    End Select
                End If
                ' Appends the factors and source name. With PSI 0.9, GAMMA 1, source name "B" and
                ' composition "A" under add, the result is "A +0.90·  B". Unlike the cell prefix,
                ' GAMMA's own value appears here when it is not 1.
                psiStr = ""
                If PSI <> 1 Then psiStr = Format(PSI, "0.00") & "· "
                If GAMMA <> 1 Then psiStr = psiStr & Format(GAMMA, "0.00") & "· "
                psiStr = psiStr & " " & sourceSup.name
                composition = composition & psiStr
t1:
            End If
        End With
    End Sub

#End Region

End Class
