Imports Microsoft.Synchronization.Data.Server
Imports System.Data.SqlClient

''' <summary>
''' Lado servidor de la caché local: la base de AdministradorConnectionString con el adaptador de la tabla
''' Usuario.
''' </summary>
Public Class AdministradorCacheServerSyncProvider
    Inherits Microsoft.Synchronization.Data.Server.DbServerSyncProvider

    Private _usuarioSyncAdapter As UsuarioSyncAdapter

    Public Sub New()
        MyBase.New()
        Me.Connection = New SqlConnection(My.MySettings.Default.AdministradorConnectionString)
        _usuarioSyncAdapter = New UsuarioSyncAdapter
        Me.SyncAdapters.Add(_usuarioSyncAdapter)
    End Sub

    Public Property UsuarioSyncAdapter() As UsuarioSyncAdapter
        Get
            Return _usuarioSyncAdapter
        End Get
        Set(ByVal value As UsuarioSyncAdapter)
            Me.SyncAdapters.Remove(_usuarioSyncAdapter)
            _usuarioSyncAdapter = value
            Me.SyncAdapters.Add(_usuarioSyncAdapter)
        End Set
    End Property
End Class
