' Enforces one running instance: later launches find the named mutex already held, send "launch"
' through the pipe to the first instance and exit, while the first instance runs the main form.
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

Module Program
    Private Const PipeName As String = "ClaudeGuard-IPC-{a1b2c3d4-e5f6-7890-abcd-ef1234567890}"

    Private AppMutex As Mutex = Nothing

    <STAThread>
    Public Sub Main()
        Dim createdNew As Boolean = False
        AppMutex = New Mutex(True, "ClaudeGuard-{a1b2c3d4-e5f6-7890-abcd-ef1234567890}", createdNew)
        If Not createdNew Then
            Try
                Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.Out)
                    ' Waits up to 2000 ms; any failure is swallowed, and this launch still exits.
                    client.Connect(2000)
                    Dim buffer As Byte() = Encoding.UTF8.GetBytes("launch")
                    client.Write(buffer, 0, buffer.Length)
                End Using
            Catch
            End Try

            Return
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' Passes True if Shift or Control is held at startup.
        Application.Run(New Form1((Control.ModifierKeys And (Keys.Shift Or Keys.Control)) <> 0))

        AppMutex?.Dispose()
    End Sub

End Module
