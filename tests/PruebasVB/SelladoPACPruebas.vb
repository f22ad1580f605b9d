Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports SelladoPAC

Public Class SelladoPACPruebas
    Implements IDisposable
    Private ReadOnly sas As New Sas()
    Private ReadOnly avisos As New Avisos()
    ''' <summary>
    ''' The stylesheet path is resolved against the test output folder, so cadenaoriginal_3_2.xslt
    ''' must be copied there for sealing and for SelloVerifica to work.
    ''' </summary>
    Private ReadOnly xslt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cadenaoriginal_3_2.xslt")

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and calls Dispose afterwards, so sas
    ''' and avisos start fresh per test and avisos is released each time.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        avisos.Dispose()
    End Sub

    ''' <summary>El sello del comprobante verifica con su certificado sobre la cadena original.</summary>
    Friend Shared Function SelloVerifica(ByVal xml As String, ByVal xslt As String) As Boolean
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Dim raiz As XmlElement = doc.DocumentElement
        ' The cadena is rebuilt by the library from the same XML and stylesheet, so the check
        ' confirms that the sello was computed over exactly this transformation.
        Dim cadena As String = New clsFacturaElectronica().GetCadenaOriginal(xml, xslt)
        Dim cert As New X509Certificate2(Convert.FromBase64String(raiz.GetAttribute("certificado")))
        ' CType throws InvalidCastException if the certificate's key is not an
        ' RSACryptoServiceProvider, and the test then fails instead of returning False.
        Dim rsa = CType(cert.PublicKey.Key, Security.Cryptography.RSACryptoServiceProvider)
        ' AndAlso short-circuits, so an empty or malformed cadena that lacks the leading "||"
        ' returns False without verifying; otherwise the SHA-1 signature is checked over the UTF-8
        ' bytes.
        Return cadena.StartsWith("||") AndAlso rsa.VerifyData(Text.Encoding.UTF8.GetBytes(cadena), "SHA1", Convert.FromBase64String(raiz.GetAttribute("sello")))
    End Function

    ''' <summary>
    ''' Stamps invoice 12 for detail row 1314 and writes factura.xml into sas.Carpeta; several tests
    ''' use it to get a stamped invoice before acting on it.
    ''' </summary>
    Private Function Timbrar() As String
        Return New clsFacturaElectronica().GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, 1314, sas.Conexion, Path.Combine(sas.Carpeta, "factura.xml"))
    End Function

    <Fact>
    Public Sub GeneraXMLTimbraLaFacturaNormal()
        Dim timbrado As String = Timbrar()

        ' An empty Mensajes list means GeneraXML raised no warning on the way to stamping.
        Assert.Empty(avisos.Mensajes)
        Assert.Contains("tfd:TimbreFiscalDigital", timbrado)
        Assert.Contains("importe=""160.00""", timbrado)
        Assert.True(SelloVerifica(timbrado, xslt))
        ' The UUID stored on detail row 1314 must be the one inside the stamped XML, which ties
        ' the database update to the returned document.
        Dim uuid As String = CStr(sas.Valor("SELECT UUID FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314"))
        Assert.Contains("UUID=""" & uuid & """", timbrado)
        Assert.StartsWith("http://127.0.0.1", CStr(sas.Valor("SELECT URL FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314")))
        ' The UUID is passed as a name/value parameter pair, and exactly one FACTURAS_CFDI row
        ' must exist for it.
        Assert.Equal(1, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI WHERE UUID = @uuid", "@uuid", uuid)))
        Assert.Contains(uuid, File.ReadAllText(Path.Combine(sas.Carpeta, "factura.xml")))
    End Sub

    <Fact>
    Public Sub GeneraXMLTimbraLaFacturaDirectaConSuImpuesto()
        ' Unlike Timbrar, this call passes True, detail id 0 and no file path.
        Dim timbrado As String = New clsFacturaElectronica().GeneraXML(40, sas.ConexionADO, xslt, "D", "1", "30", True, 0, sas.Conexion)

        Assert.Empty(avisos.Mensajes)
        Assert.Contains("<cfdi:Traslado impuesto=""IVA"" tasa=""16.00"" importe=""80.00""", timbrado)
        Assert.True(SelloVerifica(timbrado, xslt))
        ' The count covers the whole table, so it also shows that only this one invoice was
        ' stored.
        Assert.Equal(1, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI")))
    End Sub

    <Fact>
    Public Sub FacturaSinImpuestoNoSeTimbra()
        ' Seeds order 501 with detail row 1315 whose IVA is 0, which is the case GeneraXML must
        ' refuse.
        sas.Ejecutar("INSERT INTO ORDENTRABAJO VALUES (501, '30', '1'); INSERT INTO ORDEN_TRABAJO_FACTURACION VALUES (501, 'E', 1); INSERT INTO CFDI VALUES ('E', '');" &
                     "INSERT INTO ORDEN_TRABAJO_FACTURACION_DETALLES (ID, ORDEN, NO_FACTURA, FECHA_IMPRESION, IMPORTE, IVA) VALUES (1315, 501, 13, '2024-03-05 10:30:00', 1000, 0)")

        ' A refused invoice yields an empty string, and the reason goes to avisos instead of an
        ' exception.
        Assert.Equal("", New clsFacturaElectronica().GeneraXML(13, sas.ConexionADO, xslt, "E", "1", "30", False, 1315, sas.Conexion, Path.Combine(sas.Carpeta, "sin.xml")))
        Assert.Contains(avisos.Mensajes, Function(m) m.Contains("no tiene registrado su impuesto"))
        Assert.Equal(0, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI")))

        ' La misma instancia tras una factura timbrada; con otro cliente la consulta del impuesto no da fila.
        Dim factura As New clsFacturaElectronica()
        Assert.Contains("tfd:TimbreFiscalDigital", factura.GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, 1314, sas.Conexion, Path.Combine(sas.Carpeta, "factura.xml")))
        Assert.Equal("", factura.GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "99", False, 1314, sas.Conexion, Path.Combine(sas.Carpeta, "sin.xml")))
        ' Still one row: the failed second call stored nothing beside the first stamp.
        Assert.Equal(1, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI")))
    End Sub

    <Fact>
    Public Sub CancelarSelladoSoloUnaFacturaTimbrada()
        ' Stamping first gives invoice 12 a row that can later be cancelled.
        Timbrar()
        Dim factura As New clsFacturaElectronica()

        Assert.False(factura.CancelarSellado(sas.Conexion, "D", "99", "30"))
        ' Sin fila que cancelar y con el PAC fuera de alcance.
        Dim ajustes = CType(GetType(clsFacturaElectronica).Assembly.GetType("SelladoPAC.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        Dim url As String = CStr(ajustes("URLPAC"))
        ' Port 1 on loopback makes the PAC unreachable for this call.
        ajustes("URLPAC") = "http://127.0.0.1:1/"
        ' Finally restores the URL even when the assertion fails, so the changed setting does not
        ' leak into later tests.
        Try
            Assert.False(factura.CancelarSellado(sas.Conexion, "D", "98", "30"))
        Finally
            ajustes("URLPAC") = url
        End Try
        ' Only the stamped invoice 12 cancels; a second attempt on it returns False.
        Assert.True(factura.CancelarSellado(sas.Conexion, "D", "12", "30"))
        Assert.True(CBool(sas.Valor("SELECT CANCELADA FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314")))
        Assert.False(factura.CancelarSellado(sas.Conexion, "D", "12", "30"))
    End Sub

    <Fact>
    Public Sub RecuperarXMLGuardaLosDatosFiscales()
        Dim timbrado As String = Timbrar()
        ' The URL is read before the row is cleared, because RecuperarXML must rebuild everything
        ' from it.
        Dim url As String = CStr(sas.Valor("SELECT URL FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314"))
        ' Clearing FACTURAS_CFDI and the UUID and XML columns means that any data found afterwards
        ' was written by RecuperarXML.
        sas.Ejecutar("DELETE FROM FACTURAS_CFDI; UPDATE ORDEN_TRABAJO_FACTURACION_DETALLES SET UUID = NULL, XML = NULL WHERE ID = 1314")
        Dim ruta As String = Path.Combine(sas.Carpeta, "recuperado.xml")

        Dim recuperado As String = New clsFacturaElectronica().RecuperarXML(url, ruta, "1314", xslt, sas.Conexion)

        ' The recovered document must equal the original stamp exactly, not just contain its UUID.
        Assert.Equal(timbrado, recuperado)
        Dim uuid As String = CStr(sas.Valor("SELECT UUID FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314"))
        Assert.Contains(uuid, recuperado)
        Assert.Equal(1, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI WHERE UUID = @uuid", "@uuid", uuid)))
        Assert.True(File.Exists(ruta))
    End Sub

    ''' <summary>Un recibo con un servicio que retiene IVA (10.6667%) e ISR (10%) y traslada IVA 16%.</summary>
    Friend Shared Sub DatosDeRecibo(ByVal sas As Sas)
        ' The certificate and key paths and the password are bound as name/value parameter pairs
        ' after the SQL batch.
        sas.Ejecutar("INSERT INTO TBL_CERTIFICADO VALUES (1, @cer, @pwd, '', '', @key);" &
                     "INSERT INTO TBL_FACT_TIPODOCTO VALUES (1, 1, 1); INSERT INTO TBL_FACT_CAJA VALUES (1, 0);" &
                     "INSERT INTO TBL_FACT_MATRIZ VALUES (1, 'AAA010101AAA', 'EMISORA', '', '', '', 'REFORMA', '10', '', 'CENTRO', 'OAXACA', 'OAXACA DE JUAREZ', 'OAXACA', 'MEXICO', '68000');" &
                     "INSERT INTO TBL_FACT_CLIENTE VALUES (7, 'CCC030303CCC', 'ANA', 'LOPEZ', 'DIAZ', '', 'MORELOS', '3', '', 'CENTRO', 'OAXACA', 'OAXACA DE JUAREZ', 'OAXACA', 'MEXICO', '68000');" &
                     "INSERT INTO TBL_SERVICIO VALUES (1, 'HONORARIOS', '10.6667', '10', '0');" &
                     "INSERT INTO TBL_RECIBO VALUES (900, 'R', 15, '2024-04-01 09:00:00', '777', '2024', 0, 1000, 0, 1160, 1, 1, 7, '');" &
                     "INSERT INTO TBL_RECIBO_DETALLEREC VALUES (900, 1, 1000, '16')",
                     "@cer", sas.RutaCer, "@key", sas.RutaKey, "@pwd", Sas.Contrasena)
    End Sub

    <Fact>
    Public Sub ReciboConRetenciones()
        DatosDeRecibo(sas)

        Dim xml As String = New clsReciboElectronico().GeneraXML(900, sas.ConexionADO, xslt, Path.Combine(sas.Carpeta, "recibo.xml"))

        Assert.Empty(avisos.Mensajes)
        ' Worked from the subtotal of 1000: ISR 10% gives 100.00, IVA 10.6667% gives 106.667,
        ' rounded to 106.67, and retentions total 206.67; the 16% transfer gives 160.00, matching
        ' the receipt total of 1160.
        Assert.Contains("totalImpuestosRetenidos=""206.67""", xml)
        Assert.Contains("<cfdi:Retencion impuesto=""ISR"" importe=""100.00""", xml)
        Assert.Contains("<cfdi:Retencion impuesto=""IVA"" importe=""106.67""", xml)
        Assert.Contains("<cfdi:Traslado impuesto=""IVA"" tasa=""16"" importe=""160.00""", xml)
        ' The receiver name joins the client's name parts with single spaces.
        Assert.Contains("nombre=""ANA LOPEZ DIAZ""", xml)
        Assert.True(SelloVerifica(xml, xslt))

        ' Una caja de una sucursal sin fila: ExpedidoEn sin datos y el recibo se sella.
        sas.Ejecutar("UPDATE TBL_FACT_CAJA SET idSucursal = 5")
        Assert.True(SelloVerifica(New clsReciboElectronico().GeneraXML(900, sas.ConexionADO, xslt, Path.Combine(sas.Carpeta, "recibo5.xml")), xslt))
    End Sub

    <Fact>
    Public Sub SinTrasladosNiTotalesParaElPublicoEnGeneral()
        ' Builds nodes straight through clsGenerarXML, without database or sealing, to test only
        ' the XML assembly.
        Dim xml As New clsGenerarXML()
        Dim receptor As New clsNNodos()
        receptor.Add("rfc", "XAXX010101000")
        Dim nodos As New clsArrayNodos()
        nodos.Add("Receptor", receptor)
        xml.CrearNodoComprobante(New clsNNodos())
        xml.CrearNodoReceptor(nodos)
        xml.CrearNodoImpuestos(New clsArrayNodos())

        ' With a receiver that has only that rfc and an empty Impuestos list, neither the
        ' Traslados node nor its total attribute is written.
        Assert.DoesNotContain("cfdi:Traslados", xml.getXML())
        Assert.DoesNotContain("totalImpuestosTrasladados", xml.getXML())
    End Sub

    <Fact>
    Public Sub GenerarXMLJuntaLosErroresDeCadaSeccion()
        ' Each section gets an empty node set, so every builder records its own error.
        Dim xml As New clsGenerarXML()
        xml.CrearNodoComprobante(New clsNNodos())
        xml.CrearNodoEmisor(New clsArrayNodos())
        xml.CrearNodoReceptor(New clsArrayNodos())
        xml.CrearNodoConceptos(New clsArrayNodos())

        ' GuardarXML returns the errors in call order, each one preceded by "|".
        Assert.Equal("|Error en Datos del Comprobante|Error en Datos del Emisor|Error en Datos del Receptor|Error en Datos de Conceptos", xml.GuardarXML(""))
        ' The same joined text is also embedded in the XML as an Error element's Descripcion.
        Assert.Contains("<Error Descripcion=""|Error en Datos del Comprobante|", xml.getXML())
    End Sub

    <Fact>
    Public Sub AyudantesDeModGeneral()
        Assert.Equal(New Date(2024, 3, 5, 10, 11, 12), modGeneral.IsoToVBDate("2024-03-05T10:11:12"))
        ' One digit is kept per two-character pair (33→3, 30→0, 31→1), and the trailing unpaired
        ' "5" in the next case is ignored.
        Assert.Equal("30001", modGeneral.FormatearSerieCert("3330303031"))
        Assert.Equal("30001", modGeneral.FormatearSerieCert("33303030315"))

        ' The cadena is built from an MSXML DOM here, not from a string as in SelloVerifica.
        Dim cfd As New MSXML2.DOMDocument40()
        cfd.loadXML("<cfdi:Comprobante xmlns:cfdi=""http://www.sat.gob.mx/cfd/3"" version=""3.2"" fecha=""2024-03-05T10:11:12"" tipoDeComprobante=""ingreso"" formaDePago=""UNA"" subTotal=""1"" total=""1.16"" metodoDePago=""EFECTIVO"" LugarExpedicion=""OAXACA""/>")
        ' The stylesheet emits the attribute values in a fixed order, separated by "|" and wrapped
        ' in "||".
        Assert.Equal("||3.2|2024-03-05T10:11:12|ingreso|UNA|1|1.16|EFECTIVO|OAXACA||", modGeneral.GetCadenaOriginal(cfd, xslt))
    End Sub
End Class
