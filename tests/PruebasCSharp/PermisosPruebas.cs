/*
 * Checks that the five Permisos flags read bits 1, 2, 4, 8 and 16 of the permission number, and
 * that values of 32 and up set none of them.
 */
using System.Linq;
using BRARAVAN.AdministracionInterface;
using Xunit;

namespace PruebasCSharp
{
    public class PermisosPruebas
    {
        [Fact]
        public void CincoBanderasDelNumeroDePermiso()
        {
            Permisos p = new Permisos();
            // The loop runs to 32 inclusive, so the out-of-range value 32 is also tested and must
            // turn every flag off.
            for (int n = 0; n <= 32; n++)
            {
                bool enRango = n < 32;
                Assert.Equal(enRango && (n & 1) != 0, p.Eliminar(n));
                Assert.Equal(enRango && (n & 2) != 0, p.Ejecutar(n));
                Assert.Equal(enRango && (n & 4) != 0, p.Imprimir(n));
                Assert.Equal(enRango && (n & 8) != 0, p.Editar(n));
                Assert.Equal(enRango && (n & 16) != 0, p.Agregar(n));
            }
        }
    }
}
