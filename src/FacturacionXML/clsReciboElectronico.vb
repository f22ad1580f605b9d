' Builds the XML for one electronic receipt stored in TBL_RECIBO and returns it as text. GeneraXML
' stores the receipt id, XSLT path and connection string in shared fields, then calls the section
' builders in a fixed order: header, issuer, receiver, line items, taxes, and finally the seal.
' Each builder opens its own connection, runs SQL filtered by the stored id, and turns every
' non-empty column of a result row into a name/value pair named after the column alias. It then
' hands those pairs to the matching method of the one clsGenerarXML instance. The document is
' saved and its text returned only after sealing has run.
Option Strict Off
Option Explicit On

''' <summary>
''' Registered for COM under the ProgId in the attribute, so callers can create it by that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsReciboElectronico_NET.clsReciboElectronico")> Public Class clsReciboElectronico

    ''' <summary>
    ''' Replaced by a new instance on every GeneraXML call, so each call starts from an empty
    ''' document; every section builder writes into this same instance.
    ''' </summary>
    Dim xml As GenerarXML.clsGenerarXML
    ''' <summary>
    ''' Receipt id that every builder splices into its WHERE clause through Trim; being a Short, it
    ''' limits ids to 32767.
    ''' </summary>
    Dim txtFac As Short
    ''' <summary>
    ''' Kept only so GenerarSello can pass it to SellarCFD.
    ''' </summary>
    Dim PATH_XSLT As String

    ''' <summary>
    ''' Returns the generated XML text. If the save reports a problem, the text is still returned
    ''' after a message box. If any builder raises an error, the handler below runs and the caller
    ''' gets Nothing.
    ''' </summary>
    Public Function GeneraXML(ByRef idFactura As Short, ByRef conexion As String, ByRef pathXSLT As String, Optional ByRef ruta As String = "") As String
        Dim res As String
        On Error GoTo ManejoError
        xml = New GenerarXML.clsGenerarXML

        txtFac = idFactura
        PATH_XSLT = pathXSLT
        strConexion = conexion

        ' The order matters: each call adds its section to xml, and the seal must come after all
        ' sections exist.
        Comprobante()
        Emisor()
        Receptor()
        Conceptos()
        Impuestos()
        ' Runs last so that SellarCFD is only reached once every section has been added.
        GenerarSello()

        ' An empty ruta is passed through unchanged when the caller gives no path.
        res = xml.GuardarXML(ruta)
        ' GuardarXML signals success with the exact string "OK"; any other text is treated as an
        ' error description.
        If res <> "OK" Then
            MsgBox("Error durante la generacion del Documento" & vbCr & res, MsgBoxStyle.Critical, "Recibo Electronico")
        End If

        Return xml.getXML

