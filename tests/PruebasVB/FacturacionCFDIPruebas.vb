Imports FacturacionCFDI

''' <summary>FacturacionCFDI: el CFDI que genera el servicio de timbrado (su sustituto, que arranca tests/run.sh) con los datos de la factura.</summary>
Public Class FacturacionCFDIPruebas
    Implements IDisposable
    ''' <summary>
    ''' Each instance builds its own SAS database and certificate through Sas.
    ''' </summary>
    Private ReadOnly sas As New Sas()
    Private ReadOnly avisos As New Avisos()
    Private ReadOnly xslt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cadenaoriginal_3_2.xslt")
    ' Una serie propia por prueba, porque el servicio guarda los CFDI por serie y folio.
    Private ReadOnly serie As String = "S" & Guid.NewGuid().ToString("N").Substring(0, 6).ToUpper()

    Public Sub New()
        ' Order 500, whose detail row is folio 12, moves to this instance's series, and the series
        ' gets its CFDI row.
        sas.Ejecutar("UPDATE ORDEN_TRABAJO_FACTURACION SET SERIE = @s WHERE ORDEN = 500; INSERT INTO CFDI VALUES (@s, '30001000000200001424')", "@s", serie)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        avisos.Dispose()
    End Sub

    <Fact>
    Public Sub GeneraXMLEnviaLosDatosDeLaFacturaYBajaLosFolios()
        Dim cfdi As New clsGenerar()
        ' Remaining folios are read before generating, since one generated CFDI must use up
        ' exactly one.
        Dim antes As Integer = cfdi.ObtenerFoliosRestantes(serie, "CLIENTE1")

        ' Folio 12 maps to detail row 1314 seeded by Sas, with amount 1000 and IVA 160, which
        ' gives the 16 percent rate and the totals asserted below.
        Dim xml As String = cfdi.GeneraXML(12, sas.Conexion, xslt, serie, "1", "30", False, "CLIENTE1")

        Assert.Empty(avisos.Mensajes)
        Assert.Contains("serie=""" & serie & """ folio=""12""", xml)
        Assert.Contains("<cfdi:Emisor rfc=""AAA010101AAA"" nombre=""EMISORA DE PRUEBA SA"">", xml)
        Assert.Contains("<cfdi:Receptor rfc=""BBB020202BBB"" nombre=""CLIENTE UNO SA"">", xml)
        Assert.Contains("descripcion=""PUBLICACION DE EDICTO"" valorUnitario=""1000"" importe=""1000""", xml)
        Assert.Contains("<cfdi:Traslado impuesto=""IVA"" tasa=""16"" importe=""160"" />", xml)
        Assert.Contains("totalImpuestosTrasladados=""160""", xml)
        ' Emitter and receiver both have colonia CENTRO, so the search starts at the Receptor
        ' element to check the receiver's address.
        Assert.Contains("colonia=""CENTRO""", xml.Substring(xml.IndexOf("<cfdi:Receptor")))
        Assert.Contains("tfd:TimbreFiscalDigital", xml)
        Assert.True(SelladoPACPruebas.SelloVerifica(xml, xslt))
        Assert.Equal(antes - 1, cfdi.ObtenerFoliosRestantes(serie, "CLIENTE1"))
        ' GetXML returns the stored document for this series and folio exactly as GeneraXML
        ' returned it.
        Assert.Equal(xml, cfdi.GetXML(serie, "12", "CLIENTE1"))
        Assert.StartsWith("||3.2|", cfdi.GetCadenaOriginal(xml, xslt))
    End Sub

    <Fact>
    Public Sub CancelarYVerificarSegunLoQueGuardaElServicio()
        Dim cfdi As New clsGenerar()
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(cfdi.GeneraXML(12, sas.Conexion, xslt, serie, "1", "30", False, "CLIENTE1"))
        Dim uuid As String = CType(doc.GetElementsByTagName("tfd:TimbreFiscalDigital")(0), Xml.XmlElement).GetAttribute("UUID")

        ' These return codes are fixed by this test: VerificaCFDI gives 1 for an active UUID, 2
        ' once cancelled and 0 for an unknown one; CancelarFactura gives 0 for a folio never
        ' issued, 1 when it cancels and 2 when the folio is already cancelled.
        Assert.Equal(1, cfdi.VerificaCFDI(uuid, "CLIENTE1"))
        Assert.Equal(0, cfdi.CancelarFactura(serie, "99", "CLIENTE1"))
        Assert.Equal(1, cfdi.CancelarFactura(serie, "12", "CLIENTE1"))
        Assert.Equal(2, cfdi.VerificaCFDI(uuid, "CLIENTE1"))
        Assert.Equal(2, cfdi.CancelarFactura(serie, "12", "CLIENTE1"))
        Assert.Equal(0, cfdi.VerificaCFDI(Guid.NewGuid().ToString(), "CLIENTE1"))
    End Sub

    <Fact>
    Public Sub DosFacturasConLaMismaInstanciaDanDosCFDI()
        ' The same random suffix with a T prefix, e.g. S1A2B3C becomes T1A2B3C, so the second
        ' series is unique too.
        Dim otra As String = "T" & serie.Substring(1)
        ' Order 501 carries folio 77 with amount 2000 and IVA 320, distinct from folio 12's 1000
        ' and 160, so data mixed up between the two calls would show in the assertions.
        sas.Ejecutar("INSERT INTO ORDENTRABAJO VALUES (501, '30', '1'); INSERT INTO ORDEN_TRABAJO_FACTURACION VALUES (501, @s, 1); INSERT INTO CFDI VALUES (@s, '30001000000200001424');" &
                     "INSERT INTO ORDEN_TRABAJO_FACTURACION_DETALLES (ID, ORDEN, NO_FACTURA, FECHA_IMPRESION, IMPORTE, IVA) VALUES (1316, 501, 77, '2024-03-07 09:00:00', 2000, 320)", "@s", otra)
        Dim cfdi As New clsGenerar()

        Dim primero As String = cfdi.GeneraXML(77, sas.Conexion, xslt, otra, "1", "30", False, "CLIENTE1")
        Dim segundo As String = cfdi.GeneraXML(12, sas.Conexion, xslt, serie, "1", "30", False, "CLIENTE1")

        Assert.Contains("serie=""" & otra & """ folio=""77""", primero)
        Assert.Contains("subTotal=""2000""", primero)
        Assert.Contains("importe=""320""", primero)
        Assert.Contains("serie=""" & serie & """ folio=""12""", segundo)
        Assert.Contains("subTotal=""1000""", segundo)
        Assert.Contains("importe=""160""", segundo)
        ' With True as the seventh argument, folio 40 of series D gives an empty string from
        ' clsGenerar, while FacturacionXML builds a sealed document for that same folio and flag.
        Assert.Equal("", cfdi.GeneraXML(40, sas.Conexion, xslt, "D", "1", "30", True, "CLIENTE1"))
    End Sub
End Class
