using System;
using System.Data.OleDb;
using System.Data;

namespace ActivacionesBRARAVAN
{
    /// <summary>
    /// Access database wrapper holding one OleDbConnection. Statements use positional ? parameters,
    /// so values must be added in the same order as the ? marks.
    /// </summary>
    internal class clsDatos : IDisposable
    {
        OleDbConnection dbConection;

        /// <summary>
        /// Contructor de la clase.
        /// </summary>
        /// <param name="Idcomputer">Id de la Computadora</param>
        /// <param name="IdEquipo">Nombre del Equipo</param>
        /// <param name="IdProducto">Id de Producto</param>
        /// <param name="NombreProducto">Nombre del Producto</param>
        /// <param name="VMayor">Versión Mayor</param>
        /// <param name="VMenor">Versión Menor</param>
        /// <param name="ClaveEncriptacion">Clave de Encryptación</param>
        /// <param name="ClavePersistente">Clave Persistente</param>
        public clsDatos(string Idcomputer, string IdEquipo,Int16 IdProducto, string NombreProducto, Int16 VMayor, Int16 VMenor, string ClaveEncriptacion, string ClavePersistente)
        {
            try
            {
                // The database password is appended to the configured connection string. This
                // constructor opens the connection right away and wraps any failure with a
                // "Revisar:" prefix.
                dbConection = new OleDbConnection(Properties.Settings.Default.ptsActivacionesConnectionString + ";Jet OLEDB:Database Password=<database-password>");
                dbConection.Open();
                AgregarEquipo(Idcomputer,IdEquipo);
                AgregarProducto(IdProducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente);
            }
            catch(Exception ex)
            {
                throw new Exception("Revisar: "+ ex.Message);
            }
        }

        /// <summary>
        /// Contructor de la clase.
        /// </summary>
        /// <param name="Idcomputer">Id de la Computadora</param>
        /// <param name="IdEquipo">Nombre del Equipo</param>
        /// <param name="IdProducto">Id de Producto</param>
        /// <param name="NombreProducto">Nombre del Producto</param>
        /// <param name="VMayor">Versión Mayor</param>
        /// <param name="VMenor">Versión Menor</param>
        /// <param name="ClaveEncriptacion">Clave de Encryptación</param>
        /// <param name="ClavePersistente">Clave Persistente</param>
        /// <param name="es64Bits">Bandera que indica si es un proyecto de 64 Bits</param>
        public clsDatos(string Idcomputer, string IdEquipo,Int16 IdProducto, string NombreProducto, Int16 VMayor, Int16 VMenor, string ClaveEncriptacion, string ClavePersistente, bool es64Bits)
        {
            // The connection is not opened here. OpenRecordset opens it on first use, and errors
            // propagate without the "Revisar:" wrapper.
            dbConection = new OleDbConnection(Properties.Settings.Default.ptsActivacionesConnectionString64 + ";Jet OLEDB:Database Password=<database-password>");
            AgregarEquipo(Idcomputer, IdEquipo);
            AgregarProducto(IdProducto, NombreProducto, VMayor, VMenor, ClaveEncriptacion, ClavePersistente);
        }

        #region IDisposable Members

        /// <summary>
        /// Closing errors are swallowed, so calling this twice, or from the finalizer, never
        /// throws.
        /// </summary>
        public void Dispose()
        {
            try
            {
                if(dbConection!=null)
                    if(dbConection.State!= ConnectionState.Closed)
                        dbConection.Close();
            }
            catch{}
        }

        #endregion

        ~clsDatos()
        {
            this.Dispose();
        }

        /// <summary>
        /// Agrega la informacion de la Computadora.
        /// </summary>
        /// <param name="Idcomputer">Id Computadora obtenido.</param>
        /// <param name="IdEquipo">Nombre del equipo.</param>
        private void AgregarEquipo(string Idcomputer, string IdEquipo)
        {
            try
            {
                string strSQL;
                strSQL="Select * From TBLEquipo Where IdComputer = ?";
                //VALIDA SI LA COMPUTADORA SE ENCUENTRA REGISTRADA
                if (OpenRecordset(strSQL, Idcomputer).Rows.Count == 0)
                {
                    // The insert is positional, with no column list, so TBLEquipo's column order
                    // must be IdComputer, name, date. The date is stored as dd/MM/yyyy text, for
                    // example 05/03/2024.
                    strSQL = "Insert Into TBLEquipo values (?, ?, '"+DateTime.Now.ToString("dd/MM/yyyy")+"')";
                    ExecQuery(strSQL, Idcomputer, IdEquipo);
                }
            }
            catch(Exception ex)
            {
                throw new Exception("Error al Agregar el Equipo - " + ex.Message);
            }
        }

