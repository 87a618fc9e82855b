' Flattens the beam results held in sup_beam into a two-dimensional object table for ULS or SLS
' output, and builds the HTML filename for this object. getResultArray first counts every key and
' second-key pair to size the table and fills it with defaults. It then writes one row per pair,
' in the same key order. Load, name and cumulative values come from the ls, idxL, lNameIdx and
' spannames arguments supplied by the caller.
Partial Public Class c_sup

    Public Enum wm_supResType
        wm_ULS = 2
        wm_SLS = 4
        wm_FIRE = 8
    End Enum

#Region "BeamResults"
    ''' <summary>
    ''' resType is tested as bit flags, and ULS is checked before SLS, so a value carrying both
    ''' gives the ULS table. A value with neither bit skips both branches and returns res
    ''' unassigned, which is Nothing.
    ''' </summary>
    Function getResultArray(Optional klKey As Integer = -1, Optional krKey As Integer = -1, Optional resType As wm_supResType = wm_supResType.wm_ULS, Optional ls As Object = Nothing, Optional idxL As Object = Nothing, Optional lNameIdx As Object = Nothing, Optional spannames As Object = Nothing) As Object
        Dim res(,) As Object
        If resType And wm_supResType.wm_ULS Then
            Dim i As Integer
            i = 0
            ' This pass only counts pairs; the filling pass repeats the same calls, so row i
            ' matches the i-th pair.
            For Each key In sup_beam.keys(True, True) 'Iterate through the beam's keys
                For Each key2 In sup_beam.keys2ForKey(key)  'Iterate through the second keys
                    i = i + 1
                Next key2
            Next key
            ' With no pairs this becomes ReDim res(-1, 7), a table with zero rows, so the default
            ' loop below does nothing.
            ReDim res(i - 1, 7)
            For i = LBound(res) To UBound(res)
                res(i, 0) = ""
                res(i, 1) = 0.0#
                res(i, 2) = 0.0#
                res(i, 3) = 0.0#
                res(i, 4) = 0.0#
                res(i, 5) = 0.0#
                res(i, 6) = 0.0#
                res(i, 7) = 0.0#
            Next
            If sup_beam.count = 0 Then GoTo JUMP
            'Populate beam rotation array
            i = 0
            ' Holds the sum of the loads of all earlier keys. It grows only after a key's rows are
            ' written, so every row of one key sees the same base.
            Dim runningTotal As Double = 0.0#
            For Each key In sup_beam.keys(True, True)
                For Each key2 In sup_beam.keys2ForKey(key)
                    Dim it = sup_beam.itemByKeyPair(key, key2)
                    ' The name lookup runs outside the error suppression, so idxL, lNameIdx and
                    ' spannames must be supplied whenever the beam has pairs.
                    res(i, 0) = spannames(lNameIdx(idxL(key))) 'Load Name
                    ' If the load lookup fails, columns 1 and 3 keep the 0.0 set above.
                    On Error Resume Next  'not loads defined
                    res(i, 1) = ls(idxL(key)) 'Load
                    res(i, 2) = key2 'Theta
                    ' H adds this key's load times theta to the base; with earlier loads of 10,
                    ' load 5 and theta 0.2, H is 10 + 1 = 11.
                    res(i, 3) = runningTotal + (CDbl(ls(idxL(key))) * CDbl(key2)) 'H
                    On Error GoTo 0
                    ' Rows 0 to 3 of the item's first column go to columns 4 to 7; the SLS branch
                    ' reads rows 4 and 5.
                    res(i, 4) = it(0, 0) 'p
                    res(i, 5) = it(1, 0) 'M
                    res(i, 6) = it(2, 0) 'V
                    res(i, 7) = it(3, 0) 'R
                    i = i + 1
                Next key2
                On Error Resume Next
                ' If the lookup fails, runningTotal stays unchanged for the next key.
                runningTotal += ls(idxL(key))
                On Error GoTo 0
            Next key
            getResultArray = res
        ElseIf resType And wm_supResType.wm_SLS Then
            Dim i As Integer
            i = 0
            For Each key In sup_beam.keys(True, True)
                For Each key2 In sup_beam.keys2ForKey(key)
                    i = i + 1
                Next key2
            Next key
            ' The SLS table has two columns per pair, both defaulting to 0.0.
            ReDim res(i - 1, 1)
            For i = LBound(res) To UBound(res)
                res(i, 0) = 0.0#
                res(i, 1) = 0.0#
            Next
            If sup_beam.count = 0 Then GoTo JUMP
            'Populate beam rotation array
            i = 0
            Dim runningTotal As Double = 0.0#
            For Each key In sup_beam.keys(True, True)
                For Each key2 In sup_beam.keys2ForKey(key)
                    Dim it = sup_beam.itemByKeyPair(key, key2)
                    res(i, 0) = it(4, 0) 'u
                    res(i, 1) = it(5, 0) 'v
                    i = i + 1
                Next key2
                On Error Resume Next
                runningTotal += ls(idxL(key))
                On Error GoTo 0
            Next key
            getResultArray = res
        End If
JUMP:
        getResultArray = res
    End Function
#End Region


    ''' <summary>
    ''' returns the html filename for the sup
    ''' </summary>
    ''' <returns>The filename of the .html file for the sup</returns>
    Public ReadOnly Property htmlFilename(Optional includePath As Boolean = False) As String
        Get
            htmlFilename = name & ".html"
            If includePath Then
                ' Places the file in the executing assembly's directory, joined with a backslash.
                htmlFilename = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) & "\" + htmlFilename
            End If
        End Get
    End Property

End Class
