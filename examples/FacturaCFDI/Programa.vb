' Ejemplo de FacturacionCFDI: genera el CFDI de una factura con el servicio de timbrado e imprime el XML, los folios que
' quedan, el XML que guarda el servicio, su verificación, la cancelación y la verificación después de cancelar.
' Uso: FacturaCFDI.exe <conexión> <número> <serie> <oficina> <cliente> <código> <xslt>
Module Programa
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 7 Then
            Console.WriteLine("Uso: FacturaCFDI.exe <conexión> <número> <serie> <oficina> <cliente> <código> <xslt>")
            Return 1
        End If
        Dim cfdi As New FacturacionCFDI.clsGenerar()
        Console.WriteLine("Folios antes: " & cfdi.ObtenerFoliosRestantes(args(2), args(5)))
        Dim xml As String = cfdi.GeneraXML(CShort(args(1)), args(0), args(6), args(2), args(3), args(4), False, args(5))
        If String.IsNullOrEmpty(xml) Then
            Console.WriteLine("No se recibió ningún CFDI de la factura " & args(2) & "-" & args(1))
            Return 1
        End If
        Console.WriteLine(xml)
        Console.WriteLine("Cadena original: " & cfdi.GetCadenaOriginal(xml, args(6)))
        Console.WriteLine("Folios después: " & cfdi.ObtenerFoliosRestantes(args(2), args(5)))
        Console.WriteLine("GetXML igual: " & (cfdi.GetXML(args(2), args(1), args(5)) = xml))
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Dim uuid As String = CType(doc.GetElementsByTagName("tfd:TimbreFiscalDigital")(0), Xml.XmlElement).GetAttribute("UUID")
        Console.WriteLine("VerificaCFDI " & uuid & ": " & cfdi.VerificaCFDI(uuid, args(5)))
        Console.WriteLine("CancelarFactura: " & cfdi.CancelarFactura(args(2), args(1), args(5)))
        Console.WriteLine("VerificaCFDI: " & cfdi.VerificaCFDI(uuid, args(5)))
        Return 0
    End Function
End Module
