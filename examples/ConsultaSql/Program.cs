/*
 * Reads the connection, the method name and the statement from the command line, then calls the
 * SqlServer method with that name and prints what it returns. DataSet results go through Imprimir,
 * which prints each table's name and then one line per row. The program exits with 1 when there
 * are fewer than three arguments or the method is unknown, and with 0 otherwise.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using BasedeDatos;

namespace ConsultaSql
{
    // Ejemplo de BasedeDatos: ejecuta una sentencia con el método de SqlServer indicado e imprime el resultado.
    // Uso: ConsultaSql.exe <conexión> <método> <sentencia> [tabla | nombreProcedimiento]
    //   métodos: ExecuteQueryGet, ExecuteQueryGetReader, ExecuteQueryGetString, ExecuteQuerySet,
    //            ExecuteQueryUpdate (duplica la columna numérica indicada en cada fila de la tabla y guarda),
    //            ExecuteStoreProcedure (la sentencia son los parámetros)
    class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 3)
            {
                Console.WriteLine("Uso: ConsultaSql.exe <conexión> <método> <sentencia> [tabla|procedimiento] [columna]");
                return 1;
            }
            SqlServer sql = new SqlServer();
            string cn = args[0], q = args[2];
            switch (args[1])
            {
                case "ExecuteQueryGet":
                    // With a fourth argument, the overload that takes a table name is used, so the
                    // printed table carries that name.
                    Imprimir(args.Length > 3 ? sql.ExecuteQueryGet(q, cn, args[3]) : sql.ExecuteQueryGet(q, cn));
                    break;
                case "ExecuteQueryGetReader":
                    SqlDataReader rd = sql.ExecuteQueryGetReader(q, cn);
                    // The null check ends the loop without reading when no reader comes back.
                    while (rd != null && rd.Read())
                    {
                        object[] fila = new object[rd.FieldCount];
                        // GetValues fills the array in column order, so each printed row lists the
                        // columns as the query returns them.
                        rd.GetValues(fila);
                        Console.WriteLine(string.Join(" | ", fila));
                    }
                    break;
                case "ExecuteQueryGetString":
                    Console.WriteLine(sql.ExecuteQueryGetString(q, cn));
                    break;
                case "ExecuteQuerySet":
                    Console.WriteLine(sql.ExecuteQuerySet(q, cn));
                    break;
                case "ExecuteQueryUpdate":
                    // Loads the table named by the fourth argument and doubles the fifth
                    // argument's column in every row (12.5 becomes 25.0). It then passes the same
                    // query, table name and changed DataSet to ExecuteQueryUpdate.
                    DataSet ds = sql.ExecuteQueryGet(q, cn, args[3]);
                    foreach (DataRow r in ds.Tables[args[3]].Rows) r[args[4]] = Convert.ToDecimal(r[args[4]]) * 2;
                    Console.WriteLine(sql.ExecuteQueryUpdate(q, cn, args[3], ds));
                    break;
                case "ExecuteStoreProcedure":
                    // The statement is passed first, as the parameters, the fourth argument as the
                    // procedure name, and the connection last.
                    Console.WriteLine(sql.ExecuteStoreProcedure(q, args[3], cn));
                    break;
                default:
                    Console.WriteLine("Método desconocido: " + args[1]);
                    return 1;
            }
            return 0;
        }

        static void Imprimir(DataSet ds)
        {
            foreach (DataTable t in ds.Tables)
            {
                Console.WriteLine("[" + t.TableName + "]");
                // ItemArray gives the row's values in column order, separated here by " | ".
                foreach (DataRow r in t.Rows) Console.WriteLine(string.Join(" | ", r.ItemArray));
            }
        }
    }
}
