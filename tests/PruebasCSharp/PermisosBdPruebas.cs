/*
 * Creates a small users-and-components schema in a fresh database before each test, then checks
 * Permisos and PermisosT against it. Permisos checks a login for a system and looks up the
 * permission number a user holds on one component. PermisosT loads all of a user's components for
 * a system and answers per component. Ana holds 21 on btnGuardar and 10 on btnBorrar, which the
 * flag assertions decode. One test repeats the queries through a tiny connection pool to show that
 * every call gives its connection back.
 */
using BasedeDatos;
using BRARAVAN.AdministracionInterface;
using Xunit;

namespace PruebasCSharp
{
    public class PermisosBdPruebas
    {
        /// <summary>
        /// Servidor.Conexion adds a random suffix to the database name, and xUnit makes a new
        /// instance per test, so each test works in a database of its own.
        /// </summary>
        readonly string cn = Servidor.Conexion("permisos");

        /// <summary>
        /// Runs before every fact. The two permission numbers are chosen to split the five flags
        /// between them: 21 = 16 + 4 + 1 and 10 = 8 + 2.
        /// </summary>
        public PermisosBdPruebas()
        {
            // Las tablas de Administracion.construirBD de Admin que leen Permisos y PermisosT.
            new SqlServer().ExecuteQuerySet(
                "CREATE TABLE Grupo (idGrupo VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(idGrupo));" +
                "CREATE TABLE Sistema (idSistema VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(idSistema));" +
                "CREATE TABLE Estado (idEstado INTEGER identity(1,1), NombreEstado VARCHAR(100) NOT NULL, PRIMARY KEY(idEstado));" +
                "CREATE TABLE Usuario (idUsuario VARCHAR(100) NOT NULL, Grupo_idGrupo VARCHAR(100) NOT NULL, Pasword VARCHAR(100) NOT NULL, PRIMARY KEY(idUsuario), FOREIGN KEY(Grupo_idGrupo) REFERENCES Grupo(idGrupo));" +
                "CREATE TABLE Componente (NombreComponente VARCHAR(100) NOT NULL, Sistema_idSistema VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(NombreComponente, Sistema_idSistema));" +
                "CREATE TABLE Usuario_tiene_Componente (Usuario_idUsuario VARCHAR(100) NOT NULL, Componente_NombreComponente VARCHAR(100) NOT NULL, Componente_Sistema_idSistema VARCHAR(100) NOT NULL, Estado_idEstado INTEGER NOT NULL, PRIMARY KEY(Usuario_idUsuario, Componente_NombreComponente, Componente_Sistema_idSistema));" +
                "INSERT INTO Grupo VALUES ('Ventas', ''); INSERT INTO Sistema VALUES ('Facturas', '');" +
                "INSERT INTO Usuario VALUES ('ana', 'Ventas', 'secreto');" +
                "INSERT INTO Componente VALUES ('btnGuardar', 'Facturas', ''); INSERT INTO Componente VALUES ('btnBorrar', 'Facturas', '');" +
                "INSERT INTO Usuario_tiene_Componente VALUES ('ana', 'btnGuardar', 'Facturas', 21); INSERT INTO Usuario_tiene_Componente VALUES ('ana', 'btnBorrar', 'Facturas', 10)", cn);
        }

        [Fact]
        public void AccesoYNumeroDePermiso()
        {
            Permisos p = new Permisos();
            Assert.True(p.acceso("ana", "secreto", "Facturas", cn));
            // A wrong password and a system ana has no data for must both be refused.
            Assert.False(p.acceso("ana", "otra", "Facturas", cn));
            Assert.False(p.acceso("ana", "secreto", "Nomina", cn));
            Assert.Equal(21, p.getPermisos("ana", "btnGuardar", "Facturas", cn));
            // A component with no row for the user yields 0, which decodes to no flags at all.
            Assert.Equal(0, p.getPermisos("ana", "btnNada", "Facturas", cn));
        }

        [Fact]
        public void ConsultasRepetidasDevuelvenSusConexiones()
        {
            // With at most two pooled connections and three rounds of several calls, any call that
            // kept its connection open would exhaust the pool, and the next open would fail after
            // the 3-second timeout.
            string dos = cn + ";Max Pool Size=2;Connect Timeout=3";
            for (int i = 0; i < 3; i++)
            {
                Assert.True(new Permisos().acceso("ana", "secreto", "Facturas", dos));
                Assert.Equal(21, new Permisos().getPermisos("ana", "btnGuardar", "Facturas", dos));
                PermisosT t = new PermisosT();
                t.getPermisos("ana", "Facturas", dos);
                // True because 21 includes the 16 bit that Agregar reads.
                Assert.True(t.Agregar("btnGuardar"));
            }
        }

        [Fact]
        public void PermisosTCargaCadaObjeto()
        {
            PermisosT t = new PermisosT();
            t.getPermisos("ana", "Facturas", cn);
            // 21 = 1 + 4 + 16, the Eliminar, Imprimir and Agregar bits.
            Assert.True(t.Eliminar("btnGuardar") && t.Imprimir("btnGuardar") && t.Agregar("btnGuardar"));
            Assert.False(t.Ejecutar("btnGuardar") || t.Editar("btnGuardar"));
            // 10 = 2 + 8, the Ejecutar and Editar bits.
            Assert.True(t.Ejecutar("btnBorrar") && t.Editar("btnBorrar"));
            Assert.False(t.Eliminar("btnBorrar") || t.Imprimir("btnBorrar") || t.Agregar("btnBorrar"));
            // An object that was never loaded answers false.
            Assert.False(t.Agregar("btnNada"));
        }
    }
}
