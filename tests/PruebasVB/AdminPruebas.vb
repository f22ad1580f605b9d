Imports System.Reflection
Imports Admin

''' <summary>Admin: el arranque (LoginAdmin) y las vistas de Form1, por sus propios manejadores, contra el sustituto de SQL Server.</summary>
Public Class AdminPruebas
    Implements IDisposable
    ''' <summary>
    ''' Created with the instance, so its watcher thread is already recording and closing message
    ''' boxes while the constructor logs in and shows the form.
    ''' </summary>
    Private ReadOnly avisos As New Avisos()
    Private ReadOnly conexion As String = "Data Source=" & If(Environment.GetEnvironmentVariable("SQLSERVER_PRUEBAS"), "127.0.0.1,1433") &
                                          ";Initial Catalog=Adm" & Guid.NewGuid().ToString("N").Substring(0, 8) & ";User ID=sa;Password=sa"
    Private ReadOnly admin As New Administracion()
    Private ReadOnly forma As New Form1()

    Public Sub New()
        ' Logging in as Administrador must succeed before the form is pointed at this catalog; the
        ' first test shows that afterwards the catalog holds that user in group Administracion.
        Assert.True(New LoginAdmin().Ingresar(conexion, "Administrador"))
        forma.getInstancia(conexion)
        ' PerformClick raises Click only on a visible, enabled button, so the form must be shown
        ' before the tests press its buttons.
        forma.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        forma.Dispose()
        avisos.Dispose()
    End Sub

    ''' <summary>Ejecuta un manejador de Form1 como lo dispara su botón o su pestaña.</summary>
    Private Sub Clic(ByVal manejador As String)
        ' GetMethod returns Nothing for a misspelled or public handler name, and Invoke then fails
        ' with NullReferenceException; Nothing and EventArgs.Empty are passed as the sender and
        ' arguments.
        GetType(Form1).GetMethod(manejador, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(forma, New Object() {Nothing, EventArgs.Empty})
        ' DoEvents lets the window process the messages the handler queued before the test reads
        ' controls or Avisos.Mensajes.
        Application.DoEvents()
    End Sub

    Private Function Usuarios() As String()
        ' Each user becomes "id/group/password", e.g.
        ' "Administrador/Administracion/Administrador", and the list is sorted so that assertions
        ' do not depend on the order in which rows come back.
        Return admin.GetDatos("Usuario", conexion).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("idUsuario").ToString() & "/" & r("Grupo_idGrupo").ToString() & "/" & r("Pasword").ToString()).OrderBy(Function(s) s).ToArray()
    End Function

    <Fact>
    Public Sub ArranqueCreaLaBaseYSoloEntraElAdministrador()
        ' Only the catalog prefix changes, so Adm1a2b3c4d becomes Otra1a2b3c4d, a second catalog
        ' that no login has touched yet.
        Dim otra As String = conexion.Replace(";Initial Catalog=Adm", ";Initial Catalog=Otra")
        Dim login As New LoginAdmin()
        ' On that untouched catalog the name "otra" is refused and "Administrador" is accepted.
        Assert.False(login.Ingresar(otra, "otra"))
        Assert.True(login.Ingresar(otra, "Administrador"))
        ' Usuarios reads the constructor's catalog, which must still contain only the
        ' administrator.
        Assert.Equal(New String() {"Administrador/Administracion/Administrador"}, Usuarios())
        Clic("Altas2_Click")
        Assert.Equal("Administracion", forma.C1TrueDBGrid1.Rows(0).Cells(0).Value)
    End Sub

    <Fact>
    Public Sub UsuariosAltaConContrasenasIgualesActualizacionYBaja()
        Clic("Altas_Click")
        forma.InputUsuario.Text = "ana"
        forma.InputPassword.Text = "uno"
        forma.InputRePassword.Text = "dos"
        forma.ComboBoxGrupoUsuario.Text = "Administracion"
        forma.ButtonAceptarAltaUsuario.PerformClick()
        ' The mismatched "uno" and "dos" must raise the password warning and leave the table with
        ' only its one user.
        Assert.Contains(avisos.Mensajes, Function(m) m.StartsWith("Escribe correctamente la contraseña"))
        Assert.Equal(1, Usuarios().Length)

        forma.InputPassword.Text = "uno"
        forma.InputRePassword.Text = "uno"
        forma.ButtonAceptarAltaUsuario.PerformClick()
        Assert.Contains("ana/Administracion/uno", Usuarios())
        Assert.Contains(forma.C1TrueDBGridVistaUsuarios.Rows.Cast(Of DataGridViewRow)(), Function(r) "ana".Equals(r.Cells("Usuario").Value))

        ' Ventas is inserted directly, before RibbonButton1_Click loads the update view that
        ' selects it.
        admin.InsertarGrupo("Ventas", "", conexion)
        Clic("RibbonButton1_Click")
        forma.ComboBoxActualizarUsuario.Text = "ana"
        forma.TextBoxActualizarPassword.Text = "tres"
        forma.TextBoxActualizarRePassword.Text = "tres"
        forma.ComboBoxActualizarGrupo.Text = "Ventas"
        forma.ButtonAceptarActualizarUsuario.PerformClick()
        Assert.Contains("ana/Ventas/tres", Usuarios())

        Clic("Bajas_Click")
        ' The attempt to delete Administrador comes first; the final assertion requires that row
        ' to survive while ana is removed.
        forma.ComboBoxBajaUsuario.Text = "Administrador"
        forma.ButtonAceptarBajaUsuario.PerformClick()
        forma.ComboBoxBajaUsuario.Text = "ana"
        forma.ButtonAceptarBajaUsuario.PerformClick()
        Assert.Equal(New String() {"Administrador/Administracion/Administrador"}, Usuarios())
    End Sub

    <Fact>
    Public Sub GrupoConUsuariosNoSeBorra()
        Clic("Altas2_Click")
        forma.TextBoxNombreGrupo.Text = "Ventas"
        forma.TextBox1.Text = "Mostrador"
        forma.Button2.PerformClick()
        ' A user in Ventas is what blocks the deletion tried below; ActualizarGrupo meanwhile
        ' changes only the description.
        admin.InsertarUsuario("ana", "uno", "Ventas", conexion)
        admin.ActualizarGrupo("Ventas", "Piso de ventas", conexion)
        Assert.Equal("Piso de ventas", admin.GetDatos("Grupo", conexion).Tables(0).Select("idGrupo = 'Ventas'")(0)("Descripcion"))

        Clic("Bajas2_Click")
        forma.ComboBoxBajaGrupo.Text = "Ventas"
        forma.Button4.PerformClick()
        ' The refusal appears as a message box, which Avisos records, and the group row stays.
        Assert.Contains(avisos.Mensajes, Function(m) m.Contains("no se puede eliminar ya que contiene elementos"))
        Assert.Equal(1, admin.GetDatos("Grupo", conexion).Tables(0).Select("idGrupo = 'Ventas'").Length)

        admin.BorrarUsuario("ana", conexion)
        ' With its only user gone, the same button now deletes the group.
        forma.Button4.PerformClick()
        Assert.Empty(admin.GetDatos("Grupo", conexion).Tables(0).Select("idGrupo = 'Ventas'"))
    End Sub

    Private Function Componentes(ByVal sistema As String) As String()
        ' Takes the first column of the Componentes table, sorted so the comparison ignores row
        ' order.
        Return admin.getComponentesSistema(sistema, conexion).Tables("Componentes").Rows.Cast(Of DataRow)().Select(Function(r) r(0).ToString()).OrderBy(Function(s) s).ToArray()
    End Function

    Private Function SistemaDesdeArchivo(ByVal ParamArray lineas() As String) As String
        ' Writes each argument as one line of a temp file; the expectations below show that the
        ' first line names the system and each later line becomes one of its components.
        Dim archivo As String = Path.GetTempFileName()
        File.WriteAllLines(archivo, lineas)
        Return archivo
    End Function

    <Fact>
    Public Sub SistemaDesdeArchivoDeComponentesYSuActualizacion()
        Clic("Altas1_Click")
        forma.TextBoxAltaSistema.Text = SistemaDesdeArchivo("Facturas", "btnGuardar", "btnBorrar")
        forma.TextBox2.Text = "Facturación"
        forma.Button8.PerformClick()
        Assert.Equal(New String() {"btnBorrar", "btnGuardar"}, Componentes("Facturas"))

        Clic("RibbonButton7_Click")
        forma.ComboBox4.Text = "Facturas"
        forma.TextBox3.Text = "Facturación electrónica"
        forma.TextBox4.Text = SistemaDesdeArchivo("Facturas", "btnGuardar", "btnImprimir")
        forma.Button18.PerformClick()
        ' The update file lists btnGuardar and btnImprimir, yet btnBorrar remains: updating adds
        ' new components without removing the ones missing from the file.
        Assert.Equal(New String() {"btnBorrar", "btnGuardar", "btnImprimir"}, Componentes("Facturas"))
        Assert.Equal("Facturación electrónica", admin.GetDatos("Sistema", conexion).Tables(0).Rows(0)("Descripcion"))
    End Sub

    <Fact>
    Public Sub PermisosDeUnUsuarioYDeTodoSuGrupoYDeEmpresa()
        admin.InsertarGrupo("Ventas", "", conexion)
        admin.InsertarUsuario("ana", "uno", "Ventas", conexion)
        admin.InsertarUsuario("luis", "dos", "Ventas", conexion)
        admin.InsertarSistema("Facturas", "", conexion)
        admin.InsertarComponentes(New ArrayList From {"Facturas", "btnGuardar"}, "Facturas", conexion)

        Clic("RibbonButton4_Click")
        forma.ComboBox1.SelectedValue = "Ventas"
        forma.ComboBoxPermisoSistema.SelectedValue = "Facturas"
        forma.ComboBoxPermisoUsuarios.Text = "ana"
        forma.ButtonConfigurarPermisos.PerformClick()
        ' Grid columns give one digit each, in the order Agregar, Editar, Imprimir, Ejecutar,
        ' Eliminar.
        forma.DataGridView1.Item("Agregar", 0).Value = True
        forma.DataGridView1.Item("Imprimir", 0).Value = True
        forma.Button17.PerformClick()
        ' Checking Agregar and Imprimir stores "10100"; read as binary that is 16 + 4 = 20, the
        ' value getPermisos returns.
        Assert.Equal(20, New BRARAVAN.AdministracionInterface.Permisos().getPermisos("ana", "btnGuardar", "Facturas", conexion))
        Assert.Equal("Ventas|ana|Facturas|btnGuardar|10100", String.Join("|", admin.GetComponenteEstadoSistema("Grupo_idGrupo", "Ventas", conexion).Tables(0).Rows.Cast(Of DataRow)().Single().ItemArray))

        forma.ButtonConfigurarPermisos.PerformClick()
        ' Reopening the grid reloads the saved state; If(..., False) turns an empty cell into
        ' False.
        Assert.Equal(New Object() {True, False, True, False, False}, New String() {"Agregar", "Editar", "Imprimir", "Ejecutar", "Eliminar"}.Select(Function(c) CType(If(forma.DataGridView1.Item(c, 0).Value, False), Object)).ToArray())

        forma.ComboBoxPermisoUsuarios.Text = "Todos"
        forma.ButtonConfigurarPermisos.PerformClick()
        forma.DataGridView1.Item("Eliminar", 0).Value = True
        forma.Button17.PerformClick()
        Assert.Equal("Facturas btnGuardar 21|Facturas btnGuardar 21", String.Join("|", {"ana", "luis"}.Select(Function(u) admin.GetPermisosUsuarioSistema("Facturas", u, conexion).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) "Facturas " & r("Componente").ToString() & " " & r("Estado").ToString()).First())))

        Call New BasedeDatos.SqlServer().ExecuteQuerySet("INSERT INTO Empresa VALUES ('Matriz', 'Facturas', '')", conexion)
        ' A second insert for the same user, company and system replaces the first, so only state
        ' 9 remains.
        Assert.True(admin.InsertarUsuariotieneEmpresa("ana", "Matriz", 7, "Facturas", conexion))
        Assert.True(admin.InsertarUsuariotieneEmpresa("ana", "Matriz", 9, "Facturas", conexion))
        Assert.Equal("Matriz 9", admin.GetPermisosEmpresaSistema("Facturas", "ana", conexion).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) r("Empresa").ToString() & " " & r("Estado").ToString()).Single())
    End Sub
End Class
