' Sustituto de ADO (COM ADODB): Connection, Recordset, Fields y Field con los miembros que usan FacturacionXML y SelladoPAC.
' Pasa el trabajo a System.Data.SqlClient: la cadena OLE DB "Provider=SQLOLEDB.1;…" se abre sin su
' Provider y el Recordset lee todas las filas de la consulta al abrirse, con los nombres de columna tal cual.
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

        ''' <summary>
        ''' Does nothing, unlike ADO, which closes the connection. Here no connection stays open,
        ''' because Open only tests the string and each Recordset.Open opens and closes its own
        ''' SqlConnection.
        ''' </summary>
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

        Default Public ReadOnly Property Item(ByVal indice As Integer) As Field
            Get
                Return _campos(indice)
            End Get
        End Property
    End Class

    Public Class Recordset
        Private _nombres As String()
        Private _filas As List(Of Object())
        Private _fila As Integer

        ''' <summary>
        ''' CursorType and LockType are ignored, unlike ADO. Every row of the result is read into
        ''' memory at once, whatever cursor is asked for.
        ''' </summary>
        Public Sub Open(ByVal Source As Object, ByVal ActiveConnection As Connection, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenForwardOnly, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockReadOnly)
            _filas = New List(Of Object())
            Using cn As New SqlConnection(ActiveConnection.CadenaSql)
                cn.Open()
                Using comando As New SqlCommand(CStr(Source), cn)
                    Using lector As SqlDataReader = comando.ExecuteReader()
                        ReDim _nombres(lector.FieldCount - 1)
                        For i As Integer = 0 To lector.FieldCount - 1
                            _nombres(i) = lector.GetName(i)
                        Next
                        While lector.Read()
                            Dim valores(lector.FieldCount - 1) As Object
                            lector.GetValues(valores)
                            _filas.Add(valores)
                        End While
                    End Using
                End Using
            End Using
            _fila = 0
        End Sub

        Public ReadOnly Property EOF() As Boolean
            Get
                Return _filas Is Nothing OrElse _fila >= _filas.Count
            End Get
        End Property

        Public ReadOnly Property Fields() As Fields
            Get
                Dim campos As New Fields()
                For i As Integer = 0 To _nombres.Length - 1
                    ' At EOF each field gives Nothing, unlike ADO, which raises an error when a
                    ' field is read while EOF is true.
                    campos.Agregar(New Field(_nombres(i), If(EOF, Nothing, _filas(_fila)(i))))
                Next
                Return campos
            End Get
        End Property

        Public Sub MoveNext()
            _fila += 1
        End Sub

        Public Sub Close()
            _filas = Nothing
        End Sub
    End Class

End Namespace
