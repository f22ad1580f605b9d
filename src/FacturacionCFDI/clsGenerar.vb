' Builds an electronic invoice object from SQL Server tables and sends it to the
' SelloDigitalCFDIService web service. The class also has pass-through calls for the service's
' cancel, remaining-folio, stored-XML and verification operations, plus an XSLT transform that
' turns invoice XML into text. GeneraXML copies its arguments into fields and starts a fresh
' DataSet. It then runs the loaders in turn; each opens a new connection in the shared cn field,
' fills its own named table and copies Rows(0) into cws or its emisor and receptor parts. A loader
' that finds no row shows a message box and leaves its part of cws unset, but the run goes on.
' Errors raised in any loader land in GeneraXML's handler.
Imports FacturacionCFDI.FacturacionElectronica
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient

Public Class clsGenerar
    ''' <summary>
    ''' Web service proxy shared by the invoice call and by the cancel, folio, XML and verification
    ''' wrappers.
    ''' </summary>
    Private selloService As New SelloDigitalCFDIService
    Private txtFac As Int16
    Private txtSerie As String
    Private txtOfic As String
    Private txtIdCliente As String
    Private IvaRegistrado As Boolean
    Private BlnFacturaDirecta As Boolean
    ''' <summary>
    ''' One DataSet for the queries of a GeneraXML call, which starts it empty. Each loader fills
    ''' and reads its own named table, and only Rows(0) is ever read.
    ''' </summary>
    Private ds As New DataSet
    ''' <summary>
    ''' Adapter and connection are replaced by each loader; cn keeps the latest one so the error
    ''' handler in GeneraXML can close it.
    ''' </summary>
    Private da As SqlDataAdapter
    Private cn As SqlConnection
    Private RutaBDD As String
    Private RutaXSLT As String
    ''' <summary>
    ''' The invoice under construction: ComprobanteNormal, Emisor, ReceptorNormal, ConceptosNormal
    ''' and ImpuestosNormal each set their own members, and the whole object is sent to generarCFDI.
    ''' </summary>
    Private cws As New ComprobanteWSCFDI
    Private ClsEmisor As New Emisor
    Private clsReceptor As New Receptor

    ''' <summary>
    ''' Gets its result from the service: the loaders populate cws, and generarCFDI(cws, codigo)
    ''' returns the string passed back to the caller. The ByRef arguments are only read, never
    ''' assigned.
    ''' </summary>
    Public Function GeneraXML(ByRef idFactura As Int16, ByRef conexion As String, ByRef pathXSLT As String, ByRef idSerie As String, ByRef idOficina As String, ByRef id_Cliente As String, ByRef FacturaDirecta As Boolean, ByRef codigo As String, Optional ByRef ruta As String = "") As String
        ' Loaders have no handlers of their own, so an error in any of them jumps straight to
        ' ManejoError here.
        On Error GoTo ManejoError
        Dim xmlString As String
        txtFac = idFactura
        txtSerie = idSerie
        txtOfic = idOficina
        BlnFacturaDirecta = FacturaDirecta
        txtIdCliente = id_Cliente
        RutaBDD = conexion
        RutaXSLT = pathXSLT
        ' A new DataSet is required because Fill into a table that already has that name adds rows
        ' to it; Rows(0) would then still hold the previous call's data.
        ds = New DataSet
        IvaRegistrado = False

        ' On the normal path the order matters only for IvaRegistrado, which ImpuestosNormal sets
        ' and the check below reads. The other loaders write separate parts of cws.
        If Not BlnFacturaDirecta Then
            ComprobanteNormal()
            Emisor()
            ReceptorNormal()
            ConceptosNormal()
            ImpuestosNormal()
        Else
            Emisor()
        End If

        ' IvaRegistrado is set only in ImpuestosNormal. On the direct-invoice path it stays False,
        ' so that path returns an empty string without calling the service.
        If Not IvaRegistrado Then
            MessageBox.Show("Por algun motivo la factura que desea realizar no tiene registrado su impuesto correspondiente", "SAF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If
        ' The other service calls use whatever Url the proxy holds when they run: the configured
        ' endpoint, the same one set here.
        selloService.Url = My.Settings.FacturacionElectronicaNueva_FacturacionElectronica_SelloDigitalCFDIService
        Return selloService.generarCFDI(cws, codigo)

ManejoError:
        ' cn is the connection from the most recent loader. An error between Open and Close would
        ' otherwise leave it open.
        If cn IsNot Nothing Then cn.Close()
        MsgBox("error" + Err.Description, MsgBoxStyle.Critical)
        Return xmlString
    End Function

    Private Sub ComprobanteNormal()
        Dim sql As String
        Dim dt As DataTable
        cn = New SqlConnection(RutaBDD)
        cn.Open()
        ' Each figure is rounded to 2 decimals before it is added. Example: IMPORTE 100.00 and iva
        ' 16.00 give subTotal 100.00 and total 116.00. Style 126 turns the print date into ISO
        ' 8601 text without milliseconds, so CDate can parse it.
        sql = "SELECT OT.SERIE AS serie, OFD.NO_FACTURA AS folio, convert(varchar(19),OFD.FECHA_IMPRESION,126) AS fecha, CONVERT(decimal(12, 2), OFD.IMPORTE) AS subTotal, 0.00 AS descuento, CONVERT(decimal(12, 2), OFD.IMPORTE) + CONVERT(decimal(12, 2), OFD.iva) AS total, 'ingreso' AS tipoDeComprobante, F.NOCERTIFICADO AS noCertificado, OFD.metodoPago, OFD.FormaPago FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS OFD INNER JOIN ORDEN_TRABAJO_FACTURACION AS OT ON OFD.ORDEN = OT.ORDEN INNER JOIN CFDI AS F ON OT.SERIE = F.SERIE WHERE (OT.SERIE = @serie) AND (OFD.NO_FACTURA = @factura)"
        da = New SqlDataAdapter(sql, cn)
        ' If(…, "") binds an empty string instead of Nothing, so the parameter always carries a
        ' value.
        da.SelectCommand.Parameters.AddWithValue("@serie", If(txtSerie, ""))
        da.SelectCommand.Parameters.AddWithValue("@factura", CInt(txtFac))
        da.Fill(ds, "Comprobante")
        cn.Close()
        If ds.Tables.Item("Comprobante").Rows.Count > 0 Then
            dt = ds.Tables.Item("Comprobante")
            ' serieTelvonia and serie both receive the same trimmed series.
            cws.serieTelvonia = dt.Rows(0).Item("serie").ToString().Trim
            cws.serie = dt.Rows(0).Item("serie").ToString().Trim
            cws.folio = dt.Rows(0).Item("folio").ToString().Trim
            ' Only the first matching row is read, even when several detail rows share the series
            ' and invoice number.
            cws.fecha = CDate(dt.Rows(0).Item("fecha").ToString())
            cws.formaDePago = dt.Rows(0).Item("formaPago").ToString().Trim
            cws.condicionesDePago = "Sin Definir"
            ' The decimal becomes text and is read back by CDbl, both using the current culture,
            ' so the decimal separator stays consistent.
            cws.subTotal = CDbl(dt.Rows(0).Item("subTotal").ToString())
            cws.descuento = CDbl(dt.Rows(0).Item("descuento").ToString())
            cws.total = CDbl(dt.Rows(0).Item("total").ToString())
            cws.metodoDePago = dt.Rows(0).Item("metodoPago").ToString().Trim
            cws.tipoDeComprobante = dt.Rows(0).Item("tipoDeComprobante").ToString()
            cws.noCertificado = dt.Rows(0).Item("noCertificado").ToString()
            cws.version = "3.2"
        Else
            MessageBox.Show("Verifique los datos del comprobante.", "CFDI: Comprobante")
        End If
    End Sub

    Private Sub Emisor()
        Dim sql As String
        Dim dt As DataTable
        cn = New SqlConnection(RutaBDD)
        cn.Open()
        ' GROUP BY removes duplicate RFC/name pairs for system 1; the first pair found becomes the
        ' issuer.
        sql = "SELECT RFC AS rfc, NOMBRE AS nombre FROM DATOS_SISTEMA WHERE ID_SISTEMA = N'1' GROUP BY RFC, NOMBRE"
        da = New SqlDataAdapter(sql, cn)
        ' The three queries in this method share one connection, which is opened above and closed
        ' only after the office query.
        da.Fill(ds, "Definicion")
        If ds.Tables.Item("Definicion").Rows.Count > 0 Then
            dt = ds.Tables.Item("Definicion")
            ClsEmisor.rfc = dt.Rows(0).Item("rfc").ToString().Trim()
            ClsEmisor.nombre = dt.Rows(0).Item("nombre").ToString().Trim()
        Else
            MessageBox.Show("Verifique los datos del Emisor Principal (Definición del sistema).", "CFDI: Emisor")
        End If
        Dim domicilioFiscal As New TUbicacionFiscal
        ' The address query has no filter on system, so it groups across every system row; only
        ' the first grouped row is used.
        sql = "SELECT D_s.DIRECCION AS calle, '' AS noExterior, '' AS noInterior, '' AS colonia, D_s.ESTADO AS localidad, D_s.POBLACION AS municipio, D_s.ESTADO AS estado, D_s.PAIS AS pais, D_s.CODIGO_POSTAL AS codigoPostal, DefS.REGIMEN_FISCAL AS regimen FROM DATOS_SISTEMA AS D_s INNER JOIN DEFINICION_SISTEMA AS DefS ON D_s.ID_SISTEMA = DefS.ID_SISTEMA GROUP BY D_s.DIRECCION, D_s.ESTADO, D_s.POBLACION, D_s.PAIS, D_s.CODIGO_POSTAL, DefS.REGIMEN_FISCAL"
        da = New SqlDataAdapter(sql, cn)
        da.Fill(ds, "DefinicionSistema")
        If ds.Tables.Item("DefinicionSistema").Rows.Count > 0 Then
            dt = ds.Tables.Item("DefinicionSistema")
            ' DataRow looks up column names without regard to case by default, so "Calle" matches
            ' the calle alias.
            domicilioFiscal.calle = dt.Rows(0).Item("Calle").ToString().Trim()
            domicilioFiscal.noExterior = ""
            domicilioFiscal.noInterior = ""
            domicilioFiscal.colonia = ""
            domicilioFiscal.localidad = dt.Rows(0).Item("localidad").ToString().Trim()
            domicilioFiscal.municipio = dt.Rows(0).Item("municipio").ToString().Trim()
            domicilioFiscal.estado = dt.Rows(0).Item("estado").ToString().Trim()
            domicilioFiscal.pais = dt.Rows(0).Item("pais").ToString().Trim()
            domicilioFiscal.codigoPostal = dt.Rows(0).Item("codigoPostal").ToString().Trim()
            domicilioFiscal.referencia = ""
            ' The query aliases ESTADO as localidad, so the place of issue receives the state
            ' value.
            cws.lugarExpedicion = dt.Rows(0).Item("localidad").ToString().Trim()
            ' Only one tax regime is sent, taken from the first row.
            Dim regimen(0 To 0) As RegimenFiscal
            Dim rf As New RegimenFiscal
            rf.regimen = dt.Rows(0).Item("regimen").ToString().Trim()
            regimen(0) = rf
            ClsEmisor.regimenFiscal = regimen
        Else
            MessageBox.Show("Verifique el domicilio del Emisor Principal (Definición del sistema).", "CFDI: Emisor")
        End If

        Dim sucursal As New TUbicacion

        sql = "SELECT DOMICILIO AS calle,  ESTADO AS localidad, POBLACION AS municipio, ESTADO AS estado, PAIS AS pais, CODIGO_POSTAL As codigoPostal From OFICINAS WHERE (CLAVE_OFICINA = @oficina)"
        da = New SqlDataAdapter(sql, cn)
        ' The office is chosen by the idOficina value that GeneraXML received. The branch address
        ' is kept untrimmed, unlike the fiscal address.
        da.SelectCommand.Parameters.AddWithValue("@oficina", If(txtOfic, ""))
        da.Fill(ds, "Sucursal")
        cn.Close()
        If ds.Tables.Item("Sucursal").Rows.Count > 0 Then
            dt = ds.Tables.Item("Sucursal")
            sucursal.calle = dt.Rows(0).Item("calle").ToString()
            sucursal.noExterior = ""
            sucursal.noInterior = ""
            sucursal.localidad = dt.Rows(0).Item("localidad").ToString()
            sucursal.colonia = ""
            sucursal.referencia = ""
            sucursal.municipio = dt.Rows(0).Item("municipio").ToString()
            sucursal.estado = dt.Rows(0).Item("estado").ToString()
            sucursal.pais = dt.Rows(0).Item("pais").ToString()
            sucursal.codigoPostal = dt.Rows(0).Item("codigoPostal").ToString()
        Else
            MessageBox.Show("Verifique los datos del Emisor Principal (Oficina).", "CFDI: Emisor")
        End If

        ' These are assigned even when a query found no row; the address object then has empty or
        ' unset members.
        ClsEmisor.domicilioFiscal = domicilioFiscal
        ClsEmisor.expedidoEn = sucursal
        cws.emisor = ClsEmisor
    End Sub

    Private Sub ReceptorNormal()
        Dim sql As String
        Dim dt As DataTable
        Dim domicilio As TUbicacion
        cn = New SqlConnection(RutaBDD)
        cn.Open()
        ' ISNULL turns missing address parts into empty strings, so the Trim calls below never see
        ' DBNull text.
        sql = "SELECT RFC AS rfc, Razon_social AS nombre, ISNULL(CALLE,'') AS calle, ISNULL(NUMEROEXTERIOR,'') AS noExterior, ISNULL(NUMEROINTERIOR,'') AS noInterior, ISNULL(COLONIA,'') AS colonia, ISNULL(CIUDAD,'') AS localidad, ISNULL(POBLACION,'') AS municipio, ISNULL(estado,'') As estado, ISNULL(pais,'') As pais, ISNULL(CP,'') As codigoPostal From CLIENTES WHERE (IDCLIENTE = @cliente)"
        da = New SqlDataAdapter(sql, cn)
        da.SelectCommand.Parameters.AddWithValue("@cliente", If(txtIdCliente, ""))
        da.Fill(ds, "Clientes")
        cn.Close()
        If ds.Tables.Item("Clientes").Rows.Count > 0 Then
            dt = ds.Tables.Item("Clientes")
            clsReceptor.rfc = dt.Rows(0).Item("rfc").ToString().Trim()
            clsReceptor.nombre = dt.Rows(0).Item("nombre").ToString().Trim()
            domicilio = New TUbicacion
            domicilio.calle = dt.Rows(0).Item("calle").ToString().Trim()
            domicilio.noExterior = dt.Rows(0).Item("noExterior").ToString().Trim()
            domicilio.noInterior = dt.Rows(0).Item("noInterior").ToString().Trim()
            domicilio.colonia = dt.Rows(0).Item("colonia").ToString().Trim()
            domicilio.localidad = dt.Rows(0).Item("localidad").ToString().Trim()
            domicilio.referencia = "Sin Referencia"
            domicilio.municipio = dt.Rows(0).Item("municipio").ToString().Trim()
            domicilio.estado = dt.Rows(0).Item("estado").ToString().Trim()
            domicilio.pais = dt.Rows(0).Item("pais").ToString().Trim()
            domicilio.codigoPostal = dt.Rows(0).Item("codigoPostal").ToString().Trim()
            clsReceptor.domicilio = domicilio
            ' cws.receptor is set only when the client exists. Otherwise the invoice keeps
            ' whatever receptor it held before.
            cws.receptor = clsReceptor
        Else
            MessageBox.Show("Verifique la dirección del Cliente.", "Factura Eléctronica: Cliente")
        End If
    End Sub

    Private Sub ConceptosNormal()
        Dim sql As String
        Dim dt As DataTable
        cn = New SqlConnection(RutaBDD)
        cn.Open()
        ' Quantity is fixed at 1 and the unit price equals the amount. Example: a detail IMPORTE
        ' of 250.00 gives cantidad 1, valorUnitario 250.00 and importe 250.00.
        sql = "SELECT 1 AS cantidad, 'Servicio' AS unidad, R.REDACCION AS descripcion, R.CLAVE as Nom, CONVERT(decimal(12, 2), D.IMPORTE) AS valorUnitario, CONVERT(decimal(12, 2), D.IMPORTE) AS importe FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS D INNER JOIN ORDEN_TRABAJO_FACTURACION AS F ON D.ORDEN = F.ORDEN INNER JOIN REDACCIONES_FACTURACION AS R ON F.IDREDACCION = R.CLAVE WHERE (D.NO_FACTURA = @factura) AND (F.SERIE = @serie)"
        da = New SqlDataAdapter(sql, cn)
        da.SelectCommand.Parameters.AddWithValue("@factura", CInt(txtFac))
        da.SelectCommand.Parameters.AddWithValue("@serie", If(txtSerie, ""))
        da.Fill(ds, "Conceptos")
        cn.Close()
        If ds.Tables.Item("Conceptos").Rows.Count > 0 Then
            dt = ds.Tables.Item("Conceptos")
            ' The array holds exactly one concept. With several matching detail rows, only the
            ' first becomes the concept.
            Dim conceptosArr(0 To 0) As Concepto
            Dim conc As New Concepto
            conc.noIdentificacion = dt.Rows(0).Item("Nom").ToString().Trim()
            conc.unidad = dt.Rows(0).Item("unidad").ToString().Trim()
            conc.cantidad = CDbl(dt.Rows(0).Item("cantidad").ToString())
            conc.descripcion = dt.Rows(0).Item("descripcion").ToString().Trim()
            conc.valorUnitario = CDbl(dt.Rows(0).Item("valorUnitario").ToString())
            conc.importe = CDbl(dt.Rows(0).Item("importe").ToString())
            conceptosArr(0) = conc
            cws.conceptos = conceptosArr
        Else
            MessageBox.Show("Verifique los conceptos de la orden.", "Factura Eléctronica: Conceptos")
        End If
    End Sub

    Private Sub ImpuestosNormal()
        Dim Tasa As Decimal
        Dim sql As String
        Dim dt As DataTable
        Dim sucursalRetiene As Integer
        cn = New SqlConnection(RutaBDD)
        cn.Open()
        ' The rate comes from the office's IVA column and the amount from the detail row's IVA.
        ' Both are read from the first row only.
        sql = "SELECT 'IVA' AS impuesto, O.IVA AS tasa, OTD.IVA AS importe FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS OTD INNER JOIN ORDENTRABAJO AS OT ON OTD.ORDEN = OT.ORDEN INNER JOIN OFICINAS AS O ON OT.CLAVE_OFICINA = O.CLAVE_OFICINA INNER JOIN ORDEN_TRABAJO_FACTURACION AS OTF ON OT.ORDEN = OTF.ORDEN WHERE (OT.IDCLIENTE = @cliente) AND (OTF.SERIE = @serie) AND (OTD.NO_FACTURA = @factura)"
        da = New SqlDataAdapter(sql, cn)
        da.SelectCommand.Parameters.AddWithValue("@cliente", If(txtIdCliente, ""))
        da.SelectCommand.Parameters.AddWithValue("@serie", If(txtSerie, ""))
        da.SelectCommand.Parameters.AddWithValue("@factura", CInt(txtFac))
        da.Fill(ds, "Impuestos")
        cn.Close()
        ' With no tax row, IvaRegistrado keeps the False that GeneraXML set, so GeneraXML shows
        ' its error and returns before calling the service.
        If ds.Tables.Item("Impuestos").Rows.Count > 0 Then
            dt = ds.Tables.Item("Impuestos")
            Dim tras As New Traslado
            Dim imp As New Impuestos
            ' Nothing is retained, and the single VAT transfer is the transferred total.
            imp.totalImpuestosRetenidos = 0
            imp.totalImpuestosTrasladados = CDbl(dt.Rows(0).Item("importe").ToString())
            Dim trasladoArr(0 To 0) As Traslado
            tras.importe = CDbl(dt.Rows(0).Item("importe").ToString())
            tras.impuesto = dt.Rows(0).Item("impuesto").ToString()
            tras.tasa = CDbl(dt.Rows(0).Item("tasa").ToString())
            trasladoArr(0) = tras
            imp.traslados = trasladoArr
            If Tasa = 0 And sucursalRetiene > 0 Then
                IvaRegistrado = False
            Else
                IvaRegistrado = True
            End If
            cws.impuestos = imp
        Else
            MessageBox.Show("Verifique los datos del impuesto.", "Factura Eléctronica: Impuesto")
        End If
    End Sub

    ''' <summary>
    ''' The first argument is XML content, not a file path: LoadXml parses the string. The result is
    ''' whatever text the stylesheet writes into the StringWriter.
    ''' </summary>
    Public Function GetCadenaOriginal(ByVal ArchivoXML As String, ByVal RutaXSLT_ As String) As String
        Dim xslt As New XslCompiledTransform
        Dim Xml As New XmlDocument
        Dim navigator As XPathNavigator
        Dim writer As New StringWriter

        ' With no resolver, the document does not fetch external resources, such as a DTD, while
        ' loading.
        Xml.XmlResolver = Nothing
        Xml.LoadXml(ArchivoXML)
        navigator = Xml.CreateNavigator

        ' The stylesheet is loaded from the path given here, not from the RutaXSLT field, and it
        ' is compiled again on every call.
        xslt.Load(RutaXSLT_)
        xslt.Transform(navigator, Nothing, writer)

        Return writer.ToString()
    End Function

    Public Function CancelarFactura(ByVal serie As String, ByVal folio As String, ByVal codigo As String) As Integer
        ' Returns the service's integer result unchanged, using the Url the proxy currently holds.
        Return selloService.cancelarFacturaCFDI(serie, folio, codigo)
    End Function

    Public Function ObtenerFoliosRestantes(ByVal serie As String, ByVal codigo As String) As Integer
        Return selloService.getFoliosRestantesCFDI(serie, codigo)
    End Function

    ''' <summary>
    ''' Retrieves a stored invoice's XML from the service by series and folio, using the given code.
    ''' </summary>
    Public Function GetXML(ByVal serie As String, ByVal folio As String, ByVal Codigo As String) As String
        Return selloService.getXMLCFDI(serie, folio, Codigo)
    End Function

    ''' <summary>
    ''' Passes the SAT identifier and code to the service and returns its integer result unchanged.
    ''' </summary>
    Public Function VerificaCFDI(ByVal idSAT As String, ByVal codigo As String) As Integer
        Return selloService.verificaCFDI(idSAT, codigo)
    End Function
End Class
