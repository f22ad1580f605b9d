Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Cierra los cuadros de mensaje que el código muestra durante una prueba (bajo Xvfb nadie los cierra) y
''' guarda su texto para que la prueba lo revise.
''' </summary>
Public Class Avisos
    Implements IDisposable

    Public ReadOnly Mensajes As New List(Of String)
    Private ReadOnly _hilo As Thread
    Private ReadOnly _fin As New ManualResetEvent(False)

    Public Sub New()
        _hilo = New Thread(AddressOf Vigilar)
        _hilo.IsBackground = True
        _hilo.Start()
    End Sub

    Private Sub Vigilar()
        While Not _fin.WaitOne(100)
            Dim formas As Form()
            Try
                formas = Application.OpenForms.Cast(Of Form)().ToArray()
            Catch
                Continue While
            End Try
            For Each f As Form In formas
                If Not f.GetType().FullName.Contains("MessageBox") Then Continue For
                Dim campo As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                SyncLock Mensajes
                    Mensajes.Add(If(campo Is Nothing, f.Text, CStr(campo.GetValue(f))))
                End SyncLock
                Try
                    f.BeginInvoke(New MethodInvoker(AddressOf f.Close))
                Catch
                End Try
            Next
        End While
    End Sub

    ''' <summary>Termina la vigilancia antes de volver, para que no cierre los cuadros de la prueba siguiente.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _fin.Set()
        _hilo.Join()
    End Sub
End Class
