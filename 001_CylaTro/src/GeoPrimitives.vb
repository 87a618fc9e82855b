''' <summary>
''' Node class
''' </summary>
<System.Runtime.InteropServices.Guid("39F9C237-72FB-4244-9EE5-0E8F658FCC77"), System.Runtime.InteropServices.ProgId("cylaTro.c_Node"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_Node
  Public i As Integer
  Public x As Double
  Public Y As Double
  Public isSupport As Boolean = True
  ''' <summary>
  ''' isSupport defaults to True here as on the field, so a node counts as a support unless told
  ''' otherwise. i is left unchanged.
  ''' </summary>
  Public Sub xy(ByVal x As Double, ByVal Y As Double, Optional ByVal isSupport As Boolean = True)
    Me.x = x
    Me.Y = Y
    Me.isSupport = isSupport
  End Sub
End Class

''' <summary>
''' Beam class: joins node ni to node nj. addBeam sets only i, ni and nj, so xsI and emod start at 1
''' and the results come in units of EI = 1.
''' </summary>
<System.Runtime.InteropServices.Guid("2D82442A-51C3-412F-AF8D-72EFF7F729C7"), System.Runtime.InteropServices.ProgId("cylaTro.c_Beam"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_Beam
  Public i As Integer
  Public ni As Integer
  Public nj As Integer
  Public xsI As Double = 1
  Public emod As Double = 1
End Class
