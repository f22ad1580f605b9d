' Drives the system, user and group administration panels of the main form. Each view handler
' hides every panel group box, shows and resizes the one or two that the task needs, and reloads
' their combo boxes and grids from objAdministracion over Conexion. The action buttons check the
' typed input and call an insert, update or delete on objAdministracion. They report the Boolean
' result in a message box and, on success, reload the affected lists so they show the new state.
' Every load goes through the shared objDataSet field, which each call overwrites; bound controls
' keep the table they were given, so overwriting the field does not unbind controls loaded
' earlier.
Imports BasedeDatos.DATOS
Imports BasedeDatos.PERMISOSADMIN
Imports BasedeDatos.ADMINISTRACION
Imports C1.Win.C1TrueDBGrid
Imports System.IO
Imports BasedeDatos.SINCRONIZACION
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Botones"
#End Region

#Region "Pestaña Sistemas"
#Region "Vista de Sistemas"
    ''' <summary>
    ''' Shows the system list on its own. With no form box beside it, the group box gets the full
    ''' 528 width, while the grid inside keeps its 228 by 460 size.
    ''' </summary>
    Private Sub RibbonButton21_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton21.Click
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
        GroupBoxVistaSistemas.Show()
        GroupBoxVistaSistemas.Size = New Size(528, 515)
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()
        ' GetDatos is given a table name, and the grid binds to the first table of the returned
        ' set.
        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
        C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)

        C1TrueDBGridVistaSistemas.Refresh()
        C1TrueDBGridVistaSistemas.Size = New Size(228, 460)
    End Sub

#End Region

#Region "Activación de Pestaña"
#End Region


    ''' <summary>
    ''' Hides every panel, including the system list, and reloads Sistema data into objDataSet
    ''' without binding it to any control.
    ''' </summary>
    Private Sub RibbonButton11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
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
        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)

    End Sub

    ''' <summary>
    ''' Delete-system view. The 300 by 160 delete form sits beside the system list, which narrows to
    ''' 265 to make room.
    ''' </summary>
    Private Sub Bajas1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bajas1.Click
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
        GroupBoxBajaSistema.Show()
        GroupBoxBajaSistema.Size = New Size(300, 160)
        GroupBoxVistaSistemas.Show()
        GroupBoxVistaSistemas.Size = New Size(265, 515)
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()
        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
        ' Tables is indexed by name here, so the set from GetDatos("Sistema") is expected to hold
        ' a table called Sistema. A missing name returns Nothing, and the Columns access on the
        ' next line then throws.
        ComboBoxBajaSistema.DataSource = objDataSet.Tables("Sistema")
        ' Display and value both use the first column's name, so the combo's Text and
        ' SelectedValue carry the same system name, which Button12_Click reads back as Text.
        ComboBoxBajaSistema.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
        ComboBoxBajaSistema.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString

        ' The list is fetched again for the grid. The combo keeps referencing the table bound
        ' above even though objDataSet is replaced.
        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
        C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)

        C1TrueDBGridVistaSistemas.Refresh()
        C1TrueDBGridVistaSistemas.Size = New Size(228, 460)
        ' Focus goes to Button12, whose handler below deletes the system shown in the combo.
        Button12.Focus()
    End Sub


    ''' <summary>
    ''' Add-system view. It also runs on the Select event of Sistemas, so the same layout appears
    ''' when Sistemas is selected.
    ''' </summary>
    Private Sub Altas1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Altas1.Click, Sistemas.Select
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
        GroupBoxAltaSistema.Show()
        GroupBoxAltaSistema.Size = New Size(300, 160)
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Show()
        GroupBoxVistaSistemas.Size = New Size(265, 515)
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()

        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
        C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)

        C1TrueDBGridVistaSistemas.Refresh()
        C1TrueDBGridVistaSistemas.Size = New Size(228, 460)
        ' TextBoxAltaSistema takes the path of the file that Button8_Click reads.
        TextBoxAltaSistema.Focus()

    End Sub
#End Region

