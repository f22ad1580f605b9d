/*
 * Keeps one product's identity and keys, sends license operations to the server through Solicitar,
 * and checks the verification codes it returns with Validar_Codigos. Validar_Codigos checks the
 * signature through FirmaValida before it reads any field. A successful validation sets the
 * license type, the demo days, the activation date, the features and the validated key, and
 * FechaPermitidaDeActualizacion and ObtenerCaracteristicas read that state. msnError holds the
 * last message and is reset at the start of every server request and every validation. The
 * computer id sent to the server is the same id a code must carry to be accepted.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using ActivacionesBRARAVAN.Properties;
using ActivacionesBRARAVAN.WSServiciosBraravan;

namespace ActivacionesBRARAVAN
{
    /// <summary>
    /// Habla con el servidor de licencias (Settings.WebServiceActivacion) y valida los códigos de
    /// verificación que emite. Cada solicitud es un POST con los campos operacion, producto, version,
    /// equipo, nombreEquipo, clave y verificacion; el servidor contesta "OK &lt;dato&gt;" o
    /// "ERROR &lt;motivo&gt;". Un código de verificación es "&lt;datos en Base64&gt;.&lt;firma en Base64&gt;", con
    /// datos = idProducto|idComputadora|claveActivacion|P o D|díasDemo|aaaa-MM-dd|característica,...
    /// firmados por el servidor con las claves del producto (HMAC-SHA256 de ClaveEncriptacion y
    /// ClavePersistente) o, si se da la clave pública, con RSA-SHA256.
    /// </summary>
    public class clsLicencia
    {
        private int IdProducto;
        private string NombreProducto;
        private short VMayor;
        private short VMenor;
        private string ClaveEncriptacion;
        private string ClavePersistente;
        /// <summary>
        /// Empty selects the shared-key HMAC check; any other value is read as an RSA public key in
        /// XML form.
        /// </summary>
        private string PublicKey;
        /// <summary>
        /// After a successful demo validation this holds a notice with the remaining days, not an
        /// error.
        /// </summary>
        private string msnError = "";
        private TipoLicenciamiento tipoLicencia;
        private int diasDemo;
        /// <summary>
        /// Activation key from the last accepted code; it stays empty until a code is accepted.
        /// </summary>
        private string claveValidada = "";
        private DateTime fechaActivacion;
        private List<string> caracteristicas = new List<string>();
        /// <summary>
        /// Months that FechaPermitidaDeActualizacion adds to the activation date; the setter is the
        /// only way to change it.
        /// </summary>
        private short mesesActualizacion = 12;

        public clsLicencia(int idProducto, string nombreProducto, short vMayor, short vMenor, string claveEncriptacion, string clavePersistente)
            : this(idProducto, nombreProducto, vMayor, vMenor, claveEncriptacion, clavePersistente, "")
        {
        }

        public clsLicencia(int idProducto, string nombreProducto, short vMayor, short vMenor, string claveEncriptacion, string clavePersistente, string publickey)
        {
            IdProducto = idProducto;
            NombreProducto = nombreProducto;
            VMayor = vMayor;
            VMenor = vMenor;
            ClaveEncriptacion = claveEncriptacion;
            ClavePersistente = clavePersistente;
            // A null key becomes empty, so FirmaValida can read its Length directly.
            PublicKey = publickey ?? "";
        }

        public TipoLicenciamiento TipoLicencia
        {
            get { return tipoLicencia; }
        }

        public int DiasDemo
        {
            get { return diasDemo; }
        }

        public short MesesActualizacion
        {
            set { mesesActualizacion = value; }
        }

        public string getmsnError()
        {
            return msnError;
        }

        /// <summary>
        /// Identificador de esta computadora: SHA-1 del nombre del equipo, el sistema y los
        /// procesadores, en hexadecimal.
        /// </summary>
        public string ObtenerIdComputadora()
        {
            // Changing any of these inputs or their format changes the id, and codes issued for
            // the old id then fail validation.
            string datos = Environment.MachineName + "|" + Environment.OSVersion.Platform + "|" + Environment.ProcessorCount;
            using (SHA1 sha = SHA1.Create())
                return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(datos))).Replace("-", "").Substring(0, 20);
        }

        public string ObtenernombreEquipo()
        {
            return Environment.MachineName;
        }

        public List<string> ObtenerCaracteristicas()
        {
            // Returns a copy, so callers cannot change the validated code's feature list.
            return new List<string>(caracteristicas);
        }

        /// <summary>
        /// Pide al servidor el código de verificación de la clave de activación; "" si lo rechaza.
        /// </summary>
        public string ActivarLicencia(string claveActivacion)
        {
            string codigo;
            // The code is the text after "OK " in the server's reply.
            return Solicitar("ActivarLicencia", claveActivacion, "", out codigo) ? codigo : "";
        }

        public bool DesActivarLicencia(string claveActivacion)
        {
            string respuesta;
            return Solicitar("DesActivarLicencia", claveActivacion, "", out respuesta);
        }

        public bool VerificarLicenciaEnServidor(string claveActivacion, string claveVerificacion, bool porProxy, out string claveAValidar)
        {
            claveAValidar = "";
            string codigo;
            // When the server rejects the request, claveAValidar stays empty and msnError holds
            // the reason.
            if (!Solicitar("VerificarLicencia", claveActivacion, claveVerificacion, out codigo)) return false;
            claveAValidar = codigo;
            return true;
        }

        /// <summary>
        /// La última versión publicada del producto; lanza la excepción con el motivo si el servidor
        /// no la da.
        /// </summary>
        public void UltimaVersiónSistema(out string version, out string urlVersion, out string notas)
        {
            string respuesta;
            // On failure this throws with the server's reason or the connection error as the
            // message.
            if (!Solicitar("UltimaVersion", "", "", out respuesta)) throw new Exception(msnError);
            // A reply of just "3.2" gives version 3.2 with an empty URL and empty notes; any text
            // after a third '|' is dropped.
            string[] partes = respuesta.Split('|');
            version = partes[0];
            urlVersion = partes.Length > 1 ? partes[1] : "";
            notas = partes.Length > 2 ? partes[2] : "";
        }

        public DateTime? FechaServidor()
        {
            try
            {
                // The server's text is parsed with the invariant culture. Any failure, whether in
                // the call or in parsing, returns null and stores the message.
                return DateTime.Parse(new ServiciosBraravan().FechaServidor(), CultureInfo.InvariantCulture);
            }
            catch (Exception ex)
            {
                msnError = ex.Message;
                return null;
            }
        }

        /// <summary>
        /// Acepta solo un código que el servidor firmó para este producto y esta computadora; de él
        /// toma el tipo de licencia, los días de demostración, la fecha y las características.
        /// </summary>
        public bool Validar_Codigos(string codigo)
        {
            msnError = "";
            try
            {
                // Base64 has no '.', so a well-formed code splits into exactly two parts; a null
                // code splits as empty and fails the check.
                string[] partes = (codigo ?? "").Split('.');
                if (partes.Length != 2 || partes[0].Length == 0)
                {
                    msnError = "El código de verificación no tiene el formato esperado";
                    return false;
                }
                // Invalid Base64 throws FormatException, which the handler at the end reports as a
                // format error.
                byte[] datos = Convert.FromBase64String(partes[0]);
                byte[] firma = Convert.FromBase64String(partes[1]);
                // The signature is checked over the raw bytes before any field is read.
                if (!FirmaValida(datos, firma))
                {
                    msnError = "El código de verificación no fue emitido para este producto";
                    return false;
                }
                string[] campos = Encoding.UTF8.GetString(datos).Split('|');
                // Seven fields are required, and the product and computer must match this
                // instance, so a code issued for another machine is refused even with a valid
                // signature.
                if (campos.Length != 7 || campos[0] != IdProducto.ToString() || campos[1] != ObtenerIdComputadora())
                {
                    msnError = "El código de verificación no corresponde a este producto o a esta computadora";
                    return false;
                }
                claveValidada = campos[2];
                // Any type letter other than "P" counts as a demo.
                tipoLicencia = campos[3] == "P" ? TipoLicenciamiento.Permanente : TipoLicenciamiento.Demo;
                diasDemo = int.Parse(campos[4]);
                fechaActivacion = DateTime.ParseExact(campos[5], "yyyy-MM-dd", CultureInfo.InvariantCulture);
                // Empty entries are dropped: "a,,b" gives two features, and an empty field gives
                // none.
                caracteristicas = new List<string>(campos[6].Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
                // A demo still returns true; the message only reports the remaining days.
                if (tipoLicencia == TipoLicenciamiento.Demo)
                    msnError = "Licencia de demostración: quedan " + diasDemo + " día(s)";
                return true;
            }
            catch (FormatException)
            {
                msnError = "El código de verificación no tiene el formato esperado";
                return false;
            }
        }

        /// <summary>
        /// La fecha de activación del código validado más MesesActualizacion, si la clave es la del
        /// código; "" en otro caso.
        /// </summary>
        public string FechaPermitidaDeActualizacion(string claveActivacion)
        {
            // The comparison is exact, case included, and with no accepted code it fails for any
            // key.
            if (claveValidada.Length == 0 || claveValidada != claveActivacion)
            {
                msnError = "No hay un código de verificación válido para la clave de activación";
                return "";
            }
            // Uses the current culture's short date format; with the default 12 months the result
            // is one year after the code's date.
            return fechaActivacion.AddMonths(mesesActualizacion).ToShortDateString();
        }

        private bool FirmaValida(byte[] datos, byte[] firma)
        {
            // When a public key is given, it replaces the shared-key check entirely.
            if (PublicKey.Length > 0)
            {
                using (RSACryptoServiceProvider rsa = new RSACryptoServiceProvider())
                {
                    rsa.FromXmlString(PublicKey);
                    // Verifies an RSA signature over the SHA-256 hash of the data.
                    return rsa.VerifyData(datos, CryptoConfig.MapNameToOID("SHA256"), firma);
                }
            }
            // The key is the UTF-8 bytes of ClaveEncriptacion followed by ClavePersistente, so
            // changing or swapping either one changes every expected signature.
            using (HMACSHA256 hmac = new HMACSHA256(Encoding.UTF8.GetBytes(ClaveEncriptacion + ClavePersistente)))
            {
                byte[] esperada = hmac.ComputeHash(datos);
                // HMAC-SHA256 gives 32 bytes, so a signature of any other length is refused at
                // once.
                if (esperada.Length != firma.Length) return false;
                int diferencia = 0;
                // Every byte is compared and the differences are combined with OR, so the time
                // taken does not depend on where the first mismatch falls.
                for (int i = 0; i < esperada.Length; i++) diferencia |= esperada[i] ^ firma[i];
                return diferencia == 0;
            }
        }

        private bool Solicitar(string operacion, string clave, string verificacion, out string dato)
        {
            dato = "";
            msnError = "";
            try
            {
                using (WebClient cliente = new WebClient())
                {
                    NameValueCollection campos = new NameValueCollection();
                    campos["operacion"] = operacion;
                    campos["producto"] = IdProducto.ToString();
                    // The version is sent as major.minor, for example 1.0.
                    campos["version"] = VMayor + "." + VMenor;
                    campos["equipo"] = ObtenerIdComputadora();
                    campos["nombreEquipo"] = ObtenernombreEquipo();
                    campos["clave"] = clave;
                    campos["verificacion"] = verificacion;
                    // UploadValues posts the fields as a form to the configured address. The reply
                    // is decoded as UTF-8 and trimmed before the prefix checks.
                    string respuesta = Encoding.UTF8.GetString(cliente.UploadValues(Settings.Default.WebServiceActivacion, campos)).Trim();
                    if (respuesta.StartsWith("OK "))
                    {
                        // A reply of "OK abc" gives dato "abc".
                        dato = respuesta.Substring(3);
                        return true;
                    }
                    // A reply of "ERROR clave usada" stores "clave usada"; any other reply gets
                    // the generic message.
                    msnError = respuesta.StartsWith("ERROR ") ? respuesta.Substring(6) : "Respuesta no válida del servidor de licencias";
                    return false;
                }
            }
            catch (WebException ex)
            {
                // Only network failures are caught here; any other exception reaches the caller.
                msnError = "No se pudo consultar el servidor de licencias: " + ex.Message;
                return false;
            }
        }
    }
}
