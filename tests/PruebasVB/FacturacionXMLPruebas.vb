Imports FacturacionXML

''' <summary>FacturacionXML: el CFD de una factura (versión 2.2) y el de un recibo, por el constructor XML de SelladoPAC.</summary>
Public Class FacturacionXMLPruebas
    Implements IDisposable
    ''' <summary>
    ''' A fresh SAS database per instance; the classes here take its OLE DB form, ConexionADO.
    ''' </summary>
    Private ReadOnly sas As New Sas()
    Private ReadOnly avisos As New Avisos()
    Private ReadOnly xslt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cadenaoriginal_3_2.xslt")

    Public Sub Dispose() Implements IDisposable.Dispose
        avisos.Dispose()
    End Sub

    <Fact>
    Public Sub FacturaNormalSelladaVersion22()
        Dim ruta As String = Path.Combine(sas.Carpeta, "cfd.xml")
        ' Folio 12 of series D for client 30; the FACTURACION row seeded by Sas supplies approval
        ' 12345 of 2024.
        Dim xml As String = New clsFacturaElectronica().GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, ruta)

        Assert.Empty(avisos.Mensajes)
        Assert.Contains("version=""2.2""", xml)
        Assert.Contains("noAprobacion=""12345"" anoAprobacion=""2024""", xml)
        ' This builder writes the rate and the amount with two decimals, 16.00 and 160.00, unlike
        ' the 16 and 160 in the CFDI document.
        Assert.Contains("impuesto=""IVA"" tasa=""16.00"" importe=""160.00""", xml)
        Assert.True(SelladoPACPruebas.SelloVerifica(xml, xslt))
        ' The sealed document is also saved at ruta.
        Assert.Contains("sello=", File.ReadAllText(ruta))
    End Sub

    <Fact>
    Public Sub FacturaDirectaConSusImpuestos()
        ' Direct invoice 40 is seeded with amount 500 and tax 80, which is 16 percent.
        Dim xml As String = New clsFacturaElectronica().GeneraXML(40, sas.ConexionADO, xslt, "D", "1", "30", True, Path.Combine(sas.Carpeta, "directa.xml"))

        Assert.Empty(avisos.Mensajes)
        ' The total keeps the plain 80, while the transfer line uses 80.00.
        Assert.Contains("totalImpuestosTrasladados=""80""", xml)
        Assert.Contains("impuesto=""IVA"" tasa=""16.00"" importe=""80.00""", xml)
        Assert.True(SelladoPACPruebas.SelloVerifica(xml, xslt))
    End Sub

    <Fact>
    Public Sub FacturaSinImpuestoDevuelveVacio()
        Dim factura As New clsFacturaElectronica()
        ' Client 30 works first, so the empty results below come from the missing tax and not from
        ' the folio.
        Assert.Contains("sello=", factura.GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, Path.Combine(sas.Carpeta, "con.xml")))
        ' Con otro cliente la consulta del impuesto no da fila.
        Assert.Equal("", factura.GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "99", False, Path.Combine(sas.Carpeta, "sin.xml")))
        ' Zeroing IVA on detail row 1314, the row behind folio 12, leaves client 30 without a
        ' registered tax.
        sas.Ejecutar("UPDATE ORDEN_TRABAJO_FACTURACION_DETALLES SET IVA = 0 WHERE ID = 1314")

        ' The generator now shows the missing-tax message, returns an empty string and writes no
        ' file.
        Assert.Equal("", factura.GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, Path.Combine(sas.Carpeta, "sin.xml")))
        Assert.Contains(avisos.Mensajes, Function(m) m.Contains("no tiene registrado su impuesto"))
        Assert.False(File.Exists(Path.Combine(sas.Carpeta, "sin.xml")))
    End Sub

    <Fact>
    Public Sub ReciboSellado()
        ' Receipt 900 needs rows that this helper adds to this instance's database.
        SelladoPACPruebas.DatosDeRecibo(sas)

        Dim xml As String = New clsReciboElectronico().GeneraXML(900, sas.ConexionADO, xslt, Path.Combine(sas.Carpeta, "recibo.xml"))

        Assert.Empty(avisos.Mensajes)
        Assert.Contains("<cfdi:Retencion impuesto=""ISR"" importe=""100.00""", xml)
        Assert.Contains("<cfdi:Traslado impuesto=""IVA"" tasa=""16"" importe=""160.00""", xml)
        Assert.Contains("nombre=""ANA LOPEZ DIAZ""", xml)
        Assert.True(SelladoPACPruebas.SelloVerifica(xml, xslt))

        ' Una caja de una sucursal sin fila: ExpedidoEn sin datos y el recibo se sella.
        sas.Ejecutar("UPDATE TBL_FACT_CAJA SET idSucursal = 5")
        Assert.True(SelladoPACPruebas.SelloVerifica(New clsReciboElectronico().GeneraXML(900, sas.ConexionADO, xslt, Path.Combine(sas.Carpeta, "recibo5.xml")), xslt))
    End Sub
End Class