#Region "Pestaña Usuarios"
#Region "Vista de Usuarios"
    ''' <summary>
    ''' Users-by-group view. Only the group combo is filled here; the grid in this box is filled by
    ''' ComboBox3_SelectedIndexChanged when it runs, reading this combo's text.
    ''' </summary>
    Private Sub RibbonButton3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton3.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaUsuarioxGrupo.Show()
        GroupBoxVistaUsuarioxGrupo.Size = New Size(265, 515)
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()

        objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
        ComboBoxVistaxGruposUsuario.DataSource = objDataSet.Tables("Grupo")
        ComboBoxVistaxGruposUsuario.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        ComboBoxVistaxGruposUsuario.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString
    End Sub
#End Region

#Region "Vista de Actualización de Usuarios"
    ''' <summary>
    ''' User update view. The user list and the update form are shown together, and three separate
    ''' loads fill the user combo, the group combo and the user grid.
    ''' </summary>
    Private Sub RibbonButton1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton1.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxVistaUsuarios.Show()
        GroupBoxVistaUsuarios.Size = New Size(265, 515)
        GroupBoxActualizarUsuarios.Show()
        GroupBoxActualizarUsuarios.Size = New Size(300, 260)
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()

        objDataSet = objAdministracion.GetDatos("Usuario", Conexion)
        ComboBoxActualizarUsuario.DataSource = objDataSet.Tables("Usuario")
        ComboBoxActualizarUsuario.DisplayMember = objDataSet.Tables("Usuario").Columns(0).ToString
        ComboBoxActualizarUsuario.ValueMember = objDataSet.Tables("Usuario").Columns(0).ToString

        objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
        ComboBoxActualizarGrupo.DataSource = objDataSet.Tables("Grupo")
        ComboBoxActualizarGrupo.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        ComboBoxActualizarGrupo.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString

        ' Unlike the overload that also takes a group name, this one receives no group filter, so
        ' the grid is loaded with no group restriction.
        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(Conexion)
        C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)

        C1TrueDBGridVistaUsuarios.Refresh()
        C1TrueDBGridVistaUsuarios.Size = New Size(228, 460)
        TextBoxActualizarPassword.Focus()
    End Sub
#End Region
#Region "Vista de Bajas de Usuarios"
    ''' <summary>
    ''' Delete-user view. The user combo and grid are loaded separately, and
    ''' ButtonAceptarBajaUsuario_Click reloads both in the same way after a delete.
    ''' </summary>
    Private Sub Bajas_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Bajas.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Show()
        GroupBoxBajasUsuarios.Size = New Size(300, 160)
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Show()
        GroupBoxVistaUsuarios.Size = New Size(265, 515)
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()

        objDataSet = objAdministracion.GetDatos("Usuario", Conexion)
        ComboBoxBajaUsuario.DataSource = objDataSet.Tables("Usuario")
        ComboBoxBajaUsuario.DisplayMember = objDataSet.Tables("Usuario").Columns(0).ToString
        ComboBoxBajaUsuario.ValueMember = objDataSet.Tables("Usuario").Columns(0).ToString

        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(Conexion)
        C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)

        C1TrueDBGridVistaUsuarios.Refresh()
        C1TrueDBGridVistaUsuarios.Size = New Size(228, 460)
        ButtonAceptarBajaUsuario.Focus()
    End Sub
#End Region
#End Region

