// Sustituto del servicio de timbrado del PAC que llama SelladoPAC (SOAP rpc invoice_webservice, encabezado Login) y de
// su caché de XML timbrados. generate_invoice y generate_payroll revisan el encabezado Login, que cer sea un
// certificado en Base64 y que el documento sea un CFDI 3.2 sellado, le agregan
// cfdi:Complemento/tfd:TimbreFiscalDigital (UUID nuevo, FechaTimbrado, selloCFD, noCertificadoSAT y selloSAT,
// firma SHA-1/RSA del sustituto sobre la cadena del timbre), guardan el XML en la carpeta de caché y responden
// "SUCCESS: CFDI CREADO EXITOSAMENTE: <dirección>"; GET /admin/cache/<archivo> entrega cualquier archivo de esa
// carpeta. cancel_invoice responde "<uuid>: SUCCESS" para un UUID timbrado aquí y no cancelado; en otro caso,
// un texto de error.
// Uso: mono PAC.exe [puerto=8096] [carpeta de caché=./cache]
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Xml;

namespace SustitutoPAC
{
    class Program
    {
        const string Cfdi = "http://www.sat.gob.mx/cfd/3";
        const string Tfd = "http://www.sat.gob.mx/TimbreFiscalDigital";
        static string carpeta, baseUrl;
        static readonly RSACryptoServiceProvider llave = new RSACryptoServiceProvider(2048);
        static string noCertificadoSAT;
        static readonly object candado = new object();

        static void Main(string[] args)
        {
            string puerto = args.Length > 0 ? args[0] : "8096";
            carpeta = Path.GetFullPath(args.Length > 1 ? args[1] : "cache");
            Directory.CreateDirectory(carpeta);
            baseUrl = "http://127.0.0.1:" + puerto;
            // The 20-digit number comes from the first 10 bytes of a SHA-1 hash of a key generated
            // at each start, taking each byte mod 100 (a byte of 199 gives "99"). It is not the
            // number of a SAT certificate, so stamps from different runs cannot be checked against
            // one certificate.
            using (SHA1 sha = SHA1.Create())
                noCertificadoSAT = string.Concat(sha.ComputeHash(llave.ExportCspBlob(false)).Take(10).Select(b => (b % 100).ToString("00")));
            HttpListener escucha = new HttpListener();
            escucha.Prefixes.Add(baseUrl + "/");
            escucha.Start();
            Console.WriteLine("PAC (sustituto) en " + baseUrl + ", caché en " + carpeta);
            while (true)
            {
                HttpListenerContext ctx = escucha.GetContext();
                try { Atender(ctx); }
                catch (Exception ex) { Console.Error.WriteLine(ex); try { ctx.Response.StatusCode = 500; ctx.Response.Close(); } catch { } }
            }
        }

        static void Atender(HttpListenerContext ctx)
        {
            if (ctx.Request.HttpMethod == "GET")
            {
                string nombre = Path.GetFileName(ctx.Request.Url.AbsolutePath);
                string ruta = Path.Combine(carpeta, nombre);
                if (!ctx.Request.Url.AbsolutePath.StartsWith("/admin/cache/") || !File.Exists(ruta)) { ctx.Response.StatusCode = 404; ctx.Response.Close(); return; }
                ctx.Response.ContentType = "text/xml; charset=utf-8";
                Responder(ctx, File.ReadAllBytes(ruta));
                return;
            }
            XmlDocument soap = new XmlDocument();
            soap.Load(ctx.Request.InputStream);
            XmlElement cuerpo = (XmlElement)soap.GetElementsByTagName("Body", "http://schemas.xmlsoap.org/soap/envelope/")[0];
            XmlElement operacion = cuerpo.ChildNodes.OfType<XmlElement>().First();
            string usuario = Valor(soap, "soapusername"), contrasena = Valor(soap, "soappassword");
            string respuesta;
            lock (candado)
            {
                // Any non-empty user and password is accepted, unlike a PAC service, which
                // authenticates the account.
                if (usuario == "" || contrasena == "") respuesta = "ERROR: Usuario o contraseña del PAC no proporcionados";
                else if (operacion.LocalName == "cancel_invoice") respuesta = Cancelar(Valor(operacion, "uuid"));
                else if (operacion.LocalName == "generate_invoice" || operacion.LocalName == "generate_payroll") respuesta = Timbrar(Valor(operacion, "document"), Valor(operacion, "cer"));
                else respuesta = "ERROR: Operación desconocida " + operacion.LocalName;
            }
            string xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?><SOAP-ENV:Envelope xmlns:SOAP-ENV=\"http://schemas.xmlsoap.org/soap/envelope/\" " +
                "xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" " +
                "SOAP-ENV:encodingStyle=\"http://schemas.xmlsoap.org/soap/encoding/\"><SOAP-ENV:Body><ns1:" + operacion.LocalName + "Response xmlns:ns1=\"http://factura360.com/invoice_webservice\">" +
                "<return xsi:type=\"xsd:string\">" + SecurityElement(respuesta) + "</return></ns1:" + operacion.LocalName + "Response></SOAP-ENV:Body></SOAP-ENV:Envelope>";
            ctx.Response.ContentType = "text/xml; charset=utf-8";
            Responder(ctx, Encoding.UTF8.GetBytes(xml));
        }

