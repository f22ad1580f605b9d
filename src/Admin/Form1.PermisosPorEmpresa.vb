' Event handlers for the per-company permissions panel and a few keyboard shortcuts on combo
' boxes. RibbonButton41 shows the panel and fills the group and system lists. Picking a group
' loads its users; cmdConfiguraE then loads the company rows into dgvPEmpresa with a "Visualizar"
' checkbox column, and cmdGuardar writes each row back. The blnProcesoActivado flag is shared
' state: it is true only after a configure, so that later user changes reload the grid at once. A
' system change clears the flag and the grid.
Imports BasedeDatos
Imports System.Data.DataTable


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Enter suppresses the key and moves focus to the password box; any other key opens the
    ''' dropdown so the user can see the choices while typing.
    ''' </summary>
    Private Sub ComboBoxActualizarUsuario_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxActualizarUsuario.KeyPress
        Try
            If e.KeyChar = ControlChars.Cr Then
                e.Handled = True
                TextBoxActualizarPassword.Focus()
            Else
                ComboBoxActualizarUsuario.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Same Enter-or-dropdown pattern, with Enter moving focus to Button4.
    ''' </summary>
    Private Sub ComboBoxBajaGrupo_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxBajaGrupo.KeyPress
        Try
            If e.KeyChar = ControlChars.Cr Then
                e.Handled = True
                Button4.Focus()
            Else
                ComboBoxBajaGrupo.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, with Enter moving focus to the accept button for removing a user.
    ''' </summary>
    Private Sub ComboBoxBajaUsuario_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxBajaUsuario.KeyPress
        Try
            If e.KeyChar = ControlChars.Cr Then
                e.Handled = True
                ButtonAceptarBajaUsuario.Focus()
            Else
                ComboBoxBajaUsuario.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern, with Enter moving focus to Button12.
    ''' </summary>
    Private Sub ComboBoxBajaSistema_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ComboBoxBajaSistema.KeyPress
        Try
            If e.KeyChar = ControlChars.Cr Then
                e.Handled = True
                Button12.Focus()
            Else
                ComboBoxBajaSistema.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub


    ''' <summary>
    ''' Hides every other group box so that only the company permissions panel is visible.
    ''' </summary>
    Private Sub RibbonButton41_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton41.Click
        Size = New System.Drawing.Size(600, 700)
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Hide()
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Show()
        GroupBoxPermisosEmpresa.Size = New System.Drawing.Size(575, 500)
        cmbSistemaE.DataSource = Nothing
        cmbSistemaE.Items.Clear()
        ' The flag is cleared before the combos are bound, because binding raises
        ' SelectedIndexChanged, and a set flag would make cmbUsuarioE run a configure on a
        ' half-filled form.
        blnProcesoActivado = False
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)
        cmbGrupoE.DataSource = objDataSet.Tables("Grupo")
        cmbGrupoE.DisplayMember = objDataSet.Tables("Grupo").Columns(0).ToString
        cmbGrupoE.ValueMember = objDataSet.Tables("Grupo").Columns(0).ToString

        objDataSet = objAdministracion.GetDatos("Sistema", conexion)
        cmbSistemaE.DataSource = objDataSet.Tables("Sistema")
        cmbSistemaE.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
        cmbSistemaE.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString
    End Sub

    ''' <summary>
    ''' Rebinds the user combo to the members of the chosen group and drops the grid's columns, so
    ''' permissions shown for an earlier group cannot be saved.
    ''' </summary>
    Private Sub cmbGrupoE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbGrupoE.SelectedIndexChanged
        Dim dsUsuarioG As DataSet = objAdministracion.GetUsuarioGrupo(cmbGrupoE.Text.ToString, conexion)
        cmbUsuarioE.ResetText()
        If dsUsuarioG.Tables(0).Rows.Count > 0 Then
            dsUsuarioG.Tables(0).Rows.Add("Todos")
        End If
        cmbUsuarioE.DataSource = dsUsuarioG.Tables(0)
        cmbUsuarioE.DisplayMember = dsUsuarioG.Tables(0).Columns(0).ToString
        cmbUsuarioE.ValueMember = dsUsuarioG.Tables(0).Columns(0).ToString
        cmbUsuarioE.Refresh()
        ' The For bound is read once, so removing index 0 ColumnCount times removes every column.
        For i As Integer = 0 To dgvPEmpresa.ColumnCount - 1 Step 1
            dgvPEmpresa.Columns.RemoveAt(0)
        Next
        cmdGuardar.Enabled = False
    End Sub

    Private Sub cmdConfiguraE_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdConfiguraE.Click
        If cmbSistemaE.Text.ToString = "" Or cmbUsuarioE.Text = "" Then
            MessageBox.Show("Todos los campos son necesarios", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            For i As Integer = 0 To dgvPEmpresa.ColumnCount - 1 Step 1
                dgvPEmpresa.Columns.RemoveAt(0)
            Next
            Dim dataView As DataRowView = CType(cmbUsuarioE.Items(0), DataRowView)
            cmdGuardar.Enabled = True
            cmdSelectE.Enabled = True
            If cmbUsuarioE.Text = "Todos" Then
                objDataSet = objAdministracion.GetPermisosEmpresaSistema(cmbSistemaE.Text, dataView(0).ToString, conexion)
            Else
                objDataSet = objAdministracion.GetPermisosEmpresaSistema(cmbSistemaE.Text, cmbUsuarioE.Text, conexion)
            End If

            dgvPEmpresa.DataSource = objDataSet.Tables(0)
            Dim chkEmpresa As New DataGridViewCheckBoxColumn(False)
            chkEmpresa.HeaderText = "Visualizar"
            dgvPEmpresa.Columns.Insert(2, chkEmpresa)
            dgvPEmpresa.Columns(2).Width = 50
            dgvPEmpresa.Columns(2).Name = "Ejecutar"
            For i As Integer = 0 To dgvPEmpresa.RowCount - 1 Step 1
                ' The listed cases are exactly the values from 0 to 31 that have the 2 bit set.
                ' For example, 6 (binary 110) is checked, while 4 (100) and 32 stay unchecked.
                Select Case Integer.Parse(dgvPEmpresa(1, i).Value.ToString)
                    Case 2, 3, 6, 7, 10, 11, 14, 15, 18, 19, 22, 23, 26, 27, 30, 31
                        dgvPEmpresa(2, i).Value = True
                End Select
            Next
            dgvPEmpresa.Columns.Item(0).Width = 230
            dgvPEmpresa.Columns.Item(1).Visible = False
            dgvPEmpresa.Refresh()
            ' Resetting chkValue makes the first click on cmdSelectE check every row.
            chkValue = False
            blnProcesoActivado = True
        End If
    End Sub

    ''' <summary>
    ''' Each row saves 2 when checked. An unchecked row saves 32 instead of 0, and because 32 does
    ''' not have the 2 bit set, it reloads unchecked.
    ''' </summary>
    Private Sub cmdGuardar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdGuardar.Click
        Dim count As Integer = 0
        Dim intPermiso As Integer = 0
        For i As Integer = 0 To dgvPEmpresa.RowCount - 1 Step 1
            If dgvPEmpresa.Rows(i).Cells(2).Value = True Then
                intPermiso += 2
            End If
            If intPermiso = 0 Then
                intPermiso = 32
            End If
            If cmbUsuarioE.Text = "Todos" Then
                For j As Integer = 0 To cmbUsuarioE.Items.Count - 2 Step 1
                    Dim dataView As DataRowView = CType(cmbUsuarioE.Items(j), DataRowView)
                    objAdministracion.InsertarUsuariotieneEmpresa(dataView(0).ToString, dgvPEmpresa(0, i).Value.ToString, intPermiso, cmbSistemaE.Text, conexion)
                Next
                count += 1
            Else
                objAdministracion.InsertarUsuariotieneEmpresa(cmbUsuarioE.Text, dgvPEmpresa(0, i).Value.ToString, intPermiso, cmbSistemaE.Text, conexion)
                count += 1
            End If
            ' Resetting intPermiso here keeps one row's value from carrying into the next row.
            intPermiso = 0
        Next
        If count = dgvPEmpresa.RowCount Then
            MessageBox.Show("Los datos fueron guardados satisfactoriamente", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Los datos no fueron guardados correctamente vuelva a intentarlo", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    Private Sub cmdSelectE_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSelectE.Click
        ' Each click flips every row's checkbox between all checked and all unchecked.
        chkValue = Not chkValue
        For i As Integer = 0 To dgvPEmpresa.RowCount - 1 Step 1

            dgvPEmpresa.Rows(i).Cells(2).Value = chkValue

        Next
    End Sub

    Private Sub cmbUsuarioE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbUsuarioE.SelectedIndexChanged
        ' Once a configure has run, changing the user reloads the grid at once. Before that, the
        ' grid is only cleared.
        If cmbSistemaE.Text.Length > 0 And blnProcesoActivado Then
            cmdConfiguraE.PerformClick()
        Else
            dgvPEmpresa.DataSource = Nothing
            dgvPEmpresa.Columns.Clear()
        End If
    End Sub

    Private Sub cmbSistemaE_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbSistemaE.SelectedIndexChanged
        dgvPEmpresa.DataSource = Nothing
        dgvPEmpresa.Columns.Clear()
        cmdSelectE.Enabled = False
        cmdGuardar.Enabled = False
        ' After a system change, the user must press configure again before saving or selecting
        ' all.
        blnProcesoActivado = False
    End Sub

    Private Sub DataGridView1_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView1.CellContentClick
        If (e.ColumnIndex = DataGridView1.Columns("Todos").Index) Then
            For i As Short = 2 To 6
                DataGridView1.Item(i, e.RowIndex).Value = Not CType(DataGridView1.Item(e.ColumnIndex, e.RowIndex).Tag, Boolean)
            Next i
            DataGridView1.Item(e.ColumnIndex, e.RowIndex).Tag = Not CType(DataGridView1.Item(e.ColumnIndex, e.RowIndex).Tag, Boolean)
        End If
    End Sub
End Class
