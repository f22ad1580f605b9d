' Holds shared constants, module-wide certificate and credential state, and helper routines. The
' helpers parse a fixed-layout timestamp into a Date, keep every second character of a certificate
' serial string, and apply an XSLT stylesheet to a CFD XML document through MSXML 4. A method also
' reports the username held in the shared LoginObject.
Imports SelladoPAC.LoginObject
Imports System.Web.Services
Imports System.Web.Services.Protocols

Module modGeneral
    Public Const CK_KEY As String = "Prueba por 30 dias"
    Public Const NOMBRE_XSLT = "cadenaoriginal_2_0_l.xslt"
    Public Const DIR_SAT = "\SAT\"
    Public Const DIR_PKI = "\PKI\"

    ''' <summary>
    ''' Module-level fields are shared by every caller in the process, so a value set here is seen
    ''' by all code that reads it.
    ''' </summary>
    Public key As String
    Public Cer As String
    Public pwd As String
    Public RFC As String

    Public LoginCredential As New LoginObject()
    Public Const URLOficial = "https://www.factura360.com/admin/webService.php?wsdl&module=invoice"
    Public Const URLPrueba = "http://kane.factura360.com/admin/webService.php?wsdl&module=invoice"

    ''' <summary>
    ''' Reads fixed positions and ignores the separator characters. For example,
    ''' "2012-03-05T14:30:15" gives year 1-4, month 6-7, day 9-10, hour 12-13, minute 15-16 and
    ''' second 18-19. A shorter string makes CInt or CShort fail.
    ''' </summary>
    Public Function IsoToVBDate(ByVal Cadena As String) As Date
        Dim D As Date
        D = DateSerial(CInt(Mid$(Cadena, 1, 4)), CInt(Mid$(Cadena, 6, 2)), CInt(Mid$(Cadena, 9, 2)))
        ' The time of day is added as the fractional part of the OLE Automation date value.
        D = Date.FromOADate(D.ToOADate + TimeSerial(CShort(Mid$(Cadena, 12, 2)), CShort(Mid$(Cadena, 15, 2)), CShort(Mid$(Cadena, 18, 2))).ToOADate)
        IsoToVBDate = D
    End Function

    Public Function FormatearSerieCert(ByVal Serie As String) As String
        Dim I As Int16
        Dim X As String
        ' Keeps characters at positions 2, 4, 6 and so on. For example, "3330303031" becomes
        ' "30001". An odd-length input drops its last character, and an input of zero or one
        ' character leaves X unassigned, so Nothing is returned.
        For I = 2 To Len(Serie) Step 2
            X = X & Mid$(Serie, I, 1)
        Next
        FormatearSerieCert = X
    End Function

    Public Function GetCadenaOriginal(ByRef xmlCFD As MSXML2.DOMDocument40, ByRef rutaXSLT As String) As String
        Dim xmlXSLTemplate As MSXML2.XSLTemplate40
        Dim xmlXSL As MSXML2.FreeThreadedDOMDocument40
        Dim xmlCFDCadenaOriginal As MSXML2.DOMDocument40
        Dim xslTransform As MSXML2.IXSLProcessor
        Dim vMsg As Object

        xmlXSLTemplate = New MSXML2.XSLTemplate40
        xmlXSL = New MSXML2.FreeThreadedDOMDocument40
        xmlCFDCadenaOriginal = New MSXML2.DOMDocument40

        xmlXSL.async = False
        xmlXSL.load(rutaXSLT)

        ' On a parse error the message box is shown and Exit Function returns Nothing, so callers
        ' must handle a missing result.
        If xmlXSL.parseError.errorCode <> 0 Then
            vMsg = xmlXSL.parseError
            MsgBox("Error en la hoja de estilo: " & vMsg.reason)
            Exit Function
        Else
            xmlXSL.setProperty("ResolveExternals", True)
            xmlXSLTemplate.stylesheet = xmlXSL
            xmlCFDCadenaOriginal.async = False
            ' The document is reparsed from its serialized text, so the transform works on a copy
            ' rather than on xmlCFD itself.
            xmlCFDCadenaOriginal.loadXML(xmlCFD.xml)
            If xmlCFDCadenaOriginal.parseError.errorCode <> 0 Then
                vMsg = xmlCFDCadenaOriginal.parseError
                MsgBox("Error en el documento XML: " & vMsg.reason)
                Exit Function
            Else
                xslTransform = xmlXSLTemplate.createProcessor
                xslTransform.input = xmlCFDCadenaOriginal
                xslTransform.transform()
                GetCadenaOriginal = xslTransform.output
            End If
        End If
    End Function
    <SoapHeader("LoginCredential", Direction:=SoapHeaderDirection.InOut), WebMethod()> _
      Public Function SoapSecure() As String
        ' LoginCredential starts as a new instance, so this branch is reached only if it has been
        ' set to Nothing somewhere else.
        If LoginCredential Is Nothing Then
            Return "Usuario Incorrecto"
        End If
        Return "Usuario " & LoginCredential.soapusername
    End Function
End Module
