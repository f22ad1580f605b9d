// Sustituto del servidor de licencias que consulta ActivacionesBRARAVAN (clsLicencia y el servicio SOAP ServiciosBraravan).
// Rechaza todas las solicitudes: a las de formulario contesta "ERROR <motivo>" y a las SOAP
// (FechaServidor incluida) un SOAP Fault. Nunca emite un código de verificación.
// Uso: mono ServidorLicencias.exe [puerto=8095]
using System;
using System.IO;
using System.Net;
using System.Text;

namespace ServidorLicencias
{
    class Program
    {
        static void Main(string[] args)
        {
            string puerto = args.Length > 0 ? args[0] : "8095";
            HttpListener escucha = new HttpListener();
            escucha.Prefixes.Add("http://127.0.0.1:" + puerto + "/");
            escucha.Start();
            Console.WriteLine("Servidor de licencias (sustituto, siempre rechaza) en http://127.0.0.1:" + puerto + "/");
            while (true)
            {
                HttpListenerContext ctx = escucha.GetContext();
                string cuerpo = new StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd();
                string respuesta;
                if (ctx.Request.Headers["SOAPAction"] != null || (ctx.Request.ContentType ?? "").Contains("xml"))
                {
                    ctx.Response.StatusCode = 500;
                    ctx.Response.ContentType = "text/xml; charset=utf-8";
                    respuesta = "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body><soap:Fault>" +
                        "<faultcode>soap:Server</faultcode><faultstring>El servidor de licencias rechaza la solicitud</faultstring></soap:Fault></soap:Body></soap:Envelope>";
                }
                else
                {
                    string operacion = "";
                    foreach (string campo in cuerpo.Split('&'))
                        if (campo.StartsWith("operacion=")) operacion = Uri.UnescapeDataString(campo.Substring(10));
                    ctx.Response.ContentType = "text/plain; charset=utf-8";
                    respuesta = "ERROR El servidor de licencias rechaza la solicitud " + operacion;
                }
                byte[] b = Encoding.UTF8.GetBytes(respuesta);
                ctx.Response.OutputStream.Write(b, 0, b.Length);
                ctx.Response.Close();
            }
        }
    }
}
