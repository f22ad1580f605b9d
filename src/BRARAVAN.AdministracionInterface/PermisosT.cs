using System;
using System.Collections.Generic;
using BasedeDatos;
using System.Data.SqlClient;

namespace BRARAVAN.AdministracionInterface
{
    public class PermisosT
    {
        private SqlServer objSqlserver = new SqlServer();
        private Permisos objPermisos = new Permisos();
        private List<int> ListPermisos = new List<int>();
        private List<string> ListObjetos = new List<string>();
        /// <summary>
        /// Carga la lista de Permisos 
        /// </summary>
        public void getPermisos(string Usuario,string nombreSistema,string conexion)
        {
            try
            {
                string sSQL;
                SqlDataReader drResultado;

                sSQL = "Select Estado_idEstado,Componente_NombreComponente from Usuario_tiene_Componente where Componente_Sistema_idSistema='" + Permisos.Escapar(nombreSistema) + "' and Usuario_idusuario='" + Permisos.Escapar(Usuario) + "'";
                using (drResultado = objSqlserver.ExecuteQueryGetReader(sSQL, conexion))
                {
                    while (drResultado.Read())
                    {

                        ListPermisos.Add(objPermisos.getPermisos(Usuario, drResultado.GetValue(1).ToString(), nombreSistema, conexion));
                        ListObjetos.Add(drResultado.GetValue(1).ToString());
                    }
                }
            }
            catch
            {
            }

        }
        /// <summary>
        /// Digita el ObjName y determina si ese objeto puede ser eliminado o no
        /// Puede utilizarse con los demas procedimientos solo con el cambio de la palabra eliminar por editar, ejecutar, imprimir, agregar.
        /// </summary>
        public bool Eliminar(string NombreObjeto)
        {
            int i = 0;
            int b = 0;
            while (b < ListObjetos.Count)
            {
                if (ListObjetos[b] == NombreObjeto)
                {
                    return objPermisos.Eliminar(ListPermisos[i]);
                }
                else
                {
                    i++;
                }
                b++;
            }
            return false;
        }

        /// <summary>
        /// Digita el ObjName y determina si ese objeto puede ser ejecutado o no
        /// Puede utilizarse con los demas procedimientos solo con el cambio de la palabra Ejecutar por editar, eliminar, imprimir, agregar.
        /// </summary>
        public bool Ejecutar(string NombreObjeto)
        {
            int i = 0;
            int b = 0;
            while (b < ListObjetos.Count)
            {
                if (ListObjetos[b] == NombreObjeto)
                {
                    return objPermisos.Ejecutar(ListPermisos[i]);
                }
                else
                {
                    i++;
                }
                b++;
            }
            return false;
        }
        /// <summary>
        /// Digita el ObjName y determina si ese objeto puede ser impreso o no
        /// Puede utilizarse con los demas procedimientos solo con el cambio de la palabra Imprimir por editar, eliminar, ejecutar, agregar.
        /// </summary>
        public bool Imprimir(string NombreObjeto)
        {
            int i = 0;
            int b = 0;
            while (b < ListObjetos.Count)
            {
                if (ListObjetos[b] == NombreObjeto)
                {
                    return objPermisos.Imprimir(ListPermisos[i]);
                }
                else
                {
                    i++;
                }
                b++;
            }
            return false;
        }
        /// <summary>
        /// Digita el ObjName y determina si ese objeto puede ser editado o no
        /// Puede utilizarse con los demas procedimientos solo con el cambio de la palabra Editar por ejecutar, eliminar, imprimir, agregar.
        /// </summary>
        public bool Editar(string NombreObjeto)
        {
            int i = 0;
            int b = 0;
            while (b < ListObjetos.Count)
            {
                if (ListObjetos[b] == NombreObjeto)
                {
                    return objPermisos.Editar(ListPermisos[i]);
                }
                else
                {
                    i++;
                }
                b++;
            }
            return false;
        }
        /// <summary>
        /// Digita el ObjName y determina si en ese objeto se puede agregar o no
        /// Puede utilizarse con los demas procedimientos solo con el cambio de la palabra Agregar por editar, eliminar, imprimir, ejecutar.
        /// </summary>
        public bool Agregar(string NombreObjeto)
        {
            int i = 0;
            int b = 0;
            while (b < ListObjetos.Count)
            {
                if (ListObjetos[b] == NombreObjeto)
                {
                    return objPermisos.Agregar(ListPermisos[i]);
                }
                else
                {
                    i++;
                }
                b++;
            }
            return false;
        }
    }

}
