' Stand-in for Mono, compiled into the editor only for non-Windows builds: Mono's SerialPort never
' raises DataReceived. A background thread, started with the form, raises SerialPort1's
' DataReceived (through SerialPort's non-public OnDataReceived) while bytes wait.
Imports System.IO.Ports
Imports System.Reflection
Imports System.Threading

Partial Class FormUI

    Private Sub StartDataReceivedStandIn(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim raise As MethodInfo = GetType(SerialPort).GetMethod("OnDataReceived", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, New Type() {GetType(SerialDataReceivedEventArgs)}, Nothing)
        Dim poll As New Thread(
            Sub()
                While shutdown = False
                    Try
                        If SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0 Then
                            raise.Invoke(SerialPort1, New Object() {Nothing})
                            Continue While
                        End If
                    Catch ex As System.Exception
                    End Try
                    Thread.Sleep(1)
                End While
            End Sub)
        poll.IsBackground = True
        poll.Start()
    End Sub

End Class
