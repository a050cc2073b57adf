Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

' Runs the program once for the whole test run, as its user does: the IP stand-in on loopback behind the proxy,
' the Windows stand-ins of stubs/windows first on PATH, and Program.Main (the first copy) on its own UI thread.
Friend Module Stage
    Private Const Flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
    Friend ReadOnly Root As String = FindRoot(New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory))
    Friend ReadOnly ClaudeStub As String = Path.Combine(Root, "stubs", "Claude")
    Friend ReadOnly Work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "claudeguard-tests-" & Process.GetCurrentProcess().Id)).FullName
    Friend ReadOnly AddressFile As String = Path.Combine(Work, "address.txt")
    Friend ReadOnly SettingsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClaudeGuard.settings.xml")
    Friend ReadOnly LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClaudeGuard.log")
    Friend MainThread As Thread
    Friend Form As Form1

    Private Function FindRoot(dir As DirectoryInfo) As String
        Return If(Directory.Exists(Path.Combine(dir.FullName, "stubs")), dir.FullName, FindRoot(dir.Parent))
    End Function

    Private Sub StartProgram()
        File.WriteAllText(AddressFile, "203.0.113.7")
        Dim table = Path.Combine(Root, "stubs", "IpApiStub", "countries.txt")
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim stubArgs = {port.ToString(), AddressFile, table}
        Call New Thread(Sub() Assembly.Load("IpApiStub").EntryPoint.Invoke(Nothing, New Object() {stubArgs})) With {.IsBackground = True}.Start()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & port)
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs", "windows") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Work)

        Call New AppSettings With {.ClaudePath = ClaudeStub, .CheckInterval = 3600, .LoggingEnabled = True}.Save()
        MainThread = New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing)) With {.IsBackground = True}
        MainThread.SetApartmentState(ApartmentState.STA)
        MainThread.Start()
        WaitFor(Function() Application.OpenForms.OfType(Of Form1)().Any(), "Form1 running")
        Form = Application.OpenForms.OfType(Of Form1)().First()
        WaitFor(Function() TrayText().StartsWith("ClaudeGuard |"), "start-up done")
    End Sub

    ' Default test settings (Claude stand-in, country NL allowed, logging on), saved and handed to the running Form1.
    Friend Function Prepare(Optional change As Action(Of AppSettings) = Nothing) As AppSettings
        If Form Is Nothing Then StartProgram()
        File.WriteAllText(AddressFile, "203.0.113.7")
        KillClaude()
        Dim settings As New AppSettings With {.ClaudePath = ClaudeStub, .CheckMode = CheckModeEnum.ByCountry, .AllowedCountry = "NL", .CheckInterval = 3600, .LoggingEnabled = True}
        change?.Invoke(settings)
        settings.Save()
        Ui(Sub()
               SetMember(Form, "Settings", settings)
               SetMember(Form, "isFirstRun", False)
               SetMember(Form, "wasClosedByGuard", False)
               Member(Form, "Timer1").Interval = 3600 * 1000
               Member(Form, "TrayIcon").BalloonTipText = ""
               Member(Form, "TrayIcon").Text = "ClaudeGuard"
           End Sub)
        Return settings
    End Function

    Friend Function Ui(Of T)(f As Func(Of T)) As T
        Return CType(Form.Invoke(f), T)
    End Function

    Friend Sub Ui(action As Action)
        Form.Invoke(action)
    End Sub

    ' Runs a handler of Form1 (private, by reflection) on its UI thread without waiting, as an event would.
    Friend Sub Raise(handler As String)
        Form.BeginInvoke(New Action(Sub() CallPrivate(Form, handler, Form, EventArgs.Empty)))
    End Sub

    ' A timer tick, once the previous check (and any dialog it showed) is over.
    Friend Sub Tick()
        WaitFor(Function() Not CBool(Member(Form, "isChecking")), "the previous check")
        Raise("Timer1_Tick")
    End Sub

    ' Clicks a control, or a tray menu item after opening the menu (its Opening event sets which items show), as the user does.
    Friend Sub Click(item As String)
        Form.BeginInvoke(New Action(Sub()
                                        If TypeOf Member(Form, item) Is ToolStripItem Then
                                            Member(Form, "TrayMenu").Show(0, 0)
                                            Member(Form, "TrayMenu").Close()
                                        End If
                                        Member(Form, item).PerformClick()
                                    End Sub))
    End Sub

    Friend Function Member(target As Object, name As String) As Object
        Dim p = target.GetType().GetProperty(name, Flags)
        Return If(p IsNot Nothing, p.GetValue(target), target.GetType().GetField(name, Flags).GetValue(target))
    End Function

    Friend Sub SetMember(target As Object, name As String, value As Object)
        target.GetType().GetField(name, Flags).SetValue(target, value)
    End Sub

    Friend Function CallPrivate(target As Object, name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    Friend Function TrayText() As String
        Return Ui(Function() CStr(Member(Form, "TrayIcon").Text))
    End Function

    Friend Sub WaitBalloon(text As String)
        WaitFor(Function() Ui(Function() CStr(Member(Form, "TrayIcon").BalloonTipText)) = text, "balloon " & text)
    End Sub

    Friend Function ClaudeRunning() As Boolean
        Return Process.GetProcessesByName("Claude").Length > 0
    End Function

    Friend Sub KillClaude()
        For Each p In Process.GetProcessesByName("Claude")
            Try
                p.Kill()
            Catch
            End Try
        Next
        WaitFor(Function() Not ClaudeRunning(), "Claude killed")
    End Sub

    Friend Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 20)
        Dim timer = Stopwatch.StartNew()
        Do Until condition()
            Assert.True(timer.Elapsed.TotalSeconds < seconds, "timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    ' Waits for an open dialog of the named type (MessageBoxForm is Mono's message box) and returns it.
    Friend Function Dialog(typeName As String) As Form
        Dim found As Form = Nothing
        WaitFor(Function()
                    found = Ui(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.GetType().Name = typeName AndAlso f.Visible))
                    Return found IsNot Nothing
                End Function, typeName)
        Return found
    End Function

    ' Closes the dialog with the given answer, as a click would, and waits until it is gone; returns its caption.
    Friend Function Answer(dialogForm As Form, reply As DialogResult) As String
        Dim caption = Ui(Function() dialogForm.Text)
        Ui(Sub() dialogForm.DialogResult = reply)
        WaitFor(Function() Not Ui(Function() Application.OpenForms.Cast(Of Form)().Contains(dialogForm)), caption & " closed")
        Return caption
    End Function

    Friend Function Answer(typeName As String, reply As DialogResult) As String
        Return Answer(Dialog(typeName), reply)
    End Function
End Module
