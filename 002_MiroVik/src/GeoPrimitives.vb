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
''' Point in canvas units or in pt, as the caller uses it
''' </summary>
<System.Runtime.InteropServices.Guid("E3956647-D8FF-4ABE-A4BC-53A30A240EB3"), System.Runtime.InteropServices.ProgId("miroVik.c_point"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_point
  Public x As Single
  Public y As Single
  Public Sub xy(ByVal x As Single, ByVal y As Single)
    Me.x = x
    Me.y = y
  End Sub
  Public Sub New()
  End Sub
  Public Sub New(ByVal x As Single, ByVal y As Single)
    xy(x, y)
  End Sub
End Class

''' <summary>
''' Rectangle: top left corner x, y with width w and height h
''' </summary>
<System.Runtime.InteropServices.Guid("16780FD2-8E1B-4F77-89CC-03B3C4A409E9"), System.Runtime.InteropServices.ProgId("miroVik.c_rectangle"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_rectangle
  Public x As Single
  Public y As Single
  Public w As Single
  Public h As Single
  Public Sub xywh(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single)
    Me.x = x
    Me.y = y
    Me.w = w
    Me.h = h
  End Sub
End Class

''' <summary>
''' Border of the drawing area in pt, one value per side
''' </summary>
<System.Runtime.InteropServices.Guid("E4D32005-24F0-4151-9F3F-B1EEEDF534F9"), System.Runtime.InteropServices.ProgId("miroVik.c_border"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_border
  Public borderLeft As Single
  Public borderTop As Single
  Public borderRight As Single
  Public borderBottom As Single
  Public Sub setLTRB(ByVal l As Single, ByVal t As Single, ByVal r As Single, ByVal b As Single)
    borderLeft = l
    borderTop = t
    borderRight = r
    borderBottom = b
  End Sub
End Class

''' <summary>
''' Fill class used for drawing. A new fill is visible and solid white, so setting foreColor alone
''' gives a filled area.
''' </summary>
<System.Runtime.InteropServices.Guid("CC4A6462-1DF2-4EA5-8947-CE8886DA16CB"), System.Runtime.InteropServices.ProgId("miroVik.c_fill"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_fill
  Public visible As Boolean = True
  Public foreColor As Long = RGB(255, 255, 255)
  Public backColor As Long = RGB(255, 255, 255)
  Public isSolid As Boolean = True
  Public pattern As Integer
  Public transparency As Single
End Class

''' <summary>
''' Font class used for text: Arial 8, not bold, black
''' </summary>
<System.Runtime.InteropServices.Guid("50C67B0A-1C0A-4BF3-A9F2-5F706CE1B156"), System.Runtime.InteropServices.ProgId("miroVik.c_font"), System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class c_font
  Public name As String = "Arial"
  Public size As Single = 8
  Public bold As Boolean = False
  Public color As Long = RGB(0, 0, 0)
End Class
