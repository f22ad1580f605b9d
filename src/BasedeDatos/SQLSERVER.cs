/*
 * Wraps SQL Server access in methods that each take a query and a connection string, open a new
 * connection, do the work and close it in a finally block. The reader method is the exception: it
 * leaves the connection open for the reader. Errors are swallowed, so callers get an empty
 * DataSet, null or false instead of an exception. The instance fields are overwritten by every
 * call. The stored procedure method turns a text argument list into command parameters before
 * building its EXEC batch.
 */
using System;
using System.Data.SqlClient;
using System.Data;
using System.Text.RegularExpressions;

namespace BasedeDatos
{
    public class SqlServer
    {
        /// <summary>
        /// Holds the connection from the latest call; after ExecuteQueryGetReader it stays open
        /// until the returned reader is closed.
        /// </summary>
        private SqlConnection conn;
        private SqlDataAdapter adapter;
        private DataSet result;
        private SqlCommand command;

        //Consulta ok
        public DataSet ExecuteQueryGet(String query, String strConnexion)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                // The adapter gets the connection string, not conn, so it uses its own connection,
                // which Fill opens and closes.
                adapter = new SqlDataAdapter(query, strConnexion);
                result = new DataSet();
                adapter.Fill(result);

                return result;
            }
            catch
            {
                // A failed query gives a DataSet with no tables, not an exception.
                return new DataSet();
            }
            finally
            {
                if (conn != null) conn.Close();
            }
        }

        //Consulta con retorno de datos (otra forma de visualizar los datos de una tabla)
        public SqlDataReader ExecuteQueryGetReader(String query, String strConnexion)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                command = new SqlCommand(query, conn);
                // Al cerrar el lector se cierra también su conexión
                return command.ExecuteReader(CommandBehavior.CloseConnection);
            }
            catch
            {
                if (conn != null) conn.Close();
                // Returns null on failure, so callers must check for null before reading.
                return null;
            }
        }

        //Consulta con retorno de datos (para consultas con count(*))
        public String ExecuteQueryGetString(String query, String strConnexion)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                command = new SqlCommand(query, conn);
                // If there are no rows, ExecuteScalar returns null and ToString throws; the catch
                // then returns null.
                return command.ExecuteScalar().ToString();
            }
            catch
            {
                return null;
            }
            finally
            {
                if (conn != null) conn.Close();
            }
        }

        //Consulta ok
        public DataSet ExecuteQueryGet(String query, String strConnexion, String namedataset)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                adapter = new SqlDataAdapter(query, strConnexion);
                result = new DataSet();
                // The filled table is named namedataset, so callers can look it up by that name.
                adapter.Fill(result, namedataset);

                return result;
            }
            catch
            {
                return new DataSet();
            }
            finally
            {
                if (conn != null) conn.Close();
            }

        }
        //Consulta ok
        public Boolean ExecuteQueryUpdate(String query, String strConnexion, String namedataset, DataSet Actualizacion)
        {
            try
            {

                conn = new SqlConnection(strConnexion);
                conn.Open();
                adapter = new SqlDataAdapter(query, strConnexion);
                // The builder attaches to the adapter and creates insert, update and delete
                // commands from the select query, so the query must return the table's key.
                new SqlCommandBuilder(adapter);
                // Only rows changed in the table named namedataset are written back.
                adapter.Update(Actualizacion, namedataset);
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                if (conn != null) conn.Close();
            }

        }
        //Consulta ok
        public Boolean ExecuteQuerySet(String query, String strConnexion)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                command = new SqlCommand(query, conn);
                // True means only that the statement ran without an exception.
                command.ExecuteReader();
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                if (conn != null) conn.Close();
            }
        }

        public Boolean ExecuteStoreProcedure(String Parametros, String nombreProcedimiento, String strConnexion)
        {
            try
            {
                // Parametros ("@nombre = valor, ..." o solo los valores): cada valor va como parámetro de la consulta
                command = new SqlCommand();
                String argumentos = "";
                int leidos = 0;
                // \G anchors each match to the end of the previous one. Each item is an optional
                // "@name =" and then a quoted string, with '' as an escaped quote, or plain text
                // up to the next comma. For example, "@id = 5, 'O''Brien'" gives "@id = @p0, @p1"
                // with values "5" and "O'Brien".
                foreach (Match m in Regex.Matches(Parametros, @"\G\s*(?:(@\w+)\s*=\s*)?(?:N?'((?:[^']|'')*)'|([^,']*?))\s*(?:,|$)"))
                {
                    // Skips the empty match at the end of the input.
                    if (m.Length == 0) continue;
                    leidos += m.Length;
                    String valor = m.Groups[2].Success ? m.Groups[2].Value.Replace("''", "'") : m.Groups[3].Value;
                    // The index is read before AddWithValue, so the name here and the added
                    // parameter use the same number.
                    argumentos += (argumentos == "" ? "" : ", ") + (m.Groups[1].Success ? m.Groups[1].Value + " = " : "") + "@p" + command.Parameters.Count;
                    // Unquoted NULL, in any case, becomes DBNull; quoted 'NULL' stays text.
                    command.Parameters.AddWithValue("@p" + command.Parameters.Count, m.Groups[2].Success || !valor.Equals("NULL", StringComparison.OrdinalIgnoreCase) ? (object)valor : DBNull.Value);
                }
                // If the matches do not cover the whole string, some part did not parse, and
                // nothing is run.
                if (leidos != Parametros.Length) return false;
                // Doubling "]" keeps the name inside its brackets. The final SELECT returns the
                // procedure's return value as the scalar.
                String query = "DECLARE @return_value int EXEC @return_value=dbo.[" + nombreProcedimiento.Replace("]", "]]") + "] " + argumentos + " SELECT 'Return Value' = @return_value";
                conn = new SqlConnection(strConnexion);
                conn.Open();
                command.CommandText = query;
                command.Connection = conn;
                // Only a return value of 1 counts as success; a null result converts to 0.
                if (1 == Convert.ToInt32(command.ExecuteScalar())) return true;
                return false;
            }
            catch
            {
                return false;
            }
            finally
            {
                if (conn != null) conn.Close();
            }
        }
    }
}
