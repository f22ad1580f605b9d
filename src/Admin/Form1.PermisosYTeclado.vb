Imports BasedeDatos
Imports System.IO
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both password boxes are cleared on every path except a missing field, so no password text
    ''' stays on screen. The user and group combos keep their values, so a failed attempt can be
    ''' retried by retyping only the passwords.
    ''' </summary>
    Private Sub ButtonAceptarActualizarUsuario_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAceptarActualizarUsuario.Click
        ' All four fields are required before the passwords are compared.
        If ComboBoxActualizarUsuario.Text = "" OrElse TextBoxActualizarPassword.Text = "" OrElse TextBoxActualizarRePassword.Text = "" OrElse ComboBoxActualizarGrupo.Text = "" Then
            MessageBox.Show("Todos los campos son necesarios", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' The text of the two boxes is compared as typed, before anything is sent to the database.
        If TextBoxActualizarPassword.Text <> TextBoxActualizarRePassword.Text Then
            MessageBox.Show("Escribe correctamente la contraseña en ambos campos", "Validación de Contraseña", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            ' Both password boxes are cleared on a mismatch, so the user must type both again.
            TextBoxActualizarPassword.Clear()
            TextBoxActualizarRePassword.Clear()
            Exit Sub
        Else
            ' The Boolean returned by ActualizarUsuario alone decides which message is shown and
            ' whether the user grid is reloaded. It receives the user name, the new password text,
            ' the group name and the shared connection.
            Dim valorDevuelto As Boolean = objAdministracion.ActualizarUsuario(ComboBoxActualizarUsuario.Text, TextBoxActualizarPassword.Text, ComboBoxActualizarGrupo.Text, conexion)
            If valorDevuelto = True Then
                MessageBox.Show(ComboBoxActualizarUsuario.Text + " :fue actualizado correctamente", "Actualización de Usuario", MessageBoxButtons.OK)
                TextBoxActualizarPassword.Clear()
                TextBoxActualizarRePassword.Clear()
                ' The user grid is reloaded only after a successful update, so it shows the stored
                ' group and password.
                objDataSet = objAdministracion.GetUsuarioPasswordGrupo(conexion)
                C1TrueDBGridVistaUsuarios.DataSource = objDataSet.Tables(0)
                C1TrueDBGridVistaUsuarios.Refresh()
            Else
                ' After a failed update the grid is left as it was, since nothing new was stored.
                MessageBox.Show("Sus datos no son validos", "Validación de Actualización", MessageBoxButtons.OK, MessageBoxIcon.Information)
                TextBoxActualizarPassword.Clear()
                TextBoxActualizarRePassword.Clear()
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Both action buttons are disabled before the branch. When the reload runs,
    ''' ButtonConfigurarPermisos turns them back on. When it does not, they stay off with the grid
    ''' emptied, so Select-all and Save cannot act on rows that belonged to the previous user.
    ''' </summary>
    Private Sub ComboBoxPermisoUsuarios_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxPermisoUsuarios.SelectedIndexChanged
        Button17.Enabled = False
        Button9.Enabled = False
        ' Reloads only after a grid has been configured for the current system. Otherwise the
        ' stale grid is cleared so it cannot be saved under the wrong user.
        If (ComboBoxPermisoSistema.Text.Length > 0) And (blnProcesoActivado = True) Then
            ButtonConfigurarPermisos.PerformClick()
        Else
            DataGridView1.DataSource = Nothing
            DataGridView1.Columns.Clear()
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' This pairs with ComboBoxPermisoUsuarios_SelectedIndexChanged. After a system change, picking
    ''' another user clears the grid instead of reloading it, until ButtonConfigurarPermisos is
    ''' clicked again.
    ''' </summary>
    Private Sub ComboBoxPermisoSistema_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxPermisoSistema.SelectedIndexChanged
        DataGridView1.DataSource = Nothing
        DataGridView1.Columns.Clear()
        Button17.Enabled = False
        Button9.Enabled = False
        ' A grid built for the previous system must not be saved against the new one. So both
        ' action buttons are disabled and automatic reload is turned off.
        blnProcesoActivado = False
    End Sub
    Private Sub ButtonConfigurarPermisos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonConfigurarPermisos.Click
        If ComboBoxPermisoSistema.Text.ToString() = "" OrElse ComboBoxPermisoUsuarios.Text = "" Then
            MessageBox.Show("Todos los campos son necesarios", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        Else
            ' The For bound is evaluated once, so removing index 0 that many times empties the
            ' grid even though ColumnCount shrinks during the loop.
            For j As Integer = 0 To DataGridView1.ColumnCount - 1
                DataGridView1.Columns.RemoveAt(0)
            Next
            ' Items(0) is cast to DataRowView, so the list must be bound to a DataTable, as done
            ' in ComboBox1_SelectedIndexChanged.
            Dim u As DataRowView = CType(ComboBoxPermisoUsuarios.Items(0), DataRowView)
            ' Both buttons are enabled before the data is fetched. They are not turned off again
            ' if the fetch yields no rows.
            Button17.Enabled = True
            Button9.Enabled = True
            If (ComboBoxPermisoUsuarios.Text = "Todos") Then
                objDataSet = objAdministracion.GetPermisosUsuarioSistema(ComboBoxPermisoSistema.Text, u(0).ToString, conexion)
            Else
                objDataSet = objAdministracion.GetPermisosUsuarioSistema(ComboBoxPermisoSistema.Text, ComboBoxPermisoUsuarios.Text, conexion)
            End If
            ' The data table supplies columns 0 (component name) and 1 (permission value). The
            ' columns below are inserted at fixed indices 2 to 7. Button17 and Button9 read these
            ' by index, so these positions must not change.
            DataGridView1.DataSource = objDataSet.Tables(0)

            ' The False argument is threeState, so each box holds only True or False. Button17
            ' compares the value with True.
            Dim ClmnAgregar As New DataGridViewCheckBoxColumn(False)
            ClmnAgregar.HeaderText = "Agregar"
            DataGridView1.Columns.Insert(2, ClmnAgregar)
            DataGridView1.Columns(2).Width = 50
            DataGridView1.Columns(2).Name = "Agregar"

            Dim ClmnEditar As New DataGridViewCheckBoxColumn(False)
            ClmnEditar.HeaderText = "Editar"
            DataGridView1.Columns.Insert(3, ClmnEditar)
            DataGridView1.Columns(3).Width = 50
            DataGridView1.Columns(3).Name = "Editar"

            Dim ClmnImprimir As New DataGridViewCheckBoxColumn(False)
            ClmnImprimir.HeaderText = "Imprimir"
            DataGridView1.Columns.Insert(4, ClmnImprimir)
            DataGridView1.Columns(4).Width = 50
            DataGridView1.Columns(4).Name = "Imprimir"

            Dim ClmnVisualizar As New DataGridViewCheckBoxColumn(False)
            ClmnVisualizar.HeaderText = "Visualizar"
            DataGridView1.Columns.Insert(5, ClmnVisualizar)
            DataGridView1.Columns(5).Width = 50
            ' The Visualizar column is named "Ejecutar"; any lookup by name must use "Ejecutar".
            DataGridView1.Columns(5).Name = "Ejecutar"

            Dim ClmnEliminar As New DataGridViewCheckBoxColumn(False)
            ClmnEliminar.HeaderText = "Eliminar"
            DataGridView1.Columns.Insert(6, ClmnEliminar)
            DataGridView1.Columns(6).Width = 50
            DataGridView1.Columns(6).Name = "Eliminar"

            Dim ClmnTodos As New DataGridViewButtonColumn
            ClmnTodos.HeaderText = "Todos"
            ClmnTodos.FlatStyle = FlatStyle.Standard
            DataGridView1.Columns.Insert(7, ClmnTodos)
            DataGridView1.Columns(7).Width = 50
            DataGridView1.Columns(7).Name = "Todos"

            ' Each row is decoded on its own. contPermisosTotales restarts at zero for every row
            ' and counts how many of the five boxes end up ticked.
            For i As Integer = 0 To DataGridView1.RowCount - 1
                Dim contPermisosTotales As Int16 = 0
                ' Column 1 holds the permission value as a five-bit mask: 16 Agregar, 8 Editar, 4
                ' Imprimir, 2 Visualizar, 1 Eliminar. Each Select below tests one bit by listing
                ' the ranges where it is set. For example, 22 = 16+4+2 checks Agregar, Imprimir
                ' and Visualizar. Integer.Parse throws if the cell is empty or not a number.
                Select Case Integer.Parse(DataGridView1.Item(1, i).Value.ToString)
                    ' The 16 bit is set exactly for values 16 to 31.
                    Case 16 To 31
                        DataGridView1.Item(2, i).Value = True
                        contPermisosTotales += 1
                End Select
                Select Case Integer.Parse(DataGridView1.Item(1, i).Value.ToString)
                    ' The 8 bit is set for 8 to 15 and for 24 to 31, e.g. 25 = 16+8+1 ticks
                    ' Editar.
                    Case 8 To 15, 24 To 31
                        DataGridView1.Item(3, i).Value = True
                        contPermisosTotales += 1
                End Select
                Select Case Integer.Parse(DataGridView1.Item(1, i).Value.ToString)
                    ' The 4 bit is set in each run of four values that starts at 4, 12, 20 or 28.
                    Case 4 To 7, 12 To 15, 20 To 23, 28 To 31
                        DataGridView1.Item(4, i).Value = True
                        contPermisosTotales += 1
                End Select
                Select Case Integer.Parse(DataGridView1.Item(1, i).Value.ToString)
                    ' The 2 bit is set in each pair of values that starts at 2, 6, 10, 14, 18, 22,
                    ' 26 or 30.
                    Case 2 To 3, 6 To 7, 10 To 11, 14 To 15, 18 To 19, 22 To 23, 26 To 27, 30 To 31
                        DataGridView1.Item(5, i).Value = True
                        contPermisosTotales += 1
                End Select
                Select Case Integer.Parse(DataGridView1.Item(1, i).Value.ToString)
                    ' The 1 bit is set for every odd value. Values of 32 or more match none of
                    ' these five cases, so such a row loads with every box clear.
                    Case 1, 3, 5, 7, 9, 11, 13, 15, 17, 19, 21, 23, 25, 27, 29, 31
                        DataGridView1.Item(6, i).Value = True
                        contPermisosTotales += 1
                End Select
                DataGridView1.Item(7, i).Tag = contPermisosTotales = 5
                ' This text is the caption drawn on the button cell. The cell's Tag, not this
                ' value, drives the toggle.
                DataGridView1.Item(7, i).Value = "Todos"
            Next

            ' Column 1 stays in the grid only for decoding and is hidden. Button17 never reads it
            ' and rebuilds the mask from the boxes.
            DataGridView1.Columns(0).Width = 185
            DataGridView1.Columns(1).Visible = False
            DataGridView1.Refresh()

            ' Resetting chkValue means the first click of Button9 after a reload always checks
            ' everything.
            chkValue = False
            ' From now on, changing the user reloads the grid automatically. Changing the system
            ' clears this flag again.
            blnProcesoActivado = True
            Exit Sub
        End If
    End Sub
    Private Sub Button17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button17.Click

        ' Counts grid rows, not users written. It goes up once per row whichever branch runs, and
        ' the return values of the insert calls are not read. So it reaches RowCount whenever
        ' every row is processed without an exception.
        Dim contUsuariosRegistrados As Integer = 0
        Dim numeroPermiso As Integer = 0

        For i As Integer = 0 To DataGridView1.RowCount - 1
            ' Cells 2 to 6 must keep the same order and weights as the columns inserted in
            ' ButtonConfigurarPermisos. Otherwise the saved mask will not read back into the same
            ' boxes.
            If DataGridView1.Rows(i).Cells(2).Value = True Then numeroPermiso += 16
            If DataGridView1.Rows(i).Cells(3).Value = True Then numeroPermiso += 8
            If DataGridView1.Rows(i).Cells(4).Value = True Then numeroPermiso += 4
            If DataGridView1.Rows(i).Cells(5).Value = True Then numeroPermiso += 2
            If DataGridView1.Rows(i).Cells(6).Value = True Then numeroPermiso += 1
            ' A row with no boxes checked is saved as 32, not 0. The value 32 falls outside every
            ' range in ButtonConfigurarPermisos, so it loads back with all boxes unchecked. For
            ' example, Agregar plus Eliminar saves 16+1 = 17.
            If numeroPermiso = 0 Then numeroPermiso = 32
            If ComboBoxPermisoUsuarios.Text = "Todos" Then
                For j As Integer = 0 To ComboBoxPermisoUsuarios.Items.Count - 2
                    ' DirectCast succeeds only while the combo is bound to a DataTable, so each
                    ' item is a DataRowView whose column 0 is the user name.
                    objAdministracion.InsertarUsuariotieneComponente((DirectCast(ComboBoxPermisoUsuarios.Items(j), DataRowView))(0).ToString, DataGridView1.Item(0, i).Value.ToString, numeroPermiso, ComboBoxPermisoSistema.Text, conexion)
                Next
                contUsuariosRegistrados += 1
            Else
                objAdministracion.InsertarUsuariotieneComponente(ComboBoxPermisoUsuarios.Text, DataGridView1.Item(0, i).Value.ToString, numeroPermiso, ComboBoxPermisoSistema.Text, conexion)
                contUsuariosRegistrados += 1
            End If
            ' Reset per row so one component's bits are not carried into the next row's mask.
            numeroPermiso = 0
        Next

        ' Both messages depend only on the row count comparison above.
        If contUsuariosRegistrados = DataGridView1.RowCount Then
            MessageBox.Show("Los datos fueron guardados satisfactoriamente", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            MessageBox.Show("Los datos no fueron guardados correctamente vuelva a intentarlo", "Validación de Datos", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub
    ''' <summary>
    ''' This uses the overload of GetUsuarioPasswordGrupo that takes a group name. The update
    ''' handler calls the overload without one, which fills the full user grid.
    ''' </summary>
    Private Sub ComboBoxVistaxGruposUsuario_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxVistaxGruposUsuario.SelectedIndexChanged
        ' Lists only the users of the selected group. The list is fetched again on every change of
        ' selection.
        C1TrueDBGridVistaUsuariosxGrupo.DataSource = objAdministracion.GetUsuarioPasswordGrupo(ComboBoxVistaxGruposUsuario.Text, conexion).Tables(0)
        C1TrueDBGridVistaUsuariosxGrupo.Refresh()
        C1TrueDBGridVistaUsuariosxGrupo.Size = New Size(228, 415)
        Exit Sub
    End Sub
    ''' <summary>
    ''' Picks the file path for a new system into TextBoxAltaSistema. The path is only shown here
    ''' and is not read or checked by this handler.
    ''' </summary>
    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        OpenFileDialog1.ShowDialog()
        ' If the dialog is cancelled, FileName keeps its previous value, which may be empty.
        TextBoxAltaSistema.Text = OpenFileDialog1.FileName
        Exit Sub
    End Sub
    Private Sub ComboBox3_SelectedIndexChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub Button15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' Shows only the group list panel and fills C1TrueDBGrid1 with the Grupo table from GetDatos.
    ''' The data is fetched again on each click, so the grid reflects the database at that moment.
    ''' </summary>
    Private Sub RibbonButton6_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton6.Click
        GroupBoxVistaGrupos.Show()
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
        GroupBoxVistaGrupos.Size = New Size(265, 515)
        GroupBoxActualizarSistema.Hide()

        ' objDataSet is a form-wide field that many handlers reassign. It holds only the result of
        ' the most recent fetch, so no handler can count on data loaded by another.
        objDataSet = objAdministracion.GetDatos("Grupo", conexion)

        C1TrueDBGrid1.DataSource = objDataSet.Tables(0)

        C1TrueDBGrid1.Refresh()

        C1TrueDBGrid1.Size = New Size(228, 460)
    End Sub

    ''' <summary>
    ''' Shows the system list and the system update panels side by side and hides the rest. It binds
    ''' the system combo and the list grid, then empties the description and file boxes for a new
    ''' update.
    ''' </summary>
    Private Sub RibbonButton7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RibbonButton7.Click
        GroupBoxAltaGrupo.Hide()
        GroupBoxActualizarUsuarios.Hide()
        GroupBoxAltasUsuarios.Hide()
        GroupBoxBajaGrupo.Hide()
        GroupBoxBajasUsuarios.Hide()
        GroupBoxPermisosUsuario.Hide()
        GroupBoxPermisosEmpresa.Hide()
        GroupBoxVistaUsuarios.Hide()
        GroupBoxActualizacionGrupo.Hide()
        GroupBoxActualizarSistema.Size = New Size(300, 200)
        GroupBoxVistaUsuarioxGrupo.Hide()
        GroupBoxAltaSistema.Hide()
        GroupBoxBajaSistema.Hide()
        GroupBoxVistaSistemas.Show()
        GroupBoxVistaSistemas.Size = New Size(265, 515)
        GroupBoxVistaGrupos.Hide()
        GroupBoxActualizarSistema.Show()

        objDataSet = objAdministracion.GetDatos("Sistema", conexion)

        ' The combo keeps this first DataSet's table. The grid below is bound to a second fetch,
        ' so the two do not share one table.
        ComboBox4.DataSource = objDataSet.Tables("Sistema")
        ComboBox4.DisplayMember = objDataSet.Tables("Sistema").Columns(0).ToString
        ComboBox4.ValueMember = objDataSet.Tables("Sistema").Columns(0).ToString

        ' This reassigns objDataSet. ComboBox4 stays bound to the table from the first fetch.
        objDataSet = objAdministracion.GetDatos("Sistema", conexion)



        C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)
        C1TrueDBGridVistaSistemas.Refresh()
        C1TrueDBGridVistaSistemas.Size = New Size(228, 460)
        ' Emptying TextBox4 means a file chosen on an earlier visit is not reused unless it is
        ' picked again with Button10.
        TextBox3.Text = ""
        TextBox4.Text = ""
        TextBox3.Focus()
    End Sub
    ''' <summary>
    ''' Runs in two stages. First it updates the chosen system's description and, on success,
    ''' reloads the system grid. Then it reads a component list from the file in TextBox4 and
    ''' inserts each line not already stored for that system. The second stage runs even when the
    ''' first fails.
    ''' </summary>
    Private Sub Button18_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button18.Click
        If ComboBox4.Text = "" Then
            MessageBox.Show("El nombre del sistema es necesario", "Datos Incompletos", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        Else
            ' ActualizarSistema receives the system name and the text of TextBox3. Its Boolean
            ' decides whether the grid is reloaded.
            If (objAdministracion.ActualizarSistema(ComboBox4.Text, TextBox3.Text, conexion)) Then
                TextBox3.Clear()
                objDataSet = objAdministracion.GetDatos("Sistema", conexion)
                C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)
                C1TrueDBGridVistaSistemas.Refresh()
            Else
                TextBox3.Clear()
                ComboBox4.Refresh()
            End If
        End If
        ' The component file is read whether or not ActualizarSistema succeeded. Any exception,
        ' including a missing or empty path in TextBox4, ends with the "Archivo Incorrecto"
        ' message.
        Try
            ' Each line of the file is taken as one component name, exactly as read, with no
            ' trimming.
            Dim sr As New StreamReader(TextBox4.Text)
            Dim str As String = ""
            Dim a As New ArrayList
            ' Stored components are fetched once, before reading, so lines are compared only with
            ' what existed before this click and never with names added earlier in the same file.
            Dim validacion As DataSet = objAdministracion.getComponentesSistema(ComboBox4.Text, conexion)
            Dim band As Boolean

            ' Do ... Loop Until checks at the end, so the body runs once more with str set to
            ' Nothing. The IsNothing test skips that final pass.
            Do
                str = sr.ReadLine
                If Not (IsNothing(str)) Then
                    band = False
                    ' Each line is compared with every stored component row, so the work grows
                    ' with lines times stored components.
                    For i As Integer = 0 To validacion.Tables("Componentes").Rows.Count - 1
                        ' The match is exact and case-sensitive against components already stored
                        ' for the system. Repeated lines within the file are not compared with
                        ' each other, so each repeat is added.
                        If (validacion.Tables("Componentes").Rows(i).Item("NombreComponente").ToString = str) Then
                            band = True
                        End If
                    Next
                    ' A line that matched a stored name is dropped. Any other line is queued for
                    ' insertion.
                    If band = True Then
                        band = False
                    Else
                        ' An empty line is "" rather than Nothing, so it is queued like any other
                        ' name unless a stored component has an empty name.
                        a.Add(str)
                    End If
                End If
            Loop Until IsNothing(str)

            sr.Close()
            ' InsertarComponentes receives the whole list of new names and the system name. Its
            ' Boolean chooses between the success message and "No existen actualizaciones en el
            ' Archivo".
            If (objAdministracion.InsertarComponentes(a, ComboBox4.Text, conexion)) Then
                ' a(0) is the first new component name read from the file, not the system name.
                MessageBox.Show("El Sistema" + a(0).ToString + " fue actualizado correctamente", "Actualización de Componentes", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The system grid is refreshed only when components were inserted.
                objDataSet = objAdministracion.GetDatos("Sistema", conexion)
                C1TrueDBGridVistaSistemas.DataSource = objDataSet.Tables(0)
                C1TrueDBGridVistaSistemas.Refresh()
            Else
                MessageBox.Show("No existen actualizaciones en el Archivo", "Actualización de Datos", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show("Archivo Incorrecto", "Validación del Archivo", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Sub Button14_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    Private Sub ComboBox1_SelectedIndexChanged_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.SelectedIndexChanged
        Dim usuarioGrupo As DataSet = objAdministracion.GetUsuarioGrupo(ComboBox1.Text.ToString, conexion)
        ComboBoxPermisoUsuarios.ResetText()
        ' Rows.Add with a single value fills only the first column. Being added last, the row
        ' becomes the final combo item that Button17 skips.
        If (usuarioGrupo.Tables(0).Rows.Count > 0) Then usuarioGrupo.Tables(0).Rows.Add("Todos")
        ComboBoxPermisoUsuarios.DataSource = usuarioGrupo.Tables(0)
        ComboBoxPermisoUsuarios.DisplayMember = usuarioGrupo.Tables(0).Columns(0).ToString
        ComboBoxPermisoUsuarios.ValueMember = usuarioGrupo.Tables(0).Columns(0).ToString
        ComboBoxPermisoUsuarios.Refresh()
        ' The loop bound is read once, so removing index 0 that many times leaves no columns.
        For j As Integer = 0 To DataGridView1.ColumnCount - 1
            DataGridView1.Columns.RemoveAt(0)
        Next
        Button17.Enabled = False
    End Sub
    ''' <summary>
    ''' Clears only the description box and leaves the chosen system and file path.
    ''' </summary>
    Private Sub Button16_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button16.Click
        TextBox3.Clear()
        TextBox3.Focus()
    End Sub
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub
    ''' <summary>
    ''' KeyData includes modifier keys, so Shift+Enter or Ctrl+Enter does not match and opens the
    ''' list as any other key does. Marking the key handled in both branches stops further
    ''' processing of the key-up.
    ''' </summary>
    Private Sub MoveNSaD(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBox4.KeyUp
        ' Any key other than Enter opens the list so the user can pick a system. Enter moves on to
        ' the description box.
        If e.KeyData = Keys.Enter Then
            e.Handled = True
            TextBox3.Focus()
        Else
            e.Handled = True
            ComboBox4.DroppedDown = True
        End If
    End Sub

    ''' <summary>
    ''' Enter moves from the group name to its description, and MoveDaB2 then moves on to Button2.
    ''' </summary>
    Private Sub MoveNGaD(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxNombreGrupo.KeyUp
        If e.KeyData = Keys.Enter Then
            TextBox1.Focus()
        End If
    End Sub

    Private Sub MoveDaB2(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyUp
        If e.KeyData = Keys.Enter Then
            Button2.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Empties both new-group fields and returns focus to the name, ready for another entry.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        TextBoxNombreGrupo.Clear()
        TextBox1.Clear()
        TextBoxNombreGrupo.Focus()
    End Sub

    ''' <summary>
    ''' Only moves focus to the system combo. It does not clear or change any value.
    ''' </summary>
    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        ComboBoxBajaSistema.Focus()
    End Sub

    Private Sub MoveNGaD1(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBoxActualizaGrupo.KeyUp
        If e.KeyData = Keys.Enter Then
            TextBoxActualizaGrupo.Focus()
        Else
            ' Any key other than Enter opens the group list. Enter moves focus on.
            ComboBoxActualizaGrupo.DroppedDown = True
        End If
    End Sub

    Private Sub ComboBoxBajaGrupo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Button4.Focus()
    End Sub

    Private Sub ComboBoxActualizaGrupo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TextBoxActualizaGrupo.Focus()
    End Sub
    ''' <summary>
    ''' The last step of the group-update Enter chain, which starts in MoveNGaD1.
    ''' </summary>
    Private Sub MoveDaB6(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxActualizaGrupo.KeyUp
        If e.KeyData = Keys.Enter Then
            Button6.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The new-user Enter chain runs from user name to password, to repeated password, to group
    ''' combo, and ends on ButtonAceptarAltaUsuario in MoveGaBAU.
    ''' </summary>
    Private Sub MoveNUaC(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles InputUsuario.KeyUp
        If e.KeyData = Keys.Enter Then
            InputPassword.Focus()
        End If
    End Sub

    Private Sub MoveCaCC(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles InputPassword.KeyUp
        If e.KeyData = Keys.Enter Then
            InputRePassword.Focus()
        End If
    End Sub

    Private Sub MoveCCaG(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles InputRePassword.KeyUp
        If e.KeyData = Keys.Enter Then
            ComboBoxGrupoUsuario.Focus()
        End If
    End Sub

    Private Sub ComboBoxGrupoUsuario_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ButtonAceptarAltaUsuario.Focus()

    End Sub

    ''' <summary>
    ''' Ends the new-user Enter chain. Any other key opens the group list, as the other combo
    ''' handlers do.
    ''' </summary>
    Private Sub MoveGaBAU(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBoxGrupoUsuario.KeyUp
        Try

            If e.KeyData = Keys.Enter Then
                e.Handled = True
                ButtonAceptarAltaUsuario.Focus()
            Else
                ComboBoxGrupoUsuario.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the three text fields of the new-user form but leaves the group combo selection.
    ''' </summary>
    Private Sub ButtonCancelarAltaUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancelarAltaUsuario.Click
        InputUsuario.Clear()
        InputPassword.Clear()
        InputRePassword.Clear()
        InputUsuario.Focus()
    End Sub

    Private Sub ComboBox2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Button4.Focus()
    End Sub

    Private Sub ComboBoxActualizarUsuario_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TextBoxActualizarPassword.Focus()
    End Sub

    ''' <summary>
    ''' The update-user Enter chain runs from password to repeated password, to group combo, and
    ''' ends on the accept button in MoveGaBADU.
    ''' </summary>
    Private Sub MoveCaCCA(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxActualizarPassword.KeyUp
        If e.KeyData = Keys.Enter Then
            TextBoxActualizarRePassword.Focus()
        End If
    End Sub

    Private Sub MoveCCaGA(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxActualizarRePassword.KeyUp
        If e.KeyData = Keys.Enter Then
            ComboBoxActualizarGrupo.Focus()
        End If
    End Sub

    Private Sub ComboBoxActualizarGrupo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ButtonAceptarActualizarUsuario.Focus()

    End Sub

    ''' <summary>
    ''' Clears only the password boxes, keeping the chosen user and group, and refocuses the first
    ''' password box.
    ''' </summary>
    Private Sub ButtonCancelarActualizarUsuario_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancelarActualizarUsuario.Click
        TextBoxActualizarPassword.Clear()
        TextBoxActualizarRePassword.Clear()
        TextBoxActualizarPassword.Focus()
    End Sub

    ''' <summary>
    ''' The new-system Enter chain runs from the path box to the description box and then to
    ''' Button8.
    ''' </summary>
    Private Sub MoveRASaD(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBoxAltaSistema.KeyUp
        If e.KeyData = Keys.Enter Then
            TextBox2.Focus()
        End If
    End Sub

    Private Sub MoveDaB8(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox2.KeyUp
        If e.KeyData = Keys.Enter Then
            Button8.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Empties the new-system path and description and refocuses the path box.
    ''' </summary>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        TextBoxAltaSistema.Clear()
        TextBox2.Clear()
        TextBoxAltaSistema.Focus()
    End Sub

    Private Sub ComboBoxBajaSistema_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Button12.Focus()
    End Sub

    Private Sub ComboBox4_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        TextBox3.Focus()
    End Sub

    ''' <summary>
    ''' Ends the system-update Enter chain, which starts at ComboBox4 in MoveNSaD.
    ''' </summary>
    Private Sub MoveDaB18(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox3.KeyUp
        If e.KeyData = Keys.Enter Then
            Button18.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Clears only the new group name box, leaving the chosen group in the combo.
    ''' </summary>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        TextBoxActualizaGrupo.Clear()
        TextBoxActualizaGrupo.Focus()
    End Sub

    ''' <summary>
    ''' Ends the update-user Enter chain. Any other key opens the group list.
    ''' </summary>
    Private Sub MoveGaBADU(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ComboBoxActualizarGrupo.KeyUp
        Try
            If e.KeyData = Keys.Enter Then
                e.Handled = True
                ButtonAceptarActualizarUsuario.Focus()
            Else
                ComboBoxActualizarGrupo.DroppedDown = True
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try

    End Sub

    Private Sub Cerrar(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing this form also closes LoginAdmin.
        LoginAdmin.Close()
    End Sub

    Private Sub Button9_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        chkValue = Not chkValue

        For i As Integer = 0 To DataGridView1.RowCount - 1
            For j As Integer = 2 To DataGridView1.ColumnCount - 2
                DataGridView1.Rows(i).Cells(j).Value = chkValue
            Next
            DataGridView1.Rows(i).Cells(DataGridView1.ColumnCount - 1).Tag = chkValue
        Next
        Exit Sub
    End Sub

    ''' <summary>
    ''' Picks the component list file into TextBox4, which Button18 then reads line by line.
    ''' </summary>
    Private Sub Button10_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        OpenFileDialog1.ShowDialog()
        ' If the dialog is cancelled, FileName keeps its previous value. Button18 then fails to
        ' read an empty path and reports "Archivo Incorrecto".
        TextBox4.Text = OpenFileDialog1.FileName
        Exit Sub
    End Sub

    ''' <summary>
    ''' ChrW(Keys.Enter) is the carriage-return character, so only Enter moves focus to TextBox3.
    ''' Every other key is left for the control to handle.
    ''' </summary>
    Private Sub Avanzar(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Try


            If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Enter) Then
                e.Handled = True
                TextBox3.Focus()
            Else
                e.Handled = False
            End If
        Catch ex As Exception
            MessageBox.Show("Error en la Instancia", "validación", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End Try
    End Sub

End Class
