Option Strict Off
Option Explicit On

Module conexion

    ''' <summary>
    ''' Must be set before Abrir_Conexion is called, since that function opens its connection with
    ''' this value.
    ''' </summary>
    Public strConexion As String

    ''' <summary>
    ''' On failure it shows the error and returns Nothing.
    ''' </summary>
    Public Function Abrir_Conexion() As ADODB.Connection
        On Error GoTo SIGUIENTE
        Dim Conn As ADODB.Connection

        Conn = New ADODB.Connection

        With Conn
            .ConnectionTimeout = 120
            ' Client-side cursors make recordsets opened through this connection use the ADO
            ' client cursor engine.
            .CursorLocation = ADODB.CursorLocationEnum.adUseClient

            .Open(strConexion)
        End With

        Abrir_Conexion = Conn
        ' Only the local reference is released; the caller still holds the open connection.
        Conn = Nothing
        Exit Function
SIGUIENTE:
        MsgBox(Err.Description)
        Exit Function
    End Function
End Module
