Imports Microsoft.Synchronization.Data.Server
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization
Imports System.Data.SqlClient
Imports System.Data

Public Class UsuarioSyncAdapter
    Inherits Microsoft.Synchronization.Data.Server.SyncAdapter

    Public Sub New()
        MyBase.New()
        InitializeCommands()
        InitializeAdapterProperties()
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeCommands()
        Me.InsertCommand = New SqlCommand
        Me.InsertCommand.CommandText = "INSERT INTO dbo.Usuario ([idUsuario], [Grupo_idGrupo], [NombreUsuario], [Password_2]) VALUES (@idUsuario, @Grupo_idGrupo, @NombreUsuario, @Password_2) SET @sync_row_count = @@rowcount"
        Me.InsertCommand.CommandType = CommandType.Text
        Me.InsertCommand.Parameters.Add(New SqlParameter("@idUsuario", SqlDbType.Int))
        Me.InsertCommand.Parameters.Add(New SqlParameter("@Grupo_idGrupo", SqlDbType.Int))
        Me.InsertCommand.Parameters.Add(New SqlParameter("@NombreUsuario", SqlDbType.VarChar))
        Me.InsertCommand.Parameters.Add(New SqlParameter("@Password_2", SqlDbType.VarChar))
        ' Output direction lets the runtime read the count back; a count of zero is treated as a
        ' row that was not applied.
        Dim _Param_sync_row_count_Insert As New SqlParameter("@sync_row_count", SqlDbType.Int)
        _Param_sync_row_count_Insert.Direction = ParameterDirection.Output
        Me.InsertCommand.Parameters.Add(_Param_sync_row_count_Insert)

        Me.DeleteCommand = New SqlCommand
        Me.DeleteCommand.CommandText = "DELETE FROM dbo.Usuario WHERE ([idUsuario] = @idUsuario) SET @sync_row_count = @@rowcount"
        Me.DeleteCommand.CommandType = CommandType.Text
        ' Deletes match on the key alone, so only @idUsuario is bound.
        Me.DeleteCommand.Parameters.Add(New SqlParameter("@idUsuario", SqlDbType.Int))
        Dim _Param_sync_row_count_Delete As New SqlParameter("@sync_row_count", SqlDbType.Int)
        _Param_sync_row_count_Delete.Direction = ParameterDirection.Output
        Me.DeleteCommand.Parameters.Add(_Param_sync_row_count_Delete)

        Me.UpdateCommand = New SqlCommand
        Me.UpdateCommand.CommandText = "UPDATE dbo.Usuario SET [Grupo_idGrupo] = @Grupo_idGrupo, [NombreUsuario] = @NombreUsuario, [Password_2] = @Password_2 WHERE ([idUsuario] = @idUsuario) SET @sync_row_count = @@rowcount"
        Me.UpdateCommand.CommandType = CommandType.Text
        Me.UpdateCommand.Parameters.Add(New SqlParameter("@Grupo_idGrupo", SqlDbType.Int))
        Me.UpdateCommand.Parameters.Add(New SqlParameter("@NombreUsuario", SqlDbType.VarChar))
        Me.UpdateCommand.Parameters.Add(New SqlParameter("@Password_2", SqlDbType.VarChar))
        ' Parameters are bound by name, so @idUsuario can come last even though the WHERE clause
        ' uses it.
        Me.UpdateCommand.Parameters.Add(New SqlParameter("@idUsuario", SqlDbType.Int))
        Dim _Param_sync_row_count_Update As New SqlParameter("@sync_row_count", SqlDbType.Int)
        _Param_sync_row_count_Update.Direction = ParameterDirection.Output
        Me.UpdateCommand.Parameters.Add(_Param_sync_row_count_Update)

        Me.SelectIncrementalInsertsCommand = New SqlCommand
        ' With no anchor filter, every sync returns all rows, which matches the Snapshot direction
        ' set for this table.
        Me.SelectIncrementalInsertsCommand.CommandText = "SELECT * FROM dbo.Usuario"
        Me.SelectIncrementalInsertsCommand.CommandType = CommandType.Text
    End Sub
    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeAdapterProperties()
        ' Must equal the client SyncTable name "Usuario", or the runtime cannot pair this adapter
        ' with that table.
        Me.TableName = "Usuario"
    End Sub
End Class
