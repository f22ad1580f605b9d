// Sustituto del servicio SelloDigitalCFDI que llama FacturacionCFDI (SOAP document/literal, espacio de nombres
// http://ws.cfdi.telvonia.com), en http://127.0.0.1:<puerto>/CFDI_SELLO32/services/SelloDigitalCFDI.
// - generarCFDI(cws, codigo): arma un CFDI 3.2 con los datos del ComprobanteWSCFDI recibido y lo sella con el
//   certificado y la llave de prueba que recibe al arrancar (hechos con openssl: .cer DER y .key PKCS#8 cifrado
//   con contraseña): sello es la firma SHA-1/RSA de su cadena original (la hoja XSLT de SelladoPAC,
//   cadenaoriginal_3_2.xslt), certificado el certificado en Base64 y noCertificado su número (la serie leída como
//   texto). Lo timbra (tfd:TimbreFiscalDigital con UUID, FechaTimbrado, selloCFD, noCertificadoSAT y selloSAT, firma
//   SHA-1/RSA del sustituto sobre la cadena del timbre, como el sustituto del PAC), lo guarda por serie y folio y
//   devuelve el XML.
// - getXMLCFDI, getXMLFileCFDI, getXmlPool(serie, folio, codigo): el XML guardado, o "" si no hay.
// - cancelarFacturaCFDI(serie, folio, codigo): 1 cancelado ahora, 2 ya estaba cancelado, 0 no existe.
// - verificaCFDI(uuid, codigo): 1 vigente, 2 cancelado, 0 no existe.
// - getFoliosRestantesCFDI(serie, codigo): los folios de la serie (los del último argumento, 100 si no se da)
//   menos los CFDI generados en ella.
// Un código de cliente vacío se rechaza: SOAP Fault en generarCFDI, "" en las consultas y -1 en los códigos.
// Uso: mono SelloDigitalCFDI.exe <puerto> <carpeta> <certificado.cer> <llave.key> <contraseña> [folios por serie=100]
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Xml;
using System.Xml.Xsl;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Security;

namespace SustitutoSelloDigitalCFDI
{
    class Program
    {
        const string Ws = "http://ws.cfdi.telvonia.com";
        const string Cfdi = "http://www.sat.gob.mx/cfd/3";
        const string Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        static string carpeta, certificado, noCertificado, noCertificadoSAT;
        static int folios;
        static AsymmetricKeyParameter llave;
        static readonly RSACryptoServiceProvider llaveSAT = new RSACryptoServiceProvider(2048);
        static readonly XslCompiledTransform cadenaOriginal = new XslCompiledTransform();

        static int Main(string[] args)
        {
            if (args.Length < 5)
            {
                Console.Error.WriteLine("Uso: mono SelloDigitalCFDI.exe <puerto> <carpeta> <certificado.cer> <llave.key> <contraseña> [folios por serie=100]");
                return 1;
            }
            string puerto = args[0];
            carpeta = Path.GetFullPath(args[1]);
            X509Certificate2 cer = new X509Certificate2(args[2]);
            certificado = Convert.ToBase64String(cer.RawData);
            noCertificado = Encoding.ASCII.GetString(cer.GetSerialNumber().Reverse().ToArray());
            llave = PrivateKeyFactory.DecryptKey(args[4].ToCharArray(), File.ReadAllBytes(args[3]));
            folios = args.Length > 5 ? int.Parse(args[5]) : 100;
            cadenaOriginal.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cadenaoriginal_3_2.xslt"));
            // As in the PAC stub, selloSAT is signed with a key generated at each start, and
            // noCertificadoSAT comes from that key's hash rather than from a SAT certificate. A
            // stamp made here therefore cannot be verified with any SAT certificate, and stamps
            // from different runs do not share a key.
            using (SHA1 sha = SHA1.Create())
                noCertificadoSAT = string.Concat(sha.ComputeHash(llaveSAT.ExportCspBlob(false)).Take(10).Select(b => (b % 100).ToString("00")));
            Directory.CreateDirectory(carpeta);
            HttpListener escucha = new HttpListener();
            escucha.Prefixes.Add("http://127.0.0.1:" + puerto + "/");
            escucha.Start();
            Console.WriteLine("SelloDigitalCFDI (sustituto) en http://127.0.0.1:" + puerto + "/CFDI_SELLO32/services/SelloDigitalCFDI, datos en " + carpeta);
            while (true)
            {
                HttpListenerContext ctx = escucha.GetContext();
                try { Atender(ctx); }
                catch (Exception ex) { Console.Error.WriteLine(ex); try { Responder(ctx, 500, Falla(ex.Message)); } catch { } }
            }
        }

