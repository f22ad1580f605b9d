' Ejemplo de FacturacionXML: genera y sella el CFD de una factura (normal o directa) o de un recibo, lo guarda en la ruta
' dada e imprime el XML (y, de una factura, su cadena original).
' Uso: FacturaXML.exe factura <conexión ADO> <número> <serie> <oficina> <cliente> <normal|directa> <xslt> <salida>
'      FacturaXML.exe recibo <conexión ADO> <número> <xslt> <salida>
Module Programa
    Function Main(ByVal args As String()) As Integer
        If args.Length = 9 AndAlso args(0) = "factura" Then
            Dim factura As New FacturacionXML.clsFacturaElectronica()
            Dim xml As String = factura.GeneraXML(CShort(args(2)), args(1), args(7), args(3), args(4), args(5), args(6) = "directa", args(8))
            If String.IsNullOrEmpty(xml) Then
                Console.WriteLine("No se generó el CFD de la factura " & args(3) & "-" & args(2))
                Return 1
            End If
            Console.WriteLine(xml)
            Console.WriteLine("Cadena original: " & factura.GetCadenaOriginal(xml, args(7)))
        ElseIf args.Length = 5 AndAlso args(0) = "recibo" Then
            Console.WriteLine(New FacturacionXML.clsReciboElectronico().GeneraXML(CShort(args(2)), args(1), args(3), args(4)))
        Else
            Console.WriteLine("Uso: FacturaXML.exe factura <conexión ADO> <número> <serie> <oficina> <cliente> <normal|directa> <xslt> <salida>")
            Console.WriteLine("     FacturaXML.exe recibo <conexión ADO> <número> <xslt> <salida>")
            Return 1
        End If
        Return 0
    End Function
End Module
