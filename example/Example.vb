' Does Excel's part: creates the classes by ProgId as the workbook's VBA does, and hands the
' drawing a range of the stand-in worksheet.
Imports Microsoft.Office.Interop.Excel

Module Example
    Sub Main()
        ' A left cantilever of 1.5 and two spans of 4.
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.defineBeam(1.5, New Double() {4, 4}, 0)
        Dim g As Object = dutr.addLC(10, "self weight", 1.35, 0.6)
        g.addq(1, 10)
        g.addq(2, 10)
        g.addq(3, 10)
        Dim s As Object = dutr.addLC(21, "snow", 1.5, 0.9)
        s.addF(3, 1.0, 20)
        dutr.verifySystem()
        dutr.assembleMatrixK()
        dutr.invertMatrix()
        dutr.assembleMatricesLC()
        dutr.solveMatricesLC()

        ' Self weight always, snow where it governs.
        Dim sup As Object = CreateObject("cylaTro.c_sup")
        sup.name = "ULS"
        dutr.lcSup(10, sup, 0)
        dutr.lcSup(21, sup, 1)
        Console.WriteLine("composition: " & sup.composition)
        Dim ls() As Double = {1.5, 4, 4}
        Dim res = sup.getMaxResultArray(-1, -1, 2, ls, New Integer() {0, 0, 1, 2}, New Integer() {0, 1, 2}, New String() {"KL", "1", "2"})
        Dim rows() As String = {"max V", "min V", "max M", "min M"}
        For i = 0 To 3
            Console.WriteLine("{0}: {1:0.00} in span {2} at x = {3}", rows(i), res(i, 0), res(i, 1), res(i, 2))
        Next

        ' The drawing shows a message box first: close it with OK.
        Dim sheet As New Worksheet
        dutr.draw(sheet.Range("B2:K12"))
        Dim miroVik As Object = CreateObject("miroVik.c_MiroVik")
        miroVik.destinationRange = sheet.Range("B15:D22")
        miroVik.drawXS(12, 24, "GL24h", 0, True)
        For Each shape As Shape In sheet.Shapes
            Console.WriteLine(shape)
            For Each item In shape.GroupItems
                Console.WriteLine("  " & item.ToString())
            Next
        Next
    End Sub
End Module
