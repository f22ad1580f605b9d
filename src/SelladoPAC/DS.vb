Imports System.Data.SqlClient

''' <summary>
''' Conjunto de datos de la facturación CFDI: los datos de cancelación de una factura y las
''' credenciales del PAC.
''' </summary>
Partial Public Class DS
    Inherits DataSet

    ''' <summary>
    ''' Each table is created and added to the DataSet when an instance is built, with no columns
    ''' declared; when one is passed to an adapter's Fill, the columns are created from the query's
    ''' result columns.
    ''' </summary>
    Public ReadOnly CancelarCFDI As DataTable = Tables.Add("CancelarCFDI")
    Public ReadOnly DATOS_SISTEMA_SAT As DataTable = Tables.Add("DATOS_SISTEMA_SAT")
End Class

Namespace DSTableAdapters

    ''' <summary>
    ''' UUID, certificado, llave, contraseña, RFC y credenciales del PAC de una factura timbrada, y la
    ''' marca de cancelada.
    ''' </summary>
    Partial Public Class CancelarCFDITableAdapter
        ''' <summary>
        ''' Each adapter owns its own SqlConnection with no connection string, so the caller must
        ''' set one before any method runs.
        ''' </summary>
        Public Property Connection As New SqlConnection()

        Public Function Fill(ByVal dataTable As DataTable, ByVal noFactura As String, ByVal serie As String, ByVal IdCliente As String) As Integer
            ' The CROSS JOIN pairs every stamped detail row of the invoice with every row of
            ' DATOS_SISTEMA_SAT. With two SAT rows, each UUID comes back twice, once with each
            ' issuer's files and PAC credentials. Detail rows with a null UUID are never returned.
            Dim sql As String = "SELECT D.UUID, S.ARCHIVO_CER, S.ARCHIVO_KEY, S.CONTRASENA, S.RFC AS rfc, S.UsuarioPAC, S.ContraseñaPAC " &
                "FROM ORDEN_TRABAJO_FACTURACION_DETALLES AS D INNER JOIN ORDEN_TRABAJO_FACTURACION AS F ON D.ORDEN = F.ORDEN " &
                "INNER JOIN ORDENTRABAJO AS OT ON D.ORDEN = OT.ORDEN CROSS JOIN DATOS_SISTEMA_SAT AS S " &
                "WHERE D.NO_FACTURA = @noFactura AND F.SERIE = @serie AND OT.IDCLIENTE = @IdCliente AND D.UUID IS NOT NULL"
            Using adaptador As New SqlDataAdapter(sql, Connection)
                adaptador.SelectCommand.Parameters.AddWithValue("@noFactura", noFactura)
                adaptador.SelectCommand.Parameters.AddWithValue("@serie", serie)
                adaptador.SelectCommand.Parameters.AddWithValue("@IdCliente", IdCliente)
                ' The adapter opens and closes the connection itself when it finds it closed, and
                ' returns the number of rows added, so 0 means no stamped detail matched all three
                ' filters.
                Return adaptador.Fill(dataTable)
            End Using
        End Function

        Public Function Cancelar(ByVal noFactura As String, ByVal UUID As String) As Integer
            ' Both invoice number and UUID must match, so a UUID from another invoice marks
            ' nothing and 0 is returned.
            Return Ejecutar(Connection, "UPDATE ORDEN_TRABAJO_FACTURACION_DETALLES SET CANCELADA = 1 WHERE NO_FACTURA = @noFactura AND UUID = @UUID",
                            "@noFactura", noFactura, "@UUID", UUID)
        End Function
    End Class

    Partial Public Class DATOS_SISTEMA_SATTableAdapter
        Public Property Connection As New SqlConnection()

        ''' <summary>Usuario y contraseña del PAC del emisor, en las columnas 0 y 1.</summary>
        Public Function PAC(ByVal dataTable As DataTable, ByVal rfc As String) As Integer
            ' An RFC with no row leaves the table empty and returns 0, so callers should check the
            ' count before reading columns 0 and 1.
            Using adaptador As New SqlDataAdapter("SELECT UsuarioPAC, ContraseñaPAC FROM DATOS_SISTEMA_SAT WHERE RFC = @rfc", Connection)
                adaptador.SelectCommand.Parameters.AddWithValue("@rfc", rfc)
                Return adaptador.Fill(dataTable)
            End Using
        End Function
    End Class

    Partial Public Class ORDEN_TRABAJO_FACTURACION_DETALLESTableAdapter
        Public Property Connection As New SqlConnection()

        Public Function url(ByVal urlTimbrado As String, ByVal id As Object) As Integer
            Return Ejecutar(Connection, "UPDATE ORDEN_TRABAJO_FACTURACION_DETALLES SET URL = @url WHERE ID = @id", "@url", urlTimbrado, "@id", id)
        End Function

        Public Function GUARDARTIMBRADO(ByVal response As String, ByVal UUID As String, ByVal xml As String, ByVal certificado As String, ByVal cadenaOriginal As String, ByVal sello As String, ByVal id As Object) As Integer
            ' The response text is stored in the URL column, so it overwrites any value saved by
            ' url for the same id.
            Return Ejecutar(Connection, "UPDATE ORDEN_TRABAJO_FACTURACION_DETALLES SET URL = @url, UUID = @UUID, XML = @xml, CERTIFICADO = @certificado, CADENA_ORIGINAL = @cadena, SELLO = @sello WHERE ID = @id",
                            "@url", response, "@UUID", UUID, "@xml", xml, "@certificado", certificado, "@cadena", cadenaOriginal, "@sello", sello, "@id", id)
        End Function
    End Class

    Partial Public Class FACTURAS_CFDITableAdapter
        Public Property Connection As New SqlConnection()

        Public Function Insert(ByVal UUID As String, ByVal FechaTimbrado As Date, ByVal noCertificadoSAT As String, ByVal url As String, ByVal selloSAT As String) As Integer
            ' The parameters are bound by name, so each name only has to match its placeholder in
            ' the statement; their order in the list does not matter.
            Return Ejecutar(Connection, "INSERT INTO FACTURAS_CFDI (UUID, FechaTimbrado, noCertificadoSAT, url, selloSAT) VALUES (@UUID, @FechaTimbrado, @noCertificadoSAT, @url, @selloSAT)",
                            "@UUID", UUID, "@FechaTimbrado", FechaTimbrado, "@noCertificadoSAT", noCertificadoSAT, "@url", url, "@selloSAT", selloSAT)
        End Function
    End Class

    Friend Module Comandos
        ''' <summary>Ejecuta la sentencia con los pares nombre, valor dados y devuelve las filas afectadas.</summary>
        Friend Function Ejecutar(ByVal conexion As SqlConnection, ByVal sql As String, ByVal ParamArray parametros() As Object) As Integer
            Using comando As New SqlCommand(sql, conexion)
                ' The list is read as name, value pairs, two items per step, so it must hold an
                ' even count or parametros(i + 1) runs past the end.
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    ' If() turns a Nothing value into DBNull.Value, so a missing value is sent as
                    ' SQL NULL instead of leaving the parameter unset.
                    comando.Parameters.AddWithValue(CStr(parametros(i)), If(parametros(i + 1), DBNull.Value))
                Next
                ' Open throws if the connection is already open, so callers must not leave it
                ' open. The Finally closes it even when the statement fails, ready for the next
                ' call.
                conexion.Open()
                Try
                    Return comando.ExecuteNonQuery()
                Finally
                    conexion.Close()
                End Try
            End Using
        End Function
    End Module

End Namespace
