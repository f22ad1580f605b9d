' Holds the shared connection string and opens client-side ADODB connections from it for the
' receipt builder.
Option Explicit On
Imports ADODB
Module conexion

    Public strConexion As String

    Public Function Abrir_Conexion() As ADODB.Connection
        On Error GoTo SIGUIENTE
        Dim cnt As New ADODB.Connection
        cnt.ConnectionTimeout = 120
        cnt.CursorLocation = CursorLocationEnum.adUseClient
        cnt.Open(strConexion)
        Abrir_Conexion = cnt
        cnt = Nothing
        Exit Function
SIGUIENTE:
        ' After this message the function returns Nothing.
        MsgBox(Err.Description)
    End Function

End Module
