' Declares a COM-visible partial class with public identity fields, a kmod factor and two
' late-bound c_wmarray collections, and configures how the first collection handles keys.
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.AutoDual)> _
<Guid("9320F7B1-6B37-4DE7-BFBA-9D088432419A")> _
<ProgId("cylaTro.c_sup")> _
Partial Public Class c_sup
    Public name As String
    Public [short] As String
    Public index As Integer

    Private Const C_PSI As String = "psi"
    Private Const C_GAMMA As String = "gam"
    Private Const HTML_EXCOLOR As String = "#FFE5E5"        'exceeded color

    Public kmod As Double = 0.6
    Public sup_beam As Object = CreateObject("CylaTro.c_wmarray")
    Public sup_nodes As Object = CreateObject("CylaTro.c_wmarray")
    Public composition As String

    Public Sub New()
        ' Only sup_beam gets these key flags, so sup_nodes keeps the collection's own defaults.
        sup_beam.allowMultipleKeys = True
        sup_beam.allowMultipleKeys2 = True
        sup_beam.allowMultipleKeyPairs = False
    End Sub

End Class
