' Administration form for users and groups, where each ribbon command acts as a panel switcher: it
' hides the other group boxes, shows and sizes the one or two it needs, then reloads their combos
' and grids from the database. All queries go through objAdministracion and the connection string
' held in conexion, which getInstancia sets. Every load reuses the shared objDataSet field. Each
' control is bound to the DataTable object itself, so a later query that replaces objDataSet does
' not unbind controls filled earlier.
Imports BasedeDatos
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Administracion Principal"
    ''' <summary>
    ''' Opens at the same 600x700 size that the permissions command restores, with RibbonTab2 kept
    ''' out of view from startup.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Size = New System.Drawing.Size(600, 700)
        RibbonTab2.Visible = False
    End Sub
    ''' <summary>
    ''' Stores the connection string that every data call in this file passes along. This is the
    ''' only place shown that sets conexion, so it needs to run before any ribbon command loads
    ''' data.
    ''' </summary>
    Public Sub getInstancia(ByVal strConexion As String)
        conexion = strConexion
    End Sub

#End Region

#Region "Usuarios"

    ''' <summary>
    ''' Runs both when the Usuarios tab is selected and when Altas is clicked. It shows the user
    ''' list at 265x515 beside the new-user panel at 300x260, and hides every other panel.
    ''' </summary>
    Private Sub Altas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Usuarios.Select, Altas.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxVistaUsuarios.Show()
        GroupBoxVistaUsuarios.Size = New System.Drawing.Size(265, 515)
        GroupBoxAltasUsuarios.Show()
        GroupBoxAltasUsuarios.Size = New System.Drawing.Size(300, 260)

        GroupBoxActualizacionGrupo.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()


        ' The group combo uses the first column of Grupo as both display text and value, so the
        ' value later sent on insert is that same first-column text.
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.ComboBoxGrupoUsuario.DataSource = objDataSet.Tables("Grupo")
        Me.ComboBoxGrupoUsuario.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        Me.ComboBoxGrupoUsuario.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString


        ' This second query replaces objDataSet, but the combo above keeps its own Grupo table.
        ' The grid is then sized at 228x460 to fit inside its 265x515 box.
        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(conexion)
        Me.C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
        Me.C1TrueDBGridVistaUsuarios.Refresh()
        Me.C1TrueDBGridVistaUsuarios.Size = New System.Drawing.Size(228, 460)
        ' Focus goes to the user name box, ready for a new entry.
        InputUsuario.Focus()
    End Sub

    Private Sub NombreUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub


    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub ComboBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub FlowLayoutPanel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles FlowLayoutPanel1.Paint

    End Sub


    ''' <summary>
    ''' Shows only the user list, without the creation panel. It reloads the grid so rows added
    ''' since the last view appear.
    ''' </summary>
    Private Sub RibbonButton2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton2.Click
        'Cerrar los otros grupos
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()


        'Mostrar el grupo actual
        GroupBoxVistaUsuarios.Show()
        GroupBoxVistaUsuarios.Size = New System.Drawing.Size(265, 515)
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()


        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(conexion)
        Me.C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
        Me.C1TrueDBGridVistaUsuarios.Refresh()
        Me.C1TrueDBGridVistaUsuarios.Size = New System.Drawing.Size(228, 460)
    End Sub

    ''' <summary>
    ''' Sends user, password and group to InsertarUsuario, then hides the creation panel. The user
    ''' list is not reloaded here.
    ''' </summary>
    Private Sub ButtonAceptarAltaUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


        ' The group value is parsed to Integer and turned back into a string, which normalises it.
        ' For example, " 07" becomes 7 and then "7". A value that is not numeric makes
        ' Integer.Parse throw, and a combo with no selection makes SelectedValue Nothing, so
        ' ToString fails before any insert.
        objAdministracion.InsertarUsuario(InputUsuario.Text, InputPassword.Text, CStr(Integer.Parse(ComboBoxGrupoUsuario.SelectedValue.ToString)), conexion)

        GroupBoxAltasUsuarios.Hide()


    End Sub


#End Region

