Imports System.Data.SqlClient

''' <summary>
''' Primer formulario: el administrador da el servidor y su contraseña. Un servidor sin la base Administrador
''' la recibe aquí (crearBD en master y construirBD, que también crea el usuario Administrador).
''' </summary>
Public Class LoginAdmin

    Dim objAdministracion As New Administracion
    Dim objSqlServer As New BasedeDatos.SqlServer

    Private Sub LoginAdmin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        TextBoxConexion.Text = My.Settings.ServidorConnectionString
    End Sub

    ''' <summary>
    ''' Crea la base y sus tablas si el servidor no tiene la tabla Usuario, y revisa la contraseña del
    ''' Administrador.
    ''' </summary>
    Public Function Ingresar(ByVal conexion As String, ByVal Password As String) As Boolean
        If objSqlServer.ExecuteQueryGetString("select COUNT(*) from Usuario", conexion) Is Nothing Then
            Dim master As New SqlConnectionStringBuilder(conexion)
            master.InitialCatalog = "master"
            objAdministracion.crearBD(master.ConnectionString)
            objAdministracion.construirBD(conexion)
        End If
        Return objAdministracion.accesoAdmin(Password, conexion)
    End Function

    Private Sub ButtonAceptar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonAceptar.Click
        If Ingresar(TextBoxConexion.Text, TextBoxPassword.Text) Then
            Form1.getInstancia(TextBoxConexion.Text)
            Form1.Show()
            Me.Hide()
        Else
            MessageBox.Show("La contraseña del Administrador no es correcta", "Administrador de Usuarios", MessageBoxButtons.OK, MessageBoxIcon.Error)
            TextBoxPassword.Focus()
        End If
    End Sub

    Private Sub ButtonCancelar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancelar.Click
        Me.Close()
    End Sub
End Class
