/*
 * Manages licence activation of one product on the local computer by joining a local record store
 * (clsDatos) with licence checks and remote calls made through clsLicencia. Each constructor
 * checks the product data, asks clsLicencia for the computer identifier and name, opens the store
 * with them, and then switches the thread culture to es-MX until Dispose restores it. The
 * activation key and the verification code are stored per product and computer. ActivarSistema
 * obtains, validates and saves a code, and the VerificarSistema overloads read both back and
 * re-activate or re-check with the server when needed. Most public methods report failure through
 * getError instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Data.OleDb;
using System.Globalization;
using System.Threading;
using ActivacionesBRARAVAN.WSServiciosBraravan;
using ActivacionesBRARAVAN.Properties;

namespace ActivacionesBRARAVAN
{
    /// <summary>
    /// Dispose should be called on the thread that built the object, because restoring the culture
    /// acts on the current thread.
    /// </summary>
    public class clsActivar : IDisposable
    {
        /// <summary>
        /// A rental key with fewer than this many days left still passes but sets a warning. For
        /// example, 10 days left gives a warning, while 15 days left does not.
        /// </summary>
        private const short DiasAvisoVencimiento = 15;
        private clsDatos objDatos;
        /// <summary>
        /// Holds the licence state that was validated last. Type, demo days and features are read
        /// from it after each validation.
        /// </summary>
        private clsLicencia objLicencia;
        private string IdComputer;
        private string NombreEquipo;
        private Int16 IdProducto;
        private string NombreProducto;
        private Int16 VMayor;
        private Int16 VMenor;
        private string ClaveEncriptacion;
        private string ClavePersistente;
        /// <summary>
        /// Code accepted or reread by this instance. It is null until an activation or verification
        /// call sets it.
        /// </summary>
        private string ClaveVerificada;
        /// <summary>
        /// Message of the last failure or warning. Most operations reset it when they start, and
        /// callers read it through getError.
        /// </summary>
        private string msnError;
        /// <summary>
        /// Culture saved by CambiarIdioma(true). It is set back to null after being restored, so a
        /// second Dispose changes nothing.
        /// </summary>
        CultureInfo originalCulture;
        /// <summary>
        /// When true, the activation and verification methods return true at once, without reading
        /// or writing the store.
        /// </summary>
        private bool activacionForzada;
        TipoLicenciamiento tipoLicencia;
        private int diasDemo;
        /// <summary>
        /// Set by ObtenerPeriodo when the licence features name a rental period. It decides whether
        /// the update check compares dates with today or with the version date.
        /// </summary>
        private bool EsClaveRenta = false;

        public int DiasDemo
        {
            get
            {
                return diasDemo;
            }
        }

        public clsActivar(Int16 Idproducto, string Nombreproducto, Int16 Vmayor, Int16 Vmenor, string Claveencriptacion, string Clavepersistente)
        {
            msnError = "";
            try
            {
                // ValidarDatos checks the arguments and also copies them into the fields. The next
                // line reads those fields, so this call must come first.
                ValidarDatos(Idproducto, Nombreproducto, Vmayor, Vmenor, Claveencriptacion, Clavepersistente);
                // clsLicencia is built before the store because it supplies the computer
                // identifier and name that the store registers.
                objLicencia = new clsLicencia((int)IdProducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente);
                IdComputer = objLicencia.ObtenerIdComputadora();
                NombreEquipo = objLicencia.ObtenernombreEquipo();
                // Opening the store inserts the computer and product rows when they are not there
                // yet.
                objDatos = new clsDatos(IdComputer, NombreEquipo, Idproducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente);
            }
            catch (Exception ex)
            {
                // Any failure, including a validation error, is rethrown as a new exception with a
                // prefixed message, and the same text goes to msnError. The original exception is
                // not attached.
                msnError = "Error al crear el objeto: " + ex.Message;
                throw new Exception("Error al crear el objeto: " + ex.Message);
            }
            // The culture changes only after construction succeeds, so this constructor leaves the
            // thread culture alone when it throws.
            CambiarIdioma(true);
        }

        public clsActivar(Int16 Idproducto, string Nombreproducto, Int16 Vmayor, Int16 Vmenor, string Claveencriptacion, string Clavepersistente, bool es64Bits)
        {
            msnError = "";
            try
            {
                // Sets es-MX before validation and store setup, so those steps run under that
                // culture.
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
                ValidarDatos(Idproducto, Nombreproducto, Vmayor, Vmenor, Claveencriptacion, Clavepersistente);
                objLicencia = new clsLicencia((int)IdProducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente);
                IdComputer = objLicencia.ObtenerIdComputadora();
                NombreEquipo = objLicencia.ObtenernombreEquipo();
                // Uses the store constructor that reads the separate 64-bit connection setting.
                // That constructor opens its connection on the first query.
                objDatos = new clsDatos(IdComputer, NombreEquipo, Idproducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente, es64Bits);
            }
            catch (Exception ex)
            {
                msnError = "Error al crear el objeto: " + ex.Message;
                throw new Exception("Error al crear el objeto: " + ex.Message);
            }
            CambiarIdioma(true);
        }

        public clsActivar(Int16 Idproducto, string Nombreproducto, Int16 Vmayor, Int16 Vmenor, string Claveencriptacion, string Clavepersistente, bool es64Bits, string publickey)
        {
            msnError = "";
            try
            {
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
                ValidarDatos(Idproducto, Nombreproducto, Vmayor, Vmenor, Claveencriptacion, Clavepersistente);
                // Same as the 64-bit constructor, except that publickey is passed on to
                // clsLicencia.
                objLicencia = new clsLicencia((int)IdProducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente, publickey);
                IdComputer = objLicencia.ObtenerIdComputadora();
                NombreEquipo = objLicencia.ObtenernombreEquipo();
                objDatos = new clsDatos(IdComputer, NombreEquipo, Idproducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente, es64Bits);
            }
            catch (Exception ex)
            {
                msnError = "Error al crear el objeto: " + ex.Message;
                throw new Exception("Error al crear el objeto: " + ex.Message);
            }
            CambiarIdioma(true);
        }

        #region IDisposable Members

        /// <summary>
        /// Closes the store and restores the culture. A repeated call is harmless, because the
        /// close checks the connection state and the culture is restored only while one is saved.
        /// </summary>
        public void Dispose()
        {
            if (objDatos != null)
                objDatos.Dispose();
            CambiarIdioma(false);
        }

        #endregion

        ~clsActivar()
        {
            // Lets the finalizer run Dispose when the caller did not.
            this.Dispose();
        }

        public string getError()
        {
            return msnError;
        }
        public string getClaveVerificacion()
        {
            // Returns the in-memory code, not the stored one, so it is null or stale until this
            // instance activates or verifies.
            return ClaveVerificada;
        }
        public string getClaveActivacion()
        {
            // Reads the key from the newest activation row for this product and computer, and
            // returns empty when no row exists.
            return objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");
        }
        public string getIdComputer()
        {
            return IdComputer;
        }
        public string getNombreEquipo()
        {
            return NombreEquipo;
        }

        /// <summary>
        /// Type copied from clsLicencia at the last successful validation in this instance. Before
        /// that it keeps the enum's default value.
        /// </summary>
        public TipoLicenciamiento TipoLicencia
        {
            get
            {
                return tipoLicencia;
            }
        }
        /// <summary>
        /// Returns the same field as DiasDemo.
        /// </summary>
        public int DiasDemos
        {
            get
            {
                return diasDemo;
            }
        }

        public DateTime getFechaActivacion()
        {
            DateTime dtmFecha;
            string strFecha;
            strFecha = objDatos.DatosActivacion(IdProducto, IdComputer, "Fecha_Activacion");
            // An empty stored date returns one month before today.
            dtmFecha = DateTime.Today.AddMonths(-1);
            if (strFecha.Length > 0)
                DateTime.TryParse(strFecha, out dtmFecha);
            return dtmFecha;
        }

        /// <summary>
        /// Checks run in order and throw on the first failure, with msnError holding the same text.
        /// The fields are assigned only after every check passes. Reading Length on a null name or
        /// key throws NullReferenceException instead.
        /// </summary>
        private void ValidarDatos(short Idproducto, string Nombreproducto, short Vmayor, short Vmenor, string Claveencriptacion, string Clavepersistente)
        {
            msnError = "";
            // The product id must be 1 or more, while the version numbers may be 0.
            if (Idproducto <= 0)
            {
                msnError = "El valor idProducto debe ser mayor a 0";
                throw new Exception(msnError);
            }
            if (Nombreproducto.Length == 0)
            {
                msnError = "El valor NombreProducto es requerido";
                throw new Exception(msnError);
            }
            if (Vmayor < 0)
            {
                msnError = "El valor VMayor debe ser mayor o igual a 0";
                throw new Exception(msnError);
            }
            if (Vmenor < 0)
            {
                msnError = "El valor VMenor debe ser mayor o igual a 0";
                throw new Exception(msnError);
            }
            if (Claveencriptacion.Length == 0)
            {
                msnError = "El valor ClaveEncriptacion es requerido";
                throw new Exception(msnError);
            }
            if (Clavepersistente.Length == 0)
            {
                msnError = "El valor ClavePersistente es requerido";
                throw new Exception(msnError);
            }
            IdProducto = Idproducto;
            NombreProducto = Nombreproducto;
            VMayor = Vmayor;
            VMenor = Vmenor;
            ClaveEncriptacion = Claveencriptacion;
            ClavePersistente = Clavepersistente;
		}

        /// <summary>
        /// Realiza la activacion del sistema en la computadora.
        /// </summary>
        /// <param name="ClaveActivacion">Clave de Activación recibida</param>
        public bool ActivarSistema(string ClaveActivacion)
        {
            bool rValor = false;
            msnError = "";
            string ClaveVerifica = "";
            // An empty key throws instead of returning false, even before the forced-activation
            // check.
            if (ClaveActivacion.Length == 0)
            {
                msnError = "La Clave de Activación es requerida";
                throw new Exception(msnError);
            }
            // Forced activation succeeds without contacting the server or writing anything.
            if (activacionForzada)
            {
                return true;
            }

            try
            {
                //SE REALIZA LA ACTIVACION POR PROXY
                //OPCION POR LA CUAL SE OBTIENE LA CADENA PARA EL REGISTRO
                ClaveVerifica = objLicencia.ActivarLicencia(ClaveActivacion);
                
                //SE ACTIVA EL SISTEMA
                if (ClaveVerifica != "")
                {
                    //VALIDAR LOS CODIGOS DE ACTIVACION OBTENIDO DE NUESTRO SERVIDOR
                    rValor = objLicencia.Validar_Codigos(ClaveVerifica);
                    //ACTIVAR LA CLAVE DE PRODUCTO
                    if (rValor)
                    {
                        // On success the code is kept in memory and saved together with the key.
                        // Licence type and demo days are taken from clsLicencia after the
                        // validation.
                        ClaveVerificada = ClaveVerifica;
                        objDatos.GuardarActivacion(IdProducto, IdComputer, ClaveActivacion, ClaveVerifica, true);
                        tipoLicencia = objLicencia.TipoLicencia;
                        diasDemo = objLicencia.DiasDemo;
                        // A non-permanent licence still returns true but carries clsLicencia's
                        // message, so callers should read getError even after success.
                        if (tipoLicencia != TipoLicenciamiento.Permanente)
                        {
                            msnError = objLicencia.getmsnError();
                        }
                    }
                    else
                    {
                        msnError = objLicencia.getmsnError();
                    }
                }
                else
                {
                    // An empty verification code from clsLicencia means activation failed, and
                    // clsLicencia's message explains why.
                    msnError = objLicencia.getmsnError();
                }
            }
            catch (Exception ex)
            {
                rValor = false;
                // Exceptions from clsLicencia or the store turn into false with their message.
                msnError = ex.Message;
            }
            return rValor;
        }

        /// <summary>
        /// Realiza la activacion del sistema en la computadora.
        /// </summary>
        /// <param name="claveActivacion">Clave de Activación recibida</param>
        public bool ActivarSistema(string claveActivacion, DateTime fechaVersionProducto)
        {
            bool bResultado;

            // Activation has already saved the key and code when this returns, so the update check
            // reads the key that was just stored.
            bResultado = ActivarSistema(claveActivacion);
            if (bResultado)
            {
                // msnError is replaced by the update-check message, which is empty when there is
                // no warning.
                bResultado = ValidarActualizacion(fechaVersionProducto, out msnError);
            }

            if (bResultado)
            {
                // The product's version date is recorded only when activation and the update check
                // both succeed.
                objDatos.ModificarVersionProducto(IdProducto, fechaVersionProducto);
            }
            else
            {
                ClaveVerificada = "";
                // After any failure, including a failed activation, the stored code is blanked
                // while the key is kept. The next verification then finds no code and retries
                // activation.
                objDatos.GuardarActivacion(IdProducto, IdComputer, claveActivacion, "", true);
            }

            return bResultado;
        }
        /// <summary>
        /// Función para verificar la activación del sistema para que pueda ser utilizado.
        /// </summary>
        /// <returns>Regresa si se puede utilizar el sistema</returns>
        public bool VerificarSistema(out List<string> caracteristicasDisponibles)
        {
            // Full verification runs first, and the list stays empty unless it passes.
            bool bResultado = VerificarSistema();
            caracteristicasDisponibles = new List<string>();
            string strClaveVerifica;

            if (activacionForzada)
            {
                // Forced activation returns true with an empty feature list.
                return true;
            }

            if (bResultado)
            {
                strClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");

                // Features are requested only after a successful verification, from the same
                // objLicencia that has just validated a code.
                caracteristicasDisponibles = objLicencia.ObtenerCaracteristicas();
                EsClaveRenta = false;
            }

            return bResultado;
        }

        /// <summary>
        /// Función para verificar la activación del sistema para que pueda ser utilizado.
        /// </summary>
        /// <returns>Regresa si se puede utilizar el sistema</returns>
        public bool VerificarSistema()
        {
            bool rValor = false;
            msnError = "";
            if (activacionForzada)
            {
                return true;
            }
            // Both values come from the newest activation row, and each is empty when there is no
            // row.
            string ClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            string ClaveActiva = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");

            // With no stored code but a stored key, activation is retried with that key. With
            // neither, the system counts as not activated.
            if (ClaveVerifica == "")
            {
                if (ClaveActiva != "")
                {
                    rValor = ActivarSistema(ClaveActiva);
                    tipoLicencia = objLicencia.TipoLicencia;
                    diasDemo = objLicencia.DiasDemo;
                    // Reread from the store so ClaveVerificada matches what activation saved. It
                    // stays empty when activation failed.
                    ClaveVerificada = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
                }
                else
                {
                    msnError = "El sistema no esta Activado";
                }
            }
            else
            {
                //VALIDA LA VERIFICACION DEL SISTEMA CAMBIO
                rValor = objLicencia.Validar_Codigos(ClaveVerifica);
                // A stored code that no longer validates leads to re-activation with the stored
                // key, except when the type from an earlier check is Demo. If no key is stored,
                // ActivarSistema throws and the exception leaves this method.
                if (!rValor)
                {
                    if (tipoLicencia != TipoLicenciamiento.Demo)
                    {
                        rValor = ActivarSistema(ClaveActiva);
                    }
                    // msnError takes clsLicencia's message whether or not re-activation succeeded.
                    msnError = objLicencia.getmsnError();
                }
                else
                {
                    tipoLicencia = objLicencia.TipoLicencia;
                    diasDemo = objLicencia.DiasDemo;
                    // A valid non-permanent licence passes with clsLicencia's message as a
                    // warning.
                    if (tipoLicencia != TipoLicenciamiento.Permanente)
                    {
                        msnError = objLicencia.getmsnError();
                    }
                }
                ClaveVerificada = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            }
            // Clears the rental flag, so any later update check must call ObtenerPeriodo again, as
            // ValidarActualizacion does.
            EsClaveRenta = false;
            return rValor;
        }
        
        /// <summary>
        /// Sobrecarga que recibe reglas adicionales del producto para verificar si puede accesar
        /// </summary>
        /// <param name="fechaVersionProducto">Fecha en la que se genera la versión del producto</param>
        /// <returns>Returns true si el sistema es válido.</returns>
        public bool VerificarSistema(DateTime fechaVersionProducto)
        {
            bool bResultado = false;
            msnError = "";
            if (activacionForzada)
            {
                return true;
            }

            string strClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            string strClave = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");

            // Without a stored key, verification fails at once and asks for the key again.
            if (strClave == "")
            {
                msnError = "La clave de activación no es válida. Ingrese nuevamente su clave de activación para activar el sistema.";
                return bResultado;
            }

            if (strClaveVerifica == "")
            {
                // The two-argument ActivarSistema already runs the update check and blanks the
                // code on failure. The check then runs a second time here, and msnError keeps this
                // second result.
                bResultado = ActivarSistema(strClave, fechaVersionProducto);
                if (bResultado)
                {
                    bResultado = ValidarActualizacion(fechaVersionProducto, out msnError);
                }
                ClaveVerificada = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            }
            else
            {
                // A code that fails local validation is rechecked with the server. Only a
                // successful server check updates the stored version date.
                bResultado = objLicencia.Validar_Codigos(strClaveVerifica);
                if (!bResultado)
                {
                    bResultado = VerificarLicenciaEnServidor(strClave, strClaveVerifica);
                    if (bResultado)
                        objDatos.ModificarVersionProducto(IdProducto, fechaVersionProducto);
                }
                // The update-date check applies whether the code passed locally or through the
                // server.
                if (bResultado)
                {
                    bResultado = ValidarActualizacion(fechaVersionProducto, out msnError);
                }
            }
            return bResultado;
        }

        /// <summary>
        /// Sobrecarga que recibe reglas adicionales del producto para verificar si puede accesar
        /// </summary>
        /// <param name="fechaVersionProducto">Fecha en la que se genera la versión del producto</param>
        /// <returns>Returns true si el sistema es válido.</returns>
        public bool VerificarSistema(DateTime fechaVersionProducto, out List<string> caracteristicasDisponibles)
        {
            // Same as the other list overload, but it uses the version-date verification.
            bool bResultado = VerificarSistema(fechaVersionProducto);
            caracteristicasDisponibles = new List<string>();
            string strClaveVerifica;

            if (bResultado)
            {
                strClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");

                caracteristicasDisponibles = objLicencia.ObtenerCaracteristicas();
            }

            return bResultado;
        }

        public bool ValidarLicencia(DateTime fechaVersionProducto, out List<string> caracteristicasDisponibles)
        {
            // Both values come from the newest row. An empty key makes VerificarLicenciaEnServidor
            // throw, and the exception leaves this method.
            string strClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            string strClave = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");
            if (VerificarLicenciaEnServidor(strClave, strClaveVerifica))
            {
                objDatos.ModificarVersionProducto(IdProducto, fechaVersionProducto);
            }

            // The update check runs whatever the server returned, and its message replaces the
            // server's message.
            bool bResultado = ValidarActualizacion(fechaVersionProducto, out msnError);
            caracteristicasDisponibles = new List<string>();
            if (bResultado)
            {
                caracteristicasDisponibles = objLicencia.ObtenerCaracteristicas();
            }
            return bResultado;
        }

        /// <summary>
        /// Realiza la desactivación del sistema.
        /// </summary>
        /// <returns></returns>
        public bool DesActivarSistema()
        {
            bool rValor = false;
            string ClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            string ClaveActiva = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");
            // A stored key and a stored code are both required, and without them this throws
            // instead of returning false.
            if (ClaveActiva.Length == 0 || ClaveVerifica.Length == 0)
            {
                msnError = "El sistema no esta Activado correctamente";
                throw new Exception(msnError);
            }
            try
            {
                // On success the existing row is kept with its key and code blanked, so later
                // verification reports that the system is not activated.
                rValor = objLicencia.DesActivarLicencia(ClaveActiva);
                if (rValor)
                {
                    objDatos.GuardarActivacion(IdProducto, IdComputer, "", "", true);
                }
                else
                {
                    msnError = objLicencia.getmsnError();
                }
            }
            catch (Exception ex)
            {
                // Exceptions from clsLicencia or the store turn into false with their message.
                msnError = ex.Message;
            }
            return rValor;
        }

        public bool ObtenerVersionSistema(out string version, out string urlVersion, out string notas)
        {
            bool resultado = false;

            try
            {
                objLicencia.UltimaVersiónSistema(out version, out urlVersion, out notas);

                resultado = true;
            }
            catch (Exception ex)
            {
                // The out values must be assigned on this path too, because the call may have
                // thrown before setting them.
                version = "";
                urlVersion = "";
                notas = "";
                msnError = ex.Message;
            }

            return resultado;
        }

        /// <summary>
        /// Validación de la nueva función de la clave del producto
        /// </summary>
        /// <param name="fechaVersionProducto"></param>
        /// <param name="mensaje"></param>
        /// <returns></returns>
        private bool ValidarActualizacion(DateTime fechaVersionProducto, out string mensaje)
        {
            mensaje = "";
            // The key is read from the store, so it reflects any key that activation saved just
            // before this call.
            string strClave = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");

            //Se obtiene periodo de vigencia de la clave
            ObtenerPeriodo();

            //valida la cadena
            string strFechaActualiza = objLicencia.FechaPermitidaDeActualizacion(strClave);
            bool bResultado = false;
            // An empty date string from clsLicencia means the key carries no update date, and
            // clsLicencia's message is appended to the text.
            if (strFechaActualiza != "")
            {
                DateTime fechaPermitidaActualizacion;
                // The date is parsed with the current culture. A non-empty string that does not
                // parse fails, and the string is appended to the message.
                if (DateTime.TryParse(strFechaActualiza, out fechaPermitidaActualizacion))
                {
                    // For a rental key, days left equals the permitted date minus today, truncated
                    // to an Int16. For example, a permitted date of 20 March against 10 March
                    // gives 10, which passes with a warning because 10 is below 15. Against 21
                    // March it gives -1, which fails as expired.
                    if (EsClaveRenta)
                    {
                        TimeSpan ts = fechaPermitidaActualizacion - DateTime.Today;
                        Int16 diasRestantes = (Int16)ts.TotalDays;
                        if (diasRestantes >= 0)
                        {
                            bResultado = true;
                            if (diasRestantes < DiasAvisoVencimiento)
                                mensaje = "La licencia vence el " + fechaPermitidaActualizacion.ToShortDateString() + ". Usted podrá continuar utilizando el sistema por " + diasRestantes + " día(s).";
                        }
                        else
                        {
                            mensaje = "La licencia registrada en este equipo esta Vencida.";
                        }
                    }
                    else if (DateTime.Compare(fechaVersionProducto, fechaPermitidaActualizacion) <= 0)
                        bResultado = true;
                    else
                    {
                        // Reached by an update key when the version date is later than the
                        // permitted date. For example, a 1 June version against 31 May fails,
                        // while equal dates pass.
                        mensaje = "La fecha permitida de actualización de su sistema es mayor a la fecha de generación de esta versión. Deberá desinstalar esta versión y reinstalar una versión anterior.";
                    }
                }
                else
                    mensaje = "No se ha indicado la fecha de actualización en la clave de Activación. Contacte a nuestra área de Licencias. " + strFechaActualiza;
            }
            else
            {
                mensaje = "No se ha indicado la fecha de actualización en la clave de Activación. Contacte a nuestra área de Licencias. " + objLicencia.getmsnError();
            }

            return bResultado;
        }

        /// <summary>
        /// Takes the first feature that starts with 1 (rental) or 2 (update). It reads the first
        /// character as the kind and the third as the period code, then gives objLicencia the
        /// period in months.
        /// </summary>
        private void ObtenerPeriodo()
        {
            List<string> lstCaracterisitcas = objLicencia.ObtenerCaracteristicas();
            string strPeriodo = "";
            EsClaveRenta = false;
            // With no features at all, objLicencia is left untouched and EsClaveRenta stays false.
            if (lstCaracterisitcas.Count > 0)
            {
                foreach (string strCaracteristica in lstCaracterisitcas)
                {
                    //Clave Renta
                    if (strCaracteristica.StartsWith("1") || strCaracteristica.StartsWith("2"))
                    {
                        strPeriodo = strCaracteristica;
                        break;
                    }
                }
                // Twelve months is kept when no period feature exists or its code is not listed.
                // For example, code 8 under kind 2 keeps 12.
                short meses = 12;
                //obtiene los valores del caracteristico
                if (strPeriodo != "")
                {
                    string tipoPeriodo = strPeriodo.Substring(0, 1);
                    // A matching feature shorter than three characters makes Substring throw
                    // ArgumentOutOfRangeException, and this method does not catch it.
                    string numeroPeriodo = strPeriodo.Substring(2, 1);

                    switch (tipoPeriodo)
                    { //Clave renta
                        // Only kind 1 marks the key as rental, and its codes 1, 2, 4 and 8 map to
                        // 3, 6, 12 and 24 months.
                        case "1": EsClaveRenta = true;
                            switch (numeroPeriodo)
                            {
                                case "1": meses = 3; //Trimestral
                                    break;
                                case "2": meses = 6; //Semestral
                                    break;
                                case "4": meses = 12; //Anual
                                    break;
                                case "8": meses = 24; //Bianual
                                    break;
                                default: break;
                            }
                            break;
                        //Clave de actualización
                        case "2": switch (numeroPeriodo)
                            {
                                case "1": meses = 1; //Mensual
                                    break;
                                case "2": meses = 6; //Semestral
                                    break;
                                case "4": meses = 12; //Anual
                                    break;
                                default: break;
                            }
                            break;
                        default: break;
                    }
                }

                // Assigned whenever at least one feature exists, even when none of them names a
                // period.
                objLicencia.MesesActualizacion = meses;
            }
        }

        public string ObtenerFechaActualizacion(out bool esRenta)
        {
            msnError = "";
            string ClaveActiva = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveActivacion");
            string ClaveVerifica = objDatos.DatosActivacion(IdProducto, IdComputer, "ClaveVerificada");
            // Only a stored code leads anywhere. It is validated to load the licence state, with
            // the result ignored, and then the period and the permitted date are read.
            if (ClaveVerifica.Length > 0)
            {
                objLicencia.Validar_Codigos(ClaveVerifica);
                ObtenerPeriodo();
                string strFechaActualiza = objLicencia.FechaPermitidaDeActualizacion(ClaveActiva);
                esRenta = EsClaveRenta;
                if (strFechaActualiza != "")
                {
                    DateTime fechaPermitidaActualizacion;
                    if (DateTime.TryParse(strFechaActualiza, out fechaPermitidaActualizacion))
                    { //Clave renta
                        // Uses the same day count and 15-day warning as ValidarActualizacion, but
                        // it only sets messages. The date string is returned even when the licence
                        // has expired.
                        if (EsClaveRenta)
                        {
                            TimeSpan ts = fechaPermitidaActualizacion - DateTime.Today;
                            Int16 diasRestantes = (Int16)ts.TotalDays;
                            if (diasRestantes >= 0)
                            {
                                if (diasRestantes < DiasAvisoVencimiento)
                                    msnError = "La licencia vence el " + fechaPermitidaActualizacion.ToShortDateString() + ". Usted podrá continuar utilizando el sistema por " + diasRestantes + " día(s).";
                            }
                            else
                            {
                                msnError = "La licencia registrada en este equipo esta Vencida.";
                            }
                        }
                    }
                    else
                    {
                        // The string is cleared first, so callers get an empty result and nothing
                        // is appended to the message.
                        strFechaActualiza = "";
                        msnError = "No se ha indicado la fecha de actualización en la clave de Activación. Contacte a nuestra área de Licencias. " + strFechaActualiza;
                    }
                }
                else
                {
                    // An empty date produces a message only for permanent licences, based on the
                    // type from the last check in this instance.
                    if (TipoLicencia == TipoLicenciamiento.Permanente)
                    {
                        msnError = "No se ha indicado la fecha de actualización en la clave de Activación. Contacte a nuestra área de Licencias. " + objLicencia.getmsnError();
                    }
                }
                return strFechaActualiza;
            }
            else
            {
                // With no stored code, the result is an empty string and esRenta is false.
                esRenta = false;
            }
            return "";
        }
        private bool VerificarLicenciaEnServidor(string ClaveActivacion, string ClaveVerificacion)
        {
            bool rValor = false;
            msnError = "";
            string ClaveVerifica = "";
            // An empty key throws before the try block, so callers see the exception instead of
            // false.
            if (ClaveActivacion.Length == 0)
            {
                msnError = "La Clave de Activación es requerida";
                throw new Exception(msnError);
            }

            try
            {
                //SE REALIZA LA VERIFICACION POR PROXY
                string claveAValidar;
                // When the server check succeeds, it returns through claveAValidar the code to
                // validate locally.
                if (objLicencia.VerificarLicenciaEnServidor(ClaveActivacion, ClaveVerificacion, true, out claveAValidar))
                {
                    //VALIDAR LOS CODIGOS DE ACTIVACION OBTENIDOS DE NUESTRO SERVIDOR
                    rValor = objLicencia.Validar_Codigos(claveAValidar);
                    //ACTIVAR LA CLAVE DE PRODUCTO
                    if (rValor)
                    {
                        ClaveVerificada = claveAValidar;
                        objDatos.GuardarActivacion(IdProducto, IdComputer, ClaveActivacion, ClaveVerifica, true);
                        // On success, licence type and demo days are copied from clsLicencia, as
                        // in ActivarSistema.
                        tipoLicencia = objLicencia.TipoLicencia;
                        diasDemo = objLicencia.DiasDemo;
                        if (tipoLicencia != TipoLicenciamiento.Permanente)
                        {
                            msnError = objLicencia.getmsnError();
                        }
                    }
                    else
                    {
                        //SE ACTIVA EL SISTEMA
                        claveAValidar = objLicencia.ActivarLicencia(ClaveVerifica);
                        
                        // If the returned code does not validate, another code is obtained through
                        // objLicencia.ActivarLicencia and validated the same way.
                        rValor = objLicencia.Validar_Codigos(claveAValidar);
                        if (rValor)
                        {
                            ClaveVerificada = claveAValidar;
                            objDatos.GuardarActivacion(IdProducto, IdComputer, ClaveActivacion, ClaveVerifica, true);
                            tipoLicencia = objLicencia.TipoLicencia;
                            diasDemo = objLicencia.DiasDemo;
                            if (tipoLicencia != TipoLicenciamiento.Permanente)
                            {
                                msnError = objLicencia.getmsnError();
                            }
                        }
                        else
                        {
                            msnError = objLicencia.getmsnError();
                        }
                    }
                }
                else
                {
                    // A failed server check returns false with clsLicencia's message.
                    msnError = objLicencia.getmsnError();
                }
            }
            catch (Exception ex)
            {
                rValor = false;
                // Exceptions from clsLicencia or the store turn into false with their message.
                msnError = ex.Message;
            }
            return rValor;
        }
        public string getURLWebService()
        {
            // Reads the WebServiceActivacion setting, which is a separate setting from the one the
            // ServiciosBraravan client uses for its Url.
            return Settings.Default.WebServiceActivacion;
        }
        public string getFechaServidor()
        {
            // The date in Value is formatted as a short date in the current culture.
            return (objLicencia.FechaServidor()).Value.ToShortDateString();
        }
        /// <summary>
        /// true saves the current culture and switches to es-MX. false restores the saved culture
        /// once and clears it, so repeated calls do nothing. Only CurrentCulture changes, and
        /// CurrentUICulture stays as it is.
        /// </summary>
        private void CambiarIdioma(bool siEstablecer)
        {
            if (siEstablecer)
            {
                originalCulture = Thread.CurrentThread.CurrentCulture;
                Thread.CurrentThread.CurrentCulture = new CultureInfo("es-MX");
            }
            else
            {
                if (originalCulture != null)
                {
                    Thread.CurrentThread.CurrentCulture = originalCulture;
                    originalCulture = null;
                }
            }
        }
	}
}
