Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports SelladoPAC

Public Class SelladoPACPruebas
    Implements IDisposable
    Private ReadOnly sas As New Sas()
    Private ReadOnly avisos As New Avisos()

    Public Sub Dispose() Implements IDisposable.Dispose
        avisos.Dispose()
    End Sub

    Private ReadOnly xslt As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cadenaoriginal_3_2.xslt")

    Private Function SelloVerifica(ByVal xml As String) As Boolean
        Dim doc As New XmlDocument()
        doc.LoadXml(xml)
        Dim raiz As XmlElement = doc.DocumentElement
        Dim cadena As String = New clsFacturaElectronica().GetCadenaOriginal(xml, xslt)
        Dim cert As New X509Certificate2(Convert.FromBase64String(raiz.GetAttribute("certificado")))
        Dim rsa = CType(cert.PublicKey.Key, Security.Cryptography.RSACryptoServiceProvider)
        Return rsa.VerifyData(Text.Encoding.UTF8.GetBytes(cadena), "SHA1", Convert.FromBase64String(raiz.GetAttribute("sello")))
    End Function

    <Fact>
    Public Sub GeneraXMLTimbraLaFacturaNormal()
        Dim ruta As String = Path.Combine(sas.Carpeta, "factura.xml")
        Dim timbrado As String = New clsFacturaElectronica().GeneraXML(12, sas.ConexionADO, xslt, "D", "1", "30", False, 1314, sas.Conexion, ruta)

        Assert.Empty(avisos.Mensajes)
        Assert.Contains("tfd:TimbreFiscalDigital", timbrado)
        Assert.True(SelloVerifica(timbrado))
        Dim uuid As String = CStr(sas.Valor("SELECT UUID FROM ORDEN_TRABAJO_FACTURACION_DETALLES WHERE ID = 1314"))
        Assert.Contains(uuid, timbrado)
        Assert.Equal(1, CInt(sas.Valor("SELECT COUNT(*) FROM FACTURAS_CFDI WHERE UUID = '" & uuid & "'")))
        Assert.Contains("tfd:TimbreFiscalDigital", File.ReadAllText(ruta))
    End Sub
End Class
