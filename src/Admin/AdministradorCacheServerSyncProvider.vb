Imports Microsoft.Synchronization.Data.Server
Imports System.Data.SqlClient

''' <summary>
''' Lado servidor de la caché local: la base de AdministradorConnectionString con el adaptador de la tabla
''' Usuario.
''' </summary>
Public Class AdministradorCacheServerSyncProvider
    Inherits Microsoft.Synchronization.Data.Server.DbServerSyncProvider

    Public Sub New()
        MyBase.New()
        Me.Connection = New SqlConnection(My.MySettings.Default.AdministradorConnectionString)
        Me.SyncAdapters.Add(New UsuarioSyncAdapter)
    End Sub
End Class