        static void Atender(HttpListenerContext ctx)
        {
            XmlDocument soap = new XmlDocument();
            soap.Load(ctx.Request.InputStream);
            XmlElement op = soap.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")[0].ChildNodes.OfType<XmlElement>().First();
            string codigo = Hijo(op, "codigo");
            string resultado;
            if (op.LocalName == "generarCFDI")
            {
                // Any non-empty client code is accepted; no client account is checked.
                if (codigo == "") { Responder(ctx, 500, Falla("Código de cliente no válido")); return; }
                resultado = Generar((XmlElement)op.ChildNodes.OfType<XmlElement>().First(e => e.LocalName == "cws"));
            }
            else if (op.LocalName == "getXMLCFDI" || op.LocalName == "getXMLFileCFDI" || op.LocalName == "getXmlPool")
            {
                string archivo = Archivo(Hijo(op, "serie"), Hijo(op, "folio"));
                resultado = codigo != "" && File.Exists(archivo) ? File.ReadAllText(archivo) : "";
            }
            else if (op.LocalName == "cancelarFacturaCFDI")
                resultado = codigo == "" ? "-1" : Cancelar(Hijo(op, "serie"), Hijo(op, "folio")).ToString();
            else if (op.LocalName == "verificaCFDI")
                resultado = codigo == "" ? "-1" : Verificar(Hijo(op, "uuid")).ToString();
            else if (op.LocalName == "getFoliosRestantesCFDI")
                resultado = codigo == "" ? "-1" : (folios - Directory.GetFiles(carpeta, Seguro(Hijo(op, "serie")) + "-*.xml").Length).ToString();
            else { Responder(ctx, 500, Falla("Operación desconocida " + op.LocalName)); return; }
            Responder(ctx, 200, "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\"><soapenv:Body><" + op.LocalName + "Response xmlns=\"" + Ws + "\"><" +
                op.LocalName + "Return>" + System.Security.SecurityElement.Escape(resultado) + "</" + op.LocalName + "Return></" + op.LocalName + "Response></soapenv:Body></soapenv:Envelope>");
        }

        static string Falla(string motivo)
        {
            return "<soapenv:Envelope xmlns:soapenv=\"http://schemas.xmlsoap.org/soap/envelope/\"><soapenv:Body><soapenv:Fault><faultcode>soapenv:Server</faultcode><faultstring>" +
                System.Security.SecurityElement.Escape(motivo) + "</faultstring></soapenv:Fault></soapenv:Body></soapenv:Envelope>";
        }

        static void Responder(HttpListenerContext ctx, int estado, string xml)
        {
            byte[] datos = Encoding.UTF8.GetBytes("<?xml version=\"1.0\" encoding=\"utf-8\"?>" + xml);
            ctx.Response.StatusCode = estado;
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            ctx.Response.ContentLength64 = datos.Length;
            ctx.Response.OutputStream.Write(datos, 0, datos.Length);
            ctx.Response.Close();
        }

        static XmlElement Elemento(XmlElement padre, string nombre)
        {
            if (padre == null) return null;
            XmlElement e = padre.ChildNodes.OfType<XmlElement>().FirstOrDefault(x => x.LocalName == nombre);
            return e == null || e.GetAttribute("nil", "http://www.w3.org/2001/XMLSchema-instance") == "true" ? null : e;
        }

        static string Hijo(XmlElement padre, string nombre)
        {
            XmlElement e = Elemento(padre, nombre);
            return e == null ? "" : e.InnerText.Trim();
        }

        static string Seguro(string s) { return string.Concat(s.Where(char.IsLetterOrDigit)); }

        static string Archivo(string serie, string folio) { return Path.Combine(carpeta, Seguro(serie) + "-" + Seguro(folio) + ".xml"); }

        // Copia a atributos del nodo CFDI los hijos con valor del elemento de origen, en el orden dado.
        static void Atributos(XmlElement destino, XmlElement origen, params string[] nombres)
        {
            foreach (string n in nombres)
            {
                string[] par = n.Split('=');
                string valor = Hijo(origen, par[par.Length - 1]);
                if (valor != "" && !(valor == "0" && (par[0] == "descuento" || par[0] == "totalImpuestosRetenidos")))
                    destino.SetAttribute(par[0], valor);
            }
        }

        static XmlElement Nodo(XmlElement padre, string nombre)
        {
            return (XmlElement)padre.AppendChild(padre.OwnerDocument.CreateElement("cfdi", nombre, Cfdi));
        }

