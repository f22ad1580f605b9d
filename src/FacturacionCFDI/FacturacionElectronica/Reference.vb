' Provides a SOAP client for a remote web service and the document type that its generarCFDI
' operation takes. Each remote operation has a blocking method and two Async overloads. The
' blocking method calls Invoke and casts the first returned value. The Async overloads call
' InvokeAsync, and a private callback later raises the matching Completed event. ComprobanteWSCFDI
' is the XML-serialized payload for generarCFDI, and its public properties decide what is sent.
' The Url and UseDefaultCredentials properties share one flag, which decides whether moving away
' from a local endpoint turns default credentials off.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FacturacionElectronica
    
    ''' <summary>
    ''' Every call goes through SoapHttpClientProtocol, which serializes arguments with
    ''' XmlSerializer, posts them over HTTP to Url and deserializes the reply. A SOAP fault from the
    ''' server is thrown as a SoapException by the blocking methods and is reported through Error on
    ''' the completed event args for async calls.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SelloDigitalCFDISoapBinding", [Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Public Class SelloDigitalCFDIService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the callback delegate handed to InvokeAsync for generarCFDI. It is created on the
        ''' first async call and reused afterwards, and each of the six fields below does the same
        ''' for its own operation.
        ''' </summary>
        Private generarCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getXMLCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getXMLFileCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private cancelarFacturaCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private verificaCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getXmlPoolOperationCompleted As System.Threading.SendOrPostCallback
        
        Private getFoliosRestantesCFDIOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False means the credential setting is still implicit. Only in that state may the Url
        ''' setter reset UseDefaultCredentials when the endpoint moves from local to non-local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowed setter below rather than writing the base
            ' property directly.
            Me.Url = My.MySettings.Default.FacturacionElectronicaNueva_FacturacionElectronica_SelloDigitalCFDIService
            ' A settings URL on localhost with a port of 1024 or more, such as port 8080, counts
            ' as local and gets default credentials. Any other URL leaves the base default alone
            ' but marks the setting as explicit, so later Url changes never flip it.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the previous line, because the shadowed UseDefaultCredentials
                ' setter always sets the flag to true. Clearing it here marks the credentials as
                ' implicit, so a later move to a non-local Url can switch them back off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that every assignment, including the constructor's, passes the
        ''' credential check before the base value changes.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Resets credentials only when all three conditions hold: the current URL is
                ' local, nobody chose credentials explicitly, and the new URL is not local.
                ' Example: after construction with a localhost URL on port 8080, setting a remote
                ' URL on port 443 turns default credentials off. If the caller had set
                ' UseDefaultCredentials first, the value is kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes MyBase directly so the flag stays false. Going through
                    ' Me.UseDefaultCredentials would mark the choice as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned after the check because the check reads the old URL from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, makes the choice explicit, and after
                ' that the Url setter never changes it.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised from the matching On...OperationCompleted callback when an async generarCFDI call
        ''' finishes. The six events below work the same way for their operations.
        ''' </summary>
        Public Event generarCFDICompleted As generarCFDICompletedEventHandler
        
        Public Event getXMLCFDICompleted As getXMLCFDICompletedEventHandler
        
        Public Event getXMLFileCFDICompleted As getXMLFileCFDICompletedEventHandler
        
        Public Event cancelarFacturaCFDICompleted As cancelarFacturaCFDICompletedEventHandler
        
        Public Event verificaCFDICompleted As verificaCFDICompletedEventHandler
        
        Public Event getXmlPoolCompleted As getXmlPoolCompletedEventHandler
        
        Public Event getFoliosRestantesCFDICompleted As getFoliosRestantesCFDICompletedEventHandler
        
        ''' <summary>
        ''' Document/literal wrapped style: the arguments are written as child elements of a wrapper
        ''' named after the method in the request namespace. The result is read from the element
        ''' named generarCFDIReturn, and the empty first argument means no explicit SOAPAction value
        ''' is given.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function generarCFDI(ByVal cws As ComprobanteWSCFDI, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("generarCFDIReturn")> String
            ' Invoke finds this method by name, blocks until the reply arrives and returns the
            ' decoded values in order, so index 0 holds the return element. The cws argument is
            ' serialized using ComprobanteWSCFDI's XML attributes.
            Dim results() As Object = Me.Invoke("generarCFDI", New Object() {cws, codigo})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub generarCFDIAsync(ByVal cws As ComprobanteWSCFDI, ByVal codigo As String)
            Me.generarCFDIAsync(cws, codigo, Nothing)
        End Sub
        
        ''' <summary>
        ''' The userState object is handed back in the completed args so a handler can tell
        ''' concurrent calls apart, and CancelAsync uses it to pick the call to stop. The
        ''' two-parameter overload above passes Nothing.
        ''' </summary>
        Public Overloads Sub generarCFDIAsync(ByVal cws As ComprobanteWSCFDI, ByVal codigo As String, ByVal userState As Object)
            ' Builds the delegate lazily and caches it in the field, so all async generarCFDI
            ' calls share one callback instance.
            If (Me.generarCFDIOperationCompleted Is Nothing) Then
                Me.generarCFDIOperationCompleted = AddressOf Me.OngenerarCFDIOperationCompleted
            End If
            ' Returns at once. When the reply arrives, the base class posts
            ' OngenerarCFDIOperationCompleted through the synchronization context that was current
            ' when this method ran, so in a forms app the event fires on the UI thread.
            Me.InvokeAsync("generarCFDI", New Object() {cws, codigo}, Me.generarCFDIOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs once for each finished async call, including failed and cancelled ones; arg is the
        ''' InvokeCompletedEventArgs supplied by the base class.
        ''' </summary>
        Private Sub OngenerarCFDIOperationCompleted(ByVal arg As Object)
            ' generarCFDICompletedEvent is the backing field Visual Basic declares for the event.
            ' With no handler attached, the outcome is dropped without error.
            If (Not (Me.generarCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed to the typed args. A fault or
                ' network failure arrives in Error rather than being thrown here.
                RaiseEvent generarCFDICompleted(Me, New generarCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Works like generarCFDI but sends three strings. In wrapped style the request element
        ''' names come from the parameter names serie, folio and codigo, so renaming a parameter
        ''' changes the XML that is sent.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getXMLCFDI(ByVal serie As String, ByVal folio As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("getXMLCFDIReturn")> String
            Dim results() As Object = Me.Invoke("getXMLCFDI", New Object() {serie, folio, codigo})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getXMLCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String)
            Me.getXMLCFDIAsync(serie, folio, codigo, Nothing)
        End Sub
        
        Public Overloads Sub getXMLCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.getXMLCFDIOperationCompleted Is Nothing) Then
                Me.getXMLCFDIOperationCompleted = AddressOf Me.OngetXMLCFDIOperationCompleted
            End If
            ' The argument array order must match the parameter order of getXMLCFDI, because
            ' Invoke maps values to elements by position.
            Me.InvokeAsync("getXMLCFDI", New Object() {serie, folio, codigo}, Me.getXMLCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OngetXMLCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.getXMLCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getXMLCFDICompleted(Me, New getXMLCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The request has the same shape as getXMLCFDI; only the operation name and the reply
        ''' element getXMLFileCFDIReturn differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getXMLFileCFDI(ByVal serie As String, ByVal folio As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("getXMLFileCFDIReturn")> String
            Dim results() As Object = Me.Invoke("getXMLFileCFDI", New Object() {serie, folio, codigo})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getXMLFileCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String)
            Me.getXMLFileCFDIAsync(serie, folio, codigo, Nothing)
        End Sub
        
        Public Overloads Sub getXMLFileCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.getXMLFileCFDIOperationCompleted Is Nothing) Then
                Me.getXMLFileCFDIOperationCompleted = AddressOf Me.OngetXMLFileCFDIOperationCompleted
            End If
            Me.InvokeAsync("getXMLFileCFDI", New Object() {serie, folio, codigo}, Me.getXMLFileCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OngetXMLFileCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.getXMLFileCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getXMLFileCFDICompleted(Me, New getXMLFileCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike the string operations, the reply is declared as Integer. XmlSerializer therefore
        ''' parses the reply element as a number during Invoke, and a non-numeric reply fails there
        ''' rather than at the CType.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function cancelarFacturaCFDI(ByVal serie As String, ByVal folio As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("cancelarFacturaCFDIReturn")> Integer
            Dim results() As Object = Me.Invoke("cancelarFacturaCFDI", New Object() {serie, folio, codigo})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub cancelarFacturaCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String)
            Me.cancelarFacturaCFDIAsync(serie, folio, codigo, Nothing)
        End Sub
        
        Public Overloads Sub cancelarFacturaCFDIAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.cancelarFacturaCFDIOperationCompleted Is Nothing) Then
                Me.cancelarFacturaCFDIOperationCompleted = AddressOf Me.OncancelarFacturaCFDIOperationCompleted
            End If
            ' Follows the same cached-callback pattern; the Integer result reaches handlers
            ' through cancelarFacturaCFDICompletedEventArgs.
            Me.InvokeAsync("cancelarFacturaCFDI", New Object() {serie, folio, codigo}, Me.cancelarFacturaCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OncancelarFacturaCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.cancelarFacturaCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cancelarFacturaCFDICompleted(Me, New cancelarFacturaCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only two elements, uuid and codigo, and reads an Integer from verificaCFDIReturn.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function verificaCFDI(ByVal uuid As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("verificaCFDIReturn")> Integer
            Dim results() As Object = Me.Invoke("verificaCFDI", New Object() {uuid, codigo})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub verificaCFDIAsync(ByVal uuid As String, ByVal codigo As String)
            Me.verificaCFDIAsync(uuid, codigo, Nothing)
        End Sub
        
        Public Overloads Sub verificaCFDIAsync(ByVal uuid As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.verificaCFDIOperationCompleted Is Nothing) Then
                Me.verificaCFDIOperationCompleted = AddressOf Me.OnverificaCFDIOperationCompleted
            End If
            Me.InvokeAsync("verificaCFDI", New Object() {uuid, codigo}, Me.verificaCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OnverificaCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.verificaCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent verificaCFDICompleted(Me, New verificaCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes the same three arguments as getXMLCFDI and reads a string from getXmlPoolReturn.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getXmlPool(ByVal serie As String, ByVal folio As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("getXmlPoolReturn")> String
            Dim results() As Object = Me.Invoke("getXmlPool", New Object() {serie, folio, codigo})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub getXmlPoolAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String)
            Me.getXmlPoolAsync(serie, folio, codigo, Nothing)
        End Sub
        
        Public Overloads Sub getXmlPoolAsync(ByVal serie As String, ByVal folio As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.getXmlPoolOperationCompleted Is Nothing) Then
                Me.getXmlPoolOperationCompleted = AddressOf Me.OngetXmlPoolOperationCompleted
            End If
            Me.InvokeAsync("getXmlPool", New Object() {serie, folio, codigo}, Me.getXmlPoolOperationCompleted, userState)
        End Sub
        
        Private Sub OngetXmlPoolOperationCompleted(ByVal arg As Object)
            If (Not (Me.getXmlPoolCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getXmlPoolCompleted(Me, New getXmlPoolCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends serie and codigo without a folio and reads an Integer from
        ''' getFoliosRestantesCFDIReturn.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", RequestNamespace:="http://ws.cfdi.telvonia.com", ResponseNamespace:="http://ws.cfdi.telvonia"& _ 
            ".com", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function getFoliosRestantesCFDI(ByVal serie As String, ByVal codigo As String) As <System.Xml.Serialization.XmlElementAttribute("getFoliosRestantesCFDIReturn")> Integer
            Dim results() As Object = Me.Invoke("getFoliosRestantesCFDI", New Object() {serie, codigo})
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub getFoliosRestantesCFDIAsync(ByVal serie As String, ByVal codigo As String)
            Me.getFoliosRestantesCFDIAsync(serie, codigo, Nothing)
        End Sub
        
        Public Overloads Sub getFoliosRestantesCFDIAsync(ByVal serie As String, ByVal codigo As String, ByVal userState As Object)
            If (Me.getFoliosRestantesCFDIOperationCompleted Is Nothing) Then
                Me.getFoliosRestantesCFDIOperationCompleted = AddressOf Me.OngetFoliosRestantesCFDIOperationCompleted
            End If
            ' The last of the seven async entry points; like the others it reuses its cached
            ' callback field and passes userState through unchanged.
            Me.InvokeAsync("getFoliosRestantesCFDI", New Object() {serie, codigo}, Me.getFoliosRestantesCFDIOperationCompleted, userState)
        End Sub
        
        Private Sub OngetFoliosRestantesCFDIOperationCompleted(ByVal arg As Object)
            If (Not (Me.getFoliosRestantesCFDICompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getFoliosRestantesCFDICompleted(Me, New getFoliosRestantesCFDICompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Only forwards to the base class. The userState given here must be the same object that
        ''' was passed to the Async overload whose call should stop.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats a URL as local only when its host name is localhost, ignoring case, and its port
        ''' is 1024 or higher. A localhost URL on port 8080 gives true, the same host on the default
        ''' port 80 gives false, and a numeric loopback address gives false because only the host
        ''' name is compared.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the String.Empty instance return false before any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' New Uri throws UriFormatException for text that is not an absolute URI. A relative
            ' or malformed settings value therefore makes the constructor or the Url setter throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri.Port returns the scheme default when no port is written (80 for http, 443 for
            ' https), so such URLs stay below 1024 and never count as local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Holds one document for generarCFDI. XmlSerializer writes each public read/write property
    ''' below as a child element in the given namespace, and the private fields only back those
    ''' properties. Serializable also allows binary serialization of the fields.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://ws.cfdi.telvonia.com")>  _
    Public Class ComprobanteWSCFDI
        
        Private addendaField() As String
        
        Private anoAprobacionField As Integer
        
        Private certificadoField As String
        
        Private complementoField() As String
        
        Private conceptosField() As Concepto
        
        Private condicionesDePagoField As String
        
        Private descuentoField As Double
        
        Private emisorField As Emisor
        
        Private fechaField As System.Nullable(Of Date)
        
        Private fechaFolioFiscalOrigField As System.Nullable(Of Date)
        
        Private folioField As String
        
        Private folioFiscalOrigField As String
        
        Private formaDePagoField As String
        
        Private impuestosField As Impuestos
        
        Private impuestosLocalesField As ImpuestosLocales
        
        Private lugarExpedicionField As String
        
        Private metodoDePagoField As String
        
        Private modenaField As String
        
        Private monedaField As String
        
        Private montoFolioFiscalOrigField As Double
        
        Private motivoDescuentoField As String
        
        Private noAprobacionField As Long
        
        Private noCertificadoField As String
        
        Private numCtaPagoField As String
        
        Private receptorField As Receptor
        
        Private selloField As String
        
        Private serieField As String
        
        Private serieFolioFiscalOrigField As String
        
        Private serieTelvoniaField As String
        
        Private subTotalField As Double
        
        Private tipoCambioField As String
        
        Private tipoDeComprobanteField As String
        
        Private totalField As Double
        
        Private versionField As String
        
        ''' <summary>
        ''' IsNullable on the array writes a Nothing array as an element marked xsi:nil. Each entry
        ''' becomes an item element, and Nothing entries are left out because items are not
        ''' nullable.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", IsNullable:=false)>  _
        Public Property addenda() As String()
            Get
                Return Me.addendaField
            End Get
            Set
                Me.addendaField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Integer and Long properties such as anoAprobacion and noAprobacion cannot be Nothing, so
        ''' they are always sent, as 0 when never set.
        ''' </summary>
        Public Property anoAprobacion() As Integer
            Get
                Return Me.anoAprobacionField
            End Get
            Set
                Me.anoAprobacionField = value
            End Set
        End Property
        
        ''' <summary>
        ''' With IsNullable, a Nothing string is still sent as an element marked xsi:nil instead of
        ''' being omitted. Every string and object property marked this way below behaves the same.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property certificado() As String
            Get
                Return Me.certificadoField
            End Get
            Set
                Me.certificadoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", IsNullable:=false)>  _
        Public Property complemento() As String()
            Get
                Return Me.complementoField
            End Get
            Set
                Me.complementoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each Concepto is written as an item element using that class's own XML mapping.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true),  _
         System.Xml.Serialization.XmlArrayItemAttribute("item", IsNullable:=false)>  _
        Public Property conceptos() As Concepto()
            Get
                Return Me.conceptosField
            End Get
            Set
                Me.conceptosField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property condicionesDePago() As String
            Get
                Return Me.condicionesDePagoField
            End Get
            Set
                Me.condicionesDePagoField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Double values are always sent, as 0 when unset; this applies to descuento,
        ''' montoFolioFiscalOrig, subTotal and total.
        ''' </summary>
        Public Property descuento() As Double
            Get
                Return Me.descuentoField
            End Get
            Set
                Me.descuentoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property emisor() As Emisor
            Get
                Return Me.emisorField
            End Get
            Set
                Me.emisorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' When the nullable date has no value, it is written as xsi:nil; otherwise it is written
        ''' as an xs:dateTime string.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fecha() As System.Nullable(Of Date)
            Get
                Return Me.fechaField
            End Get
            Set
                Me.fechaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property fechaFolioFiscalOrig() As System.Nullable(Of Date)
            Get
                Return Me.fechaFolioFiscalOrigField
            End Get
            Set
                Me.fechaFolioFiscalOrigField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property folio() As String
            Get
                Return Me.folioField
            End Get
            Set
                Me.folioField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property folioFiscalOrig() As String
            Get
                Return Me.folioFiscalOrigField
            End Get
            Set
                Me.folioFiscalOrigField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property formaDePago() As String
            Get
                Return Me.formaDePagoField
            End Get
            Set
                Me.formaDePagoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property impuestos() As Impuestos
            Get
                Return Me.impuestosField
            End Get
            Set
                Me.impuestosField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property impuestosLocales() As ImpuestosLocales
            Get
                Return Me.impuestosLocalesField
            End Get
            Set
                Me.impuestosLocalesField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property lugarExpedicion() As String
            Get
                Return Me.lugarExpedicionField
            End Get
            Set
                Me.lugarExpedicionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property metodoDePago() As String
            Get
                Return Me.metodoDePagoField
            End Get
            Set
                Me.metodoDePagoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property modena() As String
            Get
                Return Me.modenaField
            End Get
            Set
                Me.modenaField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property moneda() As String
            Get
                Return Me.monedaField
            End Get
            Set
                Me.monedaField = value
            End Set
        End Property
        
        Public Property montoFolioFiscalOrig() As Double
            Get
                Return Me.montoFolioFiscalOrigField
            End Get
            Set
                Me.montoFolioFiscalOrigField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property motivoDescuento() As String
            Get
                Return Me.motivoDescuentoField
            End Get
            Set
                Me.motivoDescuentoField = value
            End Set
        End Property
        
        Public Property noAprobacion() As Long
            Get
                Return Me.noAprobacionField
            End Get
            Set
                Me.noAprobacionField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property noCertificado() As String
            Get
                Return Me.noCertificadoField
            End Get
            Set
                Me.noCertificadoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property numCtaPago() As String
            Get
                Return Me.numCtaPagoField
            End Get
            Set
                Me.numCtaPagoField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property receptor() As Receptor
            Get
                Return Me.receptorField
            End Get
            Set
                Me.receptorField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The value is sent exactly as the caller stores it; this class neither computes nor
        ''' checks it.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property sello() As String
            Get
                Return Me.selloField
            End Get
            Set
                Me.selloField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property serie() As String
            Get
                Return Me.serieField
            End Get
            Set
                Me.serieField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property serieFolioFiscalOrig() As String
            Get
                Return Me.serieFolioFiscalOrigField
            End Get
            Set
                Me.serieFolioFiscalOrigField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property serieTelvonia() As String
            Get
                Return Me.serieTelvoniaField
            End Get
            Set
                Me.serieTelvoniaField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing in this class ties subTotal, descuento and total together; each is sent exactly
        ''' as the caller sets it.
        ''' </summary>
        Public Property subTotal() As Double
            Get
                Return Me.subTotalField
            End Get
            Set
                Me.subTotalField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept as text, so the number format, including the decimal separator, is whatever the
        ''' caller writes.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tipoCambio() As String
            Get
                Return Me.tipoCambioField
            End Get
            Set
                Me.tipoCambioField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property tipoDeComprobante() As String
            Get
                Return Me.tipoDeComprobanteField
            End Get
            Set
                Me.tipoDeComprobanteField = value
            End Set
        End Property
        
        Public Property total() As Double
            Get
                Return Me.totalField
            End Get
            Set
                Me.totalField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like the other nullable-marked strings, a version left as Nothing still appears in the
        ''' request as a nil element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property version() As String
            Get
                Return Me.versionField
            End Get
            Set
                Me.versionField = value
            End Set
        End Property
    End Class
    
End Namespace
