''' <summary>
''' Test form whose four buttons each run one step with fixed arguments: generate an XML and get its
''' original string, load an XML from the PAC cache server, cancel a seal, and recover an XML. Three
''' of the handlers go through clsFacturaElectronica. File paths are built by removing
''' "SelladoPAC.EXE" from Application.ExecutablePath, so the XSLT and XML files must sit beside the
''' executable; the match uses that exact casing, and if it differs the path is left unchanged.
''' Connection strings come from My.Settings.
''' </summary>
Public Class Form1

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' genera XML y recuperar cadena original

        Dim objFacturaElectronica As New clsFacturaElectronica
        Dim cadenaori, Serie, xslt, XMLini, strCadenaConexion, strCadenaConexionDB As String
        ' Assigning 1 to a String gives "1", so XMLini ends up as the executable's folder plus
        ' "1.xml".
        Serie = 1
        xslt = Application.ExecutablePath.Replace("SelladoPAC.EXE", "cadenaoriginal_3_2.xslt")
        XMLini = Application.ExecutablePath.Replace("SelladoPAC.EXE", "")
        XMLini = XMLini & Serie & ".xml"

        strCadenaConexionDB = My.Settings.sasConnectionString
        ' GeneraXML gets the connection string in two forms: this one with the SQLOLEDB provider
        ' prefix, and strCadenaConexionDB without it.
        strCadenaConexion = "Provider=SQLOLEDB.1;" & My.Settings.sasConnectionString
        Dim strTimbrado As String = objFacturaElectronica.GeneraXML("12", strCadenaConexion, xslt, "D", 1, 30, False, 1314, strCadenaConexionDB, XMLini)
        MessageBox.Show(strTimbrado)
        ' The string returned by GeneraXML is passed, with the same XSLT, to GetCadenaOriginal, so
        ' this call must come after generation.
        cadenaori = objFacturaElectronica.GetCadenaOriginal(strTimbrado, xslt)
        MessageBox.Show(cadenaori)

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim URL As String = "SUCCESS: " & My.Settings.ServidorCachePAC & "/admin/cache/weboutput9864bb3c81e3c685a6412bfb71a4c179.xml"
        ' Removing the prefix leaves only the cache server setting followed by the cache path.
        URL = Replace(URL, "SUCCESS: ", "")
        Dim xmlDoc As System.Xml.Linq.XDocument
        ' Load fetches the document from the URL and throws if it cannot be reached or is not
        ' well-formed XML.
        xmlDoc = Xml.Linq.XDocument.Load(URL)

        Dim xmls As String = xmlDoc.ToString
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Llamar a cancelar sellado 
        Dim Resultado As String

        Dim objFacturaElectronica As New clsFacturaElectronica
        Dim strCadena As String = My.Settings.sasConnectionString
        ' Unlike GeneraXML, CancelarSellado gets the connection string without a provider prefix.
        Resultado = objFacturaElectronica.CancelarSellado(strCadena, "A", "473", "25")

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim objFacturaElectronica As New clsFacturaElectronica
        Dim strURL As String = My.Settings.ServidorCachePAC & "/admin/cache/weboutput741058a5bdf23ba5f77ccf212059cd53.xml"
        Dim strCadenaConexionDB As String = My.Settings.sasConnectionString
        Dim strXSLTPath As String = Application.ExecutablePath.Replace("SelladoPAC.EXE", "cadenaoriginal_3_2.xslt")
        Dim xsxml As String = Application.ExecutablePath.Replace("SelladoPAC.EXE", "")
        Dim Serie, Resultado As String
        Serie = 1

        xsxml = xsxml & Serie & ".xml"

        ' Uses the same XSLT path and local XML name (folder plus "1.xml") as Button1, along with
        ' the same number 1314.
        Resultado = objFacturaElectronica.RecuperarXML(strURL, xsxml, 1314, strXSLTPath, strCadenaConexionDB)

    End Sub
End Class
