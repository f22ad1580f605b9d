' Sustituto de ADO (COM ADODB): Connection, Recordset, Fields y Field con los miembros que usan 003 y 006.
' Pasa el trabajo a System.Data.SqlClient: la cadena OLE DB "Provider=SQLOLEDB.1;…" se abre sin su
' Provider y el Recordset lee todas las filas de la consulta al abrirse.
Imports System.Data.SqlClient

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenForwardOnly = 0
        adOpenKeyset = 1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockReadOnly = 1
        adLockPessimistic = 2
        adLockOptimistic = 3
        adLockBatchOptimistic = 4
    End Enum

    Public Enum CursorLocationEnum
        adUseServer = 2
        adUseClient = 3
    End Enum

    Public Class Connection
        Public ConnectionTimeout As Integer = 15
        Public CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
        Friend CadenaSql As String

        Public Sub Open(ByVal ConnectionString As String)
            Dim partes As New List(Of String)
            For Each parte As String In ConnectionString.Split(";"c)
                If Not parte.Trim().StartsWith("Provider", StringComparison.OrdinalIgnoreCase) AndAlso parte.Trim() <> "" Then partes.Add(parte)
            Next
            Dim builder As New SqlConnectionStringBuilder(String.Join(";", partes.ToArray()))
            builder.ConnectTimeout = ConnectionTimeout
            Using prueba As New SqlConnection(builder.ConnectionString)
                prueba.Open()
            End Using
            CadenaSql = builder.ConnectionString
        End Sub

        Public Sub Close()
        End Sub
    End Class

    Public Class Field
        Private ReadOnly _nombre As String
        Private ReadOnly _valor As Object

        Friend Sub New(ByVal nombre As String, ByVal valor As Object)
            _nombre = nombre
            _valor = valor
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _nombre
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Return _valor
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly _campos As New List(Of Field)

        Friend Sub Agregar(ByVal campo As Field)
            _campos.Add(campo)
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return _campos.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal indice As Object) As Field
            Get
                If TypeOf indice Is String Then Return _campos.Find(Function(c) String.Equals(c.Name, CStr(indice), StringComparison.OrdinalIgnoreCase))
                Return _campos(CInt(indice))
            End Get
        End Property
    End Class

    Public Class Recordset
        Private _tabla As DataTable
        Private _fila As Integer

        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Connection, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly)
            _tabla = New DataTable()
            Using cn As New SqlConnection(ActiveConnection.CadenaSql)
                Using adaptador As New SqlDataAdapter(CStr(Source), cn)
                    adaptador.Fill(_tabla)
                End Using
            End Using
            _fila = 0
        End Sub

        Public ReadOnly Property EOF() As Boolean
            Get
                Return _tabla Is Nothing OrElse _fila >= _tabla.Rows.Count
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields
            Get
                Dim campos As New Fields()
                For Each columna As DataColumn In _tabla.Columns
                    campos.Agregar(New Field(columna.ColumnName, If(EOF, Nothing, _tabla.Rows(_fila)(columna))))
                Next
                Return campos
            End Get
        End Property

        Public Sub MoveNext()
            _fila += 1
        End Sub

        Public Sub Close()
            _tabla = Nothing
        End Sub
    End Class

End Namespace
