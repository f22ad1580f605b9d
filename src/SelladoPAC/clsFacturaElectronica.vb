' Builds an electronic invoice XML from database rows, has it signed and stamped by a web service,
' and records the stamped result in a local file and in fiscal tables; it also cancels a stamped
' invoice and rebuilds records from an already stamped address. GeneraXML stores its arguments in
' instance fields, creates a new clsGenerarXML builder and runs either the work-order or the
' direct-invoice query set, each step reading ADODB recordsets and passing column name/value pairs
' to the builder. GenerarSello then loads the certificate, key and password into shared module
' values and passes them to the builder's signing call; those values and the RFC set by Emisor
' drive the web service request. An http reply is downloaded by Sellado, written to Fact1.xml in
' the startup folder, read back by LeerXmlCFDI and stored through table adapters. Because the
' builder, the fields and Fact1.xml are shared, overlapping calls would mix one invoice's data
' with another's.
Imports ADODB
Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Web
Imports System.Math
''' <summary>
''' The class is registered for COM under this ProgId, so COM clients create it by that name; an
''' instance keeps the state of one invoice between the private steps that GeneraXML runs.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsFacturaElectronica_NET.clsFacturaElectronica")> _
Public Class clsFacturaElectronica

    ''' <summary>
    ''' Replaced by GeneraXML before any node is built; the Comprobante, Emisor, Receptor, Conceptos
    ''' and Impuestos steps add to this same builder, and GenerarSello, GuardarXML and getXML then
    ''' read it, so none of them may run before a GeneraXML call has created it.
    ''' </summary>
    Private xml As clsGenerarXML

    'Propiedades requeridas para construir la factura
    Private txtFac As Short
    ''' <summary>
    ''' Series of the invoice. Every query that uses it doubles single quotes before placing it in
    ''' an N'...' literal, so a series O'A is sent as N'O''A'.
    ''' </summary>
    Private txtSerie As String
    ''' <summary>
    ''' Office key, read only by the ExpedidoEn query in Emisor and quoted the same way as the
    ''' series.
    ''' </summary>
    Private txtOfic As String
    ''' <summary>
    ''' Declared without a type, so it holds whatever GeneraXML receives; only the two tax queries
    ''' read it, where it restricts the tax rows to this client.
    ''' </summary>
    Private txtIdCliente

    'Directorio de los archivos xslt
    Private PATH_XSLT As String

    ''' <summary>
    ''' Reset at the start of every GeneraXML call.
    ''' </summary>
    Private IvaRegistrado As Boolean
    ''' <summary>
    ''' Chooses between the work-order query set and the FACTURAS_DIRECTAS query set in GeneraXML;
    ''' no other method reads it.
    ''' </summary>
    Private BlnFacturaDirecta As Boolean

    ''' <summary>
    ''' Reads the whole file named by Direccion and returns its bytes as Base64, so the web service
    ''' receives file contents rather than a path. A missing file makes File.ReadAllBytes throw.
    ''' </summary>
    Public Function ConvertirBase64(ByVal Direccion As String) As String
        Return Convert.ToBase64String(System.IO.File.ReadAllBytes(Direccion))
    End Function

    ''' <summary>
    ''' Looks up the stamp of one invoice, asks the stamping service to cancel it with the emitter's
    ''' certificate, key and password, and marks the local record canceled when the service echoes
    ''' the UUID back. The ByRef arguments are not reassigned.
    ''' </summary>
    Public Function CancelarSellado(ByRef conexion As String, ByRef serie As String, ByRef noFactura As String, ByRef IdCliente As String) As Boolean
        ' With On Error Resume Next a failing statement is skipped and the next one runs. If the
        ' lookup returns no rows, the UUID declaration fails, UUID stays Nothing, which VB
        ' compares equal to "", and the function ends with False.
        On Error Resume Next

        Dim db As New DS
        Dim CancelarCFDITA As New DSTableAdapters.CancelarCFDITableAdapter
        ' The incoming string carries an OLE DB Provider clause for ADODB; removing the exact text
        ' 'Provider=SQLOLEDB.1;' lets the adapter's connection take the same string. Any other
        ' spelling of the provider is left in place.
        CancelarCFDITA.Connection.ConnectionString = Replace(conexion, "Provider=SQLOLEDB.1;", "")

        ' Filled by invoice number, series and client; only the first returned row is read below.
        CancelarCFDITA.Fill(db.CancelarCFDI, noFactura, serie, IdCliente)


        Dim UUID As String = db.CancelarCFDI.Rows(0)("UUID").ToString.TrimEnd
        ' ARCHIVO_CER and ARCHIVO_KEY hold file paths; the files' contents are encoded and kept in
        ' the shared module values, which GeneraXML's signing step also writes.
        modGeneral.Cer = ConvertirBase64(db.CancelarCFDI.Rows(0)("ARCHIVO_CER").ToString.TrimEnd)
        modGeneral.key = ConvertirBase64(db.CancelarCFDI.Rows(0)("ARCHIVO_KEY").ToString)
        modGeneral.pwd = db.CancelarCFDI.Rows(0)("CONTRASENA").ToString.TrimEnd
        modGeneral.RFC = db.CancelarCFDI.Rows(0)("rfc").ToString().TrimEnd


        ' The PAC user and password come from the same row as the certificate, so cancellation
        ' uses the account stored with that invoice's data.
        Dim UsuarioPAC As String = db.CancelarCFDI.Rows(0)("UsuarioPAC").ToString.TrimEnd
        Dim ContraseñaPAC As String = db.CancelarCFDI.Rows(0)("ContraseñaPAC").ToString.TrimEnd

        Dim service As New invoice_webserviceService
        ' The endpoint comes from the application setting URLPAC, the same one GeneraXML uses for
        ' stamping.
        service.Url = My.Settings.URLPAC
        Dim login As New LoginObject
        login.soapusername = UsuarioPAC
        login.soappassword = ContraseñaPAC
        service.Login = login
        ' Sends the UUID together with the Base64 certificate and key, the key password and the
        ' RFC; the reply is plain text, checked below.
        Dim s = service.cancel_invoice(UUID, 0, modGeneral.pwd, modGeneral.Cer, modGeneral.key, modGeneral.RFC)

        ' Reduces the reply to the bare UUID: for a reply 'U1: SUCCESS,' removing ': SUCCESS'
        ' gives 'U1,' and removing every comma gives 'U1'. Any other reply text survives and fails
        ' the comparison.
        Dim sellorecuperado As String = Replace(Replace(s, ": SUCCESS", ""), ",", "")

        ' The local record is marked as canceled only when a UUID was found and the service echoes
        ' it. Otherwise the function returns False, the default for Boolean.
        If UUID <> "" And sellorecuperado = UUID Then
            ' Records the cancellation for this invoice number and UUID through the adapter's
            ' Cancelar query.
            CancelarCFDITA.Cancelar(noFactura, UUID)
            CancelarSellado = True
        End If

    End Function


    ''' <summary>
    ''' Builds, signs, saves and stamps one invoice. Returns the stamped XML text on success; ""
    ''' when no tax row registered IVA, when saving fails or when the reply is not an http address;
    ''' and Nothing when the reply is an address but the downloaded text is empty, since that path
    ''' ends without a Return. conexion is the ADODB-style string, conexionSQL the adapter string,
    ''' and id selects the ORDEN_TRABAJO_FACTURACION_DETALLES row that receives the reply and stamp.
    ''' </summary>
    Public Function GeneraXML(ByRef idFactura As Short, ByRef conexion As String, ByRef pathXSLT As String, ByRef idSerie As String, ByRef idOficina As String, ByRef id_Cliente As String, ByRef FacturaDirecta As Boolean, ByVal id As Integer, ByRef conexionSQL As String, Optional ByRef ruta As String = "") As String
        ' A new builder per call keeps nodes from a previous invoice out of this one.
        xml = New clsGenerarXML
        IvaRegistrado = False

        '---------------------Iniciar propiedades--------------
        Me.txtFac = idFactura
        Me.txtSerie = idSerie
        Me.txtOfic = idOficina
        Me.BlnFacturaDirecta = FacturaDirecta
        Me.txtIdCliente = id_Cliente
        Me.PATH_XSLT = pathXSLT
        ' strConexion is set before any step below opens its ADODB connection through
        ' Abrir_Conexion.
        strConexion = conexion

        ' The step order matters: Emisor sets the shared RFC that the PAC credential lookup after
        ' signing uses, and the Impuestos step is the only one that sets IvaRegistrado. Emisor is
        ' common to both paths; the other four steps read either the work-order tables or
        ' FACTURAS_DIRECTAS.
        If BlnFacturaDirecta = False Then
            ComprobanteNormal()
            Emisor()
            ReceptorNormal()
            ConceptosNormal()
            ImpuestosNormal()
        Else
            ComprobanteDirecto()
            Emisor()
            ReceptorDirecto()
            ConceptosDirecto()
            ImpuestosDirecto()
        End If

        ' IvaRegistrado is set only inside the tax loops. If no tax row is found, it stays False.
        If IvaRegistrado = False Then
            MessageBox.Show("Por algun motivo la factura que desea realizar no tiene registrado su impuesto correspondiente", "SAF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        ' Signing must come after every node has been added. It also loads Cer, key and pwd; the
        ' contents of the Cer and key files are sent as Base64 by generate_invoice below.
        GenerarSello()

        ' GuardarXML returns the text "OK" on success and an error description otherwise; ruta is
        ' "" when the caller omits it.
        Dim strGuardar As String = xml.GuardarXML(ruta)

        If strGuardar <> "OK" Then
            MsgBox("Error durante la generacion del Documento" & vbCr & strGuardar, MsgBoxStyle.Critical, "Factura Electronica")
            Return ""
        End If

        Dim db As New DS

        Dim DATOS_SISTEMA_SATtable As New DSTableAdapters.DATOS_SISTEMA_SATTableAdapter
        Dim UsuarioPAC As String
        Dim ContraseñaPAC As String
        DATOS_SISTEMA_SATtable.Connection.ConnectionString = Replace(conexion, "Provider=SQLOLEDB.1;", "")
        ' PAC credentials are looked up by the RFC that Emisor stored during this call; with no
        ' matching row, Rows(0) throws.
        DATOS_SISTEMA_SATtable.PAC(db.DATOS_SISTEMA_SAT, modGeneral.RFC)

        ' Credentials are read by column position: the first column is the user, the second the
        ' password.
        UsuarioPAC = db.DATOS_SISTEMA_SAT.Rows(0)(0).ToString
        ContraseñaPAC = db.DATOS_SISTEMA_SAT.Rows(0)(1).ToString

        Dim service As New invoice_webserviceService
        service.Url = My.Settings.URLPAC
        Dim login As New LoginObject
        login.soapusername = UsuarioPAC
        login.soappassword = ContraseñaPAC
        service.Login = login
        ' The certificate and key paths loaded by GenerarSello are read and encoded here, so both
        ' files must exist when the invoice is sent; the XML sent is the signed text held by the
        ' builder.
        Dim response = service.generate_invoice(xml.getXML(), 1, 1, ConvertirBase64(Cer), ConvertirBase64(key), pwd)

        ' Removes the success prefixes and every space: a reply 'SUCCESS: CFDI CREADO
        ' EXITOSAMENTE: ' followed by an address becomes the bare address. Error replies lose
        ' their spaces too.
        response = Replace(Replace(Replace(response, "SUCCESS: ", ""), "CFDI CREADO EXITOSAMENTE: ", ""), " ", "")


        Dim CFDITA As New DSTableAdapters.ORDEN_TRABAJO_FACTURACION_DETALLESTableAdapter
        CFDITA.Connection.ConnectionString = conexionSQL

        ' The cleaned reply is stored for row id before the prefix check, so an error reply is
        ' recorded as well as an address.
        CFDITA.url(response, id)


        ' Mid is 1-based; the first six or five characters must be exactly 'https:' or 'http:' in
        ' lowercase. Any other reply counts as a failure.
        If Mid(response, 1, 6) = "https:" Or Mid(response, 1, 5) = "http:" Then

            Dim sello As String

            ' Sellado loads the document at that address and returns its serialized text.
            sello = Sellado(response)
            Dim FACTURAS_CFDITA As New DSTableAdapters.FACTURAS_CFDITableAdapter
            FACTURAS_CFDITA.Connection.ConnectionString = conexionSQL

            If sello <> "" Then
                ' CrearXml must run before LeerXmlCFDI, which parses Fact1.xml from disk rather
                ' than the string it is given.
                CrearXml(sello)
                ' The copy to ruta is made only when the caller gives one.
                If ruta <> "" Then File.Copy(Application.StartupPath + "\Fact1.xml", ruta, True)

                Dim datos As String()

                datos = LeerXmlCFDI(sello, pathXSLT)
                ' Stores the stamp on row id, passing the reply address together with the fields
                ' LeerXmlCFDI extracted.
                CFDITA.GUARDARTIMBRADO(response, datos(7).Trim, datos(3).Trim, datos(1).Trim, datos(2).Trim, datos(0).Trim, id)
                ' If the stamped XML has no FechaTimbrado attribute, datos(8) is Nothing and Trim
                ' throws before the row is inserted.
                FACTURAS_CFDITA.Insert(datos(7).Trim, CDate(datos(8).Trim), datos(6).Trim, response, datos(10).Trim)


                Return sello

            End If

        Else

            Return ""

        End If

    End Function


    ''' <summary>
    ''' Writes the text to Fact1.xml in the application's startup folder, replacing any earlier
    ''' file; every stamp handled by this class reuses this one file, so LeerXmlCFDI and the later
    ''' copies see the last text written.
    ''' </summary>
    Public Sub CrearXml(ByVal strXml As String)
        Dim xml As StreamWriter = New StreamWriter(Application.StartupPath + "\Fact1.xml")
        xml.Write(strXml)
        xml.Close()
    End Sub
    ''' <summary>
    ''' Collects stamp attributes by scanning every attribute of every element in Fact1.xml; strxml
    ''' itself is only stored and transformed for the cadena original, so it must match what
    ''' CrearXml just wrote.
    ''' </summary>
    Public Function LeerXmlCFDI(ByVal strxml As String, ByVal dir As String) As String()
        Dim certificado As String
        Dim FechaTimbrado As String
        Dim reader As XmlTextReader = New XmlTextReader(System.Windows.Forms.Application.StartupPath + "\Fact1.xml")
        ' A DOCTYPE in the file is skipped instead of being processed.
        reader.DtdProcessing = DtdProcessing.Ignore
        Dim sello As String = ""
        certificado = ""
        ' folio defaults to "0", and FechaTimbrado stays Nothing if the stamp has no such attribute.
        Dim folio As String = "0"
        Dim selloSAT As String = ""
        Dim NoCertificado As String = ""
        Dim NoCertificadoSAT As String = ""
        Dim Uuid As String = ""
        FechaTimbrado = Nothing
        Do While (reader.Read)
            If reader.HasAttributes Then
                ' reader.Name is the qualified name, so an attribute written with a prefix does
                ' not match these plain names. When a name appears on more than one element, the
                ' last one in document order wins.
                Do While reader.MoveToNextAttribute
                    If (reader.Name = "sello") Then
                        sello = reader.Value
                    End If
                    If (reader.Name = "certificado") Then
                        certificado = reader.Value
                    End If
                    If (reader.Name = "folio") Then
                        folio = reader.Value
                    End If
                    If (reader.Name = "selloSAT") Then
                        selloSAT = reader.Value
                    End If
                    If (reader.Name = "noCertificadoSAT") Then
                        NoCertificadoSAT = reader.Value
                    End If
                    If (reader.Name = "noCertificado") Then
                        NoCertificado = reader.Value
                    End If
                    If (reader.Name = "UUID") Then
                        Uuid = reader.Value
                    End If
                    If (reader.Name = "FechaTimbrado") Then
                        FechaTimbrado = reader.Value
                    End If
                Loop
            End If
        Loop
        reader.Close()
        ' New String(10) makes eleven slots, indices 0 to 10. Callers read 0 sello, 1 certificado,
        ' 2 cadena original, 3 the XML text, 6 noCertificadoSAT, 7 UUID, 8 FechaTimbrado and 10
        ' selloSAT; slot 10 repeats slot 5.
        Dim datos As String() = New String(10) {}
        datos(0) = sello
        datos(1) = certificado
        ' dir is the path of the stylesheet that produces the cadena original.
        datos(2) = GetCadenaOriginal(strxml, dir)
        datos(3) = strxml
        datos(4) = folio
        datos(5) = selloSAT
        datos(6) = NoCertificadoSAT
        datos(7) = Uuid
        datos(8) = FechaTimbrado
        datos(9) = NoCertificado
        datos(10) = selloSAT
        Return datos
    End Function

    ''' <summary>
    ''' response is untyped; the same prefixes are stripped, then XDocument.Load treats the text as
    ''' a URI or file path and reads the document from it, so a failed download or parse throws to
    ''' the caller. XDocument.ToString returns indented text without the XML declaration, and that
    ''' text is what gets written to Fact1.xml and returned.
    ''' </summary>
    Private Function Sellado(ByVal response) As String
        Dim xmls As String
        xmls = Replace(Replace(response, "SUCCESS: ", ""), "CFDI CREADO EXITOSAMENTE: ", "")
        Dim xml As XDocument = XDocument.Load(xmls)
        Sellado = xml.ToString()
    End Function
    ''' <summary>
    ''' Rebuilds the saved files and fiscal rows from an address that was already stamped, without
    ''' resending the invoice. Returns the downloaded document, or Nothing when the download is empty.
    ''' </summary>
    Public Function RecuperarXML(ByVal response As String, ByVal RutaXML As String, ByVal id As String, ByVal RutaXSLT As String, ByVal cnx As String) As String

        ' Both adapters use cnx as given; unlike CancelarSellado and GeneraXML, no Provider clause
        ' is removed here.
        Dim CFDITA As New DSTableAdapters.ORDEN_TRABAJO_FACTURACION_DETALLESTableAdapter
        Dim FACTURAS_CFDITA As New DSTableAdapters.FACTURAS_CFDITableAdapter

        CFDITA.Connection.ConnectionString = cnx
        FACTURAS_CFDITA.Connection.ConnectionString = cnx


        Dim Sello As String

        Sello = Sellado(response)

        ' Fact1.xml is rewritten before the empty check, so it holds this download even when
        ' nothing else runs.
        CrearXml(Sello)

        If Sello <> "" Then

            Dim datos As String() = LeerXmlCFDI(Sello, RutaXSLT)

            ' Here the copy to RutaXML is unconditional and overwrites an existing file;
            ' LeerXmlCFDI has already read Fact1.xml.
            File.Copy(Application.StartupPath + "\Fact1.xml", RutaXML, True)

            ' Same recording as GeneraXML's success path; id is a String here and an Integer
            ' there.
            CFDITA.GUARDARTIMBRADO(response, datos(7).Trim, datos(3).Trim, datos(1).Trim, datos(2).Trim, datos(0).Trim, id)
            FACTURAS_CFDITA.Insert(datos(7).Trim, CDate(datos(8).Trim), datos(6).Trim, response, datos(10).Trim)

        Else
            Return Nothing
        End If

        Return Sello

    End Function


    ''' <summary>
    ''' Builds the Comprobante attributes for a work-order invoice from one query whose column
    ''' aliases become attribute names. Fixed values such as version, payment form and method,
    ''' currency and place are SQL literals, and total is computed in SQL: IMPORTE 100.00 plus IVA
    ''' 16.00 gives 116.00.
    ''' </summary>
    Private Sub ComprobanteNormal()
        Dim bd As Connection = Abrir_Conexion()
        With xml
            ' txtFac is a Short, so invoice numbers above 32767 cannot reach this query; it is
            ' appended as a bare number, e.g. 1520 gives '(OFD.NO_FACTURA = 1520)'.
            Dim sSQL As String = "SELECT '3.2' AS version, CONVERT(varchar(19), OFD.FECHA_IMPRESION, 126) AS fecha, 'ingreso' AS tipoDeComprobante, 'Pago en una sola exhibicion' AS formaDePago, 'Una sola Exhibición' AS condicionesDePago, CONVERT(decimal(12, 2), OFD.IMPORTE) AS subTotal, 0.00 AS descuento, '1' AS TipoCambio, 'MXN' AS Moneda,  CONVERT(decimal(12, 2), OFD.IMPORTE) + CONVERT(decimal(12, 2), OFD.IVA) AS total, 'EFECTIVO' AS metodoDePago, 'Oaxaca de Juárez, Oaxaca' AS LugarExpedicion, '' AS numCtaPago, OFD.NO_FACTURA AS folio, OT.SERIE AS serie, '' AS MontoFolioFiscalOrig FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS OFD INNER JOIN ORDEN_TRABAJO_FACTURACION AS OT ON OFD.ORDEN = OT.ORDEN INNER JOIN CFDI ON OT.SERIE = CFDI.SERIE" & _
                                " WHERE (OT.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND (OFD.NO_FACTURA = " & txtFac & ")"


            Dim Nodos As clsNNodos
            Dim rs As New Recordset
            rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            ' Only the first row is read. With no row a message is shown and Nodos stays Nothing,
            ' yet CrearNodoComprobante is still called with it.
            If Not rs.EOF Then

                Nodos = New clsNNodos

                Dim i As Short
                Dim sval As String
                Dim sNombre As String
                Dim sDato As String

                For i = 0 To rs.Fields.Count - 1
                    ' Assigning a column to a String needs a non-null value; a NULL column, for
                    ' example an empty FECHA_IMPRESION, makes the conversion throw.
                    sval = rs.Fields(i).Value
                    sNombre = rs.Fields(i).Name
                    sDato = rs.Fields(i).Value

                    ' Blank values are left out, so the '' literals numCtaPago and
                    ' MontoFolioFiscalOrig never become attributes.
                    If Len(Trim(sval)) > 0 Then Nodos.Add(sNombre, sDato)
                Next
            Else : System.Windows.Forms.MessageBox.Show("Verifique los datos del comprobante.", "Factura Eléctronica: Comprobante")
            End If
            .CrearNodoComprobante(Nodos)
        End With
    End Sub


    ''' <summary>
    ''' Direct-invoice variant: reads FACTURAS_DIRECTAS joined to FACTURACION for the same series
    ''' and number and adds the approval number and year; the '' columns noCertificado, certificado
    ''' and sello are dropped by the blank check. No-row handling matches ComprobanteNormal.
    ''' </summary>
    Private Sub ComprobanteDirecto()
        Dim bd As Connection = Abrir_Conexion()
        Dim sSQL As String = "SELECT F.SERIE AS serie, FD.FACTURA AS folio, CONVERT(varchar(19), FD.FECHA, 126) AS fecha, F.NAPROBACION AS noAprobacion, F.AAPROBACION AS anoAprobacion, 'EN UNA SOLA EXHIBICION' AS formaDePago, CONVERT(decimal(12, 2), FD.IMPORTE) AS subTotal, 0.00 AS descuento, CONVERT(decimal(12, 2), FD.IMPORTE) + CONVERT(decimal(12, 2), FD.IVA) AS total, " & _
                            "'ingreso' AS tipoDeComprobante, '' AS noCertificado, '' AS certificado, '' AS sello, 'EFECTIVO' as metodoDePago  FROM     FACTURAS_DIRECTAS AS FD INNER JOIN FACTURACION AS F ON FD.SERIE = F.SERIE " & _
                            "WHERE (FD.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND (FD.FACTURA = " & txtFac & ")"
        Dim Nodos As clsNNodos
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Nodos = New clsNNodos
            Dim i As Short
            Dim sval As String
            Dim sNombre As String
            Dim sDato As String
            i = 0
            Do While (i <= (rs.Fields.Count - 1))
                sval = rs.Fields.Item(i).Value
                sNombre = rs.Fields.Item(i).Name
                sDato = rs.Fields.Item(i).Value
                If (Len(Trim(sval)) > 0) Then
                    Nodos.Add(sNombre, sDato)
                End If
                i = (i + 1)
            Loop
        Else
            System.Windows.Forms.MessageBox.Show("Verifique los datos del comprobante.", "Factura Eléctronica: Comprobante")
        End If
        xml.CrearNodoComprobante(Nodos)
    End Sub


    ''' <summary>
    ''' Collects four groups under one Emisor node: the emitter name and RFC, its fiscal address,
    ''' the issuing office address and the fiscal regime. Each query reads its first row; a missing
    ''' row shows a message and leaves that group out, but CrearNodoEmisor still runs with whatever
    ''' was gathered.
    ''' </summary>
    Private Sub Emisor()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrEmisor As clsArrayNodos = New clsArrayNodos

        ' GROUP BY collapses duplicate RFC and NOMBRE pairs of system 1.
        Dim sSQL As String = "SELECT RFC AS rfc, NOMBRE AS nombre FROM DATOS_SISTEMA WHERE ID_SISTEMA = N'1' GROUP BY RFC, NOMBRE"
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Dim Nodos As clsNNodos
            Nodos = New clsNNodos
            Dim i As Short
            Dim sval As String
            Dim sDato As String
            i = 0
            Do While (i <= (rs.Fields.Count - 1))
                If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                    sval = rs.Fields.Item(i).Name
                    sDato = rs.Fields.Item(i).Value
                    Nodos.Add(sval, sDato)
                End If
                ' The shared RFC is set whether or not the value is blank; GeneraXML uses it to
                ' find the PAC credentials, so Emisor must run before that lookup.
                If (rs.Fields.Item(i).Name = "rfc") Then
                    RFC = rs.Fields.Item(i).Value
                End If
                i = (i + 1)
            Loop
            arrEmisor.Add("Emisor", Nodos)
        Else
            System.Windows.Forms.MessageBox.Show("Verifique los datos del Emisor Principal (Definición del sistema).", "Factura Eléctronica: Emisor")
        End If


        ' No WHERE clause: the address comes from whichever DATOS_SISTEMA row the recordset
        ' returns first.
        sSQL = "SELECT Calle AS calle, Next AS noExterior, Nint AS noInterior, Colonia AS colonia, Localidad AS localidad, POBLACION AS municipio, ESTADO AS estado, PAIS AS pais, CODIGO_POSTAL As codigoPostal FROM DATOS_SISTEMA "
        rs = New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Dim Nodos As clsNNodos
            Nodos = New clsNNodos
            Dim i As Short
            Dim sNombre As String
            Dim sDato As String
            i = 0
            Do While (i <= (rs.Fields.Count - 1))
                If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                    sNombre = rs.Fields.Item(i).Name
                    sDato = rs.Fields.Item(i).Value
                    Nodos.Add(sNombre, sDato)
                End If
                i = (i + 1)
            Loop
            arrEmisor.Add("DomicilioFiscal", Nodos)
        Else
            System.Windows.Forms.MessageBox.Show("Verifique el domicilio del Emisor Principal (Definición del sistema).", "Factura Eléctronica: Emisor")
        End If


        ' ESTADO and Localidad are both aliased localidad, so up to two localidad pairs are added
        ' for the office, in that order.
        sSQL = "SELECT domicilio AS calle,  ESTADO AS localidad, POBLACION AS municipio, ESTADO AS estado, PAIS AS pais, CODIGO_POSTAL As codigoPostal,Next AS noExterior, Nint as noInterior, Colonia as colonia,Localidad as localidad From OFICINAS WHERE (CLAVE_OFICINA = N'" & Replace(txtOfic, "'", "''") & "')"
        rs = New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Dim Nodos As clsNNodos
            Nodos = New clsNNodos
            Dim i As Short
            Dim sNombre As String
            Dim sDato As String
            i = 0
            Do While (i <= (rs.Fields.Count - 1))
                If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                    sNombre = rs.Fields.Item(i).Name
                    sDato = rs.Fields.Item(i).Value
                    Nodos.Add(sNombre, sDato)
                End If

                i = (i + 1)
            Loop
            arrEmisor.Add("ExpedidoEn", Nodos)
        Else
            System.Windows.Forms.MessageBox.Show("Verifique los datos del Emisor Principal (Oficina).", "Factura Eléctronica: Emisor")
        End If

        sSQL = "select REGIMEN_FISCAL AS Regimen from DEFINICION_SISTEMA WHERE (ID_SISTEMA = N'1')"
        rs = New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Dim Nodos As clsNNodos
            Nodos = New clsNNodos
            Dim i As Short
            Dim sNombre As String
            Dim sDato As String
            ' Only the first column is read, and ToString turns a NULL into "" so a missing regime
            ' is skipped instead of throwing.
            For i = 0 To 0
                If (Len(Trim(rs.Fields.Item(i).Value.ToString)) > 0) Then
                    sNombre = rs.Fields.Item(i).Name
                    sDato = rs.Fields.Item(i).Value.ToString.Trim
                    Nodos.Add(sNombre, sDato)
                End If
            Next i
            arrEmisor.Add("RegimenFiscal", Nodos)
        Else
            System.Windows.Forms.MessageBox.Show("Verifique los datos del Emisor Principal (Definicion Sistema).", "Factura Eléctronica: Emisor")
        End If
        xml.CrearNodoEmisor(arrEmisor)
    End Sub

    ''' <summary>
    ''' Fills the Receptor node for a work-order invoice. The client id decides the source: 0 means
    ''' a general-public receiver whose RFC comes from TBL_FACTURA, any other value reads CLIENTES.
    ''' The address group is added only for ids above 0.
    ''' </summary>
    Private Sub ReceptorNormal()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrReceptor As clsArrayNodos = New clsArrayNodos

        Dim IDCliente As String
        '-----------------------Buscar Id del Cliente------------------------------------------
        Dim sSQL As String = "SELECT OT.IDCLIENTE FROM ORDEN_TRABAJO_FACTURACION AS OTF INNER JOIN ORDEN_TRABAJO_FACTURACION_DETALLES AS OTFD ON OTF.ORDEN = OTFD.ORDEN INNER JOIN " & _
                             "ORDENTRABAJO AS OT ON OTF.ORDEN = OT.ORDEN AND OTFD.ORDEN = OT.ORDEN WHERE (OTF.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND (OTFD.NO_FACTURA = " & txtFac & ")"

        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        ' With no order row nothing is shown and CrearNodoReceptor is not called, so the XML gets
        ' no receptor node from this step.
        If Not rs.EOF Then
            IDCliente = rs.Fields.Item(0).Value
            ' CDbl throws on a non-numeric id. A negative id reads CLIENTES but gets no Domicilio,
            ' since that block needs an id above 0.
            If (CDbl(IDCliente) = 0) Then
                ' TBL_FACTURA is matched by idFactura = txtFac, the same number used as the
                ' invoice number.
                sSQL = "Select RTRIM(rfcCliente) AS rfc,  'PUBLICO EN GENERAL' AS nombre from TBL_FACTURA F where F.idFactura = " & Trim(txtFac)
            Else
                sSQL = "SELECT RFC AS rfc, Razon_social AS nombre FROM CLIENTES WHERE  (IDCLIENTE = N'" & IDCliente & "')"
            End If
            '--------------------------------------------Obtener Datos----------------------------------------------------
            rs = New Recordset
            rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sval As String
                Dim sNombre As String
                i = 0
                Do While (i <= (rs.Fields.Count - 1))
                    sNombre = rs.Fields.Item(i).Name
                    sval = rs.Fields.Item(i).Value
                    If (sNombre = "rfc") Then
                        ' Spaces inside the RFC are removed, e.g. 'AB C1' becomes 'ABC1'; the
                        ' blank check below tests the original value.
                        sval = Replace(sval, " ", "")
                    End If
                    If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                        Nodos.Add(sNombre, sval)
                    End If
                    i = (i + 1)
                Loop
                arrReceptor.Add("Receptor", Nodos)
            Else
                System.Windows.Forms.MessageBox.Show("Verifique los datos principales del Cliente.", "Factura Eléctronica: Cliente")
            End If
            '--------------------------------------Buscar Dirección del Cliente-----------------------------
            If (CDbl(IDCliente) > 0) Then
                ' ISNULL turns NULL columns into '' so the blank check drops them instead of the
                ' String conversion failing.
                sSQL = "SELECT ISNULL(CALLE,'') AS calle, ISNULL(NUMEROEXTERIOR,'') AS noExterior, ISNULL(NUMEROINTERIOR,'') AS noInterior, ISNULL(COLONIA,'') AS colonia, ISNULL(CIUDAD,'') AS localidad, ISNULL(POBLACION,'') AS municipio, ISNULL(estado,'') As estado, ISNULL(pais,'') As pais, ISNULL(CP,'') As codigoPostal From CLIENTES WHERE (IDCLIENTE = N'" & IDCliente & "')"
                rs = New Recordset
                rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If Not rs.EOF Then
                    Dim Nodos As clsNNodos
                    Nodos = New clsNNodos
                    Dim i As Short
                    Dim sNombre As String
                    Dim sDato As String
                    i = 0
                    Do While (i <= (rs.Fields.Count - 1))
                        If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                            sNombre = rs.Fields.Item(i).Name
                            sDato = rs.Fields.Item(i).Value
                            Nodos.Add(sNombre, sDato)
                        End If
                        i = (i + 1)
                    Loop
                    arrReceptor.Add("Domicilio", Nodos)
                Else
                    System.Windows.Forms.MessageBox.Show("Verifique la dirección del Cliente.", "Factura Eléctronica: Cliente")
                End If
            End If
            xml.CrearNodoReceptor(arrReceptor)
        End If
    End Sub

    ''' <summary>
    ''' Same as ReceptorNormal except that the client id is read from FACTURAS_DIRECTAS for this
    ''' series and number.
    ''' </summary>
    Private Sub ReceptorDirecto()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrReceptor As clsArrayNodos = New clsArrayNodos

        Dim IDCliente As String
        '-----------------------Buscar Id del Cliente------------------------------------------
        Dim sSQL As String = "SELECT IDCLIENTE FROM FACTURAS_DIRECTAS WHERE (FACTURAS_DIRECTAS.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND (FACTURAS_DIRECTAS.FACTURA = " & txtFac & ")"

        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            IDCliente = rs.Fields.Item(0).Value
            If (CDbl(IDCliente) = 0) Then
                sSQL = "Select RTRIM(rfcCliente) AS rfc,  'PUBLICO EN GENERAL' AS nombre from TBL_FACTURA F where F.idFactura = " & Trim(txtFac)
            Else
                sSQL = "SELECT RFC AS rfc, Razon_social AS nombre FROM CLIENTES WHERE  (IDCLIENTE = N'" & IDCliente & "')"
            End If
            '--------------------------------------------Obtener Datos----------------------------------------------------
            rs = New Recordset
            rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
            If Not rs.EOF Then
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sval As String
                Dim sNombre As String
                i = 0
                Do While (i <= (rs.Fields.Count - 1))
                    sNombre = rs.Fields.Item(i).Name
                    sval = rs.Fields.Item(i).Value
                    If (sNombre = "rfc") Then
                        sval = Replace(sval, " ", "")
                    End If
                    If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                        Nodos.Add(sNombre, sval)
                    End If
                    i = (i + 1)
                Loop
                arrReceptor.Add("Receptor", Nodos)
            Else
                System.Windows.Forms.MessageBox.Show("Verifique los datos principales del Cliente.", "Factura Eléctronica: Cliente")
            End If
            '--------------------------------------Buscar Dirección del Cliente-----------------------------
            If (CDbl(IDCliente) > 0) Then
                sSQL = "SELECT ISNULL(CALLE,'') AS calle, ISNULL(NUMEROEXTERIOR,'') AS noExterior, ISNULL(NUMEROINTERIOR,'') AS noInterior, ISNULL(COLONIA,'') AS colonia, ISNULL(CIUDAD,'') AS localidad, ISNULL(POBLACION,'') AS municipio, ISNULL(estado,'') As estado, ISNULL(pais,'') As pais, ISNULL(CP,'') As codigoPostal From CLIENTES WHERE (IDCLIENTE = N'" & IDCliente & "')"
                rs = New Recordset
                rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
                If Not rs.EOF Then
                    Dim Nodos As clsNNodos
                    Nodos = New clsNNodos
                    Dim i As Short
                    Dim sNombre As String
                    Dim sDato As String
                    i = 0
                    Do While (i <= (rs.Fields.Count - 1))
                        If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                            sNombre = rs.Fields.Item(i).Name
                            sDato = rs.Fields.Item(i).Value
                            Nodos.Add(sNombre, sDato)
                        End If
                        i = (i + 1)
                    Loop
                    arrReceptor.Add("Domicilio", Nodos)
                Else
                    System.Windows.Forms.MessageBox.Show("Verifique la dirección del Cliente.", "Factura Eléctronica: Cliente")
                End If
            End If
            xml.CrearNodoReceptor(arrReceptor)
        End If
    End Sub

    ''' <summary>
    ''' Adds one Concepto per returned row, each with quantity 1, unit 'Servicio' and the invoice
    ''' line amount as both unit value and import; the description is the order's
    ''' REDACCIONES_FACTURACION text.
    ''' </summary>
    Private Sub ConceptosNormal()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrConceptos As clsArrayNodos = New clsArrayNodos

        Dim sSQL As String = "SELECT 1 AS cantidad, 'Servicio' AS unidad,'' as noIdentificacion, R.REDACCION AS descripcion, CONVERT(decimal(12, 2), D.IMPORTE) AS valorUnitario, CONVERT(decimal(12, 2), D.IMPORTE) AS importe FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS D INNER JOIN ORDEN_TRABAJO_FACTURACION AS F ON D.ORDEN = F.ORDEN INNER JOIN " & _
                             "REDACCIONES_FACTURACION AS R ON F.IDREDACCION = R.CLAVE WHERE (D.NO_FACTURA = " & txtFac & ") AND (F.SERIE = N'" & Replace(txtSerie, "'", "''") & "')"


        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Do While Not rs.EOF()
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sval As String
                Dim sNombre As String

                For i = 0 To rs.Fields.Count - 1
                    sval = rs.Fields(i).Value
                    sNombre = rs.Fields(i).Name

                    If Len(Trim(sval)) > 0 Then Nodos.Add(sNombre, sval)
                Next i

                arrConceptos.Add("Concepto", Nodos)
                ' MoveNext advances the cursor; without it the loop would not end.
                rs.MoveNext()
            Loop
        Else : System.Windows.Forms.MessageBox.Show("Verifique los conceptos de la orden.", "Factura Eléctronica: Conceptos")
        End If
        rs.Close()

        If arrConceptos.UBoundNodos > 0 Then xml.CrearNodoConceptos(arrConceptos)
    End Sub

    ''' <summary>
    ''' Direct-invoice lines: like ConceptosNormal but without the noIdentificacion column, and the
    ''' description is matched through FD.CLAVE.
    ''' </summary>
    Private Sub ConceptosDirecto()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrConceptos As clsArrayNodos = New clsArrayNodos
        Dim sSQL As String = "SELECT 1 AS cantidad, 'Servicio' AS unidad, R.REDACCION AS descripcion, CONVERT(decimal(12, 2), FD.IMPORTE) AS valorUnitario, CONVERT(decimal(12, 2), FD.IMPORTE) AS importe FROM     FACTURAS_DIRECTAS AS FD INNER JOIN REDACCIONES_FACTURACION AS R ON FD.CLAVE = R.CLAVE " & _
                        "WHERE (FD.FACTURA = " & txtFac & ") AND (FD.SERIE = N'" & Replace(txtSerie, "'", "''") & "')"
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Do While Not rs.EOF
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sval As String
                Dim sNombre As String
                i = 0
                Do While (i <= (rs.Fields.Count - 1))
                    sval = rs.Fields.Item(i).Value
                    sNombre = rs.Fields.Item(i).Name
                    If (Len(Trim(sval)) > 0) Then
                        Nodos.Add(sNombre, sval)
                    End If
                    i = (i + 1)
                Loop
                arrConceptos.Add("Concepto", Nodos)
                rs.MoveNext()
            Loop
        Else
            System.Windows.Forms.MessageBox.Show("Verifique los conceptos de la orden.", "Factura Eléctronica: Conceptos")
        End If
        rs.Close()
        If (arrConceptos.UBoundNodos > 0) Then
            xml.CrearNodoConceptos(arrConceptos)
        End If
    End Sub



    ''' <summary>
    ''' Adds one Traslado per tax row, and IvaRegistrado is rewritten for every row, so the last row
    ''' decides. A row with tasa 16 and importe 0.00 makes it False; tasa 16 with importe 16.00, or
    ''' tasa 0 with importe 0, gives True. With no row it stays False and GeneraXML stops.
    ''' </summary>
    Private Sub ImpuestosNormal()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrImpuestos As clsArrayNodos = New clsArrayNodos

        Dim sSQL As String = "SELECT 'IVA' AS impuesto, CAST(O.IVA AS decimal(10, 2))  AS tasa, CAST(OTD.IVA as decimal(10,2)) AS importe " & _
                   "FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS OTD INNER JOIN ORDENTRABAJO AS OT ON OTD.ORDEN = OT.ORDEN INNER JOIN OFICINAS AS O ON OT.CLAVE_OFICINA = O.CLAVE_OFICINA " & _
                   "INNER JOIN ORDEN_TRABAJO_FACTURACION AS OTF ON OT.ORDEN = OTF.ORDEN " & _
                   "WHERE (OT.IDCLIENTE = N'" & Replace(txtIdCliente, "'", "''") & "') AND " & _
                   "(OTF.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND " & _
                   "(OTD.NO_FACTURA = " & txtFac & ")"


        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If Not rs.EOF Then
            Do While Not rs.EOF()
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sNombre As String
                Dim sDato As String
                Dim imp As Decimal
                ' tas is an Integer, so the decimal rate is rounded when stored: 16.00 becomes 16,
                ' while 0.50 rounds to even, becomes 0 and counts as no rate.
                Dim tas As Integer

                For i = 0 To rs.Fields.Count - 1
                    ' The tasa and importe checks below run for every column, even when the blank
                    ' check skips adding it.
                    If Len(Trim(rs.Fields(i).Value)) > 0 Then
                        sNombre = rs.Fields(i).Name
                        sDato = rs.Fields(i).Value
                        Nodos.Add(sNombre, sDato)
                    End If
                    If rs.Fields(i).Name = "tasa" Then
                        tas = rs.Fields(i).Value
                    End If
                    If rs.Fields(i).Name = "importe" Then
                        imp = Math.Round(rs.Fields(i).Value, 2)
                    End If
                Next

                If imp = 0 And tas > 0 Then
                    IvaRegistrado = False
                Else
                    IvaRegistrado = True
                End If

                ' The element name passed on this path is 'cfdi:Traslado'; ImpuestosDirecto passes
                ' 'Traslado'.
                arrImpuestos.Add("cfdi:Traslado", Nodos)
                rs.MoveNext()
            Loop
        Else : System.Windows.Forms.MessageBox.Show("Verifique los datos del impuesto.", "Factura Eléctronica: Impuesto")
        End If

        If arrImpuestos.UBoundNodos > 0 Then xml.CrearNodoImpuestos(arrImpuestos)
    End Sub

    ''' <summary>
    ''' Direct-invoice taxes from FACTURAS_DIRECTAS and the office rate, without the decimal casts
    ''' of ImpuestosNormal; the IvaRegistrado rule is the same.
    ''' </summary>
    Private Sub ImpuestosDirecto()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrImpuestos As clsArrayNodos = New clsArrayNodos

        Dim sSQL As String = "SELECT 'IVA' AS impuesto, O.IVA AS tasa, FD.IVA AS importe " & _
                             "FROM     OFICINAS AS O INNER JOIN FACTURAS_DIRECTAS AS FD ON O.CLAVE_OFICINA = FD.clave_oficina " & _
                             "WHERE (FD.IDCLIENTE = N'" & Replace(txtIdCliente, "'", "''") & "') AND " & _
                             "(FD.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND " & _
                             "(FD.FACTURA = " & txtFac & ")"
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Do While Not rs.EOF()
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short
                Dim sNombre As String
                Dim sDato As String
                Dim imp As Decimal
                Dim tas As Integer


                For i = 0 To rs.Fields.Count - 1
                    If (Len(Trim(rs.Fields.Item(i).Value)) > 0) Then
                        sNombre = rs.Fields.Item(i).Name
                        sDato = rs.Fields.Item(i).Value
                        Nodos.Add(sNombre, sDato)
                    End If

                    If rs.Fields(i).Name = "tasa" Then
                        tas = rs.Fields(i).Value
                    End If
                    If rs.Fields(i).Name = "importe" Then
                        imp = Math.Round(rs.Fields(i).Value, 2)
                    End If
                Next

                If imp = 0 And tas > 0 Then
                    IvaRegistrado = False
                Else
                    IvaRegistrado = True
                End If

                arrImpuestos.Add("Traslado", Nodos)
                rs.MoveNext()
            Loop
        Else
            MessageBox.Show("Verifique los datos del impuesto.", "Factura Eléctronica: Impuesto")
        End If

        If arrImpuestos.UBoundNodos > 0 Then xml.CrearNodoImpuestos(arrImpuestos)
    End Sub


    Private Sub AddendaNormal()
        Dim bd As Connection = Abrir_Conexion()
        Dim arrAddenda As clsArrayNodos = New clsArrayNodos
        Dim var As String
        Dim sSQL As String = "SELECT D.ORDEN as  [numerodeaddendatexto_observaciones],'Observaciones' as nombreaddenda FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS D INNER JOIN ORDEN_TRABAJO_FACTURACION AS F ON D.ORDEN = F.ORDEN INNER JOIN REDACCIONES_FACTURACION AS R ON F.IDREDACCION = R.CLAVE WHERE (D.NO_FACTURA = " & txtFac & ") AND (F.SERIE = N'" & Replace(txtSerie, "'", "''") & "')"
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)
        If Not rs.EOF Then
            Do While Not rs.EOF()
                Dim Nodos As clsNNodos
                Nodos = New clsNNodos
                Dim i As Short


                Dim sNombre As String
                Dim sDato As String

                For i = 0 To rs.Fields.Count - 1

                    sDato = Replace(CStr(rs.Fields(i).Value), " ", "")
                    sNombre = rs.Fields(i).Name

                    If sNombre = "numerodeaddendatexto_observaciones" Then

                        var = Replace(CStr(rs.Fields(i).Value), " ", "")

                    End If

                    If Len(Trim(sDato)) > 0 Then Nodos.Add(sNombre, sDato)

                Next

                arrAddenda.Add("Addenda", Nodos)
                rs.MoveNext()

            Loop
        Else
            MessageBox.Show("Verifique la addenda de la orden.", "Factura Eléctronica: Addenda")
        End If

        rs.Close()

        If arrAddenda.UBoundNodos > 0 Then xml.CrearNodoAddenda(var)
    End Sub


    ''' <summary>
    ''' Loads the signing data from the first DATOS_SISTEMA_SAT row, with no filter by RFC, and
    ''' reads its columns by position: 0 certificate file, 1 key password, 2 certificate serial, 3
    ''' KEY_, 4 ARCHIVO_KEY or '' when null. The shared Cer, key and pwd it sets are what GeneraXML
    ''' encodes and sends after signing; key is taken from column 4, not from KEY_.
    ''' </summary>
    Private Sub GenerarSello()
        Dim bd As Connection = Abrir_Conexion()
        Dim sSQL As String = "SELECT ARCHIVO_CER AS arcCertificado, CONTRASENA AS pwdArcKey, CER AS serieCertificado, KEY_ AS arcKey, ISNULL(ARCHIVO_KEY, '') FROM DATOS_SISTEMA_SAT"
        Dim rs As New Recordset
        rs.Open(sSQL, bd, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If Not rs.EOF Then
            'Archivo del certificado
            Cer = Trim(rs.Fields.Item(0).Value)

            'KEY
            key = Trim(rs.Fields.Item(4).Value)

            'Contrasena archivo Key
            pwd = Trim(rs.Fields.Item(1).Value)

            ' SellarCFD receives the same column values plus the stylesheet path given to
            ' GeneraXML; Trim of a NULL in columns 0 to 3 throws before signing.
            xml.SellarCFD(Trim(rs.Fields.Item(0).Value), Trim(rs.Fields.Item(1).Value), Me.PATH_XSLT, Trim(rs.Fields.Item(2).Value), Trim(rs.Fields.Item(3).Value), Trim(rs.Fields.Item(4).Value))
        Else : MsgBox("Error en los datos del Sello y Certificado del Emisor asegurese que los datos existan", MsgBoxStyle.Critical, "Factura Electronica")
        End If
    End Sub



    ''' <summary>
    ''' Applies the stylesheet at rutaXSLT to the XML text and returns the output as a string. The
    ''' stylesheet file is reloaded on every call.
    ''' </summary>
    Public Function GetCadenaOriginal(ByVal ArchivoXML As String, ByVal rutaXSLT As String) As String

        Dim xslt As New XslCompiledTransform

        Dim newDoc As New Xml.XmlDocument

        Dim writer As IO.StringWriter = New StringWriter

        Dim navigator As XPath.XPathNavigator


        ' With no resolver, external references such as a DTD are not fetched while the text is
        ' loaded.
        newDoc.XmlResolver = Nothing
        ' ArchivoXML is parsed as XML text, not opened as a file.
        newDoc.LoadXml(ArchivoXML)
        navigator = newDoc.CreateNavigator()
        xslt.Load(rutaXSLT)
        ' No stylesheet arguments are passed; whatever the stylesheet writes to the StringWriter
        ' is returned as it stands.
        xslt.Transform(navigator, Nothing, writer)
        Return writer.ToString
    End Function
End Class
