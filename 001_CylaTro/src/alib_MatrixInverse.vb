Imports System.Runtime.InteropServices

''' <summary>
''' Matrix helpers of the solver: the inverse of the stiffness matrix and matrix times vector.
''' </summary>
<Guid("4B0D24B4-3B78-42AA-BC46-1E33FEED32B4"), ClassInterface(ClassInterfaceType.AutoDual), ProgId("cylaTro.alib_MatrixInverse")>
Public Class alib_MatrixInverse
    ''' <summary>
    ''' Inverts the n x n matrix by Gauss-Jordan with row pivoting. The inverse comes back through
    ''' mtx as a new array, so the array handed in stays as it was.
    ''' </summary>
    Public Sub alib_MINV(ByRef mtx As Object, ByVal n As Integer)
        Dim a(n - 1, 2 * n - 1) As Double, inv(n - 1, n - 1) As Double
        Dim i As Integer, j As Integer, k As Integer, p As Integer, f As Double
        For i = 0 To n - 1
            For j = 0 To n - 1
                a(i, j) = mtx(i, j)
            Next
            a(i, n + i) = 1
        Next
        For k = 0 To n - 1
            ' The row with the largest value in column k becomes the pivot row.
            p = k
            For i = k + 1 To n - 1
                If Math.Abs(a(i, k)) > Math.Abs(a(p, k)) Then p = i
            Next
            For j = 0 To 2 * n - 1
                f = a(k, j) : a(k, j) = a(p, j) : a(p, j) = f
            Next
            f = a(k, k)
            For j = 0 To 2 * n - 1
                a(k, j) = a(k, j) / f
            Next
            For i = 0 To n - 1
                f = a(i, k)
                If i <> k And f <> 0 Then
                    For j = 0 To 2 * n - 1
                        a(i, j) = a(i, j) - f * a(k, j)
                    Next
                End If
            Next
        Next
        For i = 0 To n - 1
            For j = 0 To n - 1
                inv(i, j) = a(i, n + j)
            Next
        Next
        mtx = inv
    End Sub
    ''' <summary>
    ''' matrix times vector, one entry per row of the matrix.
    ''' </summary>
    Public Shared Function MMult(ByVal matrix As Double(,), ByVal vector As Double()) As Double()
        Dim r(UBound(matrix, 1)) As Double, i As Integer, j As Integer
        For i = 0 To UBound(matrix, 1)
            For j = 0 To UBound(vector)
                r(i) = r(i) + matrix(i, j) * vector(j)
            Next
        Next
        MMult = r
    End Function
End Class

''' <summary>
''' VB6's Array() for the ported code.
''' </summary>
Public Module Vb6Helper
    ''' <summary>
    ''' The arguments as an Object array from index 0.
    ''' </summary>
    Public Function vb6Array(ByVal ParamArray items() As Object) As Object()
        vb6Array = items
    End Function
End Module
