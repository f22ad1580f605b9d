Imports Admin

''' <summary>Admin: el adaptador de la tabla Usuario y la caché local que la sincroniza, en la base de AdministradorConnectionString.</summary>
Public Class CacheAdminPruebas
    Private ReadOnly sql As New BasedeDatos.SqlServer()
    ''' <summary>
    ''' Unlike AdminPruebas, every instance shares the catalog from the application settings, so the
    ''' constructor resets Usuario before each test.
    ''' </summary>
    Private ReadOnly conexion As String = Admin.My.MySettings.Default.AdministradorConnectionString
    Private ReadOnly adaptador As New TodosUsuariosTableAdapters.UsuarioTableAdapter()

    Public Sub New()
        sql.ExecuteQuerySet(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TodosUsuarios.sql")), conexion)
        sql.ExecuteQuerySet("DELETE FROM Usuario", conexion)
        adaptador.Insert(1, 10, "ana", "uno")
        adaptador.Insert(2, 10, "luis", "dos")
    End Sub

    Private Shared Function Nombres(ByVal tabla As DataTable) As String
        Return String.Join(",", tabla.Rows.Cast(Of DataRow)().Select(Function(r) r("NombreUsuario").ToString()).OrderBy(Function(s) s))
    End Function

    <Fact>
    Public Sub AdaptadorInsertaLeeActualizaYBorra()
        Dim datos As TodosUsuarios.UsuarioDataTable = adaptador.GetData()
        Assert.Equal("ana,luis", Nombres(datos))

        datos.Select("idUsuario = 1")(0)("NombreUsuario") = "ana maria"
        Assert.Equal(1, adaptador.Update(datos))
        ' Delete matches on the row's values and reports 1 affected row.
        Assert.Equal(1, adaptador.Delete(2, 10, "luis", "dos"))

        Dim otro As New TodosUsuarios()
        adaptador.Fill(otro.Usuario)
        Assert.Equal("ana maria", Nombres(otro.Usuario))
    End Sub

    <Fact>
    Public Sub SincronizacionDejaLaInstantaneaEnLaCache()
        ' Despite the .sdf name, the client provider here writes this cache as DataSet XML, so
        ' ReadXml can open it.
        Dim cache As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AdministradorCache.sdf")
        Dim agente As New AdministradorCacheSyncAgent()

        agente.Synchronize()
        Dim local As New DataSet()
        local.ReadXml(cache)
        Assert.Equal("ana,luis", Nombres(local.Tables("Usuario")))

        sql.ExecuteQuerySet("DELETE FROM Usuario WHERE idUsuario = 2", conexion)
        ' The second run drops luis from the cache: each synchronization replaces the cached table
        ' with the server's current rows instead of merging them.
        agente.Synchronize()
        local = New DataSet()
        local.ReadXml(cache)
        Assert.Equal("ana", Nombres(local.Tables("Usuario")))
    End Sub
End Class
