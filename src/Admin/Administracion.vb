Imports BasedeDatos
''' Clase para administrar un servidor
Public Class Administracion

    Private objSqlServer As New BasedeDatos.SqlServer

    ''' <summary>
    ''' Escapa las comillas simples de un valor que se inserta en una consulta
    ''' </summary>
    Private Function Texto(ByVal valor As String) As String
        If valor Is Nothing Then Return valor
        Return valor.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Delimita un nombre de tabla o de columna (con o sin prefijo) que se inserta en una consulta
    ''' </summary>
    Private Function Identificador(ByVal nombre As String) As String
        If nombre Is Nothing Then Return nombre
        Dim partes As String() = nombre.Split("."c)
        For i As Integer = 0 To partes.Length - 1
            Dim parte As String = partes(i).Trim()
            If parte.Length >= 2 AndAlso parte.StartsWith("[") AndAlso parte.EndsWith("]") Then
                parte = parte.Substring(1, parte.Length - 2).Replace("]]", "]")
            End If
            partes(i) = "[" + parte.Replace("]", "]]") + "]"
        Next
        Return String.Join(".", partes)
    End Function

    ''' <summary>
    ''' Agregar Componentes
    ''' </summary>
    Public Function InsertarComponentes(ByVal ComponetList As ArrayList, ByVal Sistema As String, ByVal conexion As String) As Boolean

        Dim R As Boolean
        Dim valor As Integer = 0
        Dim q As String

        For i = 1 To ComponetList.Count - 1

            q = "Insert into componente (Sistema_idSistema,NombreComponente) values('" + Texto(Sistema) + "','" + Texto((ComponetList(i)).ToString) + "')"
            R = objSqlServer.ExecuteQuerySet(q, conexion)
            If R = True Then
                valor = 1
            Else
                valor = 0
            End If
        Next


        If valor = 1 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Inserta un nuevo Usuario con un grupo asignado en un determinado servidor 
    ''' </summary>
    ''' <param name="NombreUsuario">Nombre para el nuevo usuario</param>
    ''' <param name="Password">Password</param>
    ''' <param name="Grupo"> Grupo para el usuario</param>
    ''' <param name="conexion"> Conexion al servidor</param>
    ''' <returns>Booleano que indica si el usuario fue agregado</returns>
    Public Function InsertarUsuario(ByVal NombreUsuario As String, ByVal Password As String, ByVal Grupo As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Insert Into Usuario(Grupo_idGrupo,idUsuario, Pasword) values('" + Texto(Grupo.ToString) + "','" + Texto(NombreUsuario) + "','" + Texto(Password) + "')"

        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function
    ''' <summary>
    ''' Elimina un usuario en un determinado servidor
    ''' </summary>
    ''' <param name="NombreUsuario">Nombre del usuario que desea eliminar</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el usuario fue eliminado</returns>
    Public Function BorrarUsuario(ByVal NombreUsuario As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Delete from Usuario_tiene_Componente where Usuario_idUsuario='" + Texto(NombreUsuario) + "'"
        objSqlServer.ExecuteQuerySet(q, conexion)
        q = "Delete from Usuario_tiene_Empresa where Usuario_idUsuario='" + Texto(NombreUsuario) + "'"
        objSqlServer.ExecuteQuerySet(q, conexion)
        q = "Delete from Usuario where idUsuario='" + Texto(NombreUsuario) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)


    End Function
    ''' <summary>
    ''' Actualiza los datos de un usuario
    ''' </summary>
    ''' <param name="NombreUsuario">Nombre </param>
    ''' <param name="Password">Nueva contraseña</param>
    ''' <param name="Grupo">Nuevo Grupo</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el usuario fue actualizado</returns>
    Public Function ActualizarUsuario(ByVal NombreUsuario As String, ByVal Password As String, ByVal Grupo As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Update Usuario set Pasword='" + Texto(Password) + "',Grupo_idGrupo='" + Texto(Grupo) + "' where idUsuario='" + Texto(NombreUsuario) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Inserta un grupo en un servidor
    ''' </summary>
    ''' <param name="Nombre">Nombre del grupo</param>
    ''' <param name="Descripcion">Descripcion para el grupo</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el grupo fue insertado</returns>
    Public Function InsertarGrupo(ByVal Nombre As String, ByVal Descripcion As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Insert Into Grupo(idGrupo,Descripcion) values('" + Texto(Nombre) + "','" + Texto(Descripcion) + "')"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Elimina un grupo
    ''' </summary>
    ''' <param name="NombreGrupo">Nombre del grupo a eliminar</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el grupo fue eliminado</returns>
    Public Function BorrarGrupo(ByVal NombreGrupo As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Delete from Grupo where idGrupo='" + Texto(NombreGrupo) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Actualiza un grupo
    ''' </summary>
    ''' <param name="NombreGrupo">Nombre del grupo</param>
    ''' <param name="NuevaDescripcion">Nueva descripcion para el grupo</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el grupo fue actualizado</returns>
    Public Function ActualizarGrupo(ByVal NombreGrupo As String, ByVal NuevaDescripcion As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Update Grupo set Descripcion='" + Texto(NuevaDescripcion) + "' where idGrupo='" + Texto(NombreGrupo) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function
    ''' <summary>
    ''' Inserta un Sistema
    ''' </summary>
    ''' <param name="Nombre">Nombre del sistema</param>
    ''' <param name="Descripcion">Descripcion del sistema</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el sistema fue insertado</returns>
    Public Function InsertarSistema(ByVal Nombre As String, ByVal Descripcion As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Insert Into Sistema(idSistema,Descripcion) values('" + Texto(Nombre) + "','" + Texto(Descripcion) + "')"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Elimina un Sistema
    ''' </summary>
    ''' <param name="NombreSistema">Nombre del Sistema a eliminar</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el Sistema  fue eliminado</returns>
    Public Function BorrarSistema(ByVal NombreSistema As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Delete from  Componente where Sistema_idSistema='" + Texto(NombreSistema) + "'"
        objSqlServer.ExecuteQuerySet(q, conexion)
        q = "Delete from Sistema where idSistema='" + Texto(NombreSistema) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Actualiza un Sistema
    ''' </summary>
    ''' <param name="NombreSistema">Nombre del Sistema</param>
    ''' <param name="Descripcion">Nueva descripcion para el sistema</param>
    ''' <param name="conexion">Conexion al servidor</param>
    ''' <returns>Booleano que indica si el Sistema fue actualizado</returns>
    Public Function ActualizarSistema(ByVal NombreSistema As String, ByVal Descripcion As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "Update Sistema set Descripcion='" + Texto(Descripcion) + "' where idSistema='" + Texto(NombreSistema) + "'"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Obtiene  los usuarios que tienen asignado un grupo
    ''' </summary>
    ''' <param name="Grupo">Grupo</param>
    ''' <returns>Conjunto de datos con los usuarios que tienen asignado el grupo dado</returns>
    Public Function GetUsuarioGrupo(ByVal Grupo As String, ByVal conexion As String) As DataSet

        Dim q As String = "select idUsuario from Usuario where Grupo_idGrupo='" + Texto(Grupo) + "'"
        Dim datos As DataSet

        datos = objSqlServer.ExecuteQueryGet(q, conexion)
        Return datos

    End Function
    ''' <summary>
    ''' Obtiene Datos puros a partir de un nombre de tabla espeficico
    ''' </summary>
    ''' <param name="NombreTabla">Nombre de la tabla</param>
    ''' <returns>Conjunto de Datos</returns>
    ''' <remarks>Esta funcion no debe usarse mas de lo estrictamente necesario puesto que puede ser insegura</remarks>
    Public Function GetDatos(ByVal NombreTabla As String, ByVal conexion As String) As DataSet

        Dim q As String = "select * from " + Identificador(NombreTabla)
        Dim datos As DataSet

        datos = objSqlServer.ExecuteQueryGet(q, conexion, NombreTabla)
        Return datos

    End Function

    ''' <summary>
    ''' Obtiene todos lo usuarios y su grupo
    ''' </summary>
    ''' <returns>CDatos con usuarios y grupos</returns>
    Public Function GetUsuarioPasswordGrupo(ByVal conexion As String) As DataSet

        Dim q As String
        Dim datos As DataSet

        q = "select idGrupo as Grupo,idUsuario as Usuario from Usuario,Grupo where Grupo_idGrupo=idGrupo"
        datos = objSqlServer.ExecuteQueryGet(q, conexion)
        Return datos

    End Function

    ''' <summary>
    ''' Obtiene los usuarios y sus grupos para un grupo dado
    ''' </summary>
    ''' <param name="grupo">Grupo</param>
    ''' <returns>Conjunto de datos con usuarios  y sus grupos para un grupo dado</returns>
    Public Function GetUsuarioPasswordGrupo(ByVal grupo As String, ByVal conexion As String) As DataSet

        Dim q As String
        Dim datos As DataSet

        q = "select idGrupo as Grupo, idUsuario as Usuario from Usuario,Grupo where Grupo_idGrupo=idGrupo and idGrupo='" + Texto(grupo) + "'"
        datos = objSqlServer.ExecuteQueryGet(q, conexion)
        Return datos

    End Function



    ''' <summary>
    ''' Obtiene componentes,usuarios y sistemas  que satisfagan 
    ''' una condicion ya que se van a cruzar grande tablas.
    ''' 
    ''' </summary>
    ''' <param name="filtro">Donde a partir de existira una condicion. Ej: Grupo_idGrupo </param>
    ''' <param name="usuario">Valor que tendra el campo anterior, Ej: para filtro="Grupo_idGrupo' 
    ''' este va a ser un nombre de Grupo</param>
    ''' <returns>Un conjunto de datos,que contendran varios campos, entre ellos
    ''' sistema,componente,grupo,si está habilitado</returns>
    Public Function GetComponenteEstadoSistema(ByVal filtro As String, ByVal usuario As String, ByVal conexion As String) As DataSet

        Dim q As String
        Dim a As Data.DataRow
        Dim CDatos As New DataSet
        Dim DTable As Data.DataTable
        Dim util As SqlClient.SqlDataReader


        DTable = CDatos.Tables.Add("Tabla_de_Permisos")
        DTable.Columns.Add("Grupo")
        DTable.Columns.Add("Usuario")
        DTable.Columns.Add("Sistema")
        DTable.Columns.Add("Componente")
        DTable.Columns.Add("Habilitado")

        q = "select idGrupo,idUsuario,idSistema,NombreComponente,NombreEstado from Usuario ,Usuario_tiene_Componente ,Componente, Estado,Grupo,Sistema where Grupo_idGrupo=idGrupo and idUsuario=Usuario_idusuario and NombreComponente=Componente_NombreComponente and Sistema_idSistema=Componente_Sistema_idSistema and idSistema=Sistema_idSistema and idEstado=Estado_idEstado and " + Identificador(filtro) + "='" + Texto(usuario) + "'"

        util = objSqlServer.ExecuteQueryGetReader(q, conexion)

        While util.Read
            a = CDatos.Tables(0).NewRow()

            a("Grupo") = util(0).ToString
            a("Usuario") = util(1).ToString
            a("Sistema") = util(2).ToString
            a("Componente") = util(3).ToString
            a("Habilitado") = util(4).ToString

            CDatos.Tables(0).Rows.Add(a)

        End While
        util.Close()
        Return CDatos
    End Function


    ''' <summary>
    ''' Obtiene el Estado de los componentes asignados a un determinado usuario
    ''' para un sistema dado 
    ''' </summary>
    ''' <param name="Sistema">Sistema</param>
    ''' <param name="Usuario">Usuario</param>
    ''' <returns> Un conjunto de datos que contendrá el estado 
    ''' en el cual esta el componente para el usuario</returns>
    Public Function GetPermisosUsuarioSistema(ByVal Sistema As String, ByVal Usuario As String, ByVal conexion As String) As DataSet

        Dim q As String
        Dim util As DataSet

        q = "select NombreComponente as Componente, isnull(Estado_idEstado,32) as Estado  from Componente left join Usuario_tiene_Componente on Componente_Sistema_idSistema=Sistema_idSistema and Componente_NombreComponente=NombreComponente and Usuario_idUsuario='" + Texto(Usuario) + "' where Sistema_idSistema='" + Texto(Sistema) + "' order by Componente, Estado"

        util = objSqlServer.ExecuteQueryGet(q, conexion)

        If util.Tables(0).Rows.Count = 0 Then
            q = "select NombreComponente as Componente,idEstado as Estado from Componente,Estado where Sistema_idSistema='" + Texto(Sistema) + "' and NombreEstado='00000'"
            util = objSqlServer.ExecuteQueryGet(q, conexion)
        End If

        Return util

    End Function
    ''' <summary>
    ''' Obtuvo el estado para un conjunto de Empresas de un Sistema, es decir los Permisos
    ''' </summary>
    ''' <param name="Sistema">Sistema</param>
    ''' <param name="Usuario">Usuario</param>
    ''' <returns>Conjunto de datos con los permisos otorgados</returns>
    Public Function GetPermisosEmpresaSistema(ByVal Sistema As String, ByVal Usuario As String, ByVal conexion As String) As DataSet

        Dim q As String
        Dim util As DataSet

        q = "select NombreEmpresa as Empresa, isnull(Estado_idEstado,32) as Estado  from Empresa left join Usuario_tiene_Empresa on Empresa_Sistema_idSistema=Sistema_idSistema and Empresa_NombreEmpresa=NombreEmpresa and Usuario_idUsuario='" + Texto(Usuario) + "' where Sistema_idSistema='" + Texto(Sistema) + "' order by Empresa, Estado"

        util = objSqlServer.ExecuteQueryGet(q, conexion)

        If util.Tables(0).Rows.Count = 0 Then
            q = "select NombreEmpresa as Empresa,idEstado as Estado from Empresa,Estado where Sistema_idSistema='" + Texto(Sistema) + "' and NombreEstado='00000'"
            util = objSqlServer.ExecuteQueryGet(q, conexion)
        End If

        Return util

    End Function

    ''' <summary>
    ''' Inserta un permiso para un determinado usuario y un componente de un sistema
    ''' </summary>
    ''' <param name="Usuario">Usuario</param>
    ''' <param name="idComponente">Componente</param>
    ''' <param name="idEstado">Permiso de acuerdo a la notacion de booleanos (10111)</param>
    ''' <param name="idSistema">Sistema</param>
    ''' <returns>Booleano que indica si el permiso fue insertado</returns>
    Public Function InsertarUsuariotieneComponente(ByVal Usuario As String, ByVal idComponente As String, ByVal idEstado As Integer, ByVal idSistema As String, ByVal conexion As String) As Boolean


        Dim SetQuery As String
        Dim UpdateQuery As String

        SetQuery = "Insert into Usuario_tiene_Componente (Usuario_idUsuario,Componente_NombreComponente,Componente_Sistema_idSistema,Estado_idEstado) values('" + Texto(Usuario) + "','" + Texto(idComponente) + "','" + Texto(idSistema) + "'," + idEstado.ToString + ")"

        UpdateQuery = "Update Usuario_tiene_Componente set Estado_idEstado=" + idEstado.ToString + " where Componente_NombreComponente='" + Texto(idComponente) + "' and Componente_Sistema_idSistema='" + Texto(idSistema) + "' and Usuario_idUsuario='" + Texto(Usuario) + "'"

        If objSqlServer.ExecuteQuerySet(SetQuery, conexion) Then
            Return True
        Else
            Return objSqlServer.ExecuteQuerySet(UpdateQuery, conexion)
        End If

    End Function

    ''' <summary>
    ''' Inserta un permiso para un determinado usuario y una Empresa de un Sistema
    ''' </summary>
    ''' <param name="Usuario">Usuario</param>
    ''' <param name="idEmpresa">Empresa</param>
    ''' <param name="idEstado">Permiso de acuerdo a la notacion de booleanos (10111)</param>
    ''' <param name="idSistema">Sistema</param>
    ''' <returns>Booleano que indica si el permiso fue insertado</returns>
    Public Function InsertarUsuariotieneEmpresa(ByVal Usuario As String, ByVal idEmpresa As String, ByVal idEstado As Integer, ByVal idSistema As String, ByVal conexion As String) As Boolean


        Dim SetQuery As String
        Dim UpdateQuery As String

        SetQuery = "Insert into Usuario_tiene_Empresa (Usuario_idUsuario,Empresa_NombreEmpresa,Empresa_Sistema_idSistema,Estado_idEstado) values('" + Texto(Usuario) + "','" + Texto(idEmpresa) + "','" + Texto(idSistema) + "'," + idEstado.ToString + ")"

        UpdateQuery = "Update Usuario_tiene_Empresa set Estado_idEstado=" + idEstado.ToString + " where Empresa_NombreEmpresa='" + Texto(idEmpresa) + "' and Empresa_Sistema_idSistema='" + Texto(idSistema) + "' and Usuario_idUsuario='" + Texto(Usuario) + "'"

        If objSqlServer.ExecuteQuerySet(SetQuery, conexion) Then
            Return True
        Else
            Return objSqlServer.ExecuteQuerySet(UpdateQuery, conexion)
        End If


    End Function


    ''' <summary>
    ''' Construye la BD 
    ''' </summary>
    ''' <returns>Booleano que indica si toda la BD fue construida</returns>
    Public Function construirBD(ByVal conexion As String) As Boolean

        Dim q As String
        Dim B As Boolean = True

        q = "CREATE TABLE Grupo (idGrupo VARCHAR(100) NOT NULL, Descripcion TEXT NULL, PRIMARY KEY(idGrupo));"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Sistema (idSistema VARCHAR(100) NOT NULL,Descripcion TEXT NULL,PRIMARY KEY(idSistema));"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Estado (idEstado INTEGER identity(1,1),NombreEstado VARCHAR(100) NOT NULL,PRIMARY KEY(idEstado));"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Usuario (idUsuario VARCHAR(100) NOT NULL,Grupo_idGrupo VARCHAR(100) NOT NULL,Pasword VARCHAR(100) NOT NULL,PRIMARY KEY(idUsuario),FOREIGN KEY(Grupo_idGrupo) REFERENCES Grupo(idGrupo) ON DELETE NO ACTION ON UPDATE NO ACTION);"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Componente (NombreComponente VARCHAR(100) NOT NULL,Sistema_idSistema VARCHAR(100) NOT NULL,Descripcion TEXT NULL,PRIMARY KEY(NombreComponente,Sistema_idSistema),FOREIGN KEY(Sistema_idSistema) REFERENCES Sistema(idSistema) ON DELETE NO ACTION ON UPDATE NO ACTION);"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Usuario_tiene_Componente (Usuario_idUsuario VARCHAR(100) NOT NULL,Componente_NombreComponente VARCHAR(100) NOT NULL,Componente_Sistema_idSistema VARCHAR(100) NOT NULL, Estado_idEstado INTEGER NOT NULL,PRIMARY KEY(Usuario_idUsuario, Componente_NombreComponente, Componente_Sistema_idSistema ),FOREIGN KEY(Usuario_idUsuario) REFERENCES Usuario(idUsuario) ON DELETE NO ACTION ON UPDATE NO ACTION, FOREIGN KEY(Usuario_idUsuario) REFERENCES Usuario(idUsuario) ON DELETE NO ACTION ON UPDATE NO ACTION,FOREIGN KEY(Estado_idEstado) REFERENCES Estado(idEstado) ON DELETE NO ACTION ON UPDATE NO ACTION,FOREIGN KEY(Componente_NombreComponente,Componente_Sistema_idSistema) REFERENCES Componente(NombreComponente,Sistema_idSistema) ON DELETE NO ACTION ON UPDATE NO ACTION);"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Empresa (NombreEmpresa VARCHAR(150) NOT NULL,Sistema_idSistema VARCHAR(100) NOT NULL,Descripcion TEXT NULL,PRIMARY KEY(NombreEmpresa,Sistema_idSistema),FOREIGN KEY(Sistema_idSistema) REFERENCES Sistema(idSistema) ON DELETE NO ACTION ON UPDATE NO ACTION);"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)
        q = "CREATE TABLE Usuario_tiene_Empresa (Usuario_idUsuario VARCHAR(100) NOT NULL,Empresa_NombreEmpresa VARCHAR(150) NOT NULL,Empresa_Sistema_idSistema VARCHAR(100) NOT NULL, Estado_idEstado INTEGER NOT NULL,PRIMARY KEY(Usuario_idUsuario, Empresa_NombreEmpresa, Empresa_Sistema_idSistema ),FOREIGN KEY(Usuario_idUsuario) REFERENCES Usuario(idUsuario) ON DELETE NO ACTION ON UPDATE NO ACTION, FOREIGN KEY(Usuario_idUsuario) REFERENCES Usuario(idUsuario) ON DELETE NO ACTION ON UPDATE NO ACTION,FOREIGN KEY(Estado_idEstado) REFERENCES Estado(idEstado) ON DELETE NO ACTION ON UPDATE NO ACTION,FOREIGN KEY(Empresa_NombreEmpresa,Empresa_Sistema_idSistema) REFERENCES Empresa(NombreEmpresa,Sistema_idSistema) ON DELETE NO ACTION ON UPDATE NO ACTION);"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)

        q = "Insert Into Estado (NombreEstado) values('00001');Insert Into Estado (NombreEstado) values('00010');Insert Into Estado (NombreEstado) values('00011');Insert Into Estado (NombreEstado) values('00100');Insert Into Estado (NombreEstado) values('00101');Insert Into Estado (NombreEstado) values('00110');Insert Into Estado (NombreEstado) values('00111');Insert Into Estado (NombreEstado) values('01000');Insert Into Estado (NombreEstado) values('01001');Insert Into Estado (NombreEstado) values('01010');Insert Into Estado (NombreEstado) values('01011');Insert Into Estado (NombreEstado) values('01100');Insert Into Estado (NombreEstado) values('01101');Insert Into Estado (NombreEstado) values('01110');Insert Into Estado (NombreEstado) values('01111');Insert Into Estado (NombreEstado) values('10000');Insert Into Estado (NombreEstado) values('10001');Insert Into Estado (NombreEstado) values('10010');Insert Into Estado (NombreEstado) values('10011');Insert Into Estado (NombreEstado) values('10100');Insert Into Estado (NombreEstado) values('10101');Insert Into Estado (NombreEstado) values('10110');Insert Into Estado (NombreEstado) values('10111');Insert Into Estado (NombreEstado) values('11000');Insert Into Estado (NombreEstado) values('11001');Insert Into Estado (NombreEstado) values('11010');Insert Into Estado (NombreEstado) values('11011');Insert Into Estado (NombreEstado) values('11100');Insert Into Estado (NombreEstado) values('11101');Insert Into Estado (NombreEstado) values('11110');Insert Into Estado (NombreEstado) values('11111');Insert Into Estado (NombreEstado) values('00000');"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)

        q = "Insert Into Grupo(idGrupo,Descripcion) values('Administracion','Administración de Sistemas');Insert Into Usuario(idUsuario,Pasword,Grupo_idGrupo) values('Administrador','Administrador','Administracion');"
        B = B And objSqlServer.ExecuteQuerySet(q, conexion)

        Return B
    End Function

    ''' <summary>
    ''' Indica si se tiene acceso al servidor
    ''' </summary>
    ''' <param name="Password">Password del Administrador</param>
    ''' <returns>Booleano que indica si esta o no el administrador en el 
    ''' servidor</returns>
    Public Function accesoAdmin(ByVal Password As String, ByVal conexion As String) As Boolean

        Dim q As String
        q = "select COUNT(*) from Usuario where idUsuario='Administrador' and Pasword='" + Texto(Password) + "'"

        If objSqlServer.ExecuteQueryGetString(q, conexion) = "1" Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Crea una Base de datos en un servidor desconectado de alguna BD existente,lo que indique la cadena
    ''' de conexión que debe ser al servidor master
    ''' </summary>
    ''' <returns>Booleano que indica si la BD fue creada</returns>
    Public Function crearBD(ByVal conexion As String) As Boolean

        Dim q As String = "CREATE DATABASE Administrador"
        Return objSqlServer.ExecuteQuerySet(q, conexion)

    End Function

    ''' <summary>
    ''' Obtiene los componentes de un determinado sistema
    ''' </summary>
    ''' <param name="idSistema">Sistema</param>
    ''' <returns>Conjunto de datos con los nombres de los componentes del sistema</returns>
    Public Function getComponentesSistema(ByVal idSistema As String, ByVal conexion As String) As DataSet

        Dim q As String = "Select NombreComponente from Componente where Componente.Sistema_idSistema='" + Texto(idSistema) + "'"
        Return objSqlServer.ExecuteQueryGet(q, conexion, "Componentes")

    End Function

    ''' <summary>
    ''' Obtiene Los componentes que le quedan por asignar un permiso de Importar al usuario para un sistema dado
    ''' </summary>
    ''' <param name="idSistema">Sistema</param>
    ''' <param name="idUsuario">Usuario</param>
    ''' <returns>COnjunto de Datos con los componentes para los cuales no se ha asignado un permiso de Importar al usuario</returns>
    Public Function getNuevosComponentes(ByVal idSistema As String, ByVal idUsuario As String, ByVal conexion As String) As DataSet

        Dim q As String
        q = "select NombreComponente as Componente from Componente,Estado where Sistema_idSistema='" + Texto(idSistema) + "' and NombreEstado='00000' except select Componente_NombreComponente as Componente from Sistema,Componente,Usuario_tiene_Componente where Sistema_idSistema=idsistema and Componente_Sistema_idSistema=Sistema_idSistema and Componente_NombreComponente=NombreComponente and Componente_Sistema_idSistema='" + Texto(idSistema) + "' and Usuario_idUsuario='" + Texto(idUsuario) + "'"
        Return objSqlServer.ExecuteQueryGet(q, conexion, "Componentes")

    End Function

End Class
