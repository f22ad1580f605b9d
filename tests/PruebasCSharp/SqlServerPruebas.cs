/*
 * Runs the SqlServer helpers against a new database for each test, covering DataSet queries,
 * scalar strings, data readers, DataSet updates and stored procedures. On bad SQL each helper is
 * expected to return its own failure value rather than throw. Closed readers must give their
 * connection back to the pool.
 */
using System.Data;
using BasedeDatos;
using Xunit;

namespace PruebasCSharp
{
    public class SqlServerPruebas
    {
        readonly SqlServer sql = new SqlServer();
        readonly string cn = Servidor.Conexion("basededatos");

        [Fact]
        public void ConsultasYCambios()
        {
            // One call runs several semicolon-separated statements and returns true when all
            // succeed.
            Assert.True(sql.ExecuteQuerySet("CREATE TABLE Cliente (id INT NOT NULL, nombre VARCHAR(50), PRIMARY KEY(id)); INSERT INTO Cliente VALUES (1, N'Ana'); INSERT INTO Cliente VALUES (2, 'Luis')", cn));
            DataSet ds = sql.ExecuteQueryGet("SELECT id, nombre FROM dbo.Cliente ORDER BY id", cn);
            Assert.Equal(2, ds.Tables[0].Rows.Count);
            Assert.Equal("Luis", ds.Tables[0].Rows[1]["nombre"]);
            // The third argument names the table inside the returned DataSet.
            Assert.Equal("Clientes", sql.ExecuteQueryGet("SELECT * FROM Cliente", cn, "Clientes").Tables["Clientes"].TableName);
            // The scalar helper returns the first value as a string, so COUNT(*) comes back as
            // "2".
            Assert.Equal("2", sql.ExecuteQueryGetString("SELECT COUNT(*) FROM Cliente", cn));
            using (var rd = sql.ExecuteQueryGetReader("SELECT nombre FROM Cliente WHERE id = 1", cn))
            {
                Assert.True(rd.Read());
                Assert.Equal("Ana", rd.GetString(0));
            }
        }

        [Fact]
        public void ErroresDevuelvenElValorDeFalla()
        {
            Assert.Equal("1", sql.ExecuteQueryGetString("SELECT 1", cn));
            sql.ExecuteQueryGetReader("SELECT 1", cn).Close();
            // The failure values are false, a DataSet with no tables, null, null and false, in the
            // order of the calls below.
            Assert.False(sql.ExecuteQuerySet("INSERT INTO NoExiste VALUES (1)", cn));
            Assert.Empty(sql.ExecuteQueryGet("SELECT * FROM NoExiste", cn).Tables);
            Assert.Null(sql.ExecuteQueryGetString("SELECT * FROM NoExiste", cn));
            Assert.Null(sql.ExecuteQueryGetReader("SELECT * FROM NoExiste", cn));
            Assert.False(sql.ExecuteStoreProcedure("", "NoExiste", cn));
        }

        [Fact]
        public void LectorCerradoDevuelveSuConexion()
        {
            // A pool of one and three rounds: if disposing the reader did not close its
            // connection, the second open would wait for the only connection and fail after 3
            // seconds.
            string una = cn + ";Max Pool Size=1;Connect Timeout=3";
            sql.ExecuteQuerySet("CREATE TABLE Cliente (id INT NOT NULL PRIMARY KEY); INSERT INTO Cliente VALUES (1)", una);
            for (int i = 0; i < 3; i++)
                using (var rd = sql.ExecuteQueryGetReader("SELECT id FROM Cliente", una))
                    Assert.True(rd.Read());
        }

        [Fact]
        public void DataSetModificadoSeGuarda()
        {
            // Price 10.5 becomes 12.75 and a new row adds 3, so the stored sum must be 15.75.
            sql.ExecuteQuerySet("CREATE TABLE Producto (id INT NOT NULL, precio DECIMAL(12,2), PRIMARY KEY(id)); INSERT INTO Producto VALUES (1, 10.5)", cn);
            DataSet ds = sql.ExecuteQueryGet("SELECT * FROM Producto", cn, "Producto");
            ds.Tables["Producto"].Rows[0]["precio"] = 12.75m;
            DataRow nueva = ds.Tables["Producto"].NewRow();
            nueva["id"] = 2; nueva["precio"] = 3m;
            ds.Tables["Producto"].Rows.Add(nueva);

            // The same SELECT and table name used for the read are passed again so the helper can
            // write the changed and added rows back.
            Assert.True(sql.ExecuteQueryUpdate("SELECT * FROM Producto", cn, "Producto", ds));
            Assert.Equal("15.75", sql.ExecuteQueryGetString("SELECT SUM(precio) FROM Producto", cn));
        }

        [Fact]
        public void FechaDeUnLiteralSeGuardaDesdeElDataSet()
        {
            // One row's date comes from a literal and the other's from GETDATE(); both must
            // survive the write-back. Doubling 1234.56 gives the expected 2469.12.
            sql.ExecuteQuerySet("CREATE TABLE Cliente (clave INT NOT NULL PRIMARY KEY, saldo DECIMAL(12,2), alta DATETIME); INSERT INTO Cliente VALUES (10, 1234.56, '2025-01-31'); INSERT INTO Cliente VALUES (20, 0.10, GETDATE())", cn);
            DataSet ds = sql.ExecuteQueryGet("SELECT * FROM Cliente", cn, "Cliente");
            foreach (DataRow fila in ds.Tables["Cliente"].Rows) fila["saldo"] = (decimal)fila["saldo"] * 2;

            Assert.True(sql.ExecuteQueryUpdate("SELECT * FROM Cliente", cn, "Cliente", ds));
            Assert.Equal("2469.12", sql.ExecuteQueryGetString("SELECT saldo FROM Cliente WHERE clave = 10", cn));
        }

        [Fact]
        public void SumaDecimalConservaLaEscala()
        {
            // The string must keep the decimal scale of 2, giving "150.00" and not "150".
            Assert.Equal("150.00", sql.ExecuteQueryGetString("SELECT SUM(x) FROM (SELECT CONVERT(decimal(12,2),150) AS x) t", cn));
        }

        [Fact]
        public void ProcedimientoDevuelveUno()
        {
            // The procedure returns its argument. A return of 1 is expected to mean true and 0
            // false, with the parameters given by name ("@valor = 1") or by position ("0").
            sql.ExecuteQuerySet("CREATE PROCEDURE dbo.Uno @valor int AS RETURN @valor", cn);
            Assert.True(sql.ExecuteStoreProcedure("@valor = 1", "Uno", cn));
            Assert.False(sql.ExecuteStoreProcedure("0", "Uno", cn));
            // A bracketed name with a space and a value holding a comma and a doubled quote must
            // reach the server unchanged for the call to return 1.
            sql.ExecuteQuerySet("CREATE PROCEDURE dbo.[Es Ana] @nombre varchar(20) AS RETURN CASE WHEN @nombre = 'Ana, O''Brien' THEN 1 ELSE 0 END", cn);
            Assert.True(sql.ExecuteStoreProcedure("@nombre = N'Ana, O''Brien'", "Es Ana", cn));
        }
    }
}