' Reached through On Error. Exit Function leaves without a Return, so the String result keeps its
' default of Nothing.
ManejoError:
        MsgBox("error" & Err.Description, MsgBoxStyle.Critical)
        Exit Function
    End Function

    Private Sub Comprobante()

        Dim Conn As ADODB.Connection
        Dim nodos As GenerarXML.clsNNodos = Nothing
        Dim Rst As ADODB.Recordset
        Dim SQL As String
        Dim i As Short
        Dim nombre As String
        Dim valor As String
        Conn = Abrir_Conexion()

        ' Besides reading the fields, the SQL maps the codes. For example, formaPagoRec 0 becomes
        ' 'EN UNA SOLA EXHIBICION', 1 becomes 'PARCIALIDADES', and anything else 'ERROR'.
        ' idTipoDocto 0 or 1 gives 'ingreso', 2 gives 'egreso', and any other value gives ''.
        ' Style 126 with varchar(19) yields an ISO 8601 date-time without fractional seconds.
        SQL = " SELECT serieRec as serie, folioRec as folio, convert(varchar(19),fechaRec,126) as fecha, numAprobacion as noAprobacion, periodoAprobacion as anoAprobacion, " & _
             " case  formaPagoRec when 0 then 'EN UNA SOLA EXHIBICION' WHEN 1 THEN 'PARCIALIDADES' ELSE 'ERROR' END AS formaDePago, " & _
             " convert(decimal(12,2),subtotal1Rec) as subTotal, convert(decimal(12,2),descuentoRec) as descuento, convert(decimal(12,2),totalRec) as total, " & _
             " CASE WHEN idTipoDocto IN (0,1) THEN 'ingreso' WHEN idTipoDocto = 2 THEN 'egreso' ELSE '' END  as tipoDeComprobante, '' as noCertificado, '' AS certificado, '' as sello " & _
             " from TBL_RECIBO F inner join dbo.TBL_FACT_TIPODOCTO T on F.formaRec = T.idDocto " & _
             " inner join  TBL_CERTIFICADO C on T.idCertificado = C.idCertificado " & _
             " where idRecibo = " & Trim(txtFac)

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        ' With no matching receipt, nodos stays Nothing, and Nothing is what CrearNodoComprobante
        ' receives.
        If Not Rst.EOF Then
            nodos = New GenerarXML.clsNNodos
            For i = 0 To Rst.Fields.Count - 1

                ' Columns whose trimmed value is empty are left out. So the constant '' columns
                ' noCertificado, certificado and sello never reach the header here, and neither
                ' does a '' tipoDeComprobante.
                If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                    nombre = Rst.Fields(i).Name
                    valor = Rst.Fields(i).Value
                    nodos.Add(nombre, valor)
                End If
            Next
        End If
        xml.CrearNodoComprobante(nodos)
        Conn.Close()
    End Sub


    Private Sub Emisor()
        Dim Conn As ADODB.Connection
        Dim nodos As GenerarXML.clsNNodos
        Dim arrnodos As GenerarXML.clsArrayNodos
        Dim Rst As ADODB.Recordset
        Dim SQL As String
        Dim i As Short
        Dim nombre As String
        Dim valor As String

        Conn = Abrir_Conexion()
        arrnodos = New GenerarXML.clsArrayNodos

        ' The issuer always comes from matrix row idMatriz=1. The name joins razon social and the
        ' three name parts with no separator between them.
        SQL = "SELECT RTRIM(rfcMat) AS rfc, " &
              "RTRIM(razonSocialMat) + RTRIM(apPaternoMat) + RTRIM(apMaternoMat) + RTRIM(nombresMat) AS [nombre] " &
              "FROM TBL_FACT_MATRIZ " &
              "WHERE idMatriz=1"

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If Not Rst.EOF Then
            nodos = New GenerarXML.clsNNodos
            For i = 0 To Rst.Fields.Count - 1
                If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                    nombre = Rst.Fields(i).Name
                    valor = Rst.Fields(i).Value
                    nodos.Add(nombre, valor)
                End If
            Next
            ' Each issuer subsection is added only if its query returns a row, so a missing matrix
            ' row drops that child.
            arrnodos.Add("Emisor", nodos)
        End If

        SQL = "SELECT RTRIM(calleMat) AS calle, RTRIM(noExteriorMat) AS [noExterior], RTRIM(noInteriorMat) AS [noInterior], RTRIM(coloniaMat) AS colonia, " &
              "RTRIM(ciudadMat) AS localidad, RTRIM(municipioMat) AS municipio, RTRIM(estadoMat) AS estado, RTRIM(paisMat) AS pais,  " &
              "RTRIM(codePostalMat) AS [codigoPostal] FROM TBL_FACT_MATRIZ " &
              "WHERE idMatriz=1"

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)

        If Not Rst.EOF Then
            nodos = New GenerarXML.clsNNodos
            For i = 0 To Rst.Fields.Count - 1
                If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                    nombre = Rst.Fields(i).Name
                    valor = Rst.Fields(i).Value
                    nodos.Add(nombre, valor)
                End If
            Next
            arrnodos.Add("DomicilioFiscal", nodos)
        End If

        '--Dos Domicilios
        SQL = "Select " &
              "case when C.idSucursal = 0 then M.calle else S.calle end as calle, " &
              "case when C.idSucursal = 0 then M.noExterior else S.noExterior end as noExterior, " &
              "case when C.idSucursal = 0 then M.noInterior else S.noInterior end as noInterior, " &
              "case when C.idSucursal = 0 then M.colonia else S.colonia end as colonia, " &
              "case when C.idSucursal = 0 then M.localidad else S.localidad end as localidad, " &
              "case when C.idSucursal = 0 then M.municipio else S.municipio end as municipio, " &
              "case when C.idSucursal = 0 then M.estado else S.estado end as estado, " &
              "case when C.idSucursal = 0 then M.pais else S.pais end as pais, " &
              "case when C.idSucursal = 0 then M.codigoPostal else S.codigoPostal end as codigoPostal " &
              "from dbo.TBL_RECIBO F inner join TBL_FACT_CAJA C ON F.idCaja = C.idCaja " &
              "left join (select idSucursal,idMat, RTRIM(calleSuc) AS calle, RTRIM(noExteriorSuc) AS [noExterior], " &
              "RTRIM(noInteriorSuc) AS [noInterior], RTRIM(coloniaSuc) AS colonia, RTRIM(ciudadSuc) AS localidad, " &
              "RTRIM(municipioSuc) AS municipio, RTRIM(estadoSuc) AS estado, RTRIM(paisSuc) AS pais, " &
              "RTRIM(codePostalSuc) AS [codigoPostal] FROM TBL_FACT_SUCURSAL) S on s.idMat=1 " &
              " and s.idSucursal = C.idSucursal " &
              " left join (select idMatriz, RTRIM(calleMat) AS calle, RTRIM(noExteriorMat) AS [noExterior], RTRIM(noInteriorMat) AS [noInterior], RTRIM(coloniaMat) AS colonia, " &
              "RTRIM(ciudadMat) AS localidad, RTRIM(municipioMat) AS municipio, RTRIM(estadoMat) AS estado, RTRIM(paisMat) AS pais,  " &
              "RTRIM(codePostalMat) AS [codigoPostal] FROM TBL_FACT_MATRIZ) M on idMatriz=1" &
              " where F.idRecibo = " & Trim(txtFac)

        ' The query above picks the issuing address from the receipt's cash register (caja). When
        ' C.idSucursal is 0, every column takes the matrix value. Otherwise it takes the branch
        ' row matched on idSucursal with idMat=1. A branch id with no matching branch row
        ' therefore yields NULL columns.
        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then
            nodos = New GenerarXML.clsNNodos
            For i = 0 To Rst.Fields.Count - 1
                ' Convert.ToString maps DBNull to an empty string, so NULL columns from the left
                ' joins are skipped by the length test instead of being added.
                If Len(Trim(Convert.ToString(Rst.Fields(i).Value))) > 0 Then
                    nombre = Rst.Fields(i).Name
                    valor = Rst.Fields(i).Value
                    nodos.Add(nombre, valor)
                End If
            Next
            arrnodos.Add("ExpedidoEn", nodos)
        End If

        ' Receives the Emisor, DomicilioFiscal and ExpedidoEn children, in the order added and
        ' only those that were found.
        xml.CrearNodoEmisor(arrnodos)
        Conn.Close()
    End Sub
    ''' <summary>
    ''' Builds the receiver from the client id stored on the receipt, with a separate path for
    ''' receipts that have no client record.
    ''' </summary>
    Private Sub Receptor()
        Dim idCliente As Integer
        Dim Conn As ADODB.Connection
        Dim arrnodos As GenerarXML.clsArrayNodos
        Dim nodos As GenerarXML.clsNNodos
        Dim Rst As ADODB.Recordset
        Dim SQL As String
        Dim i As Short
        Dim nombre As String
        Dim valor As String

        Conn = Abrir_Conexion()
        arrnodos = New GenerarXML.clsArrayNodos

        SQL = "Select idClienteRec from TBL_RECIBO F where F.idRecibo = " & Trim(txtFac)
        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then
            idCliente = Rst.Fields(0).Value

            ' A client id of 0 takes the RFC from the receipt itself (rfcCliente) and uses the
            ' fixed name 'PUBLICO EN GENERAL'; any other id reads the client table.
            If idCliente = 0 Then
                SQL = "Select RTRIM(rfcCliente) AS rfc, " & _
                    " 'PUBLICO EN GENERAL' AS nombre " & _
                    "from TBL_RECIBO F where F.idRecibo = " & Trim(txtFac)
            Else
                ' Name parts are joined with single spaces and the outer blanks trimmed. For
                ' example, empty first and last names with razon social 'X' give '   X', which
                ' becomes 'X'.
                SQL = "Select RTRIM(rfcCli) AS rfc, " & _
                    " LTRIM(RTRIM(RTRIM(nombreCli) + ' ' + RTRIM(apPaternoCli) + ' ' + RTRIM(apMaternoCli) + ' ' + RTRIM(razonSocialNomCli))) AS nombre " & _
                    "from dbo.TBL_FACT_CLIENTE where idCliente =" & Trim(idCliente)
            End If

            Rst = New ADODB.Recordset
            Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If Not Rst.EOF Then
                nodos = New GenerarXML.clsNNodos
                For i = 0 To Rst.Fields.Count - 1
                    If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                        nombre = Rst.Fields(i).Name
                        valor = Rst.Fields(i).Value
                        nodos.Add(nombre, valor)
                    End If
                Next
                arrnodos.Add("Receptor", nodos)
            End If

            ' Only real clients (id above 0) get a Domicilio child; the general-public case has no
            ' address.
            If idCliente > 0 Then
                SQL = "Select  RTRIM(calleCli) AS calle, RTRIM(noExtCli) AS noExterior, RTRIM(noIntCli) AS noInterior, RTRIM(coloniaCli) AS colonia, RTRIM(ciudadCli) AS localidad, RTRIM(municipioCli) AS municipio, RTRIM(estadoCli) AS estado, RTRIM(paisCli) AS pais, " & _
                          " RTRIM(codPostalCli) AS codigoPostal " & _
                          "from dbo.TBL_FACT_CLIENTE where idCliente = " & Trim(idCliente)

                Rst = New ADODB.Recordset
                Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                If Not Rst.EOF Then
                    nodos = New GenerarXML.clsNNodos
                    For i = 0 To Rst.Fields.Count - 1
                        If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                            nombre = Rst.Fields(i).Name
                            valor = Rst.Fields(i).Value
                            nodos.Add(nombre, valor)
                        End If
                    Next
                    arrnodos.Add("Domicilio", nodos)
                End If
            End If

            ' Called only when the receipt row exists; otherwise no receiver section is added at
            ' all.
            xml.CrearNodoReceptor(arrnodos)
        End If
        Conn.Close()
    End Sub
    Private Sub Conceptos()
        Dim Conn As ADODB.Connection
        Dim arrnodos As GenerarXML.clsArrayNodos
        Dim nodos As GenerarXML.clsNNodos
        Dim Rst As ADODB.Recordset
        Dim SQL As String
        Dim i As Short
        Dim nombre As String
        Dim valor As String

        Conn = Abrir_Conexion()
        arrnodos = New GenerarXML.clsArrayNodos

        ' Each detail row becomes one item with quantity fixed at '1'. valorUnitario and importe
        ' are therefore both the detail subtotal, rounded to two decimals.
        SQL = "Select '1' as cantidad, conceptoSer as descripcion, convert(decimal(12,2),subtotalDetRec) as valorUnitario, convert(decimal(12,2),subtotalDetRec) as importe " & _
                "from dbo.TBL_RECIBO_DETALLEREC DF inner join dbo.TBL_SERVICIO A  ON DF.idSer  = A.idServicio where idRec = " & Trim(txtFac)

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then

            ' One Concepto entry per detail row, in recordset order.
            While Not Rst.EOF
                nodos = New GenerarXML.clsNNodos
                For i = 0 To Rst.Fields.Count - 1
                    If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                        nombre = Rst.Fields(i).Name
                        valor = Rst.Fields(i).Value
                        nodos.Add(nombre, valor)
                    End If
                Next
                arrnodos.Add("Concepto", nodos)
                Rst.MoveNext()
            End While
        End If

        ' CrearNodoConceptos is called only when UBoundNodos() returns more than zero.
        If arrnodos.UBoundNodos() > 0 Then
            xml.CrearNodoConceptos(arrnodos)
        End If
        Conn.Close()
    End Sub
    Private Sub Impuestos()
        Dim Conn As ADODB.Connection
        Dim arrnodos As GenerarXML.clsArrayNodos
        Dim nodos As GenerarXML.clsNNodos
        Dim Rst As ADODB.Recordset
        Dim SQL As String
        Dim i As Short
        Dim nombre As String
        Dim valor As String

        Conn = Abrir_Conexion()
        arrnodos = New GenerarXML.clsArrayNodos

        'RETENCIONES
        SQL = "Select impuesto, " & _
              " SUM(importe) as importe from (Select 'IVA' AS impuesto, convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(retencion1)=1 then convert(float,retencion1) else convert(float,0) end))/100),2)) as importe " & _
                                             "from dbo.TBL_RECIBO_DETALLEREC d inner join TBL_SERVICIO a on d.idSer = a.idServicio where (case when isnumeric(retencion1)=1 then convert(float,retencion1) else convert(float,0) end) > 0 and  idRec=" & Trim(txtFac) & ") I group by  impuesto  "

        ' Both halves convert a non-numeric rate column to 0, and rows at 0 are excluded. Each
        ' line's amount is subtotal × rate / 100, rounded to two decimals before summing. For
        ' example, 1234.50 at retencion1 10 gives 123.45 of IVA. Each half groups to at most one
        ' row, so there are at most two retentions.
        SQL = SQL & " UNION "

        SQL = SQL & "Select impuesto, " & _
                    " SUM(importe) as importe from (Select 'ISR' AS impuesto, convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(retencion2)=1 then convert(float,retencion2) else convert(float,0) end))/100),2)) as importe " & _
                                                   "from dbo.TBL_RECIBO_DETALLEREC d inner join TBL_SERVICIO a on d.idSer = a.idServicio where (case when isnumeric(retencion2)=1 then convert(float,retencion2) else convert(float,0) end) > 0 and  idRec=" & Trim(txtFac) & ") I group by  impuesto  "

        ' The first half covers IVA from retencion1, the second ISR from retencion2; their
        ' different impuesto labels keep UNION from merging them.
        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then

            While Not Rst.EOF
                nodos = New GenerarXML.clsNNodos
                For i = 0 To Rst.Fields.Count - 1
                    If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                        nombre = Rst.Fields(i).Name
                        valor = Rst.Fields(i).Value
                        nodos.Add(nombre, valor)
                    End If
                Next
                ' Retention entries carry only impuesto and importe, as those are the only columns
                ' selected.
                arrnodos.Add("Retencion", nodos)
                Rst.MoveNext()
            End While
        End If

        'TRANSLADOS
        SQL = "select impuesto, tasa, SUM(importe) as importe from " & _
              "(Select 'IVA' AS impuesto, case when isnumeric(tasaImpDetRec)=1 then tasaImpDetRec else 0 end as tasa, convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(tasaImpDetRec)=1 then convert(float,tasaImpDetRec) else convert(float,0) end))/100),2)) as importe " & _
                " from dbo.TBL_RECIBO_DETALLEREC d " & _
                " where (case when isnumeric(tasaImpDetRec)=1 then tasaImpDetRec else 0 end) > 0 and  idRec=" & Trim(txtFac) & _
                ") I" & _
                " group by  impuesto, tasa  "


        ' The IVA half reads tasaImpDetRec straight from the detail rows and groups by rate,
        ' giving one IVA transfer per distinct rate. The IEPS half groups by otroImpuesto from the
        ' service table, using the same amount formula.
        SQL = SQL & " UNION "

        SQL = SQL & "select impuesto, tasa, SUM(importe) as importe from " & _
                    "(select 'IEPS' AS impuesto, otroImpuesto as tasa, convert(decimal(12,2),round( subtotalDetRec*  (convert(float,otroImpuesto)/100),2)) as importe " & _
                      "from TBL_RECIBO_DETALLEREC d inner join TBL_SERVICIO a on d.idSer = a.idServicio " & _
                      "where convert(float,otroimpuesto) > 0 and idRec=" & Trim(txtFac) & _
                      ") I " & _
                      "group by  impuesto, tasa  "

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then

            While Not Rst.EOF
                nodos = New GenerarXML.clsNNodos
                For i = 0 To Rst.Fields.Count - 1
                    If Len(Trim(Rst.Fields(i).Value)) > 0 Then
                        nombre = Rst.Fields(i).Name
                        valor = Rst.Fields(i).Value
                        nodos.Add(nombre, valor)
                    End If
                Next
                ' Transfer entries carry impuesto, tasa and importe, named from the column
                ' aliases.
                arrnodos.Add("Traslado", nodos)
                Rst.MoveNext()
            End While
        End If

        ' Retentions and transfers share one collection, so the tax section is created when either
        ' query returned rows.
        If arrnodos.UBoundNodos() > 0 Then
            xml.CrearNodoImpuestos(arrnodos)
        End If
        Conn.Close()
    End Sub
    Private Sub GenerarSello()
        Dim Conn As ADODB.Connection
        Dim Rst As ADODB.Recordset
        Dim SQL As String

        Conn = Abrir_Conexion()

        ' Takes the certificate data linked through the receipt's document type. isnull turns a
        ' missing arcKeyUrl into '' so that Trim receives a string.
        SQL = "Select arcCertificado, pwdArcKey ,serieCertificado ,arcKey,isnull(arcKeyUrl,'') " & _
                " from TBL_RECIBO F inner join dbo.TBL_FACT_TIPODOCTO T on F.formaRec = T.idDocto " & _
                " inner join  TBL_CERTIFICADO C on T.idCertificado = C.idCertificado" & _
                " where idRecibo = " & Trim(txtFac)

        Rst = New ADODB.Recordset
        Rst.Open(SQL, Conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If Not Rst.EOF Then

            ' The fields are read by position, in SELECT order: certificate, key password, serial,
            ' key file and key URL. PATH_XSLT is inserted as the third argument, so reordering the
            ' SELECT columns would shift what SellarCFD receives.
            xml.SellarCFD(Trim(Rst.Fields(0).Value), Trim(Rst.Fields(1).Value), PATH_XSLT, Trim(Rst.Fields(2).Value), Trim(Rst.Fields(3).Value), Trim(Rst.Fields(4).Value))

        Else

            ' Without certificate data, no seal is applied; GeneraXML still saves and returns the
            ' unsealed document.
            MsgBox("Error en los datos del Sello y Certificado del Emisor", MsgBoxStyle.Critical, "Factura Electronica")

        End If
        Conn.Close()
    End Sub
End Class
