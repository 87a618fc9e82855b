' Builds a table of support values for the nodes in sup_nodes, with one row for each node and slot
' whose column 3 is non-zero on the chosen side. A first pass counts the qualifying rows to size
' the array, and a second pass fills them in the same node order. resflag 1 reads the even rows of
' each node array, -1 reads the odd rows, and 0 requires both and puts them side by side as two
' six-column groups.
Partial Public Class c_sup

    Public Function getMaxSupportArray(Optional ByRef lKArray As Object = Nothing, Optional ByVal resflag As Long = 0) As Object
        Dim ivb, nodei, nodeh, resArr(,), i, ir, st As Object, iarr, s2tp, counter As Integer
        ivb = CreateObject("CylaTro.c_wmarray")
        st = New String() {"", "G", "N", "S", "W"}
        Dim N As Integer = sup_nodes.count
        counter = 0
        For Each nodei In sup_nodes.keys
            nodeh = sup_nodes.itemByKey(nodei)
            For i = -1 To 3
                ' Both IIf branches are evaluated. For resflag 0, a slot counts only when even row
                ' 2*(i+1) and odd row 2*(i+1)+1 both have a non-zero column 3.
                If Not IIf(resflag >= 0, nodeh(2 * (i + 1), 3) = 0, False) And Not IIf(resflag <= 0, nodeh(1 + 2 * (i + 1), 3) = 0, False) Then
                    counter += 1
                End If
            Next
        Next
        ' If no slot qualifies, counter is 0, the upper bound is -1 and the table has no rows.
        If resflag = 0 Then
            ReDim resArr(counter - 1, 11)
        Else
            ReDim resArr(counter - 1, 5)
        End If
        ' Unset cells keep these defaults, so column 1 stays empty for k slots and column 3 stays
        ' empty for the d slot.
        For ir = LBound(resArr, 1) To UBound(resArr, 1)
            resArr(ir, 0) = ""
            resArr(ir, 1) = ""
            resArr(ir, 2) = 0.0#
            resArr(ir, 3) = ""
            resArr(ir, 4) = 0.0#
            resArr(ir, 5) = 1.0#
            If resflag = 0 Then
                resArr(ir, 6) = ""
                resArr(ir, 7) = ""
                resArr(ir, 8) = 0.0#
                resArr(ir, 9) = ""
                resArr(ir, 10) = 0.0#
                resArr(ir, 11) = 1.0#
            End If
        Next

        iarr = 0
        counter = 0
        For Each nodei In sup_nodes.keys
            nodeh = sup_nodes.itemByKey(nodei)
            ' These are the same slots as in the counting loop, but -1 comes last, so each node's
            ' "d" row follows its k rows.
            For Each i In {0, 1, 2, 3, -1}

                If Not IIf(resflag >= 0, nodeh(2 * (i + 1), 3) = 0, False) And Not IIf(resflag <= 0, nodeh(1 + 2 * (i + 1), 3) = 0, False) Then
                    If resflag = 0 Or resflag = 1 Then
                        If i <> -1 Then
                            ' counter is the node's position, so the first node gives "A". For i=1
                            ' the label is "A G,k", while i=0 gives "A k" because st(1) is empty.
                            resArr(iarr, 0) = (Chr(65 + counter) & " " & st(i + 1) & IIf(st(i + 1) <> "", ",", "") & "k")
                        Else
                            resArr(iarr, 0) = Chr(65 + counter) & " d"
                        End If
                        If i = -1 Then resArr(iarr, 1) = nodeh(2 * (i + 1), 0)
                        resArr(iarr, 2) = nodeh(2 * (i + 1), 3) 'x , y, M, Mkk, ...
                        ' lKArray is indexed by slots 0 to 3, so it must be supplied whenever a k
                        ' slot qualifies.
                        If i <> -1 Then resArr(iarr, 3) = lKArray(i)
                        resArr(iarr, 4) = nodeh(2 * (i + 1), 1)
                        ' This is column 0 over column 3, for example 12 / 4 gives 3.
                        If nodeh(2 * (i + 1), 3) <> 0 Then resArr(iarr, 5) = nodeh(2 * (i + 1), 0) / nodeh(2 * (i + 1), 3) 'x = My/M; y= Mx/M
                    End If

                    ' When resflag is 0, odd-row values fill columns 6 to 11 beside the even-row
                    ' group; otherwise they fill columns 0 to 5.
                    s2tp = IIf(resflag = 0, 6, 0)
                    If resflag = 0 Or resflag = -1 Then
                        If i <> -1 Then
                            resArr(iarr, s2tp) = Chr(65 + counter) & " " & st(i + 1) & IIf(st(i + 1) <> "", ",", "") & "k"
                        Else
                            resArr(iarr, s2tp) = Chr(65 + counter) & " d"
                        End If
                        If i = -1 Then resArr(iarr, s2tp + 1) = nodeh(1 + 2 * (i + 1), 0)
                        resArr(iarr, s2tp + 2) = nodeh(1 + 2 * (i + 1), 3) 'x , y, M, Mkk, ...
                        If i <> -1 Then resArr(iarr, s2tp + 3) = lKArray(i)
                        resArr(iarr, s2tp + 4) = nodeh(1 + 2 * (i + 1), 1)
                        If nodeh(1 + 2 * (i + 1), 3) <> 0 Then resArr(iarr, s2tp + 5) = nodeh(1 + 2 * (i + 1), 0) / nodeh(1 + 2 * (i + 1), 3) 'x = My/M; y= Mx/M
                    End If

                    iarr += 1
                End If
            Next
            ' The letter advances once per node, even when none of that node's slots qualified.
            counter += 1
        Next
        Return resArr
    End Function

End Class
