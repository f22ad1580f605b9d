' Calls a remote SOAP service in RPC style to generate invoices, cancel invoices and generate
' payroll documents, each returning one string. Each operation has a blocking form built on Invoke
' and an asynchronous pair built on InvokeAsync. When an asynchronous call ends, a callback
' created on first use raises a typed event whose EventArgs rethrow any error when Result is read.
' The Login header object is attached to invoice generation and cancellation requests. Url and
' UseDefaultCredentials shadow the base properties and share one flag, which decides whether
' leaving a localhost endpoint turns default credentials off.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding name and namespace tie every call to the service's WSDL binding, and
''' SoapHttpClientProtocol supplies the HTTP transport, XML serialization and async plumbing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="invoice_webserviceBinding", [Namespace]:="http://factura360.com/invoice_webservice")>  _
Public Class invoice_webserviceService
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' The SoapHeaderAttribute("Login") on generate_invoice and cancel_invoice names this field, so
    ''' whatever soapusername and soappassword it holds at call time is serialized into those
    ''' requests' SOAP header.
    ''' </summary>
    Public Login As LoginObject
    
    ''' <summary>
    ''' Each completion callback is created on the first asynchronous call of its operation and then
    ''' reused by later calls on the same proxy instance.
    ''' </summary>
    Private generate_invoiceOperationCompleted As System.Threading.SendOrPostCallback
    
    Private cancel_invoiceOperationCompleted As System.Threading.SendOrPostCallback
    
    Private generate_payrollOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Records whether UseDefaultCredentials was chosen by the caller rather than switched on
    ''' automatically for a localhost endpoint, so the Url setter knows whether it may undo that
    ''' choice.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    '''<remarks/>
    Public Sub New()
        MyBase.New
        Me.Login = New LoginObject
        ' The default endpoint is not localhost, so the Else branch below runs and the flag starts
        ' True, which means later Url changes never switch default credentials off.
        Me.Url = "https://www.factura360.com/admin/webService.php?wsdl&module=invoice"
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            ' Default credentials are enabled here without counting as an explicit choice, so
            ' moving to a non-local Url later can revert them.
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    Public Shadows Property UseDefaultCredentials() As Boolean
        Get
            Return MyBase.UseDefaultCredentials
        End Get
        Set
            MyBase.UseDefaultCredentials = value
            ' Any assignment, even False, marks the setting as explicit, and from then on the Url
            ' setter leaves it untouched.
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    '''<remarks/>
    Public Event generate_invoiceCompleted As generate_invoiceCompletedEventHandler
    
    '''<remarks/>
    Public Event cancel_invoiceCompleted As cancel_invoiceCompletedEventHandler
    
    '''<remarks/>
    Public Event generate_payrollCompleted As generate_payrollCompletedEventHandler
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:invoice_webservice#invoice_webserviceServer#generate_invoice", RequestNamespace:="http://factura360.com/invoice_webservice", ResponseNamespace:="http://factura360.com/invoice_webservice"),  _
     System.Web.Services.Protocols.SoapHeaderAttribute("Login")>  _
    Public Function generate_invoice(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
        ' The six arguments are serialized in this order as the RPC parameters. results(0) is the
        ' response element named "return", cast to String.
        Dim results() As Object = Me.Invoke("generate_invoice", New Object() {document, documenttype, filetype, cer, key, password})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub generate_invoiceAsync(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String)
        ' Passes Nothing as userState, so the completion event cannot tell calls made through this
        ' overload apart.
        Me.generate_invoiceAsync(document, documenttype, filetype, cer, key, password, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub generate_invoiceAsync(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String, ByVal userState As Object)
        If (Me.generate_invoiceOperationCompleted Is Nothing) Then
            Me.generate_invoiceOperationCompleted = AddressOf Me.Ongenerate_invoiceOperationCompleted
        End If
        ' When the call succeeds, fails or is cancelled, the callback receives an
        ' InvokeCompletedEventArgs holding the results, error, cancellation flag and userState.
        Me.InvokeAsync("generate_invoice", New Object() {document, documenttype, filetype, cer, key, password}, Me.generate_invoiceOperationCompleted, userState)
    End Sub
    
    Private Sub Ongenerate_invoiceOperationCompleted(ByVal arg As Object)
        ' With no subscriber nothing is raised, and the response or any error is silently dropped.
        If (Not (Me.generate_invoiceCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent generate_invoiceCompleted(Me, New generate_invoiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:invoice_webservice#invoice_webserviceServer#cancel_invoice", RequestNamespace:="http://factura360.com/invoice_webservice", ResponseNamespace:="http://factura360.com/invoice_webservice"),  _
     System.Web.Services.Protocols.SoapHeaderAttribute("Login")>  _
    Public Function cancel_invoice(ByVal uuid As String, ByVal webservice_type As Integer, ByVal password As String, ByVal cer As String, ByVal key As String, ByVal rfc As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
        ' The argument order differs from generate_invoice: password comes before cer and key, and
        ' rfc is last. It must match the service's parameter order.
        Dim results() As Object = Me.Invoke("cancel_invoice", New Object() {uuid, webservice_type, password, cer, key, rfc})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub cancel_invoiceAsync(ByVal uuid As String, ByVal webservice_type As Integer, ByVal password As String, ByVal cer As String, ByVal key As String, ByVal rfc As String)
        Me.cancel_invoiceAsync(uuid, webservice_type, password, cer, key, rfc, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub cancel_invoiceAsync(ByVal uuid As String, ByVal webservice_type As Integer, ByVal password As String, ByVal cer As String, ByVal key As String, ByVal rfc As String, ByVal userState As Object)
        If (Me.cancel_invoiceOperationCompleted Is Nothing) Then
            Me.cancel_invoiceOperationCompleted = AddressOf Me.Oncancel_invoiceOperationCompleted
        End If
        ' Same flow as generate_invoiceAsync, with its own cached callback and event.
        Me.InvokeAsync("cancel_invoice", New Object() {uuid, webservice_type, password, cer, key, rfc}, Me.cancel_invoiceOperationCompleted, userState)
    End Sub
    
    Private Sub Oncancel_invoiceOperationCompleted(ByVal arg As Object)
        If (Not (Me.cancel_invoiceCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent cancel_invoiceCompleted(Me, New cancel_invoiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:invoice_webservice#invoice_webserviceServer#generate_payroll", RequestNamespace:="http://factura360.com/invoice_webservice", ResponseNamespace:="http://factura360.com/invoice_webservice")>  _
    Public Function generate_payroll(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
        ' No SoapHeaderAttribute is declared on this operation, so the Login header is not sent
        ' with payroll requests.
        Dim results() As Object = Me.Invoke("generate_payroll", New Object() {document, documenttype, filetype, cer, key, password})
        Return CType(results(0),String)
    End Function
    
    '''<remarks/>
    Public Overloads Sub generate_payrollAsync(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String)
        Me.generate_payrollAsync(document, documenttype, filetype, cer, key, password, Nothing)
    End Sub
    
    '''<remarks/>
    Public Overloads Sub generate_payrollAsync(ByVal document As String, ByVal documenttype As Integer, ByVal filetype As Integer, ByVal cer As String, ByVal key As String, ByVal password As String, ByVal userState As Object)
        If (Me.generate_payrollOperationCompleted Is Nothing) Then
            Me.generate_payrollOperationCompleted = AddressOf Me.Ongenerate_payrollOperationCompleted
        End If
        ' Same flow as the other asynchronous operations, and it completes through
        ' generate_payrollCompleted.
        Me.InvokeAsync("generate_payroll", New Object() {document, documenttype, filetype, cer, key, password}, Me.generate_payrollOperationCompleted, userState)
    End Sub
    
    Private Sub Ongenerate_payrollOperationCompleted(ByVal arg As Object)
        If (Not (Me.generate_payrollCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent generate_payrollCompleted(Me, New generate_payrollCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    '''<remarks/>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        ' Cancels the pending call whose userState matches. That call then completes with
        ' Cancelled set, so reading Result on its EventArgs throws instead of returning.
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        ' A null or empty URL is treated as not local, so the Url setter and constructor can test
        ' an unset base Url without failing.
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            Return false
        End If
        ' System.Uri throws for a relative or malformed string, so a bad Url value fails here
        ' before any assignment happens.
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class generate_invoiceCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the deserialized response values, with index 0 being the operation's "return" string.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws if the call failed or was cancelled, so results(0) is only read after a
            ' successful completion.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class cancel_invoiceCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Same rule as generate_invoiceCompletedEventArgs.Result: the error or cancellation is
            ' checked before the returned string is read.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class generate_payrollCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            ' Same rule as the other Result properties: the error or cancellation is checked
            ' before results(0) is cast.
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

'''<remarks/>
Public Class LoginObject
    Inherits System.Web.Services.Protocols.SoapHeader
    
    '''<remarks/>
    Public soapusername As String
    
    '''<remarks/>
    Public soappassword As String
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
Public Delegate Sub generate_invoiceCompletedEventHandler(ByVal sender As Object, ByVal e As generate_invoiceCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
Public Delegate Sub cancel_invoiceCompletedEventHandler(ByVal sender As Object, ByVal e As cancel_invoiceCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
Public Delegate Sub generate_payrollCompletedEventHandler(ByVal sender As Object, ByVal e As generate_payrollCompletedEventArgs)
