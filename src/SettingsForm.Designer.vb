Partial Class SettingsForm
    Inherits System.Windows.Forms.Form

    ' Контролы
    Private WithEvents LblClaudePath As New Label()
    Private WithEvents TxtClaudePath As New TextBox()
    Private WithEvents LblCheckMode As New Label()
    Private WithEvents CmbCheckMode As New ComboBox()
    Private WithEvents LblAllowedIP As New Label()
    Private WithEvents TxtAllowedIP As New TextBox()
    Private WithEvents LblAllowedCountry As New Label()
    Private WithEvents TxtAllowedCountry As New TextBox()
    Private WithEvents LblCheckInterval As New Label()
    Private WithEvents NumCheckInterval As New NumericUpDown()
    Private WithEvents LblAction As New Label()
    Private WithEvents CmbAction As New ComboBox()
    Private WithEvents ChkLogging As New CheckBox()
    Private WithEvents BtnOK As New Button()
    Private WithEvents BtnCancel As New Button()

End Class