#Region "Grupos"


    ''' <summary>
    ''' Runs both on RibbonTab1 selection and on Altas2. It shows the group list at 265x515 and the
    ''' new-group panel at 300x180.
    ''' </summary>
    Private Sub Altas2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonTab1.Select, Altas2.Click
        GroupBoxVistaGrupos.Show()
        GroupBoxVistaGrupos.Size = New System.Drawing.Size(265, 515)
        GroupBoxAltaGrupo.Show()
        GroupBoxAltaGrupo.Size = New System.Drawing.Size(300, 180)

        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxActualizarSistema.Hide()


        ' Fills the system delete combo with the first column of Sistema, even though its panel
        ' stays hidden in this view.
        objDataSet = objAdministracion.GetDatos("Sistema", conexion)
        Me.ComboBoxBajaSistema.DataSource = objDataSet.Tables("Sistema")
        Me.ComboBoxBajaSistema.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
        Me.ComboBoxBajaSistema.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString


        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
        Me.C1TrueDBGrid1.Refresh()
        Me.C1TrueDBGrid1.Size = New System.Drawing.Size(228, 460)
        TextBoxNombreGrupo.Focus()
    End Sub



    ''' <summary>
    ''' Shows the group list beside the delete-group panel, which is 300x160.
    ''' </summary>
    Private Sub Bajas2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bajas2.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()

        GroupBoxVistaGrupos.Show()
        GroupBoxVistaGrupos.Size = New System.Drawing.Size(265, 515)
        GroupBoxBajaGrupo.Show()
        GroupBoxBajaGrupo.Size = New System.Drawing.Size(300, 160)

        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxActualizarSistema.Hide()


        ' Grupo is fetched twice, so the combo and the grid each get their own table object and do
        ' not share rows or position.
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.ComboBoxBajaGrupo.DataSource = objDataSet.Tables("Grupo")
        Me.ComboBoxBajaGrupo.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        Me.ComboBoxBajaGrupo.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString

        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
        Me.C1TrueDBGrid1.Refresh()
        Me.C1TrueDBGrid1.Size = New System.Drawing.Size(228, 460)

        ComboBoxBajaGrupo.Focus()
    End Sub

    ''' <summary>
    ''' Shows the group list beside the update-group panel at 300x180, hiding the user and system
    ''' panels.
    ''' </summary>
    Private Sub RibbonButton12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton12.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()

        GroupBoxVistaGrupos.Show()
        GroupBoxVistaGrupos.Size = New System.Drawing.Size(265, 515)
        GroupBoxActualizacionGrupo.Show()
        GroupBoxActualizacionGrupo.Size = New System.Drawing.Size(300, 180)

        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Show()
        GroupBoxVistaGrupos.Size = New System.Drawing.Size(265, 515)
        GroupBoxActualizarSistema.Hide()


        ' Like the delete view, this uses two separate Grupo fetches for the combo and the grid.
        ' The first column gives both display text and value.
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.ComboBoxActualizaGrupo.DataSource = objDataSet.Tables("Grupo")
        Me.ComboBoxActualizaGrupo.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        Me.ComboBoxActualizaGrupo.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString

        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
        Me.C1TrueDBGrid1.Refresh()
        Me.C1TrueDBGrid1.Size = New System.Drawing.Size(228, 460)

        ' Focus starts on the combo because the group to update must be chosen first.
        ComboBoxActualizaGrupo.Focus()
    End Sub

#End Region

#Region "Cerrar"
    ''' <summary>
    ''' Hides each of the fifteen group boxes that the other commands toggle, leaving no panel
    ''' visible.
    ''' </summary>
    Private Sub RibbonButton5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()
    End Sub

#End Region

#Region "Permisos Usuarios"


    ''' <summary>
    ''' Runs both on Permisos selection and on RibbonButton4. It restores the form to 600x700 and
    ''' shows the user-permissions panel at 575x500.
    ''' </summary>
    Private Sub RibbonButton4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Permisos.Select, RibbonButton4.Click
        Me.Size = New System.Drawing.Size(600, 700)
        ' Cerrar otros grupos
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()

        'Mostrar grupo actual
        GroupBoxPermisosUsuario.Show()
        GroupBoxPermisosUsuario.Size = New System.Drawing.Size(575, 500)
        GroupBoxPermisosEmpresa.Hide()

        'Ocultar los otros grupos
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()


        ' The flag is reset to False every time this view opens, before its combos are rebound.
        blnProcesoActivado = False

        ' The DataSource must be cleared before Items.Clear, because WinForms throws when the
        ' Items collection of a data-bound combo is changed.
        ComboBoxPermisoSistema.DataSource = Nothing
        ComboBoxPermisoSistema.Items.Clear()

        ' The group combo and the system combo each get their own table, using the first column
        ' for both display text and value.
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        Me.ComboBox1.DataSource = objDataSet.Tables("Grupo")
        Me.ComboBox1.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        Me.ComboBox1.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString

        objDataSet = objAdministracion.GetDatos("Sistema", conexion)
        Me.ComboBoxPermisoSistema.DataSource = objDataSet.Tables("Sistema")
        Me.ComboBoxPermisoSistema.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
        Me.ComboBoxPermisoSistema.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString

    End Sub

#End Region

End Class
