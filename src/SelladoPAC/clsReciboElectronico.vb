''' <summary>
''' Builds the XML for one electronic receipt by reading the receipt, issuer, customer, line items
''' and taxes from the database through ADODB and passing each section to a clsGenerarXML builder.
''' GeneraXML stores the receipt id, the XSLT path and the connection string, then calls the section
''' methods in a fixed order: Comprobante, Emisor, Receptor, Conceptos, Impuestos, then GenerarSello
''' and the save. Every data section opens its own connection through Abrir_Conexion, which reads
''' the module field strConexion set by GeneraXML. Each non-blank column of a result row becomes a
''' name/value pair in a clsNNodos, with the SQL alias as the name. Sealing runs last, after all
''' data nodes have been added, and errors are shown in message boxes.
''' </summary>
<System.Runtime.InteropServices.ProgId("clsReciboElectronico_NET.clsReciboElectronico")> _
Public Class clsReciboElectronico
    ''' <summary>
    ''' Builder shared by every section method; it is replaced on each GeneraXML call, so the
    ''' private methods only work after GeneraXML has set it.
    ''' </summary>
    Private xml As clsGenerarXML
    ''' <summary>
    ''' Receipt id; Trim turns it into text and it is concatenated into the WHERE clause of every
    ''' query, so its range is that of Int16.
    ''' </summary>
    Private txtFac As Int16
    ''' <summary>
    ''' Kept only to be handed to SellarCFD in GenerarSello.
    ''' </summary>
    Private PATH_XSLT As String

    ''' <summary>
    ''' Returns the text from xml.getXML; ruta is passed unchanged to GuardarXML. If an error jumps
    ''' to ManejoError, the function ends without a Return and yields Nothing.
    ''' </summary>
    Public Function GeneraXML(ByRef idFactura As Short, ByRef conexion As String, ByRef pathXSLT As String, Optional ByRef ruta As String = "") As String
        ' The section methods have no handlers of their own, so an error in any of them lands here
        ' and skips every later step, including sealing and saving.
        On Error GoTo ManejoError

        xml = New clsGenerarXML
        txtFac = idFactura
        PATH_XSLT = pathXSLT
        ' Must be set before the first section call, since Abrir_Conexion opens its connection
        ' from this module field.
        strConexion = conexion
        'SE CREA EL NODO DEL COMPROBANTE
        Comprobante()
        'SE CREA EL NODO DEL EMISOR
        Emisor()
        'SE CREA EL NODO DEL RECEPTOR
        Receptor()
        'SE CREA EL NODO DE LOS CONCEPTOS
        Conceptos()
        'SE CREA EL NODO DE IMPUESTOS
        Impuestos()
        'SE GENERA EL SELLO
        GenerarSello()
        'GUARDA EL XML
        Dim resp As String
        ' The check expects "OK" on success; any other string is treated as error text and shown
        ' to the user.
        resp = xml.GuardarXML(ruta)
        If resp <> "OK" Then
            MsgBox("Error durante la generacion del Documento" + vbCr + resp, MsgBoxStyle.Critical, "Recibo Electronico")
        End If
        ' Runs even after a failed save, because the message box above does not stop execution.
        Return xml.getXML
' Reached only through On Error, because the Return above exits first on the normal path.
ManejoError:
        MsgBox("error" & Err.Description, MsgBoxStyle.Critical)
    End Function

    ''' <summary>
    ''' Fills the root node from one row that joins the receipt to its document type and
    ''' certificate. The CASE maps the payment form (0 gives 'EN UNA SOLA EXHIBICION', 1 gives
    ''' 'PARCIALIDADES', anything else 'ERROR') and the document type (0 or 1 gives 'ingreso', 2
    ''' gives 'egreso').
    ''' </summary>
    Private Sub Comprobante()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim nodo As clsNNodos
        Dim strSql As String = " " & _
        "SELECT serieRec as serie, folioRec as folio, convert(varchar(19),fechaRec,126) as fecha, numAprobacion as noAprobacion, periodoAprobacion as anoAprobacion, " & _
        " case " & _
        " formaPagoRec when 0 then 'EN UNA SOLA EXHIBICION'" & _
        " WHEN 1 THEN 'PARCIALIDADES'" & _
        " ELSE 'ERROR' END AS formaDePago, " & _
        " convert(decimal(12,2),subtotal1Rec) as subTotal, convert(decimal(12,2),descuentoRec) as descuento, " & _
        "convert(decimal(12,2),totalRec) as total, " & _
        " CASE WHEN idTipoDocto IN (0,1) THEN 'ingreso' WHEN idTipoDocto = 2 THEN 'egreso' ELSE '' END  as tipoDeComprobante," & _
        " '' as noCertificado, '' AS certificado, '' as sello " & _
        " from TBL_RECIBO F" & _
        " inner join dbo.TBL_FACT_TIPODOCTO T on F.formaRec = T.idDocto " & _
        " inner join  TBL_CERTIFICADO C on T.idCertificado = C.idCertificado " & _
        " where idRecibo = " + Trim(txtFac)
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        ' With no matching receipt, nodo stays Nothing and CrearNodoComprobante is still called
        ' with it.
        If rs.EOF = False Then
            nodo = New clsNNodos
            For i As Int16 = 0 To rs.Fields.Count - 1
                ' Blank values are skipped, so the '' columns noCertificado, certificado and sello
                ' never reach the node here.
                If Len(Trim(rs.Fields(i).Value)) > 0 Then
                    nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                End If
            Next
        End If
        xml.CrearNodoComprobante(nodo)
        conn.Close()
    End Sub

    ''' <summary>
    ''' Reads three nodes for the fixed row idMatriz=1: the identity, the fiscal address and the
    ''' place of issue. They are added under the names Emisor, DomicilioFiscal and ExpedidoEn, in
    ''' that order. The nombre column joins business name, surnames and given names with no
    ''' separator between them.
    ''' </summary>
    Private Sub Emisor()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim arrayNodos As New clsArrayNodos
        Dim nodo As clsNNodos
        Dim strSql As String = "SELECT RTRIM(rfcMat) AS rfc, RTRIM(razonSocialMat) + RTRIM(apPaternoMat) + RTRIM(apMaternoMat) + RTRIM(nombresMat) AS [nombre] FROM TBL_FACT_MATRIZ WHERE idMatriz=1"
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            nodo = New clsNNodos
            For i As Int16 = 0 To rs.Fields.Count - 1
                If Len(Trim(rs.Fields(i).Value)) > 0 Then
                    nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                End If
            Next
            arrayNodos.Add("Emisor", nodo)
        End If
        strSql = "SELECT RTRIM(calleMat) AS calle, RTRIM(noExteriorMat) AS [noExterior], RTRIM(noInteriorMat) AS [noInterior], RTRIM(coloniaMat) AS colonia, RTRIM(ciudadMat) AS localidad, RTRIM(municipioMat) AS municipio, RTRIM(estadoMat) AS estado, RTRIM(paisMat) AS pais, " & _
        " RTRIM(codePostalMat) AS [codigoPostal] FROM TBL_FACT_MATRIZ WHERE idMatriz=1"
        ' A fresh recordset is used for each query, while the same connection stays open until the
        ' end of the method.
        rs = New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            nodo = New clsNNodos
            For i As Int16 = 0 To rs.Fields.Count - 1
                If Len(Trim(rs.Fields(i).Value)) > 0 Then
                    nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                End If
            Next
            arrayNodos.Add("DomicilioFiscal", nodo)
        End If
        ' Place of issue follows the receipt's cash register. When its idSucursal is 0, each
        ' column comes from the issuer row M; otherwise it comes from the branch row S. For
        ' example, a register with idSucursal 3 takes the address of the branch with idSucursal 3
        ' and idMat 1.
        strSql = "Select case when C.idSucursal = 0 then M.calle else S.calle end as calle," & _
        " case when C.idSucursal = 0 then M.noExterior else S.noExterior end as noExterior," & _
        " case when C.idSucursal = 0 then M.noInterior else S.noInterior end as noInterior," & _
        " case when C.idSucursal = 0 then M.colonia else S.colonia end as colonia," & _
        " case when C.idSucursal = 0 then M.localidad else S.localidad end as localidad," & _
        " case when C.idSucursal = 0 then M.municipio else S.municipio end as municipio," & _
        " case when C.idSucursal = 0 then M.estado else S.estado end as estado," & _
        " case when C.idSucursal = 0 then M.pais else S.pais end as pais," & _
        " case when C.idSucursal = 0 then M.codigoPostal else S.codigoPostal end as codigoPostal" & _
        " from dbo.TBL_RECIBO F" & _
        " inner join TBL_FACT_CAJA C ON F.idCaja = C.idCaja" & _
     " left join (select idSucursal,idMat," & _
        " RTRIM(calleSuc) AS calle," & _
        " RTRIM(noExteriorSuc) AS [noExterior]," & _
        " RTRIM(noInteriorSuc) AS [noInterior]," & _
        " RTRIM(coloniaSuc) AS colonia," & _
        " RTRIM(ciudadSuc) AS localidad," & _
        " RTRIM(municipioSuc) AS municipio," & _
        " RTRIM(estadoSuc) AS estado," & _
        " RTRIM(paisSuc) AS pais," & _
        " RTRIM(codePostalSuc) AS [codigoPostal]" & _
        " FROM TBL_FACT_SUCURSAL) S on s.idMat=1  and s.idSucursal = C.idSucursal " & _
     " left join (select idMatriz," & _
        " RTRIM(calleMat) AS calle," & _
        " RTRIM(noExteriorMat) AS [noExterior]," & _
        " RTRIM(noInteriorMat) AS [noInterior]," & _
        " RTRIM(coloniaMat) AS colonia," & _
        " RTRIM(ciudadMat) AS localidad," & _
        " RTRIM(municipioMat) AS municipio," & _
        " RTRIM(estadoMat) AS estado," & _
        " RTRIM(paisMat) AS pais, " & _
        " RTRIM(codePostalMat) AS [codigoPostal]" & _
        " FROM TBL_FACT_MATRIZ) M on idMatriz=1" & _
        " where F.idRecibo = " + Trim(txtFac)
        rs = New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            nodo = New clsNNodos
            For i As Int16 = 0 To rs.Fields.Count - 1
                ' Convert.ToString turns DBNull into an empty string, so columns left null by the
                ' left joins are skipped instead of being added.
                If Len(Trim(Convert.ToString(rs.Fields(i).Value))) > 0 Then
                    nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                End If
            Next
            arrayNodos.Add("ExpedidoEn", nodo)
        End If
        xml.CrearNodoEmisor(arrayNodos)
        conn.Close()
    End Sub

    ''' <summary>
    ''' Customer id 0 stands for the general public: the rfc comes from the receipt row itself, with
    ''' a fixed name and no address node. Any other id reads name and address from the customer
    ''' table.
    ''' </summary>
    Private Sub Receptor()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim arrayNodos As New clsArrayNodos
        Dim nodo As clsNNodos
        Dim idcliente As Integer
        Dim strSql As String = "Select idClienteRec from TBL_RECIBO F where F.idRecibo = " + Trim(txtFac)
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            idcliente = rs.Fields(0).Value
            If idcliente = 0 Then
                strSql = "Select RTRIM(rfcCliente) AS rfc, " & _
                " 'PUBLICO EN GENERAL' AS nombre" & _
                " from TBL_RECIBO F where F.idRecibo = " + Trim(txtFac)
            Else
                ' The parts are joined with single spaces and the outer LTRIM/RTRIM drops the edge
                ' spaces left by empty parts. For example, empty name and surnames with business
                ' name 'X' give '   X', which is trimmed to 'X'.
                strSql = "Select RTRIM(rfcCli) AS rfc, " & _
                " LTRIM(RTRIM(RTRIM(nombreCli) + ' ' + RTRIM(apPaternoCli) + ' ' + RTRIM(apMaternoCli) + ' ' + RTRIM(razonSocialNomCli))) AS nombre" & _
                " from dbo.TBL_FACT_CLIENTE where idCliente =" + Trim(idcliente)
            End If
            rs = New ADODB.Recordset
            rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
            If rs.EOF = False Then
                nodo = New clsNNodos
                For i As Int16 = 0 To rs.Fields.Count - 1
                    If Len(Trim(rs.Fields(i).Value)) > 0 Then
                        nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                    End If
                Next
                arrayNodos.Add("Receptor", nodo)
            End If
            ' Only registered customers get a Domicilio child node.
            If idcliente > 0 Then
                strSql = "Select " & _
                " RTRIM(calleCli) AS calle," & _
                " RTRIM(noExtCli) AS noExterior," & _
                " RTRIM(noIntCli) AS noInterior," & _
                " RTRIM(coloniaCli) AS colonia," & _
                " RTRIM(ciudadCli) AS localidad," & _
                " RTRIM(municipioCli) AS municipio," & _
                " RTRIM(estadoCli) AS estado," & _
                " RTRIM(paisCli) AS pais, " & _
                " RTRIM(codPostalCli) AS codigoPostal" & _
                " from dbo.TBL_FACT_CLIENTE where idCliente = " + Trim(idcliente)
                rs = New ADODB.Recordset
                rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
                If rs.EOF = False Then
                    nodo = New clsNNodos
                    For i As Int16 = 0 To rs.Fields.Count - 1
                        If Len(Trim(rs.Fields(i).Value)) > 0 Then
                            nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                        End If
                    Next
                    arrayNodos.Add("Domicilio", nodo)
                End If
            End If
            ' Called only when the receipt row exists; otherwise no Receptor node is created.
            xml.CrearNodoReceptor(arrayNodos)
        End If
        conn.Close()
    End Sub


    ''' <summary>
    ''' Each detail row of the receipt becomes one Concepto. Quantity is always '1', and both unit
    ''' value and amount are the line subtotal, so quantity times unit value equals the amount.
    ''' </summary>
    Private Sub Conceptos()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim arrayNodos As New clsArrayNodos
        Dim nodo As clsNNodos
        Dim strSql As String = "Select '1' as cantidad," & _
        " conceptoSer as descripcion," & _
        " convert(decimal(12,2),subtotalDetRec) as valorUnitario," & _
        " convert(decimal(12,2),subtotalDetRec) as importe" & _
        " from dbo.TBL_RECIBO_DETALLEREC DF" & _
        " inner join dbo.TBL_SERVICIO A  ON DF.idSer  = A.idServicio" & _
        " where idRec = " + Trim(txtFac)
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Dim i As Int16
        If rs.EOF = False Then
            While rs.EOF = False
                nodo = New clsNNodos
                For i = 0 To rs.Fields.Count - 1
                    If Len(Trim(rs.Fields(i).Value)) > 0 Then
                        nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                    End If
                Next
                arrayNodos.Add("Concepto", nodo)
                rs.MoveNext()
            End While
        End If
        If arrayNodos.UBoundNodos > 0 Then
            xml.CrearNodoConceptos(arrayNodos)
        End If
        conn.Close()
    End Sub

    ''' <summary>
    ''' Adds Retencion entries first, then Traslado entries, to one shared collection. Rates are
    ''' percentages applied to each line subtotal and rounded to two decimals per line before
    ''' summing. For example, subtotal 1000.00 with retencion1 '10' gives round(1000*10/100,2) =
    ''' 100.00 of retained IVA. Non-numeric rates count as 0 and are removed by the &gt; 0 filter.
    ''' </summary>
    Private Sub Impuestos()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim arrayNodos As New clsArrayNodos
        Dim nodo As clsNNodos
        Dim strSql As String = "Select impuesto, " & _
        " SUM(importe) as importe " & _
        "from (Select 'IVA' AS impuesto," & _
        " convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(retencion1)=1 then convert(float,retencion1)" & _
        " else convert(float,0) end))/100),2)) as importe" & _
        " from dbo.TBL_RECIBO_DETALLEREC d" & _
        " inner join TBL_SERVICIO a on d.idSer = a.idServicio" & _
        " where (case when isnumeric(retencion1)=1 then convert(float,retencion1) else convert(float,0) end) > 0" & _
        " and  idRec=" + Trim(txtFac) + ") I group by  impuesto  "
        ' The two halves carry different impuesto labels, so UNION merges no rows; each result row
        ' becomes one Retencion, with at most one for IVA and one for ISR.
        strSql = strSql + " UNION "
        strSql = strSql + "Select impuesto, " & _
         " SUM(importe) as importe " & _
         "from (Select 'ISR' AS impuesto," & _
         " convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(retencion2)=1 then convert(float,retencion2)" & _
         " else convert(float,0) end))/100),2)) as importe" & _
         " from dbo.TBL_RECIBO_DETALLEREC d" & _
         " inner join TBL_SERVICIO a on d.idSer = a.idServicio" & _
         " where (case when isnumeric(retencion2)=1 then convert(float,retencion2) else convert(float,0) end) > 0" & _
         " and  idRec=" + Trim(txtFac) + ") I group by  impuesto  "
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        Dim i As Int16

        If rs.EOF = False Then
            While rs.EOF = False
                nodo = New clsNNodos
                For i = 0 To rs.Fields.Count - 1
                    If Len(Trim(rs.Fields(i).Value)) > 0 Then
                        nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                    End If
                Next
                arrayNodos.Add("Retencion", nodo)
                rs.MoveNext()
            End While
        End If

        ' Transferred IVA is grouped by impuesto and tasa, so lines at two different rates, such
        ' as 16 and 8, give two separate Traslado entries.
        strSql = "select impuesto, tasa, SUM(importe) as importe from (Select 'IVA' AS impuesto," & _
        " case" & _
        " when isnumeric(tasaImpDetRec)=1 then tasaImpDetRec" & _
        " else 0 end" & _
        " as tasa," & _
        " convert(decimal(12,2),round(subtotalDetRec *  (convert(float,(case when isnumeric(tasaImpDetRec)=1 then convert(float,tasaImpDetRec) else convert(float,0) end))/100),2)) as importe " & _
        " from dbo.TBL_RECIBO_DETALLEREC d " & _
        " where (case when isnumeric(tasaImpDetRec)=1 then tasaImpDetRec" & _
        " else 0 end) > 0 and  idRec=" + Trim(txtFac) + ") I group by  impuesto, tasa  "
        strSql = strSql + " UNION "
        ' IEPS uses otroImpuesto as both rate and percentage, grouped by rate the same way as the
        ' IVA half.
        strSql = strSql + "select impuesto, tasa, SUM(importe) as importe" & _
        " from (select 'IEPS' AS impuesto," & _
        " otroImpuesto as tasa, convert(decimal(12,2),round( subtotalDetRec*  (convert(float,otroImpuesto)/100),2)) as importe" & _
        " from TBL_RECIBO_DETALLEREC d" & _
        " inner join TBL_SERVICIO a on d.idSer = a.idServicio" & _
        " where convert(float,otroimpuesto) > 0 and idRec=" + Trim(txtFac) + ") I group by  impuesto, tasa  "
        rs = New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            While rs.EOF = False
                nodo = New clsNNodos
                For i = 0 To rs.Fields.Count - 1
                    If Len(Trim(rs.Fields(i).Value)) > 0 Then
                        nodo.Add(rs.Fields(i).Name, rs.Fields(i).Value)
                    End If
                Next
                arrayNodos.Add("Traslado", nodo)
                rs.MoveNext()
            End While
        End If
        ' If neither query returned rows, no Impuestos node is created.
        If arrayNodos.UBoundNodos > 0 Then
            xml.CrearNodoImpuestos(arrayNodos)
        End If
        conn.Close()
    End Sub

    ''' <summary>
    ''' Reads the certificate, key password, certificate serial, key and key URL (null becomes '')
    ''' for the receipt's document type. Note that the argument order differs from the column order:
    ''' PATH_XSLT is placed third, between the password and the serial.
    ''' </summary>
    Private Sub GenerarSello()
        Dim conn As ADODB.Connection = Abrir_Conexion()
        Dim strSql As String = "Select arcCertificado, pwdArcKey ,serieCertificado ,arcKey,isnull(arcKeyUrl,'') " & _
        " from TBL_RECIBO F inner join dbo.TBL_FACT_TIPODOCTO T on F.formaRec = T.idDocto " & _
        " inner join  TBL_CERTIFICADO C on T.idCertificado = C.idCertificado where " & _
        "idRecibo = " + Trim(txtFac)
        Dim rs As New ADODB.Recordset
        rs.Open(strSql, conn, ADODB.CursorTypeEnum.adOpenDynamic, ADODB.LockTypeEnum.adLockOptimistic)
        If rs.EOF = False Then
            xml.SellarCFD(Trim(rs.Fields(0).Value), Trim(rs.Fields(1).Value), PATH_XSLT, Trim(rs.Fields(2).Value), Trim(rs.Fields(3).Value), Trim(rs.Fields(4).Value))
        Else
            MsgBox("Error en los datos del Sello y Certificado del Emisor", MsgBoxStyle.Critical, "Factura Electronica")
        End If
        conn.Close()
    End Sub

End Class
