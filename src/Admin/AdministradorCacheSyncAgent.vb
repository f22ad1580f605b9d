''' <summary>
''' Sets up a sync agent that pairs AdministradorCacheServerSyncProvider as the remote side with the
''' SQL Server Compact client provider as the local side, and registers the single table Usuario.
''' The constructor has to create the providers before the tables. The table is added to the agent's
''' configuration inside its own sync group. The Usuario property keeps that configuration in step
''' by removing the old table before adding the replacement.
''' </summary>
Public Class AdministradorCacheSyncAgent
    Inherits Microsoft.Synchronization.SyncAgent

    Public Sub New()
        MyBase.New()
        InitializeSyncProviders()
        InitializeSyncTables()
    End Sub

    Private _usuarioSyncTable As UsuarioSyncTable

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Property Usuario() As UsuarioSyncTable
        Get
            Return _usuarioSyncTable
        End Get
        Set(ByVal value As UsuarioSyncTable)
            Configuration.SyncTables.Remove(_usuarioSyncTable)
            _usuarioSyncTable = value
            Configuration.SyncTables.Add(_usuarioSyncTable)
        End Set
    End Property

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeSyncProviders()
        Me.RemoteProvider = New AdministradorCacheServerSyncProvider
        Me.LocalProvider = New AdministradorCacheClientSyncProvider
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Private Sub InitializeSyncTables()
        _usuarioSyncTable = New UsuarioSyncTable
        _usuarioSyncTable.SyncGroup = New Microsoft.Synchronization.Data.SyncGroup("UsuarioSyncTableSyncGroup")
        Configuration.SyncTables.Add(_usuarioSyncTable)

    End Sub

    Public Class UsuarioSyncTable
        Inherits Microsoft.Synchronization.Data.SyncTable
        Public Sub New()
            MyBase.New()
            InitializeTableOptions()
        End Sub

        <System.Diagnostics.DebuggerNonUserCode()> _
        Private Sub InitializeTableOptions()
            Me.TableName = "Usuario"
            ' Snapshot direction downloads the whole server table to the client on each sync and
            ' sends nothing back.
            Me.SyncDirection = Microsoft.Synchronization.Data.SyncDirection.Snapshot
            ' An existing client table is kept and uploaded; a missing one is created from the
            ' server schema.
            Me.CreationOption = Microsoft.Synchronization.Data.TableCreationOption.UploadExistingOrCreateNewTable
        End Sub
    End Class


End Class
