using System;

namespace PruebasCSharp
{
    // Cadena de conexión al sustituto de SQL Server que tests/run.sh arranca; cada prueba usa su propia base.
    static class Servidor
    {
        public static string Conexion(string baseDatos)
        {
            string servidor = Environment.GetEnvironmentVariable("SQLSERVER_PRUEBAS") ?? "127.0.0.1,1433";
            return "Data Source=" + servidor + ";Initial Catalog=" + baseDatos + Guid.NewGuid().ToString("N").Substring(0, 8) + ";User ID=sa;Password=sa";
        }
    }
}
