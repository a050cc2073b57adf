Partial Class Form1
    Inherits System.Windows.Forms.Form

    ' Контролы
    Private WithEvents BtnGetIp As New Button()
    Private WithEvents LblResult As New Label()
    Private WithEvents LblIpValue As New Label()
    Private WithEvents LblCountryValue As New Label()
    Private WithEvents LblStatus As New Label()
    Private WithEvents LblDebug As New Label()

    Private WithEvents TrayIcon As New NotifyIcon()
    Private WithEvents Timer1 As New System.Windows.Forms.Timer()
    Private WithEvents TrayMenu As New ContextMenuStrip()
    Private WithEvents MenuCurrentIP As New ToolStripMenuItem("Текущий IP")
    Private WithEvents MenuSettings As New ToolStripMenuItem("Настройки")
    Private WithEvents MenuDebug As New ToolStripMenuItem("Показать лог")
    Private WithEvents MenuLaunchClaude As New ToolStripMenuItem("Запустить Claude")
    Private WithEvents MenuCloseClaude As New ToolStripMenuItem("Закрыть Claude")
    Private WithEvents MenuExit As New ToolStripMenuItem("Выход")

End Class
