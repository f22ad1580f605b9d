' Builds an electronic invoice as XML from database rows for one series and invoice number, then
' seals it, saves it and returns its text. GeneraXML stores its arguments in class fields and
' calls five builders in a fixed order: comprobante, emisor, receptor, conceptos and impuestos.
' Each builder reads ADODB recordsets and hands name/value node collections to the clsGenerarXML
' instance held in xml. A flag chooses between two table sets, either the order-based billing
' tables or FACTURAS_DIRECTAS. The tax builders set IvaRegistrado, which decides whether sealing
' and saving happen at all; GetCadenaOriginal stands apart and applies an XSLT stylesheet to XML
' text.
Option Strict Off
Option Explicit On
Imports ADODB
Imports System.Xml.XPath
Imports System.Xml.Xsl
Imports System.Xml
Imports System.Xml.Schema
Imports System.IO
Imports System.Security.Cryptography

''' <summary>
''' The ProgId attribute is the name COM clients use to create this class, so changing it changes
''' what those clients must ask for.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsFacturaElectronica_NET.clsFacturaElectronica")> Public Class clsFacturaElectronica

    ''' <summary>
    ''' These fields carry state between the private steps of one GeneraXML call. xml is replaced and
    ''' IvaRegistrado is reset at the start of every call.
    ''' </summary>
    Dim xml As GenerarXML.clsGenerarXML
    ''' <summary>
    ''' Short, so invoice numbers are limited to 32767; the value is concatenated into every SQL
    ''' statement as a bare number without quotes.
    ''' </summary>
    Dim txtFac As Short
    Dim txtSerie As String
    Dim txtOfic As String
    ''' <summary>
    ''' Declared without a type, so it holds an Object; the tax queries embed it as a quoted N''
    ''' literal with single quotes doubled.
    ''' </summary>
    Dim txtIdCliente
    ''' <summary>
    ''' Kept until GenerarSello, which passes it to SellarCFD once all nodes exist.
    ''' </summary>
    Dim PATH_XSLT As String
    Dim IvaRegistrado As Boolean
    Dim BlnFacturaDirecta As Boolean

    ''' <summary>
    ''' Returns the text from xml.getXML, an empty string when no tax row set IvaRegistrado, or
    ''' Nothing when an error reaches ManejoError, because the function value is never assigned on
    ''' that path. The ByRef parameters are only read, never written back, and ruta goes unchanged
    ''' to GuardarXML.
    ''' </summary>
    Public Function GeneraXML(ByRef idFactura As Short, ByRef conexion As String, ByRef pathXSLT As String, ByRef idSerie As String, ByRef idOficina As String, ByRef id_Cliente As String, ByRef FacturaDirecta As Boolean, Optional ByRef ruta As String = "") As String

        Dim resultado As String
        ' Errors raised in any builder that has no handler of its own come back here and end in
        ' the message box instead of propagating. These include ADODB failures and the conversion
        ' of a NULL column to String.
        On Error GoTo ManejoError

        ' A fresh builder on every call keeps nodes from a previous invoice out of this one, and
        ' IvaRegistrado is reset for the same reason.
        xml = New GenerarXML.clsGenerarXML
        IvaRegistrado = False

        txtFac = idFactura
        txtSerie = idSerie
        txtOfic = idOficina
        BlnFacturaDirecta = FacturaDirecta
        txtIdCliente = id_Cliente
        PATH_XSLT = pathXSLT
        ' strConexion is assigned before the first builder calls conexion.Abrir_Conexion; the
        ' String parameter named conexion only supplies this value.
        strConexion = conexion

        ' Both paths call the builders in the same order and share Emisor; only the tables they
        ' read differ.
        If BlnFacturaDirecta = False Then
            Call ComprobanteNormal()
            Call Emisor()
            Call ReceptorNormal()
            Call ConceptosNormal()
            Call ImpuestosNormal()
        Else
            Call ComprobanteDirecto()
            Call Emisor()
            Call ReceptorDirecto()
            Call ConceptosDirecto()
            Call ImpuestosDirecto()
        End If

        ' IvaRegistrado is set only inside the tax loops. If no tax row is found it stays False, so
        ' this returns an empty string before sealing or saving.
        If IvaRegistrado = False Then
            MessageBox.Show("Por algun motivo la factura que desea realizar no tiene registrado su impuesto correspondiente", "SAF", MessageBoxButtons.OK, MessageBoxIcon.Error)
            GeneraXML = ""
            Exit Function
        End If

        ' Sealing runs only after every builder has finished, so SellarCFD receives the complete
        ' document, and before GuardarXML writes it.
        Call GenerarSello()
        resultado = xml.GuardarXML(ruta)

        ' A failed save is only reported here; the XML text is still returned below, so the return
        ' value alone does not show that saving failed.
        If resultado <> "OK" Then
            MsgBox("Error durante la generacion del Documento" & vbCr & resultado, MsgBoxStyle.Critical, "Factura Electronica")
        End If

        GeneraXML = xml.getXML

        Exit Function
