using System;
using System.Data.SqlClient;
using System.Data;

namespace BasedeDatos
{
    public class SqlServer
    {
        private SqlConnection conn;
        private SqlDataAdapter adapter;
        private DataSet result;
        private SqlCommand command;
        private SqlDataReader resultReader;
        private String resultString;

        //Consulta ok
        public DataSet ExecuteQueryGet(String query, String strConnexion)
        {
            try
            {
                conn = new SqlConnection(strConnexion);
                conn.Open();
                adapter = new SqlDataAdapter(query, strConnexion);
                result = new DataSet();
                adapter.Fill(result);

                return result;
            }
            catch
            {
                return result = new DataSet();
            }
            finally
            {
                conn.Close();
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
                resultReader = command.ExecuteReader();
                return resultReader;
            }
            catch
            {
                return resultReader;
            }
            finally
            {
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
                resultString = command.ExecuteScalar().ToString();
                return resultString;
            }
            catch
            {
                return resultString;
            }
            finally
            {
                conn.Close();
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
                adapter.Fill(result, namedataset);

                return result;
            }
            catch
            {
                return result = new DataSet();
            }
            finally
            {
                conn.Close();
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
                new SqlCommandBuilder(adapter);
                adapter.Update(Actualizacion, namedataset);
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                conn.Close();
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
                command.ExecuteReader();
                return true;
            }
            catch
            {
                return false;
            }
            finally
            {
                conn.Close();
            }
        }

        public Boolean ExecuteStoreProcedure(String Parametros, String nombreProcedimiento, String strConnexion)
        {
            try
            {
                String query = "DECLARE @return_value int EXEC @return_value=dbo." + nombreProcedimiento + " " + Parametros + " SELECT 'Return Value' = @return_value";
                conn = new SqlConnection(strConnexion);
                conn.Open();
                command = new SqlCommand(query, conn);
                if (1 == Convert.ToInt32(command.ExecuteScalar())) return true;
                return false;
            }
            catch
            {
                return false;
            }
            finally
            {
                conn.Close();
            }
        }
    }
}
