Imports System.Data.SqlClient
Imports System.Diagnostics

''' <summary>
''' Datos de prueba de la base SAS en el sustituto de SQL Server (que arranca tests/run.sh): el esquema de
''' SelladoPAC (sas.sql), un certificado y su llave hechos con openssl, y las filas de una factura.
''' </summary>
Public Class Sas
    ''' <summary>
    ''' A plain SqlClient connection string to this instance's own catalog; ConexionADO adds an OLE
    ''' DB provider to it.
    ''' </summary>
    Public ReadOnly Conexion As String
    ''' <summary>
    ''' A unique temp folder holding the openssl files; RutaCer and RutaKey are the DER certificate
    ''' and the encrypted key inside it.
    ''' </summary>
    Public ReadOnly Carpeta As String
    Public ReadOnly RutaCer As String
    Public ReadOnly RutaKey As String
    Public Const Contrasena As String = "12345678a"

    Public Sub New()
        Dim servidor As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PRUEBAS"), "127.0.0.1,1433")
        ' The catalog is SAS plus 8 hex digits of a new GUID, so each instance uses a distinct
        ' database.
        Conexion = "Data Source=" & servidor & ";Initial Catalog=SAS" & Guid.NewGuid().ToString("N").Substring(0, 8) & ";User ID=SAF;Password=SAF"
        Carpeta = Path.Combine(Path.GetTempPath(), "sas" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Carpeta)
        RutaCer = Path.Combine(Carpeta, "emisor.cer")
        RutaKey = Path.Combine(Carpeta, "emisor.key")
        ' Runs in Carpeta and creates a self-signed RSA 2048 certificate valid for 30 days, with
        ' an unencrypted PEM key (-nodes) and a fixed serial number.
        Openssl("req -x509 -newkey rsa:2048 -nodes -keyout llave.pem -out cert.pem -days 30 -subj /CN=PRUEBA/ -set_serial 0x3330303031303030303030323030303031343234")
        ' The certificate is converted to DER as emisor.cer.
        Openssl("x509 -in cert.pem -outform DER -out emisor.cer")
        ' The key is rewritten as PKCS#8 DER, encrypted with Contrasena, as emisor.key.
        Openssl("pkcs8 -topk8 -in llave.pem -outform DER -out emisor.key -passout pass:" & Contrasena)
        ' sas.sql must create the schema before any row is inserted.
        Ejecutar(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sas.sql")))
        ' @cer and @key pass file paths, not file contents, and @pwd passes the key's password;
        ' the rows set up client 30, order 500 in series D, its detail 1314 as folio 12 with
        ' amount 1000 and IVA 160, and direct invoice 40 with amount 500 and IVA 80.
        Ejecutar("INSERT INTO DATOS_SISTEMA (ID_SISTEMA, RFC, NOMBRE, DIRECCION, Calle, Next, Nint, Colonia, Localidad, POBLACION, ESTADO, PAIS, CODIGO_POSTAL) VALUES ('1', 'AAA010101AAA', 'EMISORA DE PRUEBA SA', 'REFORMA 10', 'REFORMA', '10', '', 'CENTRO', 'OAXACA', 'OAXACA DE JUAREZ', 'OAXACA', 'MEXICO', '68000');" &
                 "INSERT INTO DEFINICION_SISTEMA VALUES ('1', 'REGIMEN GENERAL DE LEY');" &
                 "INSERT INTO DATOS_SISTEMA_SAT VALUES ('AAA010101AAA', @cer, @pwd, '', '', @key, 'usuario', 'secreto');" &
                 "INSERT INTO OFICINAS VALUES ('1', 16, 'INDEPENDENCIA 5', '5', '', 'CENTRO', 'OAXACA', 'OAXACA DE JUAREZ', 'OAXACA', 'MEXICO', '68000');" &
                 "INSERT INTO CLIENTES VALUES ('30', 'BBB020202BBB', 'CLIENTE UNO SA', 'JUAREZ', '20', '', 'CENTRO', 'OAXACA', 'OAXACA DE JUAREZ', 'OAXACA', 'MEXICO', '68000');" &
                 "INSERT INTO REDACCIONES_FACTURACION VALUES (1, 'PUBLICACION DE EDICTO');" &
                 "INSERT INTO FACTURACION VALUES ('D', '12345', '2024');" &
                 "INSERT INTO CFDI VALUES ('D', '');" &
                 "INSERT INTO ORDENTRABAJO VALUES (500, '30', '1');" &
                 "INSERT INTO ORDEN_TRABAJO_FACTURACION VALUES (500, 'D', 1);" &
                 "INSERT INTO ORDEN_TRABAJO_FACTURACION_DETALLES (ID, ORDEN, NO_FACTURA, FECHA_IMPRESION, IMPORTE, IVA) VALUES (1314, 500, 12, '2024-03-05 10:30:00', 1000, 160);" &
                 "INSERT INTO FACTURAS_DIRECTAS VALUES ('D', 40, '2024-03-06 11:00:00', 500, 80, '30', 1, '1')",
                 "@cer", RutaCer, "@key", RutaKey, "@pwd", Contrasena)
    End Sub

    Public ReadOnly Property ConexionADO() As String
        Get
            Return "Provider=SQLOLEDB.1;" & Conexion
        End Get
    End Property

    ''' <summary>
    ''' Standard error is redirected and drained before WaitForExit, so a full pipe cannot block
    ''' openssl.
    ''' </summary>
    Private Sub Openssl(ByVal argumentos As String)
        Dim info As New ProcessStartInfo("openssl", argumentos)
        info.WorkingDirectory = Carpeta
        info.UseShellExecute = False
        info.RedirectStandardError = True
        Using p As Process = Process.Start(info)
            p.StandardError.ReadToEnd()
            p.WaitForExit()
        End Using
    End Sub

    Public Sub Ejecutar(ByVal sql As String, ByVal ParamArray parametros() As Object)
        Using cn As New SqlConnection(Conexion)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                ' parametros alternates name and value, read two at a time, so ("@s", serie) adds
                ' one parameter; an odd count makes parametros(i + 1) throw
                ' IndexOutOfRangeException.
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Function Valor(ByVal sql As String, ByVal ParamArray parametros() As Object) As Object
        Using cn As New SqlConnection(Conexion)
            cn.Open()
            Using cmd As New SqlCommand(sql, cn)
                For i As Integer = 0 To parametros.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parametros(i)), parametros(i + 1))
                Next
                ' ExecuteScalar gives the first column of the first row, or Nothing when the query
                ' returns no row.
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function
End Class