        static string SecurityElement(string s) { return System.Security.SecurityElement.Escape(s); }

        static void Responder(HttpListenerContext ctx, byte[] datos)
        {
            ctx.Response.ContentLength64 = datos.Length;
            ctx.Response.OutputStream.Write(datos, 0, datos.Length);
            ctx.Response.Close();
        }

        static string Valor(XmlNode raiz, string nombre)
        {
            XmlNode n = raiz.SelectSingleNode("//*[local-name()='" + nombre + "']");
            return n == null ? "" : n.InnerText.Trim();
        }

        static string Timbrar(string documento, string cer)
        {
            try { new System.Security.Cryptography.X509Certificates.X509Certificate2(Convert.FromBase64String(cer)); }
            catch (Exception) { return "ERROR: El certificado (cer) no es un archivo .cer en Base64"; }
            XmlDocument cfdi = new XmlDocument();
            try { cfdi.LoadXml(documento); }
            catch (XmlException ex) { return "ERROR: El documento no es XML: " + ex.Message; }
            XmlElement raiz = cfdi.DocumentElement;
            if (raiz == null || raiz.LocalName != "Comprobante" || raiz.NamespaceURI != Cfdi)
                return "ERROR: El documento no es un CFDI 3.2 (cfdi:Comprobante)";
            // Only the presence of sello, noCertificado and certificado is checked. The seal is
            // never verified against the document or the certificate, unlike a PAC, which must
            // validate the CFDI before stamping.
            foreach (string requerido in new[] { "sello", "noCertificado", "certificado" })
                if (raiz.GetAttribute(requerido).Trim() == "") return "ERROR: El CFDI no está sellado (falta " + requerido + ")";

            string uuid = Guid.NewGuid().ToString().ToUpperInvariant();
            string fecha = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss");
            string selloCFD = raiz.GetAttribute("sello");
            byte[] cadena = Encoding.UTF8.GetBytes("||1.0|" + uuid + "|" + fecha + "|" + selloCFD + "|" + noCertificadoSAT + "||");
            string selloSAT = Convert.ToBase64String(llave.SignData(cadena, "SHA1"));

            XmlElement complemento = raiz.ChildNodes.OfType<XmlElement>().FirstOrDefault(e => e.LocalName == "Complemento" && e.NamespaceURI == Cfdi);
            if (complemento == null) complemento = (XmlElement)raiz.AppendChild(cfdi.CreateElement("cfdi", "Complemento", Cfdi));
            XmlElement timbre = cfdi.CreateElement("tfd", "TimbreFiscalDigital", Tfd);
            timbre.SetAttribute("version", "1.0");
            timbre.SetAttribute("UUID", uuid);
            timbre.SetAttribute("FechaTimbrado", fecha);
            timbre.SetAttribute("selloCFD", selloCFD);
            timbre.SetAttribute("noCertificadoSAT", noCertificadoSAT);
            timbre.SetAttribute("selloSAT", selloSAT);
            complemento.AppendChild(timbre);

            string nombre;
            using (MD5 md5 = MD5.Create())
                nombre = "weboutput" + BitConverter.ToString(md5.ComputeHash(Encoding.ASCII.GetBytes(uuid))).Replace("-", "").ToLowerInvariant() + ".xml";
            cfdi.Save(Path.Combine(carpeta, nombre));
            File.AppendAllText(Path.Combine(carpeta, "timbrados.txt"), uuid + Environment.NewLine);
            return "SUCCESS: CFDI CREADO EXITOSAMENTE: " + baseUrl + "/admin/cache/" + nombre;
        }

        static string Cancelar(string uuid)
        {
            string timbrados = Path.Combine(carpeta, "timbrados.txt"), cancelados = Path.Combine(carpeta, "cancelados.txt");
            uuid = uuid.ToUpperInvariant();
            if (uuid == "" || !File.Exists(timbrados) || !File.ReadAllLines(timbrados).Contains(uuid)) return "ERROR: El UUID " + uuid + " no fue timbrado por este PAC";
            if (File.Exists(cancelados) && File.ReadAllLines(cancelados).Contains(uuid)) return "ERROR: El UUID " + uuid + " ya está cancelado";
            File.AppendAllText(cancelados, uuid + Environment.NewLine);
            return uuid + ": SUCCESS";
        }
    }
}
