Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports System.Xml.Xsl
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Security

Namespace SelloDigital

    ''' <summary>
    ''' Sello digital del CFD: cadena original por la hoja XSLT, número y contenido del certificado
    ''' (.cer) y firma SHA-1 con RSA de la cadena con la llave privada (.key, PKCS#8 cifrado con
    ''' contraseña).
    ''' </summary>
    Public Class clsSelloDigital

        Public Function GenerarCadenaOriginal(ByVal xml As String, ByVal rutaXSLT As String) As String
            Dim documento As New XmlDocument()
            documento.XmlResolver = Nothing
            documento.LoadXml(xml)
            Dim xslt As New XslCompiledTransform()
            xslt.Load(rutaXSLT)
            Dim salida As New StringWriter()
            xslt.Transform(documento, Nothing, salida)
            Return salida.ToString()
        End Function

        ''' <summary>
        ''' El número de certificado: la serie del certificado leída como lo hace FormatearSerieCert.
        ''' </summary>
        Public Function ObtenerSerieCert(ByVal rutaCer As String, ByVal contrasena As String) As String
            Return FormatearSerieCert(New X509Certificate2(rutaCer).GetSerialNumberString())
        End Function

        Public Function ObtenerCertificado(ByVal rutaCer As String) As String
            Return Convert.ToBase64String(New X509Certificate2(rutaCer).RawData)
        End Function

        Public Function Sellar(ByVal rutaKey As String, ByVal contrasena As String, ByVal cadenaOriginal As String) As String
            Dim llave As AsymmetricKeyParameter = PrivateKeyFactory.DecryptKey(contrasena.ToCharArray(), File.ReadAllBytes(rutaKey))
            Dim firma As ISigner = SignerUtilities.GetSigner("SHA1withRSA")
            firma.Init(True, llave)
            Dim datos As Byte() = Text.Encoding.UTF8.GetBytes(cadenaOriginal)
            firma.BlockUpdate(datos, 0, datos.Length)
            Return Convert.ToBase64String(firma.GenerateSignature())
        End Function
    End Class

End Namespace