#Region "Código para grupos"

    ''' <summary>
    ''' Adds a group. The name is required, while TextBox1 is passed as the second argument of
    ''' InsertarGrupo and may be empty. Both boxes are cleared whatever the outcome, and only a
    ''' success reloads the group grid C1TrueDBGrid1.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Only the empty string is rejected; a name made of spaces passes through to
        ' InsertarGrupo.
        If TextBoxNombreGrupo.Text = "" Then
            MessageBox.Show("El nombre del grupo es un campo necesario", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            If objAdministracion.InsertarGrupo(TextBoxNombreGrupo.Text, TextBox1.Text, Conexion) = True Then
                MessageBox.Show(TextBoxNombreGrupo.Text + " :fue dado de alta correctamente", "Alta de Grupo", MessageBoxButtons.OK)
                TextBoxNombreGrupo.Clear()
                TextBox1.Clear()
                objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
                C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
                C1TrueDBGrid1.Refresh()
            Else
                MessageBox.Show("Sus datos no son validos", "Validación de Grupo", MessageBoxButtons.OK, MessageBoxIcon.Information)
                TextBoxNombreGrupo.Clear()
                TextBox1.Clear()
            End If
        End If

    End Sub
#End Region

#Region "Codigo Sistemas"
    ''' <summary>
    ''' Deletes the user chosen in ComboBoxBajaUsuario. Two checks run before BorrarUsuario is
    ''' called, and the combo and user grid are reloaded only when it returns True.
    ''' </summary>
    Private Sub ButtonAceptarBajaUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAceptarBajaUsuario.Click
        ' An empty combo text stops here, before any call to BorrarUsuario.
        If ComboBoxBajaUsuario.Text = "" Then
            MessageBox.Show("No existen Usuarios", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            ' The Administrador account is refused by a plain comparison against the combo's text.
            If ComboBoxBajaUsuario.Text = "Administrador" Then
                MessageBox.Show("El usuario Administrador no puede ser eliminado.", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                If objAdministracion.BorrarUsuario(ComboBoxBajaUsuario.Text, Conexion) = True Then
                    MessageBox.Show("El usuario " + ComboBoxBajaUsuario.Text + " ha sido eliminado satisfactoriamente", "Eliminación Satisfactoria", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                    ' ResetText clears the deleted name before the combo is rebound to the
                    ' reloaded Usuario table.
                    ComboBoxBajaUsuario.ResetText()
                    objDataSet = objAdministracion.GetDatos("Usuario", Conexion)
                    ComboBoxBajaUsuario.DataSource = objDataSet.Tables("Usuario")
                    ComboBoxBajaUsuario.DisplayMember = objDataSet.Tables("Usuario").Columns(0).ToString
                    ComboBoxBajaUsuario.ValueMember = objDataSet.Tables("Usuario").Columns(0).ToString
                    ComboBoxBajaUsuario.Refresh()
                    ' The user grid is reloaded too, so both lists reflect the delete.
                    objDataSet = objAdministracion.GetUsuarioPasswordGrupo(Conexion)
                    C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
                    C1TrueDBGridVistaUsuarios.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends the chosen user, the new password and the group's SelectedValue to ActualizarUsuario,
    ''' and the Boolean result is not read. The group combo needs a selection, since SelectedValue
    ''' is Nothing without one and ToString then throws.
    ''' </summary>
    Private Sub ButtonAceptarActualizarUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The group value is the group name from column 0 of Grupo and is sent as it is.
        objAdministracion.ActualizarUsuario(ComboBoxActualizarUsuario.Text, TextBoxActualizarPassword.Text, ComboBoxActualizarGrupo.SelectedValue.ToString, Conexion)
    End Sub

    ''' <summary>
    ''' Reloads the user grid with the overload that takes the group name from
    ''' ComboBoxVistaxGruposUsuario.
    ''' </summary>
    Private Sub ComboBoxVistaGrupoUsuario_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(ComboBoxVistaxGruposUsuario.Text, Conexion)
        C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
        C1TrueDBGridVistaUsuarios.Refresh()
    End Sub

    ''' <summary>
    ''' Fills the users-by-group grid for the group named in ComboBoxVistaxGruposUsuario and sizes
    ''' the grid to 350 by 150.
    ''' </summary>
    Private Sub ComboBox3_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        objDataSet = objAdministracion.GetUsuarioPasswordGrupo(ComboBoxVistaxGruposUsuario.Text, Conexion)
        C1TrueDBGridVistaUsuariosxGrupo.DataSource = objDataSet.Tables(0)
        C1TrueDBGridVistaUsuariosxGrupo.Refresh()
        C1TrueDBGridVistaUsuariosxGrupo.Size = New Size(350, 150)
    End Sub

    Private Sub ComboBoxPermisoGrupo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Moves focus to the delete button once a user is picked, so the next action is confirming the
    ''' delete.
    ''' </summary>
    Private Sub ComboBoxBajaUsuario_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ButtonAceptarBajaUsuario.Focus()
    End Sub

    Private Sub ComboBox1_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Adds a system from a text file. The path comes from TextBoxAltaSistema, the first line is
    ''' the system name, and TextBox2 is passed as the second argument of InsertarSistema.
    ''' InsertarComponentes runs only after InsertarSistema returns True. For a file with the lines
    ''' Ventas, Altas and Bajas, the list holds three entries and the system is Ventas. All three
    ''' lines, the name included, go to InsertarComponentes.
    ''' </summary>
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Dim leer As StreamReader
        Dim linea As String
        Try


            leer = New StreamReader(TextBoxAltaSistema.Text)
            linea = ""
            Dim arreglo As New ArrayList
            ' ReadLine returns Nothing at the end of the file, which both ends the loop and keeps
            ' Nothing out of the list. Blank lines are kept as empty strings.
            Do
                linea = leer.ReadLine()
                If linea IsNot Nothing Then
                    arreglo.Add(linea)
                End If
            Loop Until linea Is Nothing
            leer.Close()
            ' An empty file leaves the list empty, so arreglo(0) throws and the Catch below
            ' reports it as a wrong file.
            If objAdministracion.InsertarSistema(arreglo(0).ToString, TextBox2.Text, Conexion) = True Then
                If objAdministracion.InsertarComponentes(arreglo, arreglo(0).ToString, Conexion) = True Then

                    MessageBox.Show("El Sistema " + arreglo(0).ToString + " fue agregado correctamente", "Validación de Componentes", MessageBoxButtons.OK, MessageBoxIcon.Information)

                    objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
                    C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)

                    C1TrueDBGridVistaSistemas.Refresh()

                Else
                    MessageBox.Show("No se pudo dar de alta el Sistema", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If

            Else
                MessageBox.Show("No se pudo dar de alta el Sistema", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' Both inputs are cleared and the path box refocused whether the insert succeeded or
            ' failed.
            TextBoxAltaSistema.Clear()
            TextBox2.Clear()
            TextBoxAltaSistema.Focus()
        Catch ex As Exception
            MessageBox.Show("Archivo Incorrecto", "Validación del Archivo", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TextBoxAltaSistema.Clear()
            TextBox2.Clear()
            TextBoxAltaSistema.Focus()
        End Try

    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Deletes the system chosen in ComboBoxBajaSistema. A False from BorrarSistema is shown as the
    ''' system being used by users.
    ''' </summary>
    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        If ComboBoxBajaSistema.Text = "" Then
            MessageBox.Show("No existen Sistemas", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            If objAdministracion.BorrarSistema(ComboBoxBajaSistema.Text, Conexion) = True Then
                MessageBox.Show("El sistema " + ComboBoxBajaSistema.Text + " ha sido eliminado satisfactoriamente", "Eliminación Satisfactoria", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                ' On success, the combo is cleared and rebound, and the system grid is reloaded,
                ' so the deleted name leaves both.
                ComboBoxBajaSistema.ResetText()
                objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
                ComboBoxBajaSistema.DataSource = objDataSet.Tables("Sistema")
                ComboBoxBajaSistema.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
                ComboBoxBajaSistema.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString
                ComboBoxBajaSistema.Refresh()
                objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
                C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)
                C1TrueDBGridVistaSistemas.Refresh()
            Else
                MessageBox.Show("El sistema " + ComboBoxBajaSistema.Text + " no se puede eliminar ya que hay usuarios que lo utilizan", "Eliminación Incorrecta", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    Private Sub Button14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Deletes the group chosen in ComboBoxBajaGrupo. A False from BorrarGrupo is reported as the
    ''' group still holding elements, and the combo and C1TrueDBGrid1 are reloaded only on success.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        If ComboBoxBajaGrupo.Text = "" Then
            MessageBox.Show("No existen Grupos", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            If objAdministracion.BorrarGrupo(ComboBoxBajaGrupo.Text, Conexion) = True Then
                MessageBox.Show("El grupo " + ComboBoxBajaGrupo.Text + " ha sido eliminado satisfactoriamente", "Eliminación Satisfactoria", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                ComboBoxBajaGrupo.ResetText()
                objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
                ComboBoxBajaGrupo.DataSource = objDataSet.Tables("Grupo")
                ComboBoxBajaGrupo.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
                ComboBoxBajaGrupo.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString
                ComboBoxBajaGrupo.Refresh()
                objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
                C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
                C1TrueDBGrid1.Refresh()
            Else
                MessageBox.Show("El grupo " + ComboBoxBajaGrupo.Text + " no se puede eliminar ya que contiene elementos", "Eliminación fallida", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates the group chosen in ComboBoxActualizaGrupo with the text of TextBoxActualizaGrupo
    ''' through ActualizarGrupo. The text box is cleared in both outcomes, and the group grid is
    ''' reloaded only on success.
    ''' </summary>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If ComboBoxActualizaGrupo.Text = "" Then
            MessageBox.Show("El nombre del sistema es necesario", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            If objAdministracion.ActualizarGrupo(ComboBoxActualizaGrupo.Text, TextBoxActualizaGrupo.Text, Conexion) = True Then
                MessageBox.Show(ComboBoxActualizaGrupo.Text + " :fue actualizado correctamente", "Actualización de Grupo", MessageBoxButtons.OK)
                TextBoxActualizaGrupo.Clear()
                objDataSet = objAdministracion.GetDatos("Grupo", Conexion)
                C1TrueDBGrid1.DataSource = objDataSet.Tables(0)
                C1TrueDBGrid1.Refresh()
            Else
                MessageBox.Show("Error en la actualización", "Validación de Actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                TextBoxActualizaGrupo.Clear()
                ComboBoxActualizaGrupo.Refresh()
            End If
        End If
    End Sub
#End Region

    Private Sub ButtonExaminar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

#Region "Vista de Componentes"
    ''' <summary>
    ''' Hides the panels and loads Sistema data into objDataSet without binding it to any control.
    ''' </summary>
    Private Sub RibbonButton6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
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
        GroupBoxActualizarSistema.Hide()
        objDataSet = objAdministracion.GetDatos("Sistema", Conexion)
    End Sub

#End Region

    ''' <summary>
    ''' Adds a user after three checks in order: all four inputs are filled, the two passwords are
    ''' equal, and then InsertarUsuario returns True.
    ''' </summary>
    Private Sub ButtonAceptarAltaUsuario_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAceptarAltaUsuario.Click
        If InputUsuario.Text = "" OrElse InputPassword.Text = "" OrElse InputRePassword.Text = "" OrElse ComboBoxGrupoUsuario.Text = "" Then
            MessageBox.Show("Todos los campos son necesarios", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' On a mismatch only the two password boxes are cleared, so the name and group stay
            ' for another try.
            If Not (InputPassword.Text = InputRePassword.Text) Then
                MessageBox.Show("Escribe correctamente la contraseña en ambos campos", "Validación de Contraseña", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                InputPassword.Clear()
                InputRePassword.Clear()
            Else
                ' The group is passed as the combo's text, not its SelectedValue.
                If objAdministracion.InsertarUsuario(InputUsuario.Text, InputPassword.Text, ComboBoxGrupoUsuario.Text, Conexion) = True Then
                    MessageBox.Show(InputUsuario.Text + " :fue dado de alta correctamente", "Alta de Usuario", MessageBoxButtons.OK)
                    InputUsuario.Clear()
                    InputPassword.Clear()
                    InputRePassword.Clear()
                    ' On success the user grid is reloaded with the unfiltered overload, and the
                    ' group combo keeps its selection for the next entry.
                    objDataSet = objAdministracion.GetUsuarioPasswordGrupo(Conexion)
                    C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
                    C1TrueDBGridVistaUsuarios.Refresh()
                Else
                    ' A False result clears the name and both passwords but leaves the chosen
                    ' group in place.
                    MessageBox.Show("Sus datos no son validos", "Validación de Usuario", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    InputUsuario.Clear()
                    InputPassword.Clear()
                    InputRePassword.Clear()
                End If
            End If
        End If
    End Sub
End Class