ManejoError:
        MsgBox("error" & Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Builds the Comprobante attributes for order-based invoices in two queries. The first reads
    ''' the place of issue from DATOS_SISTEMA, and the second reads the invoice header joined across
    ''' the billing detail, order and series tables.
    ''' </summary>
    Private Sub ComprobanteNormal()

        Dim nodos As GenerarXML.clsNNodos = Nothing
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion
        Dim atributos As ADODB.Recordset
        Dim sql As String
        Dim ubicacionExpedicion As String = ""

        sql = "SELECT POBLACION, ESTADO AS nombre " + _
          "FROM DATOS_SISTEMA WHERE ID_SISTEMA = N'1' GROUP BY POBLACION, ESTADO"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        ' Every pass of this loop writes the same value from fields 0 and 1, so the result is the
        ' trimmed "POBLACION, ESTADO"; for example, " Centro " and "Norte" give "Centro, Norte".
        ' With no row the value stays "", and LugarExpedicion is then dropped as blank.
        If atributos.EOF = False Then
            Dim i As Short

            For i = 0 To atributos.Fields.Count - 1
                ubicacionExpedicion = atributos.Fields(0).Value.ToString.Trim() + ", " + atributos.Fields(1).Value.ToString.Trim()
            Next i
        Else
            MessageBox.Show("Verifique los datos del Emisor Principal (Definición del sistema).", "Factura Eléctronica: Emisor")
        End If

        ' Single quotes in the embedded text are doubled so they stay inside the SQL literal. The
        ' blank noCertificado, certificado and sello columns are dropped by the loop below, while
        ' descuento is kept because "0.00" is not blank. total adds the two rounded amounts; for
        ' example, 100.004 and 16.004 give 116.00.
        sql = "SELECT OT.SERIE AS serie, OFD.NO_FACTURA AS folio, " + _
                     "convert(varchar(19),OFD.FECHA_IMPRESION,126) AS fecha, " + _
                     "F.NAPROBACION AS noAprobacion, F.AAPROBACION AS anoAprobacion, " + _
                     "ISNULL(OFD.FormaPago,'Pago en una sola exhibicion') AS formaDePago, '' AS noCertificado, " + _
                     "CONVERT(decimal(12, 2), OFD.IMPORTE) AS subTotal, 0.00 AS descuento, " + _
                     "CONVERT(decimal(12, 2), OFD.IMPORTE) + CONVERT(decimal(12, 2), OFD.iva) AS total, ISNULL(OFD.metodoPago,'EFECTIVO') as metodoDePago, '" + Replace(ubicacionExpedicion, "'", "''") + "' as LugarExpedicion, " + _
                     "'ingreso' AS tipoDeComprobante, '' AS certificado, '' AS sello FROM " + _
                     "ORDEN_TRABAJO_FACTURACION_DETALLES AS OFD INNER JOIN " + _
                     "ORDEN_TRABAJO_FACTURACION AS OT ON OFD.ORDEN = OT.ORDEN INNER JOIN " + _
                     "FACTURACION AS F ON OT.SERIE = F.SERIE WHERE " + _
                     "(OT.SERIE = N'" + Replace(txtSerie, "'", "''") + "') AND " + _
                     "(OFD.NO_FACTURA = " & txtFac & ")"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then

            nodos = New GenerarXML.clsNNodos

            Dim i As Short
            Dim dato As String
            Dim campo As String
            Dim valor As String

            ' Only the first row is read. Each column becomes an attribute named by its alias, and
            ' assigning a NULL column to the String dato raises a conversion error that
            ' GeneraXML's handler catches.
            For i = 0 To atributos.Fields.Count - 1
                dato = atributos.Fields(i).Value
                campo = atributos.Fields(i).Name()
                valor = atributos.Fields(i).Value

                If Len(Trim(dato)) > 0 Then
                    nodos.Add(campo, valor)
                End If
            Next i
        Else

            MessageBox.Show("Verifique los datos del comprobante.", "Factura Eléctronica: Comprobante")

        End If

        ' When no header row exists, nodos is still Nothing here and is passed as is. The 2.2
        ' argument belongs to this path only; ComprobanteDirecto calls CrearNodoComprobante
        ' without a version.
        xml.CrearNodoComprobantexVersion(nodos, 2.2)

    End Sub


    ''' <summary>
    ''' Counterpart of ComprobanteNormal for direct invoices: a single query on FACTURAS_DIRECTAS
    ''' joined to FACTURACION by series, with fixed formaDePago and metodoDePago text and no
    ''' LugarExpedicion column.
    ''' </summary>
    Private Sub ComprobanteDirecto()

        'conexion a la base de datos
        Dim nodos As GenerarXML.clsNNodos = Nothing
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion

        Dim atributos As ADODB.Recordset
        Dim sql As String

        sql = "SELECT F.SERIE AS serie, " + _
                      "FD.FACTURA AS folio, " + _
                      "CONVERT(varchar(19), FD.FECHA, 126) AS fecha, " + _
                      "F.NAPROBACION AS noAprobacion, " + _
                      "F.AAPROBACION AS anoAprobacion, " + _
                      "'EN UNA SOLA EXHIBICION' AS formaDePago, " + _
                      "CONVERT(decimal(12, 2), FD.IMPORTE) AS subTotal, " + _
                      "0.00 AS descuento, CONVERT(decimal(12, 2), FD.IMPORTE) + " + _
                      "CONVERT(decimal(12, 2), FD.IVA) AS total, " + _
                      "'ingreso' AS tipoDeComprobante, '' AS noCertificado, " + _
                      "'' AS certificado, '' AS sello, 'EFECTIVO' as metodoDePago  " + _
                "FROM     FACTURAS_DIRECTAS AS FD INNER JOIN " + _
                         "FACTURACION AS F ON FD.SERIE = F.SERIE " + _
                "WHERE (FD.SERIE = N'" + Replace(txtSerie, "'", "''") + "') AND " + _
                      "(FD.FACTURA = " & txtFac & ")"


        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then

            nodos = New GenerarXML.clsNNodos

            Dim i As Short
            Dim dato As String
            Dim campo As String
            Dim valor As String

            For i = 0 To atributos.Fields.Count - 1
                dato = atributos.Fields(i).Value
                campo = atributos.Fields(i).Name()
                valor = atributos.Fields(i).Value

                If Len(Trim(dato)) > 0 Then
                    nodos.Add(campo, valor)
                End If
            Next i
        Else

            MessageBox.Show("Verifique los datos del comprobante.", "Factura Eléctronica: Comprobante")

        End If

        ' As in ComprobanteNormal, nodos is Nothing when the query finds no row.
        xml.CrearNodoComprobante(nodos)

    End Sub

    ''' <summary>
    ''' Collects up to four named groups into one clsArrayNodos and passes them to CrearNodoEmisor
    ''' at the end: Emisor, DomicilioFiscal, ExpedidoEn and RegimenFiscal. A group whose query
    ''' returns no row is left out after a message, and the emisor node is still created from the
    ''' groups that remain.
    ''' </summary>
    Private Sub Emisor()

        Dim arr As GenerarXML.clsArrayNodos
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion

        arr = New GenerarXML.clsArrayNodos

        Dim atributos As ADODB.Recordset
        Dim nodos As GenerarXML.clsNNodos
        Dim sql As String

        sql = "SELECT RFC AS rfc, " + _
                     "NOMBRE AS nombre " + _
              "FROM DATOS_SISTEMA WHERE ID_SISTEMA = N'1' " + _
              "GROUP BY RFC, NOMBRE"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            Dim i As Short
            nodos = New GenerarXML.clsNNodos
            For i = 0 To atributos.Fields.Count - 1

                ' Columns that are present but blank are skipped here. A NULL column makes CStr
                ' raise an error instead, and that error ends the whole GeneraXML call through its
                ' handler.
                If Len(Trim(CStr(atributos.Fields(i).Value))) > 0 Then
                    nodos.Add(atributos.Fields(i).Name, CStr(atributos.Fields(i).Value))
                End If
            Next i

            arr.Add("Emisor", nodos)

        Else

            MessageBox.Show("Verifique los datos del Emisor Principal (Definición del sistema).", "Factura Eléctronica: Emisor")

        End If

        ''DOMICILIO FISCAL
        sql = "SELECT DIRECCION AS calle, " + _
                     "'' AS noExterior, " + _
                     "'' AS noInterior, " + _
                     "'' AS colonia, " + _
                     "ESTADO AS localidad, " + _
                     "POBLACION AS municipio, " + _
                     "ESTADO AS estado, " + _
                     "PAIS AS pais, " + _
                     "CODIGO_POSTAL As codigoPostal " + _
              "FROM DATOS_SISTEMA GROUP BY DIRECCION, ESTADO, POBLACION, " + _
                     "PAIS, CODIGO_POSTAL"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            Dim i As Short
            nodos = New GenerarXML.clsNNodos
            For i = 0 To atributos.Fields.Count - 1

                'Aqui va la validacion 
                If Len(Trim(CStr(atributos.Fields(i).Value))) > 0 Then
                    nodos.Add(atributos.Fields(i).Name, CStr(atributos.Fields(i).Value))
                End If
            Next i

            arr.Add("DomicilioFiscal", nodos)

        Else

            MessageBox.Show("Verifique el domicilio del Emisor Principal (Definición del sistema).", "Factura Eléctronica: Emisor")

        End If

        ' ExpedidoEn comes from the office given by idOficina, so an unknown office code produces
        ' an emisor without that group.
        sql = "SELECT DOMICILIO AS calle,  " + _
                     "ESTADO AS localidad, " + _
                     "POBLACION AS municipio, " + _
                     "ESTADO AS estado, " + _
                     "PAIS AS pais, " + _
                     "CODIGO_POSTAL As codigoPostal " + _
              "From OFICINAS " + _
              "WHERE (CLAVE_OFICINA = N'" + Replace(txtOfic, "'", "''") + "')"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then

            Dim i As Short
            nodos = New GenerarXML.clsNNodos

            For i = 0 To atributos.Fields.Count - 1

                'Aqui va la validacion 
                If Len(Trim(CStr(atributos.Fields(i).Value))) > 0 Then
                    nodos.Add(atributos.Fields(i).Name, CStr(atributos.Fields(i).Value))
                End If
            Next i

            arr.Add("ExpedidoEn", nodos)


        Else

            MessageBox.Show("Verifique los datos del Emisor Principal (Oficina).", "Factura Eléctronica: Emisor")

        End If

        'REGIMEN FISCAL
        sql = "select REGIMEN_FISCAL AS Regimen from DEFINICION_SISTEMA WHERE (ID_SISTEMA = N'1')"
        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            Dim i As Short
            nodos = New GenerarXML.clsNNodos

            'Aqui va la validacion 
            For i = 0 To 0
                If Len(Trim(atributos.Fields(i).Value.ToString)) > 0 Then
                    nodos.Add(atributos.Fields(i).Name, atributos.Fields(i).Value.ToString.Trim)
                End If
            Next i

            arr.Add("RegimenFiscal", nodos)


        Else

            MessageBox.Show("Verifique los datos del Emisor Principal (Definicion Sistema).", "Factura Eléctronica: Emisor")

        End If

        ''aqui le paso los datos del emisor
        xml.CrearNodoEmisor(arr)

    End Sub

    ''' <summary>
    ''' Finds the client of the order-based invoice, then builds the Receptor group and, for a
    ''' nonzero client id, a Domicilio group. If the first query finds no order row, no message is
    ''' shown and CrearNodoReceptor is not called.
    ''' </summary>
    Private Sub ReceptorNormal()

        Dim arrReceptor As GenerarXML.clsArrayNodos
        Dim Cliente As GenerarXML.clsNNodos
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion
        Dim cveCliente As String
        Dim pais As String

        arrReceptor = New GenerarXML.clsArrayNodos

        sql = "SELECT OT.IDCLIENTE FROM ORDEN_TRABAJO_FACTURACION AS OTF " + _
                "INNER JOIN ORDEN_TRABAJO_FACTURACION_DETALLES AS OTFD " + _
                "ON OTF.ORDEN = OTFD.ORDEN INNER JOIN ORDENTRABAJO AS OT " + _
                "ON OTF.ORDEN = OT.ORDEN AND OTFD.ORDEN = OT.ORDEN " + _
                "WHERE (OTF.SERIE = N'" + Replace(txtSerie, "'", "''") + "') AND " + _
                "(OTFD.NO_FACTURA = " & txtFac & ")"

        rs = New ADODB.Recordset
        rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If rs.EOF = False Then

            ' cveCliente is a String, but the comparisons with 0 below convert it to a number, so
            ' a non-numeric client id raises a conversion error that GeneraXML catches.
            cveCliente = rs.Fields(0).Value

            If cveCliente <> txtIdCliente Then
            End If

            ' With client id 0, the RFC is read from TBL_FACTURA where idFactura equals the
            ' invoice number, the name is the fixed text in the query, and the address block below
            ' is skipped.
            If cveCliente = 0 Then
                sql = "Select RTRIM(rfcCliente) AS rfc,  'PUBLICO EN GENERAL' AS nombre from TBL_FACTURA F " + _
                "where F.idFactura = " + Trim(txtFac)
            Else
                ''Principales datos del cliente
                sql = "SELECT RFC AS rfc, " + _
                             "Razon_social AS nombre " + _
                      "FROM CLIENTES " + _
                      "WHERE  (IDCLIENTE = N'" + Replace(cveCliente, "'", "''") + "')"
            End If

            rs = New ADODB.Recordset
            rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

            If rs.EOF = False Then
                Dim i As Short
                Dim dato As String
                Dim campo As String

                Cliente = New GenerarXML.clsNNodos

                ' dato holds the column name and campo holds its value. Spaces are removed only
                ' from the rfc value, so "AB 12 C" becomes "AB12C", while the blank test uses the
                ' raw field value.
                For i = 0 To rs.Fields.Count - 1
                    dato = rs.Fields(i).Name
                    campo = rs.Fields(i).Value

                    If dato = "rfc" Then
                        campo = Replace(campo, " ", "")
                    End If

                    If Len(Trim(CStr(rs.Fields(i).Value))) > 0 Then
                        Cliente.Add(dato, campo)
                    End If
                Next i

                arrReceptor.Add("Receptor", Cliente)
            Else

                MessageBox.Show("Verifique los datos principales del Cliente.", "Factura Eléctronica: Cliente")

            End If


            ' ISNULL turns each missing address column into '', so the CStr below never meets a
            ' NULL. The empty columns are then dropped, and only the filled parts of the address
            ' become attributes.
            If cveCliente > 0 Then

                sql = "SELECT ISNULL(CALLE,'') AS calle, " + _
                                   "ISNULL(NUMEROEXTERIOR,'') AS noExterior, " + _
                                   "ISNULL(NUMEROINTERIOR,'') AS noInterior, " + _
                                   "ISNULL(COLONIA,'') AS colonia, " + _
                                   "ISNULL(CIUDAD,'') AS localidad, " + _
                                   "ISNULL(POBLACION,'') AS municipio, " + _
                                   "ISNULL(estado,'') As estado, " + _
                                   "ISNULL(pais,'') As pais, " + _
                                   "ISNULL(CP,'') As codigoPostal " + _
                            "From CLIENTES " + _
                            "WHERE (IDCLIENTE = N'" + Replace(cveCliente, "'", "''") + "')"

                rs = New ADODB.Recordset
                rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                If rs.EOF = False Then
                    Dim i As Short

                    Cliente = New GenerarXML.clsNNodos

                    For i = 0 To rs.Fields.Count - 1
                        pais = rs.Fields(7).Name
                        If Len(Trim(CStr(rs.Fields(i).Value))) > 0 Then
                            Cliente.Add(rs.Fields(i).Name, CStr(rs.Fields(i).Value))
                        End If
                    Next i

                    arrReceptor.Add("Domicilio", Cliente)
                Else
                    MessageBox.Show("Verifique la dirección del Cliente.", "Factura Eléctronica: Cliente")

                End If
            End If

            ' Called even when the client or address lookup found nothing, with whatever groups
            ' were added.
            xml.CrearNodoReceptor(arrReceptor)
        End If

    End Sub

    ''' <summary>
    ''' Follows the same steps as ReceptorNormal, but the client id comes straight from
    ''' FACTURAS_DIRECTAS for the series and invoice number.
    ''' </summary>
    Private Sub ReceptorDirecto()

        Dim arrReceptor As GenerarXML.clsArrayNodos
        Dim Cliente As GenerarXML.clsNNodos
        Dim rs As ADODB.Recordset
        Dim sql As String
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion
        Dim cveCliente As String
        Dim pais As String

        arrReceptor = New GenerarXML.clsArrayNodos

        ''Select de facturas directas
        sql = "SELECT IDCLIENTE FROM FACTURAS_DIRECTAS WHERE " + _
                "(FACTURAS_DIRECTAS.SERIE = N'" + Replace(txtSerie, "'", "''") + "') AND " + _
                "(FACTURAS_DIRECTAS.FACTURA = " & txtFac & ")"

        rs = New ADODB.Recordset
        rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If rs.EOF = False Then

            cveCliente = rs.Fields(0).Value

            If cveCliente <> txtIdCliente Then
            End If

            If cveCliente = 0 Then
                sql = "Select RTRIM(rfcCliente) AS rfc,  'PUBLICO EN GENERAL' AS nombre from TBL_FACTURA F " + _
                "where F.idFactura = " + Trim(txtFac)
            Else
                ''Principales datos del cliente
                sql = "SELECT RFC AS rfc, " + _
                       "Razon_social AS nombre " + _
                      "FROM CLIENTES " + _
                      "WHERE  (IDCLIENTE = N'" + Replace(cveCliente, "'", "''") + "')"
            End If

            rs = New ADODB.Recordset
            rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

            If rs.EOF = False Then
                Dim i As Short
                Dim dato As String
                Dim campo As String

                Cliente = New GenerarXML.clsNNodos

                For i = 0 To rs.Fields.Count - 1
                    dato = rs.Fields(i).Name
                    campo = rs.Fields(i).Value

                    If dato = "rfc" Then
                        campo = Replace(campo, " ", "")
                    End If

                    If Len(Trim(CStr(rs.Fields(i).Value))) > 0 Then
                        Cliente.Add(dato, campo)
                    End If
                Next i

                arrReceptor.Add("Receptor", Cliente)
            Else

                MessageBox.Show("Verifique los datos principales del Cliente.", "Factura Eléctronica: Cliente")

            End If

            ' This address query is identical to ReceptorNormal's, so any change to the Domicilio
            ' attributes must be made in both.
            If cveCliente > 0 Then

                sql = "SELECT ISNULL(CALLE,'') AS calle, " + _
                                   "ISNULL(NUMEROEXTERIOR,'') AS noExterior, " + _
                                   "ISNULL(NUMEROINTERIOR,'') AS noInterior, " + _
                                   "ISNULL(COLONIA,'') AS colonia, " + _
                                   "ISNULL(CIUDAD,'') AS localidad, " + _
                                   "ISNULL(POBLACION,'') AS municipio, " + _
                                   "ISNULL(estado,'') As estado, " + _
                                   "ISNULL(pais,'') As pais, " + _
                                   "ISNULL(CP,'') As codigoPostal " + _
                            "From CLIENTES " + _
                            "WHERE (IDCLIENTE = N'" + Replace(cveCliente, "'", "''") + "')"

                rs = New ADODB.Recordset
                rs.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

                If rs.EOF = False Then

                    Dim i As Short

                    Cliente = New GenerarXML.clsNNodos

                    For i = 0 To rs.Fields.Count - 1
                        pais = rs.Fields(7).Name
                        If Len(Trim(CStr(rs.Fields(i).Value))) > 0 Then
                            Cliente.Add(rs.Fields(i).Name, CStr(rs.Fields(i).Value))
                        End If
                    Next i

                    arrReceptor.Add("Domicilio", Cliente)
                Else

                    MessageBox.Show("Verifique la dirección del Cliente.", "Factura Eléctronica: Cliente")
                End If

            End If

            xml.CrearNodoReceptor(arrReceptor)
        End If
    End Sub

    ''' <summary>
    ''' Adds one Concepto group per billing-detail row of the invoice. cantidad is fixed at 1 and
    ''' valorUnitario equals importe, so a detail of 250.456 becomes cantidad 1, valorUnitario
    ''' 250.46 and importe 250.46.
    ''' </summary>
    Private Sub ConceptosNormal()
        Dim arr As GenerarXML.clsArrayNodos
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion

        arr = New GenerarXML.clsArrayNodos

        Dim atributos As ADODB.Recordset
        Dim nodos As GenerarXML.clsNNodos
        Dim sql As String

        sql = "SELECT " + _
                    "1 AS cantidad, " + _
                    "'No aplica' AS unidad, " + _
                      "R.REDACCION AS descripcion, " + _
                      "CONVERT(decimal(12, 2), D.IMPORTE) " + _
                      "AS valorUnitario, " + _
                      "CONVERT(decimal(12, 2), D.IMPORTE) AS importe " + _
               "FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS D " + _
                     "INNER JOIN ORDEN_TRABAJO_FACTURACION AS F " + _
                     "ON D.ORDEN = F.ORDEN INNER JOIN " + _
                     "REDACCIONES_FACTURACION AS R " + _
                     "ON F.IDREDACCION = R.CLAVE " + _
               "WHERE (D.NO_FACTURA = " & txtFac & ") " + _
                     "AND (F.SERIE = N'" + Replace(txtSerie, "'", "''") + "')"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            While atributos.EOF = False

                ''Nodo de articulos
                Dim i As Short
                Dim dato As String
                Dim campo As String

                ' A new clsNNodos for each row keeps the attributes of one concept out of the
                ' next.
                nodos = New GenerarXML.clsNNodos

                For i = 0 To atributos.Fields.Count - 1
                    dato = atributos.Fields(i).Value
                    campo = atributos.Fields(i).Name()

                    If Len(Trim(dato)) > 0 Then
                        nodos.Add(campo, dato)
                    End If
                Next i
                arr.Add("Concepto", nodos)

                atributos.MoveNext()

            End While
        Else

            MessageBox.Show("Verifique los conceptos de la orden.", "Factura Eléctronica: Conceptos")

        End If

        ' The recordset is closed here, unlike in the other builders, which leave theirs open.
        atributos.Close()

        ' CrearNodoConceptos is called only when UBoundNodos is above zero; otherwise no Conceptos
        ' node is created.
        If arr.UBoundNodos > 0 Then
            xml.CrearNodoConceptos(arr)
        End If

    End Sub

    ''' <summary>
    ''' Version for direct invoices: one Concepto per FACTURAS_DIRECTAS match, with the description
    ''' taken from REDACCIONES_FACTURACION through CLAVE.
    ''' </summary>
    Private Sub ConceptosDirecto()
        Dim arr As GenerarXML.clsArrayNodos
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion

        arr = New GenerarXML.clsArrayNodos

        Dim atributos As ADODB.Recordset
        Dim nodos As GenerarXML.clsNNodos
        Dim sql As String

        sql = "SELECT 1 AS cantidad, " + _
                              "'No Aplica' AS unidad, " + _
                              "R.REDACCION AS descripcion, " + _
                              "CONVERT(decimal(12, 2), FD.IMPORTE) AS valorUnitario, " + _
                              "CONVERT(decimal(12, 2), FD.IMPORTE) AS importe " + _
              "FROM     FACTURAS_DIRECTAS AS FD INNER JOIN " + _
                              "REDACCIONES_FACTURACION AS R ON FD.CLAVE = R.CLAVE " + _
              "WHERE (FD.FACTURA = " & txtFac & ") " + _
                              "AND (FD.SERIE = N'" + Replace(txtSerie, "'", "''") + "')"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            While atributos.EOF = False

                ''Nodo de conceptos
                Dim i As Short
                Dim dato As String
                Dim campo As String

                nodos = New GenerarXML.clsNNodos

                For i = 0 To atributos.Fields.Count - 1
                    dato = atributos.Fields(i).Value
                    campo = atributos.Fields(i).Name()

                    If Len(Trim(dato)) > 0 Then
                        nodos.Add(campo, dato)
                    End If
                Next i
                arr.Add("Concepto", nodos)

                atributos.MoveNext()
            End While
        Else
            MessageBox.Show("Verifique los conceptos de la orden.", "Factura Eléctronica: Conceptos")
        End If

        atributos.Close()

        If arr.UBoundNodos > 0 Then
            xml.CrearNodoConceptos(arr)
        End If

    End Sub

    ''' <summary>
    ''' Reads the IVA rate of the order's office and the invoice's IVA amount, adds one Traslado
    ''' group per row and sets IvaRegistrado from those rows. The WHERE clause also requires the
    ''' order's client to equal txtIdCliente. A caller that passes a different client id gets no
    ''' rows, sees the message below and receives an empty string from GeneraXML.
    ''' </summary>
    Private Sub ImpuestosNormal()

        Dim arr As GenerarXML.clsArrayNodos
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion
        Dim tasa As Integer
        Dim importe As Decimal

        arr = New GenerarXML.clsArrayNodos

        Dim atributos As ADODB.Recordset
        Dim nodos As GenerarXML.clsNNodos
        Dim sql As String

        sql = "SELECT 'IVA' AS impuesto, O.IVA AS tasa, " + _
                      "OTD.IVA AS importe " + _
               "FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS OTD " + _
                      "INNER JOIN ORDENTRABAJO AS OT ON " + _
                      "OTD.ORDEN = OT.ORDEN INNER JOIN " + _
                      "OFICINAS AS O ON OT.CLAVE_OFICINA = O.CLAVE_OFICINA " + _
                      "INNER JOIN ORDEN_TRABAJO_FACTURACION AS OTF ON " + _
                      "OT.ORDEN = OTF.ORDEN " + _
               "WHERE (OT.IDCLIENTE = N'" & Replace(txtIdCliente, "'", "''") & "') AND " + _
                      "(OTF.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND " + _
                      "(OTD.NO_FACTURA = " & txtFac & ")"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then

            While atributos.EOF = False

                Dim i As Short

                ''Nodo de taslados
                nodos = New GenerarXML.clsNNodos

                For i = 0 To atributos.Fields.Count - 1
                    If Len(Trim(CStr(atributos.Fields(i).Value))) > 0 Then
                        nodos.Add(atributos.Fields(i).Name, CStr(atributos.Fields(i).Value))
                    End If

                    If atributos.Fields(i).Name = "tasa" Then
                        ' tasa is an Integer, so the stored rate is rounded to a whole number on
                        ' assignment.
                        tasa = atributos.Fields(i).Value
                    End If

                    If atributos.Fields(i).Name = "importe" Then
                        importe = System.Math.Round(atributos.Fields(i).Value, 2)
                    End If
                Next i

                ' A zero amount counts as missing tax only when the rate is positive, so rate 0
                ' with amount 0 sets True. Each row overwrites the flag, so rows (16, 160.00)
                ' followed by (16, 0.00) leave it False.
                If importe = 0 And tasa > 0 Then
                    IvaRegistrado = False
                Else
                    IvaRegistrado = True
                End If

                arr.Add("Traslado", nodos)

                atributos.MoveNext()
            End While
        Else

            MessageBox.Show("Verifique los datos del impuesto.", "Factura Eléctronica: Impuesto")

        End If

        ''aqui le paso los datos de los impuestos
        If arr.UBoundNodos > 0 Then
            ' The Impuestos node is created only when UBoundNodos is above zero, while
            ' IvaRegistrado has already been set by the loop either way.
            xml.CrearNodoImpuestos(arr)
        End If

    End Sub
    ''' <summary>
    ''' Version for direct invoices: the rate comes from the office in
    ''' FACTURAS_DIRECTAS.clave_oficina and the amount from FD.IVA, filtered by client, series and
    ''' invoice number under the same flag rules.
    ''' </summary>
    Private Sub ImpuestosDirecto()

        Dim arr As GenerarXML.clsArrayNodos
        Dim conn As ADODB.Connection = conexion.Abrir_Conexion
        Dim tasa As Integer
        Dim importe As Decimal

        arr = New GenerarXML.clsArrayNodos

        Dim atributos As ADODB.Recordset
        Dim nodos As GenerarXML.clsNNodos
        Dim sql As String

        sql = "SELECT 'IVA' AS impuesto, O.IVA AS tasa, " + _
                       "FD.IVA AS importe " + _
               "FROM     OFICINAS AS O INNER JOIN " + _
                       "FACTURAS_DIRECTAS AS FD " + _
                       "ON O.CLAVE_OFICINA = FD.clave_oficina " + _
               "WHERE (FD.IDCLIENTE = N'" & Replace(txtIdCliente, "'", "''") & "') AND " + _
                       "(FD.SERIE = N'" & Replace(txtSerie, "'", "''") & "') AND " + _
                       "(FD.FACTURA = " & txtFac & ")"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then
            While atributos.EOF = False
                Dim i As Short

                ''Nodo de taslados
                nodos = New GenerarXML.clsNNodos

                For i = 0 To atributos.Fields.Count - 1
                    If Len(Trim(CStr(atributos.Fields(i).Value))) > 0 Then
                        nodos.Add(atributos.Fields(i).Name, CStr(atributos.Fields(i).Value))
                    End If

                    If atributos.Fields(i).Name = "tasa" Then
                        tasa = atributos.Fields(i).Value
                    End If

                    If atributos.Fields(i).Name = "importe" Then
                        importe = System.Math.Round(atributos.Fields(i).Value, 2)
                    End If
                Next i

                If importe = 0 And tasa > 0 Then
                    IvaRegistrado = False
                Else
                    IvaRegistrado = True
                End If

                arr.Add("Traslado", nodos)
                atributos.MoveNext()
            End While
        Else
            MessageBox.Show("Verifique los datos del impuesto.", "Factura Eléctronica: Impuesto")
        End If

        ''aqui le paso los datos de los impuestos
        If arr.UBoundNodos > 0 Then
            xml.CrearNodoImpuestos(arr)
        End If

    End Sub

    ''' <summary>
    ''' Reads the certificate and key settings from the first row of DATOS_SISTEMA_SAT and passes
    ''' them to SellarCFD in column order, with PATH_XSLT as the third argument.
    ''' </summary>
    Private Sub GenerarSello()

        Dim conn As ADODB.Connection = conexion.Abrir_Conexion

        Dim atributos As ADODB.Recordset
        Dim sql As String

        sql = "SELECT ARCHIVO_CER AS arcCertificado, " + _
                      "CONTRASENA AS pwdArcKey, " + _
                      "CER AS serieCertificado, " + _
                      "KEY_ AS arcKey, ISNULL(ARCHIVO_KEY, '') " + _
               "FROM DATOS_SISTEMA_SAT"

        atributos = New ADODB.Recordset
        atributos.Open(sql, conn, CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockOptimistic)

        If atributos.EOF = False Then

            ' Only the last column is wrapped in ISNULL, so a NULL in any of the first four makes
            ' Trim raise an error that GeneraXML catches.
            xml.SellarCFD(Trim(atributos.Fields(0).Value), Trim(atributos.Fields(1).Value), PATH_XSLT, Trim(atributos.Fields(2).Value), Trim(atributos.Fields(3).Value), Trim(atributos.Fields(4).Value))

        Else
            ' After this message GeneraXML continues, so the document is saved and returned
            ' without SellarCFD having run.
            MsgBox("Error en los datos del Sello y Certificado del Emisor asegurese que los datos existan", MsgBoxStyle.Critical, "Factura Electronica")
        End If

    End Sub

    ''' <summary>
    ''' ArchivoXML is XML text, not a file path. rutaXSLT is the stylesheet path. Errors are not
    ''' caught here and reach the caller.
    ''' </summary>
    Public Function GetCadenaOriginal(ByVal ArchivoXML As String, ByVal rutaXSLT As String) As String
        ' The transform output is collected in memory and returned as one string.
        Dim xslTransform As New XslCompiledTransform
        Dim XmlDoc As XmlDocument = New XmlDocument
        Dim strCadenaoriginal As StringWriter = New StringWriter

        ' With XmlResolver set to Nothing, LoadXml does not fetch external DTDs or entities
        ' referenced by the text.
        XmlDoc.XmlResolver = Nothing
        XmlDoc.LoadXml(ArchivoXML)
        Dim myXPathNavigator As XPathNavigator = XmlDoc.CreateNavigator()

        ' Loading with default settings leaves document() calls and embedded scripts in the
        ' stylesheet disabled.
        xslTransform.Load(rutaXSLT)
        ' Passing Nothing as the argument list gives the stylesheet no parameters.
        xslTransform.Transform(myXPathNavigator, Nothing, strCadenaoriginal)

        GetCadenaOriginal = strCadenaoriginal.ToString

    End Function

End Class
