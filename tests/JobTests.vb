Imports System.Threading
Imports Xunit.Abstractions
Imports Xunit.Sdk

' Exit ends the program's message loop, which every other test drives: it runs last.
Public Class ExitLast
    Implements ITestCaseOrderer

    ''' <summary>
    ''' False sorts before True and OrderBy is stable, so tests not named Exit_ keep their order and
    ''' any Exit_ test runs after them.
    ''' </summary>
    Public Function OrderTestCases(Of TTestCase As ITestCase)(testCases As IEnumerable(Of TTestCase)) As IEnumerable(Of TTestCase) Implements ITestCaseOrderer.OrderTestCases
        Return testCases.OrderBy(Function(t) t.TestMethod.Method.Name.StartsWith("Exit_"))
    End Function
End Class

''' <summary>
''' The orderer is found by its full type name and assembly name as strings, so both must follow any
''' rename.
''' </summary>
<TestCaseOrderer("ClaudeGuardWinForms.Tests.ExitLast", "ClaudeGuardWinForms.Tests")>
Public Class JobTests

    <Fact>
    Public Sub FirstCopyOwnsTheMutexAndRunsInTheTray_ShiftOrCtrlOpensSettings()
        Prepare()
        Dim createdNew As Boolean
        ' Opening a mutex of this name must find it already existing (createdNew False), which
        ' shows that the running copy made it; the handle is released at once.
        Using New Mutex(False, "ClaudeGuard-{a1b2c3d4-e5f6-7890-abcd-ef1234567890}", createdNew)
        End Using
        Assert.False(createdNew)
        Assert.True(Ui(Function() CBool(Member(Form, "TrayIcon").Visible)))

        ' The flag makes Form1_Load open the settings dialog. It is cleared again afterwards so
        ' that later loads in other tests don't reopen it.
        SetMember(Form, "ForceSettingsRequested", True)
        Raise("Form1_Load")
        Answer("SettingsForm", DialogResult.Cancel)
        SetMember(Form, "ForceSettingsRequested", False)
        WaitFor(Function() TrayText().StartsWith("ClaudeGuard |"), "start-up done")
    End Sub

    <Fact>
    Public Sub SecondCopyAsksTheRunningOneToLaunchClaude()
        Prepare()
        ' The entry point runs a second time on its own thread, as a second copy would. It must
        ' return within 10 seconds, and the running copy then launches Claude.
        Dim second As New Thread(Sub() GetType(Form1).Assembly.EntryPoint.Invoke(Nothing, Nothing))
        second.Start()
        Assert.True(second.Join(10000), "the second copy quits")
        WaitBalloon("Claude запущен.")
        WaitFor(AddressOf ClaudeRunning, "Claude")
    End Sub

    <Fact>
    Public Sub StartUpFindsClaudeSavesItStartsTheTimerAndLaunches()
        Prepare()
        ' With no settings file, Load returns first-run defaults.
        File.Delete(SettingsFile)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "stubs"))
        ' Cleared so that this load starts the timer again; the assertions below expect the
        ' default 60 seconds as 60000 ms.
        SetMember(Form, "TimerStarted", False)
        Raise("Form1_Load")
        WaitFor(Function() TrayText() = "ClaudeGuard | 203.0.113.7 (NL)", "tray text")
        ' Restored only after the tray text shows that start-up is over.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Work)

        Assert.Equal(Path.Combine(Root, "stubs", "AnthropicClaude", "claude.exe"), AppSettings.Load().ClaudePath)
        WaitFor(AddressOf ClaudeRunning, "Claude")
        Assert.True(Ui(Function() CBool(Member(Form, "Timer1").Enabled)))
        Assert.Equal(60 * 1000, Ui(Function() CInt(Member(Form, "Timer1").Interval)))
    End Sub

    <Fact>
    Public Sub StartUp_FirstRunWithNoClaudeFound_OpensSettings()
        Prepare()
        ' XDG_DATA_HOME still points at Work, where no claude.exe exists, so nothing is found and
        ' start-up must ask for settings.
        File.Delete(SettingsFile)
        Raise("Form1_Load")
        Answer("SettingsForm", DialogResult.Cancel)
        WaitFor(Function() TrayText().StartsWith("ClaudeGuard |"), "start-up done")
        Assert.False(AppSettings.Load().FirstRun)
        Assert.False(ClaudeRunning())
    End Sub

    <Fact>
    Public Sub LaunchMenuStartsClaudeWhenTheCountryIsAllowed()
        Prepare()
        Click("MenuLaunchClaude")
        WaitBalloon("Claude запущен.")
        WaitFor(AddressOf ClaudeRunning, "Claude")
    End Sub

    <Fact>
    Public Sub Launch_EmptyAllowedIpAllowsAny_OtherIpOrCountryIsRefused_FirstRunOpensSettings()
        ' AllowedIP stays empty from the defaults, which must let any address pass.
        Prepare(Sub(s) s.CheckMode = CheckModeEnum.ByIP)
        Click("MenuLaunchClaude")
        WaitFor(AddressOf ClaudeRunning, "Claude with any IP allowed")

        Prepare(Sub(s) s.AllowedCountry = "US")
        SetMember(Form, "isFirstRun", True)
        Click("MenuLaunchClaude")
        Answer("SettingsForm", DialogResult.Cancel)
        Assert.Equal("Claude не запущен. Страна: получена ""NL"", в настройках ""US""", Ui(Function() CStr(Member(Form, "TrayIcon").BalloonTipText)))
        Assert.False(AppSettings.Load().FirstRun)

        Prepare(Sub(s)
                    s.CheckMode = CheckModeEnum.ByIP
                    s.AllowedIP = "198.51.100.9"
                End Sub)
        Click("MenuLaunchClaude")
        WaitBalloon("Claude не запущен. IP: полученный ""203.0.113.7"", в настройках ""198.51.100.9""")
        Assert.False(ClaudeRunning())
    End Sub

    <Fact>
    Public Sub Launch_AnAppsFolderIdGoesThroughExplorer_ElseClaudeUrlThroughCmd_AStartErrorOffersSettings()
        For Each claudePath In {"shell:AppsFolder\Claude_x!Claude", Path.Combine(Work, "missing.exe")}
            Prepare(Sub(s) s.ClaudePath = claudePath)
            Click("MenuLaunchClaude")
            WaitFor(AddressOf ClaudeRunning, "Claude from " & claudePath)
        Next

        Prepare(Sub(s) s.ClaudePath = "shell:AppsFolder\Claude_x!Claude")
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        ' With an empty PATH the launch command can't be found, so the start fails. Answering Yes
        ' to the error box leads to the settings dialog.
        Environment.SetEnvironmentVariable("PATH", "")
        Try
            Click("MenuLaunchClaude")
            Assert.Equal("Ошибка запуска", Answer("MessageBoxForm", DialogResult.Yes))
            Answer("SettingsForm", DialogResult.Cancel)
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
    End Sub

    <Fact>
    Public Sub CloseMenuEndsEveryClaude()
        Prepare()
        Process.Start(ClaudeStub)
        Process.Start(ClaudeStub)
        WaitFor(Function() Process.GetProcessesByName("Claude").Length = 2, "two Claudes")
        Click("MenuCloseClaude")
        WaitBalloon("Claude закрыт.")
        Assert.False(ClaudeRunning())
    End Sub

    <Fact>
    Public Sub CurrentIpMenuShowsIpAndCountry()
        Prepare()
        Click("MenuCurrentIP")
        WaitBalloon("IP: 203.0.113.7 | Страна: NL")
    End Sub

    <Fact>
    Public Sub FailedLookup_MenuAndButtonSayTheIpIsUnknown()
        Prepare()
        ' The stub then answers an empty query and countryCode, since an empty address doesn't
        ' parse; the program must treat this as a failed lookup.
        File.WriteAllText(AddressFile, "")
        Click("MenuCurrentIP")
        WaitBalloon("Не удалось получить IP")
        Click("BtnGetIp")
        WaitFor(Function() Ui(Function() CStr(Member(Form, "LblStatus").Text)) = "Ошибка: не удалось получить данные", "error label")
    End Sub

    <Fact>
    Public Sub SettingsDialogOkSavesAppliesTheIntervalAndLaunches_CancelChangesNothing()
        Prepare()
        Click("MenuSettings")
        Dim settingsDialog = Dialog("SettingsForm")
        ' The dialog must show the settings that Prepare handed to the form.
        Assert.Equal("NL", Ui(Function() CStr(Member(settingsDialog, "TxtAllowedCountry").Text)))
        Ui(Sub()
               Member(settingsDialog, "CmbCheckMode").SelectedIndex = CheckModeEnum.ByIP
               Member(settingsDialog, "TxtAllowedIP").Text = "203.0.113.7"
               ' 7200 seconds lies inside the dialog's 1 to 2147483 range, and the timer must then
               ' be 7200 × 1000 ms.
               Member(settingsDialog, "NumCheckInterval").Value = 7200
               Member(settingsDialog, "CmbAction").SelectedIndex = ActionEnum.ShowWarning
           End Sub)
        Answer(settingsDialog, DialogResult.OK)
        WaitFor(AddressOf ClaudeRunning, "Claude")

        Dim saved = AppSettings.Load()
        Assert.Equal({CheckModeEnum.ByIP.ToString(), "203.0.113.7", "7200", ActionEnum.ShowWarning.ToString()},
                     {saved.CheckMode.ToString(), saved.AllowedIP, saved.CheckInterval.ToString(), saved.ActionOnViolation.ToString()})
        Assert.Equal(7200 * 1000, Ui(Function() CInt(Member(Form, "Timer1").Interval)))

        Click("MenuSettings")
        settingsDialog = Dialog("SettingsForm")
        Ui(Sub() Member(settingsDialog, "TxtAllowedIP").Text = "198.51.100.9")
        ' Cancel must leave both the saved file and the form's own Settings as OK last left them.
        Answer(settingsDialog, DialogResult.Cancel)
        Assert.Equal("203.0.113.7", AppSettings.Load().AllowedIP)
        Assert.Equal("203.0.113.7", Ui(Function() CStr(Member(Form, "Settings").AllowedIP)))
    End Sub

    <Fact>
    Public Sub ShowLogOpensTheLogInNotepad_WithNoLogItSaysSo()
        Prepare()
        ' Called by reflection on the UI thread, so the log has a known line.
        Ui(Sub() CallPrivate(Form, "Log", "для блокнота"))
        Dim notepad = Path.Combine(Work, "notepad.exe")
        ' The fake notepad copies the file it is given to .tmp and then renames it to .seen, so
        ' the wait below never sees a half-written copy. Work goes first on PATH, so this script
        ' is found before any other notepad.
        File.WriteAllText(notepad, "#!/bin/sh" & vbLf & "cp ""$1"" ""$0.tmp"" && mv ""$0.tmp"" ""$0.seen""" & vbLf)
        Process.Start("chmod", "+x " & notepad).WaitForExit()
        Dim searchPath = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", Work & Path.PathSeparator & searchPath)
        Try
            Click("MenuDebug")
            WaitFor(Function() File.Exists(notepad & ".seen"), "notepad")
        Finally
            Environment.SetEnvironmentVariable("PATH", searchPath)
        End Try
        Assert.Contains(" для блокнота", File.ReadAllText(notepad & ".seen"))

        File.Delete(LogFile)
        ' A directory at the log path means there is no log file and no write can create one, so
        ' the program must show its "Лог" message instead.
        Directory.CreateDirectory(LogFile) ' no log file, and none can be written meanwhile
        Click("MenuDebug")
        Assert.Equal("Лог", Answer("MessageBoxForm", DialogResult.OK))
        Directory.Delete(LogFile)
    End Sub

    <Fact>
    Public Sub Exit_CancelStays_YesClosesClaudeAndExits()
        Prepare()
        Process.Start(ClaudeStub)
        WaitFor(AddressOf ClaudeRunning, "Claude")
        ' Exit_ runs last, since the Yes answer below ends the message loop that all other tests
        ' use.
        Click("MenuExit")
        Assert.Equal("Выход", Answer("MessageBoxForm", DialogResult.Cancel))
        Assert.True(Ui(Function() CBool(Member(Form, "TrayIcon").Visible)))

        Click("MenuExit")
        Answer("MessageBoxForm", DialogResult.Yes)
        Assert.True(MainThread.Join(15000), "the program exits")
        Assert.False(ClaudeRunning())
    End Sub

    <Fact>
    Public Sub GuardClosesClaudeOnAWrongCountryAndOffersItBackWhenAllowedAgain()
        Prepare()
        Process.Start(ClaudeStub)
        WaitFor(AddressOf ClaudeRunning, "Claude")
        File.WriteAllText(AddressFile, "198.51.100.9")
        Tick()
        WaitBalloon("Claude закрыт! Неправильный IP или страна.")
        WaitFor(Function() Not ClaudeRunning(), "Claude closed")
        WaitFor(Function() TrayText() = "ClaudeGuard | 198.51.100.9 (US)", "tray text")

        ' Back on an allowed address after the guard closed Claude, the tick must offer to start
        ' it again; Yes does.
        File.WriteAllText(AddressFile, "203.0.113.7")
        Tick()
        Assert.Equal("ClaudeGuard", Answer("MessageBoxForm", DialogResult.Yes))
        WaitFor(AddressOf ClaudeRunning, "Claude again")
    End Sub

    <Fact>
    Public Sub Guard_ShowWarning_CancelLeavesClaude_NoOpensSettingsThatApplyTheInterval_YesClosesIt()
        Prepare(Sub(s) s.ActionOnViolation = ActionEnum.ShowWarning)
        Process.Start(ClaudeStub)
        WaitFor(AddressOf ClaudeRunning, "Claude")
        File.WriteAllText(AddressFile, "198.51.100.9")
        ' First tick: Cancel leaves Claude running. Second tick: No opens settings, whose OK must
        ' apply the new interval while Claude keeps running. Third tick: Yes closes Claude.
        Tick()
        Assert.Equal("ClaudeGuard — Внимание", Answer("MessageBoxForm", DialogResult.Cancel))
        Tick()
        Answer("MessageBoxForm", DialogResult.No)
        Dim settingsDialog = Dialog("SettingsForm")
        Ui(Sub() Member(settingsDialog, "NumCheckInterval").Value = 7200)
        Answer(settingsDialog, DialogResult.OK)
        WaitFor(Function() Ui(Function() CInt(Member(Form, "Timer1").Interval)) = 7200 * 1000, "the new interval")
        Assert.True(ClaudeRunning())

        Tick()
        Answer("MessageBoxForm", DialogResult.Yes)
        WaitFor(Function() Not ClaudeRunning(), "Claude closed")
    End Sub

    <Fact>
    Public Sub GetIpButtonShowsIpAndCountry()
        Prepare()
        Click("BtnGetIp")
        WaitFor(Function() Ui(Function() CStr(Member(Form, "LblStatus").Text)) = "Успешно", "status label")
        Assert.Equal("IP: 203.0.113.7", Ui(Function() CStr(Member(Form, "LblIpValue").Text)))
        Assert.Equal("Страна: NL", Ui(Function() CStr(Member(Form, "LblCountryValue").Text)))
    End Sub

    <Fact>
    Public Sub TrayMenuShowsLaunchOrCloseAndTheLogItemOnlyWithLogging()
        ' With logging off and Claude running, only the close item should show. With logging on
        ' and no Claude, the launch and log items should show.
        For Each logOn In {False, True}
            Prepare(Sub(s) s.LoggingEnabled = logOn)
            If Not logOn Then Process.Start(ClaudeStub)
            WaitFor(Function() ClaudeRunning() = Not logOn, "Claude")
            Dim shown = Ui(Function()
                               ' Items are read while the menu is open, because its Opening event
                               ' decides which ones are available.
                               Member(Form, "TrayMenu").Show(0, 0)
                               Dim items = {CBool(Member(Form, "MenuLaunchClaude").Available), CBool(Member(Form, "MenuCloseClaude").Available), CBool(Member(Form, "MenuDebug").Available)}
                               Member(Form, "TrayMenu").Close()
                               Return items
                           End Function)
            Assert.Equal({logOn, Not logOn, logOn}, shown)
        Next
    End Sub

    <Fact>
    Public Sub LogWritesOnlyWhileLoggingIsOn_AndDropsTheFilePastOneMegabyte()
        Prepare()
        ' 1048577 bytes is one byte past 1 MiB. After one Log call the file must be under 1000
        ' bytes, so the old contents were dropped rather than appended to.
        File.WriteAllText(LogFile, New String("x"c, 1048577))
        Ui(Sub() CallPrivate(Form, "Log", "строка"))
        Assert.Contains(" строка" & Environment.NewLine, File.ReadAllText(LogFile))
        Assert.True(New FileInfo(LogFile).Length < 1000)

        ' With logging off, Log must add nothing to the existing file.
        Prepare(Sub(s) s.LoggingEnabled = False)
        Ui(Sub() CallPrivate(Form, "Log", "не пишется"))
        Assert.DoesNotContain("не пишется", File.ReadAllText(LogFile))
    End Sub

    <Fact>
    Public Sub SavedSettingsAreLoadedOnTheNextStart_NoOrBadFileGivesFirstRunDefaults()
        Dim saved = Prepare(Sub(s)
                                s.CheckMode = CheckModeEnum.ByIP
                                s.AllowedIP = "203.0.113.7"
                                s.AllowedCountry = "US"
                                s.ActionOnViolation = ActionEnum.ShowWarning
                                s.LoggingEnabled = False
                            End Sub)
        ' Cleared so that the comparison can only pass if Form1_Load reads the file again. The
        ' loop compares every public property of AppSettings by reflection.
        SetMember(Form, "Settings", Nothing)
        Raise("Form1_Load")
        WaitFor(Function() TrayText().StartsWith("ClaudeGuard |"), "start-up done")
        Dim loaded = Member(Form, "Settings")
        For Each p In GetType(AppSettings).GetProperties()
            Assert.Equal(p.GetValue(saved), p.GetValue(loaded))
        Next

        ' Nothing stands for no file and "не XML" for an unreadable one; both must give first-run
        ' defaults.
        For Each content In {Nothing, "не XML"}
            File.Delete(SettingsFile)
            If content IsNot Nothing Then File.WriteAllText(SettingsFile, content)
            Dim defaults = AppSettings.Load()
            Assert.True(defaults.FirstRun)
            Assert.True(defaults.CheckInterval > 0)
            Assert.Equal(ActionEnum.CloseClaude, defaults.ActionOnViolation)
        Next
    End Sub

    <Fact>
    Public Sub ClosingTheWindowHidesItAndTheProgramStaysInTheTray()
        Prepare()
        Ui(Sub()
               Form.Show()
               ' Closing must only hide the form, not dispose it. The final Show leaves the form
               ' as it was for other tests.
               Form.Close()
           End Sub)
        Assert.False(Ui(Function() Form.Visible))
        Assert.False(Form.IsDisposed)
        Assert.True(Ui(Function() CBool(Member(Form, "TrayIcon").Visible)))
        Ui(Sub() Form.Show())
    End Sub
End Class
