Imports Microsoft.Office.Core

''' <summary>
''' Pen class used for drawing
''' </summary>
<System.Runtime.InteropServices.Guid("5664F3C5-D644-4E87-B95C-1F632171EBF4"), System.Runtime.InteropServices.ProgId("miroVik.c_pen"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_pen
  Private p_color As Long
  Private p_dashStyle As MsoLineDashStyle
  Private p_weight As Double
  Property weight As Double
    Get
      weight = p_weight
    End Get
    Set(value As Double)
      p_weight = value
    End Set
  End Property
  Property color As Long
    Get
      color = p_color
    End Get
    Set(value As Long)
      p_color = value
    End Set
  End Property
  Property dashStyle As MsoLineDashStyle
    Get
      dashStyle = p_dashStyle
    End Get
    Set(value As MsoLineDashStyle)
      p_dashStyle = value
    End Set
  End Property
  ''' <summary>
  ''' Splits p_color as RGB packs it: red in the low byte, green in the second, blue in the third.
  ''' For example, &amp;H336699 gives r=&amp;H99, g=&amp;H66 and b=&amp;H33. Always returns True.
  ''' </summary>
  Public Function getRGB(ByRef r As Integer, ByRef g As Integer, ByRef b As Integer)
    r = p_color And &HFF
    g = (p_color And &HFF00) \ 256
    ' Dividing by 65536 drops the green bits the mask keeps, leaving only the third byte.
    b = (p_color And &HFFFF00) \ 65536
    getRGB = True
  End Function
  ''' <summary>
  ''' A new pen draws solid black at weight 0.25.
  ''' </summary>
  Public Sub New()
    color = RGB(0, 0, 0)
    dashStyle = MsoLineDashStyle.msoLineSolid
    weight = 0.25
  End Sub
End Class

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
