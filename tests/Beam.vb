Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds and solves a beam as the workbook's VBA does, through the classes' ProgIds.
''' </summary>
Friend Module Beam
    Friend Function Solved(ByVal cl As Double, ByVal ls() As Double, ByVal cr As Double, ByVal addLoads As Action(Of Object)) As Object
        Dim dutr As Object = CreateObject("cylaTro.c_Dutr")
        dutr.defineBeam(cl, ls, cr)
        addLoads(dutr)
        dutr.verifySystem()
        dutr.assembleMatrixK()
        dutr.invertMatrix()
        dutr.assembleMatricesLC()
        dutr.solveMatricesLC()
        Return dutr
    End Function

    ''' <summary>
    ''' Element i of the result row of beam key at x.
    ''' </summary>
    Friend Function Res(ByVal lc As Object, ByVal key As Integer, ByVal x As Double, ByVal i As Integer) As Double
        Return lc.res_beams.itemByKeyPair(key, x)(i)
    End Function
End Module
