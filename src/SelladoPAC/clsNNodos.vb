''' <summary>
''' Keeps an ordered list of key/value string pairs in an array whose slot 0 is an unused
''' placeholder, so entries sit at indices 1 to UBoundNodos and duplicate keys stay in insertion
''' order.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsNNodos_NET.clsNNodos")>
Public Class clsNNodos
    'Estructura Datos Nodos
    Private Structure TNodo
        Dim Clave As String
        Dim Valor As String
    End Structure

    Private aNodos() As TNodo

    Private Sub Class_Initialize()
        ReDim aNodos(0)
    End Sub

    Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    Sub Clear()
        ReDim aNodos(0)
    End Sub

    Sub Add(ByRef NClave As String, ByRef NValor As String)
        ReDim Preserve aNodos(UBound(aNodos) + 1)
        aNodos(UBound(aNodos)).Clave = NClave
        aNodos(UBound(aNodos)).Valor = NValor
    End Sub

    ''' <summary>
    ''' Equals the entry count because index 0 is unused, so it gives 0 when the list is empty or
    ''' cleared.
    ''' </summary>
    Function UBoundNodos() As Short
        UBoundNodos = UBound(aNodos)
    End Function

    Function getClave(ByRef i As Short) As String
        getClave = aNodos(i).Clave
    End Function

    Function getValor(ByRef i As Short) As String
        getValor = aNodos(i).Valor
    End Function
End Class