        /// <summary>
        /// Agrega los datos del Producto.
        /// </summary>
        /// <param name="IdProducto">Id del Producto</param>
        /// <param name="NombreProducto">Nombre del Producto</param>
        /// <param name="VMayor">Versión Mayor</param>
        /// <param name="VMenor">Versión Menor</param>
        /// <param name="ClaveEncriptacion">Clave de Encryptación</param>
        /// <param name="ClavePersistente">Clave Persistente</param>
        private void AgregarProducto(Int16 IdProducto, string NombreProducto, Int16 VMayor, Int16 VMenor, string ClaveEncriptacion, string ClavePersistente)
        {
            try
            {
                string strSQL;
                // IdProducto is a short, so concatenating it into the SQL yields only a number.
                strSQL="Select * From TBLProducto Where idProducto = "+ IdProducto;
                //VALIDA SI EL PRODUCTO SE ENCUENTRA REGISTRADO
                if (OpenRecordset(strSQL).Rows.Count == 0)
                {
                    strSQL="Insert Into TBLProducto (idProducto, NombreProducto, VersionMayor, VersionMenor, ClaveEncriptacion, ClavePersistente)"+
                        "values (" + IdProducto + ", ?, " + VMayor + ", " + VMenor + ", " + "?, ?)";
                    ExecQuery(strSQL, NombreProducto, ClaveEncriptacion, ClavePersistente);
                }
            }
            catch(Exception ex)
            {
                throw new Exception("Error al Agregar el Producto - " + ex.Message);
            }
        }