        static string Generar(XmlElement cws)
        {
            string serie = Hijo(cws, "serie"), folio = Hijo(cws, "folio");
            XmlDocument d = new XmlDocument();
            XmlElement c = d.CreateElement("cfdi", "Comprobante", Cfdi);
            d.AppendChild(d.CreateXmlDeclaration("1.0", "UTF-8", null));
            d.AppendChild(c);
            Atributos(c, cws, "version", "serie", "folio", "fecha", "formaDePago", "condicionesDePago", "subTotal", "descuento", "TipoCambio=tipoCambio", "Moneda=moneda",
                "total", "tipoDeComprobante", "metodoDePago", "LugarExpedicion=lugarExpedicion", "NumCtaPago=numCtaPago", "noCertificado");
            string[] domicilio = { "calle", "noExterior", "noInterior", "colonia", "localidad", "referencia", "municipio", "estado", "pais", "codigoPostal" };
            XmlElement emisor = Elemento(cws, "emisor"), e = Nodo(c, "Emisor");
            Atributos(e, emisor, "rfc", "nombre");
            Atributos(Nodo(e, "DomicilioFiscal"), Elemento(emisor, "domicilioFiscal"), domicilio);
            Atributos(Nodo(e, "ExpedidoEn"), Elemento(emisor, "expedidoEn"), domicilio);
            XmlElement regimenes = Elemento(emisor, "regimenFiscal");
            if (regimenes != null)
                foreach (XmlElement r in regimenes.ChildNodes.OfType<XmlElement>()) Atributos(Nodo(e, "RegimenFiscal"), r, "Regimen=regimen");
            XmlElement receptor = Elemento(cws, "receptor"), re = Nodo(c, "Receptor");
            Atributos(re, receptor, "rfc", "nombre");
            Atributos(Nodo(re, "Domicilio"), Elemento(receptor, "domicilio"), domicilio);
            XmlElement conceptos = Nodo(c, "Conceptos"), lista = Elemento(cws, "conceptos");
            if (lista != null)
                foreach (XmlElement con in lista.ChildNodes.OfType<XmlElement>())
                    Atributos(Nodo(conceptos, "Concepto"), con, "cantidad", "unidad", "noIdentificacion", "descripcion", "valorUnitario", "importe");
            XmlElement impuestos = Elemento(cws, "impuestos"), im = Nodo(c, "Impuestos");
            Atributos(im, impuestos, "totalImpuestosRetenidos", "totalImpuestosTrasladados");
            XmlElement traslados = Elemento(impuestos, "traslados");
            if (traslados != null)
            {
                XmlElement t = Nodo(im, "Traslados");
                foreach (XmlElement tr in traslados.ChildNodes.OfType<XmlElement>()) Atributos(Nodo(t, "Traslado"), tr, "impuesto", "tasa", "importe");
            }
            c.SetAttribute("noCertificado", noCertificado);
            c.SetAttribute("certificado", certificado);
            StringWriter cadena = new StringWriter();
            cadenaOriginal.Transform(d, null, cadena);
            ISigner firma = SignerUtilities.GetSigner("SHA1withRSA");
            firma.Init(true, llave);
            byte[] datos = Encoding.UTF8.GetBytes(cadena.ToString());
            firma.BlockUpdate(datos, 0, datos.Length);
            string sello = Convert.ToBase64String(firma.GenerateSignature());
            c.SetAttribute("sello", sello);

            string uuid = Guid.NewGuid().ToString().ToUpperInvariant(), fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture);
            XmlElement timbre = (XmlElement)Nodo(c, "Complemento").AppendChild(d.CreateElement("tfd", "TimbreFiscalDigital", Tfd));
            timbre.SetAttribute("version", "1.0");
            timbre.SetAttribute("UUID", uuid);
            timbre.SetAttribute("FechaTimbrado", fecha);
            timbre.SetAttribute("selloCFD", sello);
            timbre.SetAttribute("noCertificadoSAT", noCertificadoSAT);
            timbre.SetAttribute("selloSAT", Convert.ToBase64String(llaveSAT.SignData(Encoding.UTF8.GetBytes("||1.0|" + uuid + "|" + fecha + "|" + sello + "|" + noCertificadoSAT + "||"), "SHA1")));
            using (StringWriter sw = new StringWriter())
            {
                d.Save(sw);
                File.WriteAllText(Archivo(serie, folio), sw.ToString().Replace("utf-16", "UTF-8"));
            }
            return File.ReadAllText(Archivo(serie, folio));
        }

        static int Cancelar(string serie, string folio)
        {
            string archivo = Archivo(serie, folio);
            if (!File.Exists(archivo)) return 0;
            string uuid = Uuid(archivo), cancelados = Path.Combine(carpeta, "cancelados.txt");
            if (File.Exists(cancelados) && File.ReadAllLines(cancelados).Contains(uuid)) return 2;
            File.AppendAllText(cancelados, uuid + Environment.NewLine);
            return 1;
        }

        static int Verificar(string uuid)
        {
            uuid = uuid.ToUpperInvariant();
            if (!Directory.GetFiles(carpeta, "*-*.xml").Any(a => Uuid(a) == uuid)) return 0;
            string cancelados = Path.Combine(carpeta, "cancelados.txt");
            return File.Exists(cancelados) && File.ReadAllLines(cancelados).Contains(uuid) ? 2 : 1;
        }

        static string Uuid(string archivo)
        {
            XmlDocument d = new XmlDocument();
            d.Load(archivo);
            return ((XmlElement)d.GetElementsByTagName("TimbreFiscalDigital", Tfd)[0]).GetAttribute("UUID");
        }
    }
}
