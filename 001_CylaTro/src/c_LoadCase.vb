''' <summary>
''' LoadCase class
''' </summary>
<System.Runtime.InteropServices.Guid("28002EF9-A8E5-43AF-9FD8-28575900889C"), System.Runtime.InteropServices.ProgId("cylaTro.c_LoadCase")> _
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class c_LoadCase
  Public name As String
  Public [short] As String
  Public GAMMA As Double
  Public kmod As Double
  Public loadItems As c_wmarray
  Public res_beams As c_wmarray
  Public res_nodes As c_wmarray

  Private mtx_l() As Double
  ''' <summary>
  ''' Declared without a type, so the setter converts the assigned value to Double() at run time; it
  ''' must hold a Double array.
  ''' </summary>
  Public Property mtx
    Get
      mtx = mtx_l
    End Get
    Set(ByVal value)
      mtx_l = value
    End Set
  End Property

  ''' <summary>
  ''' Adds a point load whose data holds beamKey, xF and f in that order, tagged wm_ltype_F.
  ''' </summary>
  Public Sub addF(ByVal beamKey As Integer, ByVal xF As Double, ByVal f As Double)
    Dim nLoadItem As New c_loadItem
    nLoadItem.lType = c_loadItem.wm_ltypes.wm_ltype_F
    nLoadItem.data = Vb6Helper.vb6Array(beamKey, xF, f)
    loadItems.Add(nLoadItem, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Adds a distributed load whose data holds beamKey then q, tagged wm_ltype_q.
  ''' </summary>
  Public Sub addq(ByVal beamKey As Integer, ByVal q As Double)
    Dim nLoadItem As New c_loadItem
    nLoadItem.lType = c_loadItem.wm_ltypes.wm_ltype_q
    nLoadItem.data = Vb6Helper.vb6Array(beamKey, q)
    loadItems.Add(nLoadItem, Nothing, Nothing)
  End Sub

  ''' <summary>
  ''' Creates the three lists empty so addF and addq can append straight away, and sets the default
  ''' kmod and GAMMA, which callers may overwrite.
  ''' </summary>
  Public Sub New()
    loadItems = New c_wmarray
    res_beams = New c_wmarray
    res_nodes = New c_wmarray
    kmod = 0.6
    GAMMA = 1.35
  End Sub
End Class

''' <summary>
''' Load item, which is part of loadcase
''' </summary>
<System.Runtime.InteropServices.Guid("35556C14-C274-42C5-AC5D-FB35AC8C479B"), System.Runtime.InteropServices.ProgId("cylaTro.c_loadItem")> _
<System.Runtime.InteropServices.ClassInterfaceAttribute(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class c_loadItem
  Public Enum wm_ltypes
    wm_ltype_F = 0
    wm_ltype_q = 1
  End Enum
  Public lType As wm_ltypes
  ''' <summary>
  ''' Untyped; its layout depends on lType, as written by addF or addq.
  ''' </summary>
  Public data
End Class