        /// <summary>
        /// Does nothing when the product row does not exist. The date is written as a dd/MM/yyyy
        /// literal.
        /// </summary>
        public void ModificarVersionProducto(Int16 IdProducto, DateTime fechaVersion)
        {
            try
            {
                string strSQL;
                strSQL = "Select * From TBLProducto Where idProducto = " + IdProducto;
                //VALIDA SI EL PRODUCTO SE ENCUENTRA REGISTRADO
                if (OpenRecordset(strSQL).Rows.Count > 0)
                {
                    strSQL = "Update TBLProducto set " 
                        + " FechaVersionActual = '" + fechaVersion.ToString("dd/MM/yyyy") + "'"
                        + " WHERE idProducto = " + IdProducto ;
                    ExecQuery(strSQL);
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error al Agregar el Producto - " + ex.Message);
            }
        }
            
        /// <summary>
        /// Revisa si el producto esta activado y regresa el valor solicitado.
        /// </summary>
        /// <param name="IdProducto">Id Producto</param>
        /// <param name="Idcomputer">Id Computadora</param>
        /// <param name="campo">Campo que se desea consultar</param>
        /// <returns>Regresa el dato consultado.</returns>
        public string DatosActivacion(Int16 IdProducto, string Idcomputer, string campo)
        {
            string strSQL;
            string rValor = "";
            try
            {
                strSQL = "Select * From TBLActivacion Where idProducto = " + IdProducto + " and idComputer = ? order by Fecha_Activacion desc";
                DataTable data;
                data = OpenRecordset(strSQL, Idcomputer);
                if (data.Rows.Count != 0)
                {
                    rValor =data.Rows[0][campo].ToString();
                }
            }
            catch(Exception ex)
            {
                throw new Exception("Error al Consultar datos de la Activacion - " + ex.Message);
            }
            return rValor;
        }

        public string DatosProducto(Int16 IdProducto, string campo)
        {
            string rValor = "";
            try
            {
                string strSQL;
                strSQL = "Select * From TBLProducto Where idProducto = " + IdProducto;
                DataTable data;
                data = OpenRecordset(strSQL);
                if (data.Rows.Count != 0)
                {
                    if(data.Rows[0][campo]!=DBNull.Value)
                        rValor = data.Rows[0][campo].ToString();
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Error al Consultar datos del Producto - " + ex.Message);
            }
            return rValor;
        }

        
        /// <summary>
        /// Proceso que guarda la Activacion del Producto.
        /// </summary>
        /// <param name="IdProducto">Id Producto</param>
        /// <param name="Idcomputer">Id Computadora</param>
        /// <param name="ClaveActivacion">Clave de Activación</param>
        /// <param name="ClaveVerificacion">Clave de Verificacion</param>
        /// <param name="siActualiza">Bandera que indica si actualiza en caso de existir.</param>
        public void GuardarActivacion(Int16 IdProducto, string Idcomputer, string ClaveActivacion, string ClaveVerificacion, bool siActualiza)
        {
            try
            {
                string strSQL;
                strSQL="Select * From TBLActivacion Where idProducto = "+ IdProducto + " and idComputer = ?";
                if (OpenRecordset(strSQL, Idcomputer).Rows.Count == 0)
                {
                    strSQL="Insert Into TBLActivacion (idProducto, IdComputer, ClaveActivacion, ClaveVerificada, Fecha_Activacion) "+
                        "values (" + IdProducto + ", ?, ?, ?, '" + DateTime.Now.ToString("dd/MM/yyyy") + "')";
                    ExecQuery(strSQL, Idcomputer, ClaveActivacion, ClaveVerificacion);
                }
                else
                {
                    if (siActualiza == true)
                    {
                        strSQL = "update TBLActivacion "+
                            " set ClaveActivacion = ?, ClaveVerificada = ?, " +
                            " Fecha_Activacion = '" + DateTime.Now.ToString("dd/MM/yyyy") + "' Where idProducto = " + IdProducto + " and idComputer = ?";
                        // The parameter order follows the ? marks: the two keys in the SET clause
                        // first, then the computer id in WHERE.
                        ExecQuery(strSQL, ClaveActivacion, ClaveVerificacion, Idcomputer);
                    }
                }
            }
            catch(Exception ex)
            {
                throw new Exception("Error al Guardar los datos de la Activacion - " + ex.Message);
            }
        }

        /// <summary>
        /// Realiza consulta a la base de datos.
        /// </summary>
        /// <param name="strSQL">Sentencia SQL a realizar</param>
        /// <param name="valores">Valores de los parámetros de la sentencia, en orden</param>
        /// <returns>Regresa el resultado en un registro de datos.</returns>
        private DataTable OpenRecordset(string strSQL, params string[] valores)
        {
            // The connection stays open after Fill, because Fill leaves an already open connection
            // open. ExecQuery closes it, so the next read reopens it here.
            if (dbConection.State == ConnectionState.Closed || dbConection.State == ConnectionState.Broken)
                dbConection.Open();
            OleDbDataAdapter stdDatos = new OleDbDataAdapter(strSQL, dbConection);
            foreach (string valor in valores)
                stdDatos.SelectCommand.Parameters.AddWithValue("?", valor ?? "");
            DataTable RegistroDatos = new DataTable();
            stdDatos.Fill(RegistroDatos);
			return RegistroDatos;
        }

        /// <summary>
        /// Realiza una ejecución de Datos agregando , actualizando o eliminado contenido de la Base de datos.
        /// </summary>
        /// <param name="strSQL">Sentencia SQL a realizar.</param>
        /// <param name="valores">Valores de los parámetros de la sentencia, en orden</param>
        /// <returns>regresa el valor a true si se realizó correctamente</returns>
        private bool ExecQuery(string strSQL, params string[] valores)
        {
            try
            {
                OleDbCommand cmdDatos = new OleDbCommand(strSQL, dbConection);
                foreach (string valor in valores)
                    cmdDatos.Parameters.AddWithValue("?", valor ?? "");
                if (dbConection.State == ConnectionState.Closed || dbConection.State == ConnectionState.Broken)
                    dbConection.Open();
				cmdDatos.ExecuteNonQuery();
                // Closes the shared connection after every write.
                cmdDatos.Connection.Close();
            }
            catch(Exception ex)
            {
                throw new Exception("Error en la instruccion: "+strSQL+". Se genero el error: " + ex.Message);
            }
            return true;
        }
    }
}
