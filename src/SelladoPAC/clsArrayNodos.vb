''' Clase definida Array de nodos
<System.Runtime.InteropServices.ProgId("clsArrayNodos_NET.clsArrayNodos")> _
Public Class clsArrayNodos

  Private Structure TArrNodo
    Public nombrNodo As String
    Public aNodos As Object
  End Structure

  ''' <summary>
  ''' Add never fills slot 0, so entries run from index 1 to UBound and UBoundNodos equals the
  ''' number of added entries.
  ''' </summary>
  Private aArrNodos() As TArrNodo

  Private Sub Class_Initialize()
    ReDim aArrNodos(0)
  End Sub

  Public Sub New()
    MyBase.New()
    Class_Initialize()
  End Sub

  Public Sub Clear()
    ReDim aArrNodos(0)
  End Sub

  Public Sub Add(ByRef nombreNodo As String, ByRef NNodos As Object)
    ' Each Add copies the array into a new one that is one slot larger.
    ReDim Preserve aArrNodos(UBound(aArrNodos) + 1)
    aArrNodos(UBound(aArrNodos)).nombrNodo = nombreNodo
    aArrNodos(UBound(aArrNodos)).aNodos = NNodos
  End Sub

  Public Function UBoundNodos() As Short
    ' The Integer bound is narrowed to Short, which overflows after 32767 entries.
    UBoundNodos = UBound(aArrNodos)
  End Function

  Public Function getnombrNodo(ByRef i As Short) As String
    ' The index is used unchecked: out of range throws, and 0 returns the empty slot's Nothing.
    getnombrNodo = aArrNodos(i).nombrNodo
  End Function

  Public Function getNodos(ByRef i As Short) As Object
    getNodos = aArrNodos(i).aNodos
  End Function

End Class
