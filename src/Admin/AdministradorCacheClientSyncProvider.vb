Imports Microsoft.Synchronization.Data.SqlServerCe
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization
Imports System.Data.SqlServerCe

''' <summary>
''' A SQL Server Compact client sync provider whose local database comes from the
''' ClientAdministradorConnectionString setting by default, or from a caller-supplied connection
''' string.
''' </summary>
Public Class AdministradorCacheClientSyncProvider
    Inherits Microsoft.Synchronization.Data.SqlServerCe.SqlCeClientSyncProvider

    Public Sub New()
        MyBase.New()
        Me.ConnectionString = My.MySettings.Default.ClientAdministradorConnectionString
    End Sub

    Public Sub New(ByVal connectionString As String)
        MyBase.New()
        Me.ConnectionString = connectionString
    End Sub

End Class
