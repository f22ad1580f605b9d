/*
 * Tests clsLicencia against a licence server that refuses every request, and check that each
 * operation reports failure in its own way. Activation returns an empty string and a reason.
 * Forged, empty or malformed codes fail validation and leave the licence unvalidated with no
 * features. Deactivation and verification return false, the version query throws, and the server
 * date is null.
 */
using System;
using System.Text;
using ActivacionesBRARAVAN;
using Xunit;

namespace PruebasCSharp
{
    // clsLicencia como la usa clsActivar, contra el servidor de licencias sustituto que siempre rechaza.
    public class LicenciaPruebas
    {
        /// <summary>
        /// xUnit builds a new instance of the test class for each fact, so each test starts with
        /// its own licence object and its own error-message state.
        /// </summary>
        readonly clsLicencia licencia = new clsLicencia(7, "Nomina", 1, 0, "clave-encriptacion", "clave-persistente");

        [Fact]
        public void ActivacionRechazadaDevuelveVacioConMotivo()
        {
            Assert.Equal("", licencia.ActivarLicencia("ABCD-1234"));
            Assert.Contains("rechaza", licencia.getmsnError());
            Assert.Equal(TipoLicenciamiento.SinValidar, licencia.TipoLicencia);
        }

        [Fact]
        public void CodigosInventadosOVaciosNoSeAceptan()
        {
            // The payload starts with the same 7 given to the constructor and this machine's id,
            // so it matches this licence; only the trailing part after the dot, 32 zero bytes,
            // differs from a genuine code.
            string datos = Convert.ToBase64String(Encoding.UTF8.GetBytes("7|" + licencia.ObtenerIdComputadora() + "|ABCD|P|0|2030-01-01|1?4"));
            Assert.False(licencia.Validar_Codigos(datos + "." + Convert.ToBase64String(new byte[32])));
            Assert.False(licencia.Validar_Codigos(""));
            Assert.False(licencia.Validar_Codigos("no es un código"));
            // After the failed validations the error message must be filled in, not left empty.
            Assert.NotEqual("", licencia.getmsnError());
            Assert.Equal(TipoLicenciamiento.SinValidar, licencia.TipoLicencia);
            Assert.Empty(licencia.ObtenerCaracteristicas());
            Assert.Equal("", licencia.FechaPermitidaDeActualizacion("ABCD"));
        }

        [Fact]
        public void DesactivacionVerificacionVersionYFechaRechazadas()
        {
            Assert.False(licencia.DesActivarLicencia("ABCD-1234"));
            string claveAValidar;
            Assert.False(licencia.VerificarLicenciaEnServidor("ABCD-1234", "x", true, out claveAValidar));
            Assert.Equal("", claveAValidar);
            string version, url, notas;
            // Assert.Throws matches the exact type, so the version query must throw
            // System.Exception itself and not a subclass.
            Assert.Throws<Exception>(() => licencia.UltimaVersiónSistema(out version, out url, out notas));
            Assert.Null(licencia.FechaServidor());
        }
    }
}
