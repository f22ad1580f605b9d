/*
 * Checks a user's login and per-component permission codes against SQL Server tables, and turns an
 * integer permission code into five yes/no rights. acceso and getPermisos build their queries by
 * inserting values passed through Escapar into quoted literals, run them through the SqlServer
 * helper, and swallow every exception into a negative result (false or 0). The five rights methods
 * each test one bit of codes from 0 to 31: Eliminar bit 1, Ejecutar bit 2, Imprimir bit 4, Editar
 * bit 8, Agregar bit 16.
 */
using System;
using BasedeDatos;
using System.Data.SqlClient;

namespace BRARAVAN.AdministracionInterface
{
    public class Permisos
    {
        /// <summary>
        /// One helper per Permisos instance, reused by both queries; PermisosT calls getPermisos
        /// once for each row it reads, all through this same instance.
        /// </summary>
        private SqlServer objSqlserver = new SqlServer();

        /// <summary>
        /// Duplica las comillas simples para que el valor no altere la consulta
        /// </summary>
        internal static string Escapar(string valor)
        {
            // Null comes back unchanged, so the concatenation in the callers inserts nothing for
            // it. Each value is placed inside '...' in the queries, which is why only the single
            // quote is doubled.
            return valor == null ? valor : valor.Replace("'", "''");
        }

        /// <summary>
        /// Returns true if at least one row joins the user to a component of the given system with
        /// the given password; no row or any error gives false.
        /// </summary>
        public bool acceso(string Usuario, string Password,string Sistema,string conexion)
        {
            try
            {
                string sSQL;
                SqlDataReader drResultado;

                sSQL = "select * from Usuario,Usuario_tiene_Componente where  " +
                "Usuario_idUsuario=idUsuario and Usuario_idUsuario='" + Escapar(Usuario) +"' and Pasword='"+Escapar(Password)+"' and Componente_Sistema_idSistema='"+Escapar(Sistema)+"'" ;
                // The using block disposes the reader even when the loop returns early.
                using (drResultado = objSqlserver.ExecuteQueryGetReader(sSQL, conexion))
                {
                    while (drResultado.Read())
                    {
                        // The first row is enough; the rest are never read.
                        return true;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }


        }
        /// <summary>
        /// Returns the Estado_idEstado code for one user, component and system, or 0 when there is
        /// no row or the value is not an integer.
        /// </summary>
        public int getPermisos(string Usuario, string nombreObjeto,string nombreSistema,string conexion)
        {
            try
            {
                string sSQL;
                string atributo;
                SqlDataReader drResultado;

                sSQL = "Select Estado_idEstado from Componente, Usuario_tiene_Componente where NombreComponente=Componente_NombreComponente " +
                "and NombreComponente='" + Escapar(nombreObjeto) + "' and Sistema_idSistema='"+Escapar(nombreSistema)+"' and Usuario_idusuario='" + Escapar(Usuario) + "'";
                // If no row is read, atributo stays empty and int.Parse throws, so the catch
                // returns 0, which every rights method decodes as no rights.
                atributo = "";
                using (drResultado = objSqlserver.ExecuteQueryGetReader(sSQL,conexion))
                {
                    while (drResultado.Read())
                    {

                        // Each row overwrites the previous value, so with several matching rows
                        // the last one read wins.
                        atributo = drResultado.GetValue(0).ToString();
                    }
                }
                return int.Parse(atributo);
            }
            catch
            {
                return 0;
            }

        }
        /// <summary>
        /// Entra el int de Permisos y si puede borrar en ese objeto devulve true sino false
        /// </summary>
        public bool Eliminar(int Permisos)
        {
            // True for exactly the odd codes 1 to 31 (bit 1 set); 0, even codes, codes above 31
            // and negatives give false. The | operator evaluates every comparison but gives the
            // same result as ||.
            if (Permisos == 1
                | Permisos == 3
                | Permisos == 5
                | Permisos == 7
                | Permisos == 9
                | Permisos == 11
                | Permisos == 13
                | Permisos == 15
                | Permisos == 17
                | Permisos == 19
                | Permisos == 21
                | Permisos == 23
                | Permisos == 25
                | Permisos == 27
                | Permisos == 29
                | Permisos == 31
                )
            {
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Entra el int de Permisos y si puede ejecutar en ese objeto devulve true sino false
        /// </summary>
        public bool Ejecutar(int Permisos)
        {
            // True when bit 2 is set within 0 to 31: 6 = 4+2 gives true, 5 = 4+1 gives false.
            if (Permisos == 2
                | Permisos == 3
                | Permisos == 6
                | Permisos == 7
                | Permisos == 10
                | Permisos == 11
                | Permisos == 14
                | Permisos == 15
                | Permisos == 18
                | Permisos == 19
                | Permisos == 22
                | Permisos == 23
                | Permisos == 26
                | Permisos == 27
                | Permisos == 30
                | Permisos == 31
                )
            {
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Entra el int de Permisos y si puede imprimir en ese objeto devulve true sino false
        /// </summary>
        public bool Imprimir(int Permisos)
        {
            // True when bit 4 is set within 0 to 31: 13 = 8+4+1 gives true, 11 = 8+2+1 gives
            // false.
            if (Permisos == 4
                | Permisos == 5
                | Permisos == 6
                | Permisos == 7
                | Permisos == 12
                | Permisos == 13
                | Permisos == 14
                | Permisos == 15
                | Permisos == 20
                | Permisos == 21
                | Permisos == 22
                | Permisos == 23
                | Permisos == 28
                | Permisos == 29
                | Permisos == 30
                | Permisos == 31
                )
            {
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Entra el int de Permisos y si puede editar en ese objeto devulve true sino false
        /// </summary>
        public bool Editar(int Permisos)
        {
            // True when bit 8 is set within 0 to 31: 13 gives true, 23 = 16+4+2+1 gives false.
            if (Permisos == 8
                | Permisos == 9
                | Permisos == 10
                | Permisos == 11
                | Permisos == 12
                | Permisos == 13
                | Permisos == 14
                | Permisos == 15
                | Permisos == 24
                | Permisos == 25
                | Permisos == 26
                | Permisos == 27
                | Permisos == 28
                | Permisos == 29
                | Permisos == 30
                | Permisos == 31
                )
            {
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Entra el int de Permisos y si puede agregar en ese objeto devulve true sino false
        /// </summary>
        public bool Agregar(int Permisos)
        {
            // True for codes 16 to 31, where bit 16 is set; 32 and higher give false even though
            // they also have higher bits set.
            if (Permisos == 16
                | Permisos == 17
                | Permisos == 18
                | Permisos == 19
                | Permisos == 20
                | Permisos == 21
                | Permisos == 22
                | Permisos == 23
                | Permisos == 24
                | Permisos == 25
                | Permisos == 26
                | Permisos == 27
                | Permisos == 28
                | Permisos == 29
                | Permisos == 30
                | Permisos == 31
                )
            {
                return true;
            }
            else
                return false;
        }
    }

}
