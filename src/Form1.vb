Imports System.Net.Http
Imports ClaudeGuard
Imports System.IO.Pipes
Imports System.Text

Public Class Form1
    ''' <summary>
    ''' Clients that want Claude started connect to a named pipe with this exact name and write
    ''' "launch"; StartPipeServer listens on it, so both sides must use the same string.
    ''' </summary>
    Private Const PipeName As String = "ClaudeGuard-IPC-{a1b2c3d4-e5f6-7890-abcd-ef1234567890}"

    ''' <summary>
    ''' Guards the one-time start of Timer1 in Form1_Load, so the timer is started at most once
    ''' however often the load path runs.
    ''' </summary>
    Private TimerStarted As Boolean = False
    ''' <summary>
    ''' Stays Nothing until Form1_Load calls AppSettings.Load; Log and UpdateMenuVisibility check
    ''' for Nothing so they can run before that.
    ''' </summary>
    Private Settings As AppSettings
    ''' <summary>
    ''' Set from the constructor argument; Form1_Load reads it to open SettingsForm at startup even
    ''' when Claude was found automatically.
    ''' </summary>
    Private ForceSettingsRequested As Boolean = False
    ''' <summary>
    ''' Copied from Settings.FirstRun at load, before that flag is cleared and saved, so
    ''' LaunchClaudeWithCheck can still tell it is the first run and open settings once on a blocked
    ''' launch.
    ''' </summary>
    Private isFirstRun As Boolean = False
    ''' <summary>
    ''' Re-entry flag for Timer1_Tick: a tick that arrives while the previous tick is still awaiting
    ''' its HTTP request returns at once instead of starting a second request.
    ''' </summary>
    Private isChecking As Boolean = False
    ''' <summary>
    ''' True after ClaudeGuard itself closed Claude for a violation; CheckAndAct uses it to offer a
    ''' relaunch once conditions are met again, and a successful launch clears it.
    ''' </summary>
    Private wasClosedByGuard As Boolean = False
    ''' <summary>
    ''' The log sits next to the executable rather than in a per-user folder, so Log and
    ''' MenuDebug_Click both resolve it the same way.
    ''' </summary>
    Private Shared ReadOnly LogPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClaudeGuard.log")

    Public Sub New(forceSettings As Boolean)
        ' Only stored here; the settings dialog cannot open yet because Settings is loaded later,
        ' in Form1_Load.
        ForceSettingsRequested = forceSettings
        ' Прячем форму сразу, как только она создаётся
        Me.Visible = False

        ' Дефолты до вызова сети и загрузки настроек
        System.Net.ServicePointManager.DnsRefreshTimeout = 0

        ' All controls and the tray icon are configured in code; the timer is deliberately not
        ' started here because its interval comes from the settings loaded in Form1_Load.
        SetupUI()
    End Sub

    ' Настраиваем контролы программно
    Private Sub SetupUI()
        Me.Text = "ClaudeGuard - IP Info"
        Me.Size = New Size(400, 250)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        ' Minimized and kept out of the taskbar, the form acts only as a host for the tray icon
        ' and its context menu; it stays hidden unless explicitly shown.
        Me.ShowInTaskbar = False
        Me.WindowState = FormWindowState.Minimized
        Me.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)

        ' Кнопка
        BtnGetIp.Text = "Получить IP"
        BtnGetIp.Size = New Size(120, 40)
        BtnGetIp.Location = New Point(20, 20)

        ' Результат
        LblResult.Text = "Результат:"
        LblResult.Location = New Point(20, 80)
        LblResult.AutoSize = True

        ' IP
        LblIpValue.Text = "IP: —"
        LblIpValue.Location = New Point(20, 110)
        LblIpValue.AutoSize = True

        ' Страна
        LblCountryValue.Text = "Страна: —"
        LblCountryValue.Location = New Point(20, 140)
        LblCountryValue.AutoSize = True

        ' Статус
        LblStatus.Text = ""
        LblStatus.Location = New Point(20, 180)
        LblStatus.Size = New Size(350, 30)
        LblStatus.ForeColor = Color.Gray

        ' Debug
        LblDebug.Text = ""
        LblDebug.Location = New Point(20, 210)
        LblDebug.Size = New Size(350, 30)
        LblDebug.ForeColor = Color.DimGray

        ' Добавляем на форму
        Me.Controls.Add(BtnGetIp)
        Me.Controls.Add(LblResult)
        Me.Controls.Add(LblIpValue)
        Me.Controls.Add(LblCountryValue)
        Me.Controls.Add(LblStatus)
        Me.Controls.Add(LblDebug)

        ' Меню в трее
        TrayMenu.Items.AddRange(New ToolStripItem() {MenuCurrentIP, MenuSettings, MenuLaunchClaude, MenuCloseClaude, MenuDebug, New ToolStripSeparator(), MenuExit})

        TrayIcon.ContextMenuStrip = TrayMenu
        TrayIcon.Text = "ClaudeGuard"
        TrayIcon.Visible = True
        TrayIcon.Icon = Me.Icon
        TrayIcon.BalloonTipIcon = ToolTipIcon.Info
        ' The Launch/Close items and the log item are recomputed each time the tray menu opens, so
        ' they reflect whether Claude is running at that moment rather than at the last timer
        ' tick.
        AddHandler TrayMenu.Opening, Sub() UpdateMenuVisibility()

        ' Таймер запустится после загрузки настроек (в Form1_Load)
    End Sub

    ' === Скрытие при закрытии формы — только если пользователь нажал X ===
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user is turned into a hide; Application.Exit from
        ' MenuExit_Click reports a different CloseReason, so the real shutdown is not blocked.
        If e.CloseReason = CloseReason.UserClosing Then
            e.Cancel = True
            Me.Hide()
        End If
    End Sub

    ' === Меню: Закрыть Claude ===
    Private Sub MenuCloseClaude_Click(sender As Object, e As EventArgs) Handles MenuCloseClaude.Click
        Log("Ручное закрытие Claude из меню")
        ' The notification reflects KillAllClaudeProcesses' result, which is False only if a found
        ' process still had not exited after Kill and a 5-second wait.
        If KillAllClaudeProcesses() Then
            ShowTrayNotification("Claude закрыт.")
        Else
            ShowTrayNotification("Ошибка: не удалось закрыть Claude!")
        End If
        UpdateMenuVisibility()
    End Sub

    ' === Меню: Посмотреть лог ===
    Private Sub MenuDebug_Click(sender As Object, e As EventArgs) Handles MenuDebug.Click
        Try
            ' The log item is visible only when logging is enabled, but the file may still be
            ' missing, for example after Log deleted it on rotation and nothing has been written
            ' since.
            If IO.File.Exists(LogPath) Then
                Process.Start("notepad.exe", LogPath)
            Else
                MessageBox.Show("Лог-файл не найден: " & LogPath, "Лог", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ShowTrayNotification("Ошибка открытия лога: " & ex.Message)
        End Try
    End Sub

    ' === Меню: Выход ===
    Private Sub MenuExit_Click(sender As Object, e As EventArgs) Handles MenuExit.Click
        If IsClaudeRunning() Then
            ' Yes closes Claude and exits, No exits and leaves Claude running, Cancel returns
            ' without exiting; when Claude is not running the app exits without asking.
            Dim result = MessageBox.Show("Claude запущен. Закрыть Claude вместе с ClaudeGuard?", "Выход", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
            If result = DialogResult.Cancel Then Return
            If result = DialogResult.Yes Then
                KillAllClaudeProcesses()
            End If
        End If
        ' The tray icon is hidden before exiting so its image does not stay in the notification
        ' area after the process ends.
        TrayIcon.Visible = False
        Application.Exit()
    End Sub

    ' Проверка: запущен ли Claude (под любым из имён процесса)
    Private Function IsClaudeRunning() As Boolean
        ' Claude may run under either of two process names, so both are queried; one match under
        ' either name counts as running.
        Return Process.GetProcessesByName("Claude").Length > 0 OrElse
               Process.GetProcessesByName("Claude Desktop").Length > 0
    End Function

    ' Закрыть ВСЕ процессы Claude (CloseMainWindow → Kill → WaitForExit)
    ' Возвращает True если все закрыты, False если не получилось
    Private Function KillAllClaudeProcesses() As Boolean
        ' Starts True, so when no process with either name exists the function returns True and
        ' callers report success.
        Dim allClosed As Boolean = True
        For Each procName In {"Claude", "Claude Desktop"}
            Dim processes = Process.GetProcessesByName(procName)
            Log("KillAllClaudeProcesses: найдено " & processes.Length & " процессов с именем """ & procName & """")
            ' First pass: every process gets a polite close request before any is killed; errors
            ' here are only logged because the Kill pass below handles survivors.
            For Each p In processes
                Try
                    Log("KillAllClaudeProcesses: CloseMainWindow PID=" & p.Id & " Name=" & p.ProcessName)
                    p.CloseMainWindow()
                Catch ex As Exception
                    Log("KillAllClaudeProcesses: CloseMainWindow ошибка: " & ex.Message)
                End Try
            Next
            ' Second pass runs right after the first with no pause, so any process that did not
            ' exit instantly from CloseMainWindow is killed and waited on for up to 5000 ms.
            For Each p In processes
                Try
                    If Not p.HasExited Then
                        Log("KillAllClaudeProcesses: Kill PID=" & p.Id)
                        p.Kill()
                        p.WaitForExit(5000)
                        Log("KillAllClaudeProcesses: WaitForExit завершён, HasExited=" & p.HasExited.ToString())
                        If Not p.HasExited Then
                            allClosed = False
                        End If
                    Else
                        Log("KillAllClaudeProcesses: PID=" & p.Id & " уже завершён")
                    End If
                Catch ex As Exception
                    Log("KillAllClaudeProcesses: Kill ошибка: " & ex.Message)
                    ' Процесс, завершившийся сам между проверкой и Kill, закрыт — это не ошибка
                    If Not p.HasExited Then allClosed = False
                End Try
            Next
        Next
        Return allClosed
    End Function

    Private Sub UpdateMenuVisibility()
        ' Launch and Close are mutually exclusive: exactly one of the two items is visible
        ' depending on whether a Claude process exists.
        Dim isRunning = IsClaudeRunning()
        MenuLaunchClaude.Visible = Not isRunning
        MenuCloseClaude.Visible = isRunning
        ' Settings is Nothing until Form1_Load finishes loading, so the log item stays hidden
        ' until then.
        MenuDebug.Visible = Settings IsNot Nothing AndAlso Settings.LoggingEnabled
    End Sub

    ' Извлечь значение поля из JSON без зависимостей
    Private Function ExtractJsonValue(json As String, key As String) As String
        ' Finds the first case-insensitive occurrence of the quoted key, then the first colon
        ' after it; e.g. for {"countryCode":"DE"} and key countryCode, rest becomes "DE"} and the
        ' text between the quotes, DE, is returned.
        Dim quotedKey = """" & key & """"
        Dim keyIdx = json.IndexOf(quotedKey, StringComparison.OrdinalIgnoreCase)
        ' A missing key yields an empty string rather than Nothing, which GetPublicIPInfo treats
        ' as "no IP in response".
        If keyIdx < 0 Then Return ""

        Dim colonIdx = json.IndexOf(":"c, keyIdx + quotedKey.Length)
        If colonIdx < 0 Then Return ""

        Dim rest = json.Substring(colonIdx + 1).TrimStart()
        If rest.StartsWith("""") Then
            Dim endQuote = rest.IndexOf(""""c, 1)
            If endQuote > 0 Then
                Return rest.Substring(1, endQuote - 1)
            End If
        End If
        ' For an unquoted value, or a quoted value with no closing quote, the whole remainder of
        ' the JSON after the colon is returned, including any following fields and braces.
        Return rest
    End Function

    Private Sub ShowTrayNotification(text As String)
        TrayIcon.BalloonTipTitle = "ClaudeGuard"
        TrayIcon.BalloonTipText = text
        ' The balloon is requested for 5000 ms; every status and error message in this form is
        ' reported to the user through this one path.
        TrayIcon.ShowBalloonTip(5000)
    End Sub

    ' Запись в лог-файл
    Private Sub Log(msg As String)
        Try
            ' При первом запуске settings=null — пишем напрямую
            ' После загрузки настроек — только если LoggingEnabled
            If Settings IsNot Nothing AndAlso Not Settings.LoggingEnabled Then Return

            ' Ротируем лог при превышении 1 МБ
            If IO.File.Exists(LogPath) Then
                Dim fi = New IO.FileInfo(LogPath)
                ' Rotation keeps no history: once the file exceeds 1048576 bytes (1 MiB) it is
                ' deleted and the next line starts a new file.
                If fi.Length > 1048576 Then
                    IO.File.Delete(LogPath)
                End If
            End If
            Dim line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg
            ' Each call opens, appends and closes the file; Log is also called from the pipe
            ' server thread, and any I/O error is swallowed so logging can never break the caller.
            IO.File.AppendAllText(LogPath, line & Environment.NewLine)
        Catch
            ' ошибка записи лога — игнорируем
        End Try
    End Sub

    ' Загрузка настроек, автопоиск Claude, запуск таймера и охраны
    Private Async Sub Form1_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Settings must be loaded before the first Log call so the LoggingEnabled setting is
        ' respected from the first startup line onward.
        Settings = AppSettings.Load()
        isFirstRun = Settings.FirstRun

        Log("=== Старт ClaudeGuard ===")
        Log("Путь Claude: " & If(String.IsNullOrWhiteSpace(Settings.ClaudePath), "(пусто)", Settings.ClaudePath))
        Log("Режим: " & Settings.CheckMode.ToString() & " | Значение: " & If(Settings.CheckMode = CheckModeEnum.ByCountry, Settings.AllowedCountry, Settings.AllowedIP))

        ' Auto-search runs when: it is the first run; the path is empty; a shell:AppsFolder\ path
        ' has another backslash after the prefix (so it is not a bare app ID); or a plain file
        ' path does not exist.
        If Settings.FirstRun OrElse String.IsNullOrWhiteSpace(Settings.ClaudePath) OrElse (Settings.ClaudePath.StartsWith("shell:AppsFolder\") AndAlso Settings.ClaudePath.Substring("shell:AppsFolder\".Length).Contains("\")) OrElse (Not Settings.ClaudePath.StartsWith("shell:AppsFolder\") AndAlso Not IO.File.Exists(Settings.ClaudePath)) Then
            Log("Автопоиск Claude...")
            Dim foundId = AppSettings.FindClaudeAppId()
            If Not String.IsNullOrEmpty(foundId) Then
                ' Если это уже shell:AppsFolder\ или путь к файлу — сохраняем как есть, иначе добавляем префикс
                If foundId.StartsWith("shell:AppsFolder\") OrElse IO.File.Exists(foundId) Then
                    Settings.ClaudePath = foundId
                Else
                    ' A bare app ID is turned into a shell:AppsFolder\ path so
                    ' LaunchClaudeWithCheck can start it through explorer.exe.
                    Settings.ClaudePath = "shell:AppsFolder\" & foundId
                End If
                ' FirstRun is cleared and saved only when auto-search succeeds; otherwise it is
                ' cleared below whether the dialog is confirmed or cancelled.
                Settings.FirstRun = False
                Settings.Save()
                Log("Claude найден: " & Settings.ClaudePath)
            Else
                Log("Claude не найден автопоиском")
                ' Claude не найден — показываем настройки
                If ForceSettingsRequested OrElse Settings.FirstRun OrElse String.IsNullOrWhiteSpace(Settings.ClaudePath) Then
                    Using f As New SettingsForm(Settings)
                        If f.ShowDialog() = DialogResult.OK Then
                            Settings = f.CurrentSettings
                            Settings.FirstRun = False
                            Settings.Save()
                            Log("Настройки сохранены из формы")
                        Else
                            ' Пользователь отменил — НЕ выходим из приложения,
                            ' ClaudeGuard должен работать как трей-утилита даже без настроенного Claude
                            Log("Пользователь отменил настройки, продолжаем без Claude")
                            Settings.FirstRun = False
                            Settings.Save()
                        End If
                    End Using
                End If
            End If
        End If

        ' Принудительно открываем настройки
        If ForceSettingsRequested Then
            Log("Принудительное открытие настроек")
            Using f As New SettingsForm(Settings)
                If f.ShowDialog() = DialogResult.OK Then
                    Settings = f.CurrentSettings
                    Settings.FirstRun = False
                    Settings.Save()
                End If
            End Using
        End If

        If TimerStarted = False Then
            ' CheckInterval is in seconds and Interval in milliseconds, so 30 becomes 30000; a
            ' value of 0 or less would make the Interval setter throw.
            Timer1.Interval = Settings.CheckInterval * 1000
            Timer1.Start()
            TimerStarted = True
            Log("Таймер запущен (" & Settings.CheckInterval & " сек)")
        End If

        ' The pipe server starts only after settings are loaded, because a "launch" command runs
        ' LaunchClaudeWithCheck, which reads Settings.
        StartPipeServer()

        ' Запуск Claude с предварительной проверкой IP
        Log("Запуск LaunchClaudeWithCheck...")
        ' This startup launch performs its own IP check, separate from the timer, so Claude is not
        ' started under a disallowed IP or country.
        Await LaunchClaudeWithCheck()

        ' Показываем IP при старте
        Dim info = Await GetPublicIPInfo()
        If info IsNot Nothing Then
            ' The tray tooltip shows the current IP and country; it is refreshed on every timer
            ' tick that gets an answer.
            TrayIcon.Text = "ClaudeGuard | " & info.Ip & " (" & info.Country & ")"
        End If
        Log("Старт завершён")
    End Sub

    Private Async Sub MenuCurrentIP_Click(sender As Object, e As EventArgs) Handles MenuCurrentIP.Click
        Dim info = Await GetPublicIPInfo()
        If info Is Nothing Then
            ShowTrayNotification("Не удалось получить IP")
            Return
        End If
        ShowTrayNotification("IP: " & info.Ip & " | Страна: " & info.Country)
    End Sub

    Private Async Sub MenuSettings_Click(sender As Object, e As EventArgs) Handles MenuSettings.Click
        Dim changed = False
        Using f As New SettingsForm(Settings)
            If f.ShowDialog() = DialogResult.OK Then
                ' Settings is replaced by the dialog's CurrentSettings object, so later checks and
                ' the timer interval below use the edited values.
                Settings = f.CurrentSettings
                Settings.Save()
                changed = True
                ShowTrayNotification("Настройки сохранены")
                Timer1.Interval = Settings.CheckInterval * 1000
            End If
        End Using
        ' Если настройки сохранены и Claude не запущен — запустить сразу
        If changed AndAlso Not IsClaudeRunning() Then
            Log("Настройки сохранены, запускаем Claude...")
            Await LaunchClaudeWithCheck()
        End If
    End Sub

    Private Async Sub MenuLaunchClaude_Click(sender As Object, e As EventArgs) Handles MenuLaunchClaude.Click
        Log("Ручной запуск Claude из меню")
        Await LaunchClaudeWithCheck()
    End Sub

    Private Async Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Ticks keep firing while a request is in progress; this flag drops overlapping ticks
        ' rather than queueing them.
        If isChecking Then Return
        isChecking = True
        Try
            Dim info = Await GetPublicIPInfo()
            ' The already fetched info is passed in so CheckAndAct does not make a second HTTP
            ' request; Nothing is passed through as is, and CheckAndAct then fetches again itself.
            CheckAndAct(info)
            If info IsNot Nothing Then
                TrayIcon.Text = "ClaudeGuard | " & info.Ip & " (" & info.Country & ")"
            End If
            UpdateMenuVisibility()
        Finally
            ' Cleared in Finally so a failure during the check cannot leave every later tick
            ' skipping.
            isChecking = False
        End Try
    End Sub

    ' Получить IP и страну через ip-api.com
    Public Async Function GetPublicIPInfo() As Task(Of PublicIpInfo)
        Try
            ' A new HttpClient with a 5-second timeout is created per call; only the query (public
            ' IP) and countryCode fields are requested from ip-api.com.
            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(5)
                Dim response = Await client.GetAsync("http://ip-api.com/json/?fields=query,countryCode")
                response.EnsureSuccessStatusCode()

                Dim content = Await response.Content.ReadAsStringAsync()
                Dim ip = ExtractJsonValue(content, "query")
                Dim country = ExtractJsonValue(content, "countryCode")

                ' Country may still be empty here; only a missing IP counts as failure, and every
                ' failure returns Nothing rather than throwing.
                If String.IsNullOrEmpty(ip) Then
                    Log("GetPublicIPInfo: IP пустой в ответе")
                    Return Nothing
                End If

                Log("GetPublicIPInfo: IP=" & ip & " Страна=" & country)
                Return New PublicIpInfo With {.Ip = ip, .Country = country}
            End Using
        Catch ex As Exception
            Log("GetPublicIPInfo: ошибка: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' Проверить IP и страну, при необходимости закрыть Claude
    ' cachedInfo: если передан, не делать лишний HTTP-запрос к ip-api.com
    Public Async Sub CheckAndAct(Optional cachedInfo As PublicIpInfo = Nothing)
        Try
            Dim info As PublicIpInfo
            ' A non-Nothing cachedInfo skips the request; with Nothing the method fetches the IP
            ' itself.
            If cachedInfo IsNot Nothing Then
                info = cachedInfo
            Else
                info = Await GetPublicIPInfo()
            End If
            ' An unknown IP never counts as a violation: the check is skipped and Claude is left
            ' as it is.
            If info Is Nothing Then
                Log("CheckAndAct: IP не получен, пропускаем проверку")
                Return
            End If

            Dim blocked As Boolean = False
            If Settings.CheckMode = CheckModeEnum.ByCountry Then
                ' In country mode any mismatch blocks, including an empty country from the
                ' response; e.g. allowed DE and received FR gives blocked=True.
                blocked = (info.Country <> Settings.AllowedCountry)
                Log("CheckAndAct: страна=" & info.Country & " ожидалась=" & Settings.AllowedCountry & " blocked=" & blocked.ToString())
            ElseIf Settings.CheckMode = CheckModeEnum.ByIP Then
                ' In IP mode an empty AllowedIP never blocks; any other mode leaves blocked False.
                blocked = (Settings.AllowedIP <> "" AndAlso info.Ip <> Settings.AllowedIP)
                Log("CheckAndAct: IP=" & info.Ip & " ожидался=" & Settings.AllowedIP & " blocked=" & blocked.ToString())
            End If

            If Not blocked Then
                Log("CheckAndAct: всё ок, выход")
                ' Условия восстановлены — предложить запустить Claude
                If wasClosedByGuard AndAlso Not IsClaudeRunning() Then
                    ' The flag is cleared before asking, so the relaunch question appears only
                    ' once per guard closure even if the user answers No.
                    wasClosedByGuard = False
                    Dim answer = MessageBox.Show("Условия запуска Claude восстановлены. Запустить Claude?",
                                                  "ClaudeGuard", MessageBoxButtons.YesNo, MessageBoxIcon.Information)
                    If answer = DialogResult.Yes Then
                        Await LaunchClaudeWithCheck()
                    End If
                End If
                Return
            End If

            Log("CheckAndAct: нарушение, применяем действие: " & Settings.ActionOnViolation.ToString())

            ' A violation with Claude not running needs no action and shows nothing, so the user
            ' is not notified on every tick while Claude is closed.
            If Not IsClaudeRunning() Then
                Log("CheckAndAct: Claude не запущен, пропускаем")
                Return
            End If

            If Settings.ActionOnViolation = ActionEnum.ShowWarning Then
                Dim infoText As String
                If Settings.CheckMode = CheckModeEnum.ByCountry Then
                    infoText = "Страна: получена """ & info.Country & """, разрешена """ & Settings.AllowedCountry & """"
                Else
                    infoText = "IP: полученный """ & info.Ip & """, разрешён """ & Settings.AllowedIP & """"
                End If
                ' DefaultDesktopOnly shows the box on the default desktop even though the form is
                ' hidden; the buttons are read as Yes = close Claude, No = open settings, Cancel =
                ' do nothing.
                Dim dr = MessageBox.Show(
                    "ClaudeGuard — обнаружено нарушение" & vbCrLf & vbCrLf &
                    infoText & vbCrLf & vbCrLf &
                    "Claude работает без разрешённых условий." & vbCrLf & vbCrLf &
                    "Закрыть Claude сейчас?",
                    "ClaudeGuard — Внимание",
                    MessageBoxButtons.YesNoCancel,
                    MessageBoxIcon.Warning,
                    MessageBoxDefaultButton.Button1,
                    MessageBoxOptions.DefaultDesktopOnly)
                Log("CheckAndAct: ShowWarning диалог, результат=" & dr.ToString())
                If dr = DialogResult.Yes Then
                    ' Marked before killing so that once conditions are met again the relaunch
                    ' offer above appears.
                    wasClosedByGuard = True
                    ShowTrayNotification("Claude закрыт.")
                    Log("CheckAndAct: Claude закрыт пользователем")
                    KillAllClaudeProcesses()
                    UpdateMenuVisibility()
                ElseIf dr = DialogResult.No Then
                    Log("CheckAndAct: пользователь выбрал Настройки")
                    ' Открываем настройки
                    Using f As New SettingsForm(Settings)
                        If f.ShowDialog() = DialogResult.OK Then
                            Settings = f.CurrentSettings
                            Settings.Save()
                            ShowTrayNotification("Настройки сохранены")
                            Timer1.Interval = Settings.CheckInterval * 1000
                        End If
                    End Using
                End If
                ' Cancel - ничего не делаем
            Else
                ' Any action other than ShowWarning closes Claude immediately without asking.
                wasClosedByGuard = True
                ShowTrayNotification("Claude закрыт! Неправильный IP или страна.")
                Log("CheckAndAct: Claude закрыт охраной")
                KillAllClaudeProcesses()
                UpdateMenuVisibility()
            End If
        Catch ex As Exception
            Log("CheckAndAct: ошибка: " & ex.Message)
            ShowTrayNotification("Ошибка: " & ex.Message)
        End Try
    End Sub

    ' Запустить Claude с предварительной проверкой IP
    Private Async Function LaunchClaudeWithCheck() As Task
        ' With no configured path nothing is checked or started; auto-search and the settings
        ' dialog in Form1_Load are what fill this path.
        If String.IsNullOrWhiteSpace(Settings.ClaudePath) Then
            Log("LaunchClaudeWithCheck: путь пустой, пропускаем")
            Return
        End If

        Log("LaunchClaudeWithCheck: путь=" & Settings.ClaudePath)
        Log("LaunchClaudeWithCheck: режим=" & Settings.CheckMode.ToString())

        ' Получаем IP один раз перед проверкой (избегаем двойной HTTP-запрос)
        Dim info = Await GetPublicIPInfo()

        ' Если не получили IP — ждём и пробуем ещё раз
        If info Is Nothing Then
            ' One retry after 2 seconds, to ride out a network that is not ready yet, for example
            ' right after login.
            Log("LaunchClaudeWithCheck: первая попытка не удалась, ждём 2 сек...")
            Await Task.Delay(2000)
            info = Await GetPublicIPInfo()
        End If

        ' Показываем отладку в лейбле
        If info IsNot Nothing Then
            LblDebug.Text = "IP: " & info.Ip & " (" & info.Country & ") | Настройка: " & If(Settings.CheckMode = CheckModeEnum.ByCountry, Settings.AllowedCountry, Settings.AllowedIP)
        Else
            LblDebug.Text = "IP: не получен"
        End If

        ' Проверяем IP / Страну
        Dim allowed As Boolean = True
        ' If both attempts fail, allowed stays True and Claude is started without a check; the
        ' timer's CheckAndAct still checks later.
        If info IsNot Nothing Then
            If Settings.CheckMode = CheckModeEnum.ByCountry Then
                allowed = (info.Country = Settings.AllowedCountry)
                Log("LaunchClaudeWithCheck: сравнение страны: получено=""" & info.Country & """ ожидалось=""" & Settings.AllowedCountry & """ совпадает=" & allowed.ToString())
            ElseIf Settings.CheckMode = CheckModeEnum.ByIP Then
                ' In IP mode an empty AllowedIP allows any IP, matching the rule in CheckAndAct.
                allowed = (String.IsNullOrWhiteSpace(Settings.AllowedIP) OrElse info.Ip = Settings.AllowedIP)
                Log("LaunchClaudeWithCheck: сравнение IP: получено=""" & info.Ip & """ ожидалось=""" & Settings.AllowedIP & """ совпадает=" & allowed.ToString())
            End If

            ' A mismatch gets one more try after 3 seconds; if that request returns Nothing,
            ' allowed keeps the False from the first comparison.
            If Not allowed Then
                Log("LaunchClaudeWithCheck: не совпадает, ждём 3 сек и повторяем...")
                Await Task.Delay(3000)
                info = Await GetPublicIPInfo()
                If info IsNot Nothing Then
                    If Settings.CheckMode = CheckModeEnum.ByCountry Then
                        allowed = (info.Country = Settings.AllowedCountry)
                        Log("LaunchClaudeWithCheck: повтор — страна: получено=""" & info.Country & """ ожидалось=""" & Settings.AllowedCountry & """ совпадает=" & allowed.ToString())
                    ElseIf Settings.CheckMode = CheckModeEnum.ByIP Then
                        allowed = (String.IsNullOrWhiteSpace(Settings.AllowedIP) OrElse info.Ip = Settings.AllowedIP)
                        Log("LaunchClaudeWithCheck: повтор — IP: получено=""" & info.Ip & """ ожидалось=""" & Settings.AllowedIP & """ совпадает=" & allowed.ToString())
                    End If
                End If
            End If
        Else
            Log("LaunchClaudeWithCheck: IP не получен, разрешаем запуск")
        End If

        If Not allowed Then
            Log("LaunchClaudeWithCheck: доступ запрещён, Claude не запущен")
            Dim reason As String
            If Settings.CheckMode = CheckModeEnum.ByCountry Then
                reason = "Страна: получена """ & If(info IsNot Nothing, info.Country, "?") & """, в настройках """ & Settings.AllowedCountry & """"
            Else
                reason = "IP: полученный """ & If(info IsNot Nothing, info.Ip, "?") & """, в настройках """ & Settings.AllowedIP & """"
            End If
            ShowTrayNotification("Claude не запущен. " & reason)
            Log("LaunchClaudeWithCheck: " & reason)
            ' При первом запуске — открываем настройки
            If isFirstRun Then
                Log("LaunchClaudeWithCheck: первый запуск, открываем настройки")
                isFirstRun = False
                Using f As New SettingsForm(Settings)
                    If f.ShowDialog() = DialogResult.OK Then
                        Settings = f.CurrentSettings
                        Settings.FirstRun = False
                        Settings.Save()
                        Timer1.Interval = Settings.CheckInterval * 1000
                        Log("Настройки сохранены, повторная попытка запуска")
                        ' After saving, the whole check runs again with the new settings; a second
                        ' block there only shows the notification.
                        Await LaunchClaudeWithCheck()
                    Else
                        Settings.FirstRun = False
                        Settings.Save()
                    End If
                End Using
            End If
            Return
        End If

        ' Всё ок — запускаем Claude
        Log("LaunchClaudeWithCheck: запускаем Claude...")
        Try
            Dim cpath = Settings.ClaudePath.Trim()
            ' The prefix is matched case-insensitively and rebuilt in canonical form before being
            ' passed to explorer.exe, which opens the app by its ID.
            If cpath.StartsWith("shell:AppsFolder\", StringComparison.OrdinalIgnoreCase) Then
                Log("LaunchClaudeWithCheck: explorer.exe " & cpath)
                Process.Start("explorer.exe", "shell:AppsFolder\" & cpath.Substring("shell:AppsFolder\".Length))
            ElseIf IO.File.Exists(cpath) Then
                Log("LaunchClaudeWithCheck: Process.Start " & cpath)
                Process.Start(cpath)
            Else
                Log("LaunchClaudeWithCheck: fallback claude://")
                Process.Start("cmd.exe", "/c start claude://")
            End If
            ShowTrayNotification("Claude запущен.")
            ' A successful Process.Start clears the guard-closure flag, so CheckAndAct will not
            ' later offer a relaunch.
            wasClosedByGuard = False
            Log("LaunchClaudeWithCheck: Claude запущен успешно")
        Catch ex As Exception
            Log("LaunchClaudeWithCheck: ошибка: " & ex.Message)
            ' Предложить переконфигурировать путь при ошибке запуска
            Dim answer = MessageBox.Show("Ошибка запуска Claude: " & ex.Message & vbCrLf & vbCrLf &
                "Возможно, AppID устарел или путь неверен." & vbCrLf &
                "Перенастроить путь к Claude?", "Ошибка запуска",
                MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            ' On Yes the path can be corrected, but Claude is not restarted automatically; the
            ' notification tells the user to launch it by hand.
            If answer = DialogResult.Yes Then
                Using f As New SettingsForm(Settings)
                    If f.ShowDialog() = DialogResult.OK Then
                        Settings = f.CurrentSettings
                        Settings.Save()
                        ShowTrayNotification("Настройки сохранены. Попробуйте запустить Claude вручную.")
                        Timer1.Interval = Settings.CheckInterval * 1000
                    End If
                End Using
            Else
                ShowTrayNotification("Ошибка запуска Claude: " & ex.Message)
            End If
        End Try
    End Function

    ' Обработчик кнопки "Получить IP"
    Private Async Sub BtnGetIp_Click(sender As Object, e As EventArgs) Handles BtnGetIp.Click
        ' The button is disabled during the request so clicks cannot start overlapping requests;
        ' GetPublicIPInfo catches its own errors and returns Nothing, so the button is re-enabled
        ' below.
        BtnGetIp.Enabled = False
        LblStatus.Text = "Запрос..."
        LblStatus.ForeColor = Color.Gray

        Dim info = Await GetPublicIPInfo()

        If info Is Nothing Then
            LblStatus.Text = "Ошибка: не удалось получить данные"
            LblStatus.ForeColor = Color.Red
            LblIpValue.Text = "IP: —"
            LblCountryValue.Text = "Страна: —"
        Else
            LblStatus.Text = "Успешно"
            LblStatus.ForeColor = Color.Green
            LblIpValue.Text = "IP: " & info.Ip
            LblCountryValue.Text = "Страна: " & info.Country
        End If

        BtnGetIp.Enabled = True
    End Sub

    ' === IPC: Named Pipe сервер для команды запуска ===
    Private Sub StartPipeServer()
        ' The server loop runs on its own thread because WaitForConnection blocks; marking it as a
        ' background thread keeps it from holding the process open after Application.Exit.
        Dim serverThread As New System.Threading.Thread(Sub()
                                                             Do
                                                                 Try
                                                                     ' Allows one instance, inbound only; each connection
                                                                     ' gets a new stream that is disposed after a single
                                                                     ' read, and the loop then creates the next one.
                                                                     Using server As New NamedPipeServerStream(Form1.PipeName, PipeDirection.In, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous)
                                                                         server.WaitForConnection()
                                                                         Dim buf(63) As Byte
                                                                         ' A single Read of at most 64 bytes; only a message
                                                                         ' decoded as exactly "launch" in UTF-8 acts, and any
                                                                         ' other content is ignored.
                                                                         Dim bytesRead = server.Read(buf, 0, buf.Length)
                                                                         Dim msg = System.Text.Encoding.UTF8.GetString(buf, 0, bytesRead)
                                                                         If msg = "launch" Then
                                                                             Log("IPC: получена команда launch")
                                                                             ' LaunchClaudeWithCheck updates controls, reads
                                                                             ' Settings and shows dialogs, so it is marshaled to
                                                                             ' the UI thread instead of running on the pipe
                                                                             ' thread.
                                                                             Me.BeginInvoke(Async Sub()
                                                                                                Await LaunchClaudeWithCheck()
                                                                                            End Sub)
                                                                         End If
                                                                     End Using
                                                                 Catch ex As Exception
                                                                     Log("IPC pipe server ошибка: " & ex.Message)
                                                                     ' The 1-second pause after an error keeps a pipe
                                                                     ' that fails repeatedly from turning the loop into a
                                                                     ' busy retry that floods the log.
                                                                     System.Threading.Thread.Sleep(1000) ' Не спамить при ошибках
                                                                 End Try
                                                             Loop
                                                         End Sub) With {
            .IsBackground = True
        }
        serverThread.Start()
    End Sub
End Class
