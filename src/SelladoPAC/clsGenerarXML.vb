Option Strict Off
Option Explicit On

Imports MSXML2
''' <summary>
''' Builds one CFDI in m_xmlDOM. CrearNodoComprobante must run first, because every other CrearNodo*
''' method appends to ComprobanteXML. Errors are collected in msgError instead of being raised.
''' </summary>
Public Class clsGenerarXML
    Private Const URI_SAT As String = "http://www.sat.gob.mx/cfd/3"
    Private m_xmlDOM As DOMDocument60
    Private rutaXSLT As String
    Private ComprobanteXML As IXMLDOMNode
    Private msgError As String

    Private Sub Class_Initialize()
        m_xmlDOM = CrearDOM
    End Sub


    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub


    ''' <summary>
    ''' On failure the error is recorded and Nothing is returned.
    ''' </summary>
    Private Function CrearDOM() As DOMDocument60
        On Error GoTo ErrorCreateDOM
        Dim NodoPI As IXMLDOMNode
        ' documentElement is still Nothing here, so insertBefore makes the declaration the first
        ' child of the empty document.
        Dim DOM As DOMDocument60 = New MSXML2.DOMDocument60Class

        ' Loading and saving are synchronous, and nothing external is resolved while the document
        ' is built.
        DOM.async = False
        DOM.validateOnParse = False
        DOM.resolveExternals = False

        'Crea un nuevo nodo de tipo Processing Instruction
        NodoPI = DOM.createProcessingInstruction("xml", "version=""1.0"" encoding=""utf-8"" ")

        'Inserta el nodo PI
        DOM.insertBefore(NodoPI, DOM.documentElement)

        'Limpiamos!
        NodoPI = Nothing

        'Regresamos
        Return DOM

        Exit Function
ErrorCreateDOM:
        ErrorAdd("Error al crear el XML")
    End Function

    Sub CrearNodoComprobante(ByRef DNodos As clsNNodos)
        On Error GoTo ErrorCreaComp
        Dim DNodosComp As clsNNodos = New clsNNodos
        ' The namespace declarations are written first, then the caller's attributes in list
        ' order. With an empty list the error is recorded, but the root is still appended so later
        ' nodes have a parent.
        ComprobanteXML = m_xmlDOM.createElement("cfdi:Comprobante")
        'Agregamos los ATTS
        'PArametros implocal apra el complemento
        DNodosComp.Add("xmlns:xsi", "http://www.w3.org/2001/XMLSchema-instance")
        DNodosComp.Add("xmlns:implocal", "http://www.sat.gob.mx/implocal")
        DNodosComp.Add("xmlns:cfdi", URI_SAT)
        DNodosComp.Add("xsi:schemaLocation", "http://www.sat.gob.mx/cfd/3 http://www.sat.gob.mx/sitio_internet/cfd/3/cfdv32.xsd http://www.sat.gob.mx/implocal http://www.sat.gob.mx/sitio_internet/cfd/implocal/implocal.xsd")
        DNodosComp.Add("xmlns:iedu", "http://www.sat.gob.mx/iedu")
        CrearAtributos(ComprobanteXML, DNodosComp)

        ' UBoundNodos is the entry count, since index 0 is unused. So 0 means no attributes were
        ' supplied.
        If DNodos.UBoundNodos > 0 Then
            CrearAtributos(ComprobanteXML, DNodos)
        Else
            msgError = msgError & "|Error en Datos del Comprobante"
        End If
        m_xmlDOM.appendChild(ComprobanteXML)
        Exit Sub
ErrorCreaComp:
        ErrorAdd("Error en los Datos del Comprobante")
    End Sub

    ''' <summary>
    ''' Crea el nodo raíz como CrearNodoComprobante y le escribe la versión dada. Sin datos (Nothing)
    ''' se registra el error de datos del comprobante.
    ''' </summary>
    Sub CrearNodoComprobantexVersion(ByRef DNodos As clsNNodos, ByVal version As Double)
        CrearNodoComprobante(If(DNodos, New clsNNodos))
        CType(ComprobanteXML, IXMLDOMElement).setAttribute("version", version.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    Sub CrearNodoExtra(ByRef Nodos As clsArrayNodos)
        On Error GoTo ErrorCreaComp
        'Creamos un nodo
        Dim Nodo As IXMLDOMElement
        Dim DNodos As clsNNodos = New clsNNodos
        Dim i As Short

        ' Each position i pairs a node name with its attribute list. Nodes are appended to the
        ' root in list order.
        For i = 1 To Nodos.UBoundNodos
            Nodo = CrearNodo(Nodos.getnombrNodo(i))
            DNodos = Nodos.getNodos(i)
            CrearAtributos(Nodo, DNodos)
            ComprobanteXML.appendChild(Nodo)
            Nodo = Nothing
        Next
        Exit Sub
ErrorCreaComp:
        ErrorAdd("Error en los Datos del Nodo Complemento")
    End Sub

    Private Sub CrearAtributos(ByRef Nodo As IXMLDOMElement, ByRef DNodos As clsNNodos)
        'Crea los atributos de cada nodo dependiendo el cliente
        On Error GoTo ErrorCrAtt
        Dim i As Short
        ' A failing attribute is recorded and Resume Next carries on with the next one, so one bad
        ' key does not stop the rest.
        For i = 1 To DNodos.UBoundNodos
            Nodo.setAttribute(DNodos.getClave(i), ConvertXMLV(DNodos.getValor(i)))
        Next
        Exit Sub
ErrorCrAtt:
        ErrorAdd("Error en los datos de Atributos")
        Resume Next
    End Sub

    ''' <summary>
    ''' Only leading and trailing spaces are removed. Escaping of special characters is left to
    ''' MSXML.
    ''' </summary>
    Function ConvertXMLV(ByRef cad As String) As String
        Return Trim(cad)
    End Function

    Private Function SumarAtributos(ByRef DNodos As clsNNodos, ByRef Clave As String) As Double
        'Funcion que suma todos los atributos que tengan la clave que se les especifica
        'El resultado los pone con dos decimales si no el solo valor
        On Error GoTo ErrorSumaAtt
        Dim i As Short
        Dim d As Double
        d = 0
        ' Every entry whose key matches exactly is added, so duplicates add up. Val reads a period
        ' decimal and gives 0 for non-numeric text, e.g. "16.00" and "0.5" give 16.5.
        For i = 1 To DNodos.UBoundNodos
            If DNodos.getClave(i) = Clave Then
                d = d + Val(DNodos.getValor(i))
            End If
        Next
        ' Zero or negative sums become "0.00". The format keeps at most two decimals, e.g.
        ' 1234.567 gives "1234.57", and the string is converted back to Double on return. After an
        ' error the function returns 0.
        Return IIf(d > 0, Format(d, "####.##"), "0.00")

ErrorSumaAtt:
        ErrorAdd("Error en la suma de Atributos")
    End Function

    Sub CrearNodoEmisor(ByRef EmisorNodos As clsArrayNodos)
        On Error GoTo ErrorNodoEm
        Dim DNodos As clsNNodos = New clsNNodos
        'Checamos que esten los dos nodos datos del emisor y domicilio fiscal
        If 1 <= EmisorNodos.UBoundNodos Then
            Dim NodoEmisor As IXMLDOMElement = CrearNodo("cfdi:Emisor")
            DNodos = EmisorNodos.getNodos(1)
            CrearAtributos(NodoEmisor, DNodos)

            If 2 <= EmisorNodos.UBoundNodos Then
                Dim NodoDomicilio As IXMLDOMElement = CrearNodo("cfdi:DomicilioFiscal")
                DNodos = EmisorNodos.getNodos(2)
                CrearAtributos(NodoDomicilio, DNodos)
                NodoEmisor.appendChild(NodoDomicilio)
            Else
                msgError = msgError & "|Error en Datos del Domicilio Fiscal del Emisor"
            End If

            If 3 <= EmisorNodos.UBoundNodos Then
                Dim NodoExpedidoEn As IXMLDOMElement = CrearNodo("cfdi:ExpedidoEn")
                DNodos = EmisorNodos.getNodos(3)
                CrearAtributos(NodoExpedidoEn, DNodos)
                NodoEmisor.appendChild(NodoExpedidoEn)
            End If

            If 4 <= EmisorNodos.UBoundNodos Then
                DNodos = EmisorNodos.getNodos(4)
                If DNodos.UBoundNodos > 0 Then
                    Dim NodoRegimenFiscal As IXMLDOMElement = CrearNodo("cfdi:RegimenFiscal")
                    CrearAtributos(NodoRegimenFiscal, DNodos)
                    NodoEmisor.appendChild(NodoRegimenFiscal)
                End If
            End If

            'Anexamos a Comprobante
            ComprobanteXML.appendChild(NodoEmisor)
        Else
            msgError = msgError & "|Error en Datos del Emisor"
        End If

        Exit Sub
ErrorNodoEm:
        ErrorAdd("Error en los datos del Emisor")
    End Sub

    Sub CrearNodoReceptor(ByRef ReceptorNodos As clsArrayNodos)
        On Error GoTo ErrorNodoRec
        Dim DNodos As clsNNodos = New clsNNodos
        'Checamos que esten los nodos datos del receptor y domicilio
        If 1 <= ReceptorNodos.UBoundNodos Then
            Dim NodoReceptor As IXMLDOMElement = CrearNodo("cfdi:Receptor")
            DNodos = ReceptorNodos.getNodos(1)
            CrearAtributos(NodoReceptor, DNodos)

            If 2 <= ReceptorNodos.UBoundNodos Then
                Dim NodoDomicilio As IXMLDOMElement = CrearNodo("cfdi:Domicilio")
                DNodos = ReceptorNodos.getNodos(2)
                CrearAtributos(NodoDomicilio, DNodos)
                NodoReceptor.appendChild(NodoDomicilio)
            End If

            'Anexamos a Comprobante
            ComprobanteXML.appendChild(NodoReceptor)
        Else
            msgError = msgError & "|Error en Datos del Receptor"
        End If
        Exit Sub
ErrorNodoRec:
        ErrorAdd("Error en los datos del Receptor")
    End Sub

    Sub CrearNodoConceptos(ByRef ConceptosNodos As clsArrayNodos)
        'Crea el nodo de Conceptos con todos los Nodos CONCEPTO dentro
        On Error GoTo Err_nodoconceptos
        Dim NodoConcepto As IXMLDOMElement
        Dim NodoConceptos As IXMLDOMElement

        Dim DNodos As clsNNodos = New clsNNodos
        Dim i As Short

        NodoConceptos = CrearNodo("cfdi:Conceptos")
        ' With no items, Conceptos is not appended and an error is recorded.
        If ConceptosNodos.UBoundNodos > 0 Then
            For i = 1 To ConceptosNodos.UBoundNodos
                NodoConcepto = CrearNodo("cfdi:Concepto")
                DNodos = ConceptosNodos.getNodos(i)
                CrearAtributos(NodoConcepto, DNodos)
                NodoConceptos.appendChild(NodoConcepto)
                NodoConcepto = Nothing
            Next
            ComprobanteXML.appendChild(NodoConceptos)
        Else
            msgError = msgError & "|Error en Datos de Conceptos"
        End If
        Exit Sub
Err_nodoconceptos:
        ErrorAdd("Error en los datos de los Conceptos")
    End Sub

    Sub CrearNodoImpuestos(ByRef ImpuestosNodos As clsArrayNodos)
        'Crea el nodo de Impuestos con los Traslados y Retenciones
        On Error GoTo Err_NImpuestos
        Dim DNodos As clsNNodos = New clsNNodos
        Dim i As Short
        Dim NodoImpuestos As IXMLDOMElement = CrearNodo("cfdi:Impuestos")
        Dim NodoRetencion As IXMLDOMElement
        Dim NodoRetenciones As IXMLDOMElement
        Dim NodoTraslado As IXMLDOMElement
        Dim NodoTraslados As IXMLDOMElement = CrearNodo("cfdi:Traslados")
        NodoRetenciones = CrearNodo("cfdi:Retenciones")

        Dim impT As Double
        Dim impR As Double
        impT = 0
        impR = 0
        'La suma de los traslados se hace al principio porque hay
        'ordenes de compra que solo piden el nodo de Retenciones
        'y no traen Traslado y no imprimen el total de los traslados
        'Sin embargo solo se usa para validar si se imprime el nodo retenciones
        '(ya que no se encontro la forma de crear todos los elementos del nodo en Addenda)
        For i = 1 To ImpuestosNodos.UBoundNodos
            ' Names are matched with or without the cfdi: prefix, and entries with any other name are ignored.
            If Replace(ImpuestosNodos.getnombrNodo(i), "cfdi:", "") = "Traslado" Then
                NodoTraslado = CrearNodo("cfdi:Traslado")
                DNodos = ImpuestosNodos.getNodos(i)
                CrearAtributos(NodoTraslado, DNodos)
                NodoTraslados.appendChild(NodoTraslado)
                NodoTraslado = Nothing
                impT = impT + SumarAtributos(DNodos, "importe")
            ElseIf Replace(ImpuestosNodos.getnombrNodo(i), "cfdi:", "") = "Retencion" Then
                NodoRetencion = CrearNodo("cfdi:Retencion")
                DNodos = ImpuestosNodos.getNodos(i)
                CrearAtributos(NodoRetencion, DNodos)
                NodoRetenciones.appendChild(NodoRetencion)
                NodoRetencion = Nothing
                impR = impR + SumarAtributos(DNodos, "importe")
            End If
        Next
        ' Retenciones and its total appear only when retained taxes sum above zero.
        If impR > 0 Then
            NodoImpuestos.setAttribute("totalImpuestosRetenidos", impR)
            NodoImpuestos.appendChild(NodoRetenciones)
        End If

        'Crea nodo de toTraslado solo para Mexico

        If impT > 0 Or (impT = 0 And getValorXML(ComprobanteXML, "cfdi:Receptor", "rfc") <> "XEXX010101000" And getValorXML(ComprobanteXML, "cfdi:Receptor", "rfc") <> "XAXX010101000") Then
            NodoImpuestos.setAttribute("totalImpuestosTrasladados", impT)
            ' The zero retained total is written only together with Traslados.
            If impR = 0 Then
                NodoImpuestos.setAttribute("totalImpuestosRetenidos", "0.0")
            End If
            NodoImpuestos.appendChild(NodoTraslados)
        End If
        ' Impuestos is left out entirely when neither branch above wrote anything.
        If impT > 0 Or (impT = 0 And getValorXML(ComprobanteXML, "cfdi:Receptor", "rfc") <> "XEXX010101000" And getValorXML(ComprobanteXML, "cfdi:Receptor", "rfc") <> "XAXX010101000") Or impR > 0 Then
            ComprobanteXML.appendChild(NodoImpuestos)
        End If

        ' The complement is always added here, right after Impuestos, so calling
        ' CrearNodoComplementos separately would add a second one.
        CrearNodoComplementos()
        Exit Sub
Err_NImpuestos:
        ErrorAdd("Error en los datos de Impuestos")
    End Sub

    Sub CrearNodoAddenda(ByRef Orden As String)
        On Error GoTo Err_NAddenda
        Dim NodoAddenda As IXMLDOMElement
        Dim NodoNumeroDeAddenda As IXMLDOMElement
        Dim DNodos As clsNNodos = New clsNNodos
        'NODO ADDENDA
        NodoAddenda = CrearNodo("cfdi:Addenda")
        ' DNodos is still empty here, so Addenda gets no attributes.
        CrearAtributos(NodoAddenda, DNodos)

        'NODO NUMERO DE ADDENDA CON SUS ATRIBUTOS
        NodoNumeroDeAddenda = CrearNodoFact("fact:numerodeaddenda")
        DNodos.Add("texto_observaciones", "ACO1311")
        DNodos.Add("nombreaddenda", "Observaciones")

        CrearAtributos(NodoNumeroDeAddenda, DNodos)

        'INSERTAR NODO NUMERODEADDENDA EN ADDENDA
        NodoAddenda.appendChild(NodoNumeroDeAddenda)

        ' INSERTAR NODO ADDENDA EN COMPROBANTE()
        ComprobanteXML.appendChild(NodoAddenda)

        Exit Sub
Err_NAddenda:
        ErrorAdd("Error en los datos de Addenda")
    End Sub

    Sub CrearNodoComplementos()
        'Crea el nodo de Complemento con el nodo de Impuestos Locales dentro
        On Error GoTo Err_NComplemento
        Dim NodoComplemento As IXMLDOMElement
        Dim NodoImpuestosLocales As IXMLDOMElement
        Dim DNodos As clsNNodos = New clsNNodos

        'Complemento
        NodoComplemento = CrearNodo("cfdi:Complemento")

        'Nodo Impuestos Locales
        NodoImpuestosLocales = CrearNodoImpLocal("implocal:ImpuestosLocales")
        ' These are fixed values: the local-tax complement always reports zero totals, whatever
        ' CrearNodoImpuestos computed.
        DNodos.Add("version", "1.0")
        DNodos.Add("TotaldeRetenciones", "0")
        DNodos.Add("TotaldeTraslados", "0.000000")

        'Atributos de cada nodo

        CrearAtributos(NodoImpuestosLocales, DNodos)

        'Anexar a comprobante
        NodoComplemento.appendChild(NodoImpuestosLocales)

        ComprobanteXML.appendChild(NodoComplemento)
        NodoImpuestosLocales = Nothing
        Exit Sub
Err_NComplemento:
        ErrorAdd("Error en los datos de los Complementos")
    End Sub

    Private Function CrearNodoImpLocal(ByVal nombre As String) As IXMLDOMNode
        CrearNodoImpLocal = m_xmlDOM.createNode(tagDOMNodeType.NODE_ELEMENT, nombre, "http://www.sat.gob.mx/implocal")
    End Function

    Private Function CrearNodoFact(ByVal nombre As String) As IXMLDOMNode
        CrearNodoFact = m_xmlDOM.createNode(tagDOMNodeType.NODE_ELEMENT, nombre, "http://galrenia.com/namespaces/factaddenda")
    End Function

    'Sella el CFD
    Sub SellarCFD(ByRef RutaCert As String, ByRef ClaveSAT As String, ByRef rutaXSLT As String, ByRef noCertificado As String, ByRef certificado As String, Optional ByRef RutaKey As String = "")
        On Error GoTo ErrorSellar
        ' Sealing is skipped once any error has been recorded. The saved file then carries the
        ' error node instead of a seal.
        If msgError = "" Then
            Sellar(ComprobanteXML, RutaCert, ClaveSAT, rutaXSLT, RutaKey)
        End If
        Exit Sub
ErrorSellar:
        ErrorAdd("Error al Sellar el Documento")
    End Sub

    Private Sub Sellar(ByRef NodoComprobante As MSXML2.IXMLDOMElement, ByRef RutaCert As String, ByRef ClaveSAT As String, ByRef rutaXSLT As String, Optional ByRef RutaKey As String = "")
        'Sobrecarga de Sellar y actualiza el archivos siempre y cuando se genere correctamente el sello
        On Error GoTo ErrorSellar
        Dim oCertificado As SelloDigital.clsSelloDigital
        Dim cadenao As String
        oCertificado = New SelloDigital.clsSelloDigital
        ' The original string is taken before noCertificado, certificado and sello are set. Moving
        ' those calls above this line would change the signed text.
        cadenao = oCertificado.GenerarCadenaOriginal(NodoComprobante.xml, rutaXSLT)
        If Trim(RutaKey) = "" Then
            ' Example: "C:\sat\emisor.cer" becomes "C:\sat\emisor.key". Replace is case-sensitive
            ' and replaces every occurrence. Because RutaKey is ByRef, the caller's variable
            ' receives the derived path.
            RutaKey = Replace(RutaCert, ".cer", ".key")
        End If

        NodoComprobante.setAttribute("noCertificado", oCertificado.ObtenerSerieCert(RutaCert, ClaveSAT))

        NodoComprobante.setAttribute("certificado", oCertificado.ObtenerCertificado(RutaCert))

        NodoComprobante.setAttribute("sello", oCertificado.Sellar(RutaKey, ClaveSAT, cadenao))

        Exit Sub
ErrorSellar:
        ErrorAdd("Error al Generar los Datos del Sello:" & Err.Description)
    End Sub

    'Creamos Nodos
    Private Function CrearNodo(ByVal nombre As String) As IXMLDOMNode
        ' Every element, including the Error node, is created in the SAT namespace.
        CrearNodo = m_xmlDOM.createNode(tagDOMNodeType.NODE_ELEMENT, nombre, URI_SAT)
    End Function

    'Guardar y traer XML
    Function GuardarXML(ByRef RutaXML As String) As String
        'Se agrego el campo hora a fecha

        'Guarda el XML y marca Errores dentro del CFDS
        On Error GoTo ErrorSave
        Dim NodoError As IXMLDOMElement
        Dim DNodos As clsNNodos
        ' Returns "OK" when no errors were recorded, otherwise the pipe-separated message list. An
        ' empty RutaXML skips writing but still returns the result.
        If msgError = "" Then
            If RutaXML <> "" Then
                m_xmlDOM.save(RutaXML)
            End If
            GuardarXML = "OK"
        Else
            'Creamos de nuevo el documento
            m_xmlDOM = CrearDOM

            'Creamos el nodo de Error
            NodoError = CrearNodo("Error")

            'Creamos el nodo de datos para mostrar las fecha de Error en el comprobante
            DNodos = New clsNNodos
            ' The partial tree was discarded, so the new root holds only the namespaces and this
            ' timestamp in 24-hour yyyy-MM-ddTHH:mm:ss form.
            DNodos.Add("Fecha", Format(Now(), "yyyy-MM-ddTHH:mm:ss"))
            ' msgError is not cleared. This one-entry list passes the emptiness check, so no
            ' further message is added.
            CrearNodoComprobante(DNodos)

            'Insertamos los Atributos para anexar el error
            NodoError.setAttribute("Descripcion", msgError)

            ComprobanteXML.appendChild(NodoError)
            If RutaXML <> "" Then
                m_xmlDOM.save(RutaXML)
            End If
            GuardarXML = msgError
        End If
        Exit Function
ErrorSave:
        ' A save failure shows a message box and returns Nothing instead of recording the error.
        MsgBox("Error Al guardar el Documento")
    End Function

    ''' <summary>
    ''' documentElement.xml leaves out the declaration, so it is prepended with a single carriage
    ''' return. Character references escaped by the serializer are restored, e.g. "&amp;amp;#243;"
    ''' becomes "&amp;#243;".
    ''' </summary>
    Function getXML() As String
        'Regresa EL CFD como una cadena
        getXML = "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCr & Replace(m_xmlDOM.documentElement.xml, "&amp;#", "&#")
    End Function

    'Retorna Errores
    Private Sub ErrorAdd(ByRef cad As String)
        ' Messages are joined with "|", e.g. "A" then "B" gives "A|B". The direct appends
        ' elsewhere always add a leading "|", so msgError may start with one.
        If Len(msgError) = 0 Then
            msgError = cad
        Else
            msgError = msgError & "|" & cad
        End If
    End Sub

    'Busca un nodo y regresa el valor de un atributo.
    Private Function getValorXML(ByRef XML_Node As IXMLDOMNode, ByRef nodoName As String, ByRef Attrib As String) As String
        On Error GoTo ErrorValorXML
        Dim r As Integer
        Dim childNodes As IXMLDOMNodeList
        Dim i As Integer
        Dim A As String
        ' The search is depth-first, parent before children, and returns the first non-blank
        ' trimmed value. A matching node whose attribute is missing or blank does not stop the
        ' search. Returns an empty string when nothing matches or on error.
        If XML_Node.nodeName = nodoName Then
            For i = 0 To XML_Node.attributes.length - 1
                If Attrib = XML_Node.attributes.item(i).nodeName Then
                    A = Trim(XML_Node.attributes.item(i).nodeValue)
                    Exit For
                End If
            Next
            If A <> "" Then
                getValorXML = Trim(A)
                Exit Function
            End If
        End If
        childNodes = XML_Node.childNodes
        For r = 0 To childNodes.length - 1
            A = getValorXML(childNodes.item(r), nodoName, Attrib)
            If A <> "" Then
                getValorXML = A
                Exit Function
            End If
        Next
        Exit Function
ErrorValorXML:
        MsgBox(Err.Description)
    End Function
End Class
