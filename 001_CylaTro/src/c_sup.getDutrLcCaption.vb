' Builds an HTML caption for a load-case number: the hundreds digit picks lower or upper case, the
' tens digit picks the letter, and for spanwise cases the units digit picks a span label in the
' subscript.
Partial Public Class c_sup
    Private Function getDutrLcCaption(ByVal lcnum As Integer, ByVal isSpanwise As Boolean) As String
        Dim groupCap() As String
        groupCap = {"KL", "1", "2", "3", "4", "5", "6", "7", "KR"}
        Dim cap As String
        ' Rounds down to hundreds, then tens; for example, 140 gives 100, then 140, which gives W.
        Select Case Int(lcnum / 100) * 100
            Case 0
                Select Case Int(lcnum / 10) * 10
                    Case 10
                        cap = "g"
                    Case 20
                        cap = "n"
                    Case 30
                        cap = "s"
                    Case 40
                        cap = "w"
                End Select
            Case 100
                Select Case Int(lcnum / 10) * 10
                    Case 110
                        cap = "G"
                    Case 120
                        cap = "N"
                    Case 130
                        cap = "S"
                    Case 140
                        cap = "W"
                End Select
            Case Else
                ' Any other hundreds, such as 250, returns the bare number as text.
                cap = lcnum
                getDutrLcCaption = cap
                Exit Function
        End Select
        On Error Resume Next
        ' The units digit picks the span name, e.g. 123 gives N<sub>3,k</sub> and 120 N<sub>KL,k</sub>.
        If isSpanwise Then cap = cap & "<sub>" & groupCap(lcnum - Int(lcnum / 10) * 10) & ",k</sub>"
        ' A units digit of 9 indexes past the nine labels, so the error skips the span subscript
        ' and a plain k is added instead.
        If Err.Number <> 0 Or Not isSpanwise Then cap = cap & "<sub>k</sub>"
        getDutrLcCaption = cap
        On Error GoTo 0
    End Function
End Class
