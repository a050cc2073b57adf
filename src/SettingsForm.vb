''' <summary>
''' A fixed-size modal dialog that shows one AppSettings in its controls and, through
''' CurrentSettings, hands back the edited values as a new AppSettings. The constructor runs SetupUI
''' before filling the controls, because SetupUI adds the combo box items and sets the numeric range
''' that the assigned indexes and interval must fall within. OK and Cancel only set the dialog
''' result, so a caller reads CurrentSettings after ShowDialog returns OK.
''' </summary>
Public Class SettingsForm
    ''' <summary>
    ''' Carried over unchanged from the given settings, since no control edits it.
    ''' </summary>
    Private ReadOnly FirstRun As Boolean

    Public Sub New(settings As AppSettings)
        SetupUI()
        FirstRun = settings.FirstRun
        TxtClaudePath.Text = settings.ClaudePath
        ' The enum's numeric value is used directly as the item index, so the item order in
        ' SetupUI must follow the enum values; an index outside the items makes the assignment
        ' throw.
        CmbCheckMode.SelectedIndex = settings.CheckMode
        TxtAllowedIP.Text = settings.AllowedIP
        TxtAllowedCountry.Text = settings.AllowedCountry
        ' A saved interval outside 1 to Integer.MaxValue \ 1000, such as 0, makes this assignment
        ' throw.
        NumCheckInterval.Value = settings.CheckInterval
        CmbAction.SelectedIndex = settings.ActionOnViolation
        ChkLogging.Checked = settings.LoggingEnabled
    End Sub

    ' Новые настройки из значений диалога; переданные не меняются
    Public ReadOnly Property CurrentSettings As AppSettings
        Get
            ' Text fields are trimmed, and each combo box index is cast back to its enum, the
            ' reverse of the constructor.
            Return New AppSettings With {
                .FirstRun = FirstRun,
                .ClaudePath = TxtClaudePath.Text.Trim(),
                .CheckMode = CType(CmbCheckMode.SelectedIndex, CheckModeEnum),
                .AllowedIP = TxtAllowedIP.Text.Trim(),
                .AllowedCountry = TxtAllowedCountry.Text.Trim(),
                .CheckInterval = CInt(NumCheckInterval.Value),
                .ActionOnViolation = CType(CmbAction.SelectedIndex, ActionEnum),
                .LoggingEnabled = ChkLogging.Checked
            }
        End Get
    End Property

    ' Настраиваем контролы программно
    Private Sub SetupUI()
        Me.Text = "ClaudeGuard - Настройки"
        Me.Size = New Size(460, 330)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' The six rows share one layout: the label sits 3 pixels lower than its field so their
        ' text lines up, and each row is 32 pixels below the last. After the loop y is 15 + 6 × 32
        ' = 207, so the checkbox goes at 210 and the buttons at 247.
        Dim y = 15
        Dim rows As Control()() = {New Control() {LblClaudePath, TxtClaudePath}, New Control() {LblCheckMode, CmbCheckMode},
                                   New Control() {LblAllowedIP, TxtAllowedIP}, New Control() {LblAllowedCountry, TxtAllowedCountry},
                                   New Control() {LblCheckInterval, NumCheckInterval}, New Control() {LblAction, CmbAction}}
        For Each row In rows
            row(0).Location = New Point(15, y + 3)
            row(0).AutoSize = True
            row(1).Location = New Point(170, y)
            row(1).Width = 260
            Me.Controls.AddRange(row)
            y += 32
        Next

        LblClaudePath.Text = "Путь к Claude:"
        LblCheckMode.Text = "Режим проверки:"
        CmbCheckMode.DropDownStyle = ComboBoxStyle.DropDownList
        CmbCheckMode.Items.AddRange({"По IP", "По стране"})
        LblAllowedIP.Text = "Разрешённый IP:"
        LblAllowedCountry.Text = "Разрешённая страна:"
        LblCheckInterval.Text = "Интервал проверки, сек:"
        NumCheckInterval.Minimum = 1
        ' Integer.MaxValue \ 1000 = 2147483 seconds, so the interval in milliseconds (seconds ×
        ' 1000) still fits in an Integer.
        NumCheckInterval.Maximum = Integer.MaxValue \ 1000
        LblAction.Text = "При нарушении:"
        CmbAction.DropDownStyle = ComboBoxStyle.DropDownList
        CmbAction.Items.AddRange({"Закрыть Claude", "Показать предупреждение"})

        ChkLogging.Text = "Вести лог"
        ChkLogging.Location = New Point(15, y + 3)
        ChkLogging.AutoSize = True

        BtnOK.Text = "OK"
        ' A button's DialogResult closes a modal dialog with that result without any click
        ' handler.
        BtnOK.DialogResult = DialogResult.OK
        BtnOK.Location = New Point(250, y + 40)
        BtnCancel.Text = "Отмена"
        BtnCancel.DialogResult = DialogResult.Cancel
        BtnCancel.Location = New Point(345, y + 40)

        Me.Controls.Add(ChkLogging)
        Me.Controls.Add(BtnOK)
        Me.Controls.Add(BtnCancel)
        ' Enter acts as OK and Esc as Cancel.
        Me.AcceptButton = BtnOK
        Me.CancelButton = BtnCancel
    End Sub
End Class
