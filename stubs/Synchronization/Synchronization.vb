' Sustituto de Sync Framework (Microsoft.Synchronization y su proveedor cliente de SQL Server Compact) con lo
' que usa la caché local de Admin: una sincronización de instantánea que lee en el servidor las filas de
' cada tabla con el SelectIncrementalInsertsCommand de su SyncAdapter y las deja, en lugar de las anteriores,
' en la caché local. SQL Server Compact no se puede tener aquí: la caché es un archivo XML (DataSet.WriteXml) en
' la ruta de "Data Source" de la cadena de conexión del proveedor cliente.
Imports System.IO
Imports Microsoft.Synchronization.Data
Imports Microsoft.Synchronization.Data.Server
Imports Microsoft.Synchronization.Data.SqlServerCe

Namespace Microsoft.Synchronization

    Public Class SyncAgent
        Public ReadOnly Property Configuration As New SyncConfiguration()
        Public Property RemoteProvider As ServerSyncProvider
        Public Property LocalProvider As ClientSyncProvider

        ''' <summary>
        ''' Unlike Sync Framework, where Synchronize returns a SyncStatistics object and also runs
        ''' download, upload and bidirectional tables, this stub returns nothing and throws
        ''' NotSupportedException for any table not set to Snapshot.
        ''' </summary>
        Public Sub Synchronize()
            Dim servidor As DbServerSyncProvider = CType(RemoteProvider, DbServerSyncProvider)
            Dim cliente As SqlCeClientSyncProvider = CType(LocalProvider, SqlCeClientSyncProvider)
            For Each tabla As SyncTable In Configuration.SyncTables
                If tabla.SyncDirection <> SyncDirection.Snapshot Then Throw New NotSupportedException("Solo se sincronizan instantáneas")
                Dim adaptador As SyncAdapter = servidor.SyncAdapters.Find(Function(a) a.TableName = tabla.TableName)
                Dim datos As New DataTable(tabla.TableName)
                adaptador.SelectIncrementalInsertsCommand.Connection = servidor.Connection
                Using lector As IDataReader = AbrirYLeer(servidor.Connection, adaptador.SelectIncrementalInsertsCommand)
                    datos.Load(lector)
                End Using
                servidor.Connection.Close()
                cliente.ReemplazarTabla(datos)
            Next
        End Sub

        Private Shared Function AbrirYLeer(ByVal conexion As IDbConnection, ByVal comando As IDbCommand) As IDataReader
            If conexion.State <> ConnectionState.Open Then conexion.Open()
            Return comando.ExecuteReader()
        End Function
    End Class

    Public Class SyncConfiguration
        Public ReadOnly Property SyncTables As New List(Of SyncTable)
    End Class

End Namespace

Namespace Microsoft.Synchronization.Data

    Public Enum SyncDirection
        DownloadOnly = 0
        UploadOnly = 1
        Bidirectional = 2
        Snapshot = 3
    End Enum

    Public Enum TableCreationOption
        CreateNewTableOrFail = 0
        DropExistingOrCreateNewTable = 1
        TruncateExistingOrCreateNewTable = 2
        UploadExistingOrCreateNewTable = 3
        UseExistingTableOrFail = 4
    End Enum

    Public Class SyncGroup
        Public ReadOnly Property GroupName As String

        Public Sub New(ByVal groupName As String)
            Me.GroupName = groupName
        End Sub
    End Class

    Public Class SyncTable
        Public Property TableName As String
        Public Property SyncDirection As SyncDirection
        ''' <summary>
        ''' Synchronize in this stub never reads CreationOption, unlike Sync Framework, where it
        ''' governs how the client table is created.
        ''' </summary>
        Public Property CreationOption As TableCreationOption
        Public Property SyncGroup As SyncGroup
    End Class

    Public MustInherit Class ServerSyncProvider
    End Class

    Public MustInherit Class ClientSyncProvider
    End Class

End Namespace

Namespace Microsoft.Synchronization.Data.Server

    Public Class SyncAdapter
        Public Property TableName As String
        Public Property InsertCommand As IDbCommand
        Public Property DeleteCommand As IDbCommand
        Public Property UpdateCommand As IDbCommand
        Public Property SelectIncrementalInsertsCommand As IDbCommand
    End Class

    Public Class DbServerSyncProvider
        Inherits ServerSyncProvider
        Public Property Connection As IDbConnection
        Public ReadOnly Property SyncAdapters As New List(Of SyncAdapter)
    End Class

End Namespace

Namespace Microsoft.Synchronization.Data.SqlServerCe

    Public Class SqlCeClientSyncProvider
        Inherits ClientSyncProvider
        Public Property ConnectionString As String

        ''' <summary>El archivo de la caché: el Data Source de la cadena, con |DataDirectory| resuelto.</summary>
        Private Function Archivo() As String
            For Each parte As String In ConnectionString.Split(";"c)
                Dim par As String() = parte.Split(New Char() {"="c}, 2)
                If par.Length = 2 AndAlso par(0).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                    Dim carpeta As String = If(TryCast(AppDomain.CurrentDomain.GetData("DataDirectory"), String), AppDomain.CurrentDomain.BaseDirectory)
                    Return par(1).Trim().Replace("|DataDirectory|", carpeta).Replace("\"c, Path.DirectorySeparatorChar)
                End If
            Next
            Throw New ArgumentException("La cadena de conexión de la caché no tiene Data Source")
        End Function

        Friend Sub ReemplazarTabla(ByVal tabla As DataTable)
            Dim cache As New DataSet("Cache")
            Dim ruta As String = Archivo()
            If File.Exists(ruta) Then cache.ReadXml(ruta, XmlReadMode.ReadSchema)
            If cache.Tables.Contains(tabla.TableName) Then cache.Tables.Remove(tabla.TableName)
            cache.Tables.Add(tabla)
            cache.WriteXml(ruta, XmlWriteMode.WriteSchema)
        End Sub
    End Class

End Namespace
