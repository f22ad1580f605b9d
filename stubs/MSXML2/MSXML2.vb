' Sustituto de MSXML 6.0 y 4.0 (COM MSXML2) sobre System.Xml, con los miembros que usan SelladoPAC (clsGenerarXML y
' modGeneral.GetCadenaOriginal) y FacturacionXML a través de SelladoPAC. Como MSXML, un elemento creado con createElement y
' prefijo toma su espacio de nombres del atributo xmlns:prefijo que se le pone después.
Imports System.IO
Imports System.Linq
Imports System.Xml.Xsl

Namespace MSXML2

    Public Enum tagDOMNodeType
        NODE_ELEMENT = 1
        NODE_ATTRIBUTE = 2
        NODE_TEXT = 3
        NODE_PROCESSING_INSTRUCTION = 7
    End Enum

    Public Interface IXMLDOMNode
        ReadOnly Property nodeName() As String
        ReadOnly Property nodeValue() As Object
        ReadOnly Property attributes() As IXMLDOMNamedNodeMap
        ReadOnly Property childNodes() As IXMLDOMNodeList
        ReadOnly Property xml() As String
        Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMElement
        Inherits IXMLDOMNode
        Sub setAttribute(ByVal name As String, ByVal value As Object)
    End Interface

    Public Interface IXMLDOMNodeList
        ReadOnly Property length() As Integer
        Function item(ByVal index As Integer) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMNamedNodeMap
        ReadOnly Property length() As Integer
        Function item(ByVal index As Integer) As IXMLDOMNode
    End Interface

    Public Interface IXMLDOMParseError
        ReadOnly Property errorCode() As Integer
        ReadOnly Property reason() As String
    End Interface

    ''' <summary>Un nodo de System.Xml visto como nodo de MSXML.</summary>
    Friend Class Nodo
        Implements IXMLDOMElement, IXMLDOMNodeList, IXMLDOMNamedNodeMap

        Friend Interno As XmlNode
        Private ReadOnly _lista As IList

        Friend Sub New(ByVal interno As XmlNode)
            Me.Interno = interno
        End Sub

        Private Sub New(ByVal lista As IList)
            _lista = lista
        End Sub

        Friend Shared Function De(ByVal n As XmlNode) As Nodo
            Return If(n Is Nothing, Nothing, New Nodo(n))
        End Function

        Public ReadOnly Property nodeName() As String Implements IXMLDOMNode.nodeName
            Get
                Return Interno.Name
            End Get
        End Property

        Public ReadOnly Property nodeValue() As Object Implements IXMLDOMNode.nodeValue
            Get
                Return Interno.Value
            End Get
        End Property

        Public ReadOnly Property attributes() As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
            Get
                Dim lista As New ArrayList()
                If Interno.Attributes IsNot Nothing Then lista.AddRange(Interno.Attributes)
                Return New Nodo(lista)
            End Get
        End Property

        Public ReadOnly Property childNodes() As IXMLDOMNodeList Implements IXMLDOMNode.childNodes
            Get
                ' Returns a copy taken now, unlike MSXML's live list, so nodes appended later do
                ' not appear in it.
                Return New Nodo(Interno.ChildNodes.Cast(Of XmlNode)().ToArray())
            End Get
        End Property

        Public ReadOnly Property xml() As String Implements IXMLDOMNode.xml
            Get
                Return Interno.OuterXml
            End Get
        End Property

        Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.appendChild
            Interno.AppendChild(CType(newChild, Nodo).Interno)
            Return newChild
        End Function

        Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
            Dim e As XmlElement = CType(Interno, XmlElement)
            Dim texto As String = Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
            Dim dos As Integer = name.IndexOf(":"c)
            If dos < 0 Then
                e.SetAttribute(name, texto)
            ElseIf name.StartsWith("xmlns:") Then
                e.SetAttribute(name, texto)
                If e.Prefix = name.Substring(6) AndAlso e.NamespaceURI = "" Then Reubicar(e, texto)
            Else
                Dim prefijo As String = name.Substring(0, dos)
                Dim espacio As String = e.GetNamespaceOfPrefix(prefijo)
                Dim atributo As XmlAttribute = e.OwnerDocument.CreateAttribute(prefijo, name.Substring(dos + 1), espacio)
                atributo.Value = texto
                e.SetAttributeNode(atributo)
            End If
        End Sub

        ' Pone el elemento en el espacio de nombres que su prefijo acaba de recibir.
        Private Sub Reubicar(ByVal e As XmlElement, ByVal espacio As String)
            Dim nuevo As XmlElement = e.OwnerDocument.CreateElement(e.Prefix, e.LocalName, espacio)
            For Each a As XmlAttribute In e.Attributes
                nuevo.SetAttributeNode(CType(a.Clone(), XmlAttribute))
            Next
            For Each hijo As XmlNode In e.ChildNodes.Cast(Of XmlNode)().ToArray()
                nuevo.AppendChild(hijo)
            Next
            If e.ParentNode IsNot Nothing Then e.ParentNode.ReplaceChild(nuevo, e)
            Interno = nuevo
        End Sub

        Private ReadOnly Property Cuantos() As Integer Implements IXMLDOMNodeList.length, IXMLDOMNamedNodeMap.length
            Get
                Return _lista.Count
            End Get
        End Property

        Private Function Elemento(ByVal index As Integer) As IXMLDOMNode Implements IXMLDOMNodeList.item, IXMLDOMNamedNodeMap.item
            Return New Nodo(CType(_lista(index), XmlNode))
        End Function
    End Class

    Friend Class ErrorDeCarga
        Implements IXMLDOMParseError
        Friend Codigo As Integer
        Friend Motivo As String = ""

        Public ReadOnly Property errorCode() As Integer Implements IXMLDOMParseError.errorCode
            Get
                Return Codigo
            End Get
        End Property

        Public ReadOnly Property reason() As String Implements IXMLDOMParseError.reason
            Get
                Return Motivo
            End Get
        End Property
    End Class

    ''' <summary>El documento de MSXML 6.0.</summary>
    Public Class DOMDocument60
        Friend Documento As New XmlDocument()
        Private _error As New ErrorDeCarga()
        ''' <summary>
        ''' async and validateOnParse are only stored. Loading is always synchronous and never
        ''' validates, whatever they hold.
        ''' </summary>
        Public async As Boolean = True
        Public validateOnParse As Boolean = True
        Public resolveExternals As Boolean = False

        Public Function createProcessingInstruction(ByVal target As String, ByVal data As String) As IXMLDOMNode
            If target = "xml" Then
                ' Only a utf-8 encoding is carried over. Any other encoding or standalone value in
                ' data is dropped and the version is always 1.0, unlike MSXML, which keeps data as
                ' written.
                Dim encoding As String = If(data.Contains("utf-8"), "utf-8", Nothing)
                Return New Nodo(Documento.CreateXmlDeclaration("1.0", encoding, Nothing))
            End If
            Return New Nodo(Documento.CreateProcessingInstruction(target, data))
        End Function

        Public Function insertBefore(ByVal newChild As IXMLDOMNode, ByVal refChild As Object) As IXMLDOMNode
            Dim referencia As XmlNode = If(refChild Is Nothing, Nothing, CType(refChild, Nodo).Interno)
            Documento.InsertBefore(CType(newChild, Nodo).Interno, referencia)
            Return newChild
        End Function

        Public ReadOnly Property documentElement() As IXMLDOMElement
            Get
                Return Nodo.De(Documento.DocumentElement)
            End Get
        End Property

        Public Function createElement(ByVal tagName As String) As IXMLDOMElement
            Dim dos As Integer = tagName.IndexOf(":"c)
            If dos < 0 Then Return New Nodo(Documento.CreateElement(tagName))
            Return New Nodo(Documento.CreateElement(tagName.Substring(0, dos), tagName.Substring(dos + 1), ""))
        End Function

        Public Function createNode(ByVal type As Object, ByVal name As String, ByVal namespaceURI As String) As IXMLDOMNode
            ' The node type is ignored and an element is always created, unlike MSXML, which
            ' builds the kind of node the type names.
            Return New Nodo(Documento.CreateElement(name, namespaceURI))
        End Function

        Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
            Documento.AppendChild(CType(newChild, Nodo).Interno)
            Return newChild
        End Function

        Public Sub save(ByVal destination As Object)
            ' Only a file path string is accepted, unlike MSXML, which can also save to a stream
            ' or to another document.
            Documento.Save(CStr(destination))
        End Sub

        Public ReadOnly Property xml() As String
            Get
                Return Documento.OuterXml
            End Get
        End Property

        Public ReadOnly Property parseError() As IXMLDOMParseError
            Get
                Return _error
            End Get
        End Property

        Public Function load(ByVal xmlSource As Object) As Boolean
            ' xmlSource must be a path or URL string, while MSXML also takes a stream or another
            ' document.
            Return Cargar(Sub() Documento.Load(CStr(xmlSource)))
        End Function

        Public Function loadXML(ByVal bstrXML As String) As Boolean
            Return Cargar(Sub() Documento.LoadXml(bstrXML))
        End Function

        Private Function Cargar(ByVal accion As Action) As Boolean
            _error = New ErrorDeCarga()
            Documento = New XmlDocument()
            Try
                accion()
                Return True
            Catch ex As Exception
                ' Every failure gives code -1 with the exception message, unlike MSXML, which
                ' reports a specific error code for each kind of failure.
                _error.Codigo = -1
                _error.Motivo = ex.Message
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Does nothing, unlike MSXML, where this sets parser and selection options. Every name and
        ''' value is ignored.
        ''' </summary>
        Public Sub setProperty(ByVal name As String, ByVal value As Object)
        End Sub
    End Class

    Public Class DOMDocument60Class
        Inherits DOMDocument60
    End Class

    Public Class DOMDocument40
        Inherits DOMDocument60
    End Class

    Public Class FreeThreadedDOMDocument40
        Inherits DOMDocument60
    End Class

    Public Interface IXSLProcessor
        WriteOnly Property input() As Object
        Function transform() As Boolean
        ReadOnly Property output() As Object
    End Interface

    Public Class XSLTemplate40
        Private _hoja As DOMDocument60

        Public WriteOnly Property stylesheet() As Object
            Set(ByVal value As Object)
                _hoja = CType(value, DOMDocument60)
            End Set
        End Property

        Public Function createProcessor() As IXSLProcessor
            Dim xslt As New XslCompiledTransform()
            xslt.Load(_hoja.Documento)
            Return New Procesador(xslt)
        End Function
    End Class

    Friend Class Procesador
        Implements IXSLProcessor
        Private ReadOnly _xslt As XslCompiledTransform
        Private _entrada As DOMDocument60
        Private _salida As String

        Friend Sub New(ByVal xslt As XslCompiledTransform)
            _xslt = xslt
        End Sub

        Public WriteOnly Property input() As Object Implements IXSLProcessor.input
            Set(ByVal value As Object)
                _entrada = CType(value, DOMDocument60)
            End Set
        End Property

        Public Function transform() As Boolean Implements IXSLProcessor.transform
            Dim salida As New StringWriter()
            _xslt.Transform(_entrada.Documento, Nothing, salida)
            _salida = salida.ToString()
            Return True
        End Function

        Public ReadOnly Property output() As Object Implements IXSLProcessor.output
            Get
                Return _salida
            End Get
        End Property
    End Class

End Namespace
