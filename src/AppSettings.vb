Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The program's settings, kept as XML beside the program, and the search for an installed Claude.
''' </summary>
Public Class AppSettings
    Private Shared ReadOnly SettingsPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ClaudeGuard.settings.xml")

    Public Property FirstRun As Boolean
    ' Путь к exe или shell:AppsFolder\<AppID>
    Public Property ClaudePath As String = ""
    Public Property CheckMode As CheckModeEnum = CheckModeEnum.ByIP
    Public Property AllowedIP As String = ""
    ' Двухбуквенный код страны, как countryCode у ip-api.com
    Public Property AllowedCountry As String = ""
    ' Секунды между проверками
    Public Property CheckInterval As Integer = 60
    Public Property LoggingEnabled As Boolean
    Public Property ActionOnViolation As ActionEnum = ActionEnum.CloseClaude

    ' Сохранённые настройки; без файла (или с нечитаемым) — значения по умолчанию для первого запуска
    Public Shared Function Load() As AppSettings
        Try
            Using stream = File.OpenRead(SettingsPath)
                Return CType(New XmlSerializer(GetType(AppSettings)).Deserialize(stream), AppSettings)
            End Using
        Catch
            Return New AppSettings With {.FirstRun = True}
        End Try
    End Function

    Public Sub Save()
        Using stream = File.Create(SettingsPath)
            Call New XmlSerializer(GetType(AppSettings)).Serialize(stream, Me)
        End Using
    End Sub

    ' AppID из списка приложений меню «Пуск», иначе путь к установленному claude.exe; пусто, если ничего не найдено
    Public Shared Function FindClaudeAppId() As String
        Try
            Dim psi As New ProcessStartInfo("powershell.exe", "-NoProfile -Command ""(Get-StartApps | Where-Object { $_.Name -eq 'Claude' } | Select-Object -First 1).AppID""") With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True
            }
            Using p = Process.Start(psi)
                Dim appId = p.StandardOutput.ReadToEnd().Trim()
                p.WaitForExit()
                If appId <> "" Then Return appId
            End Using
        Catch
            ' Нет PowerShell — пропускаем
        End Try

        Dim exe = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "AnthropicClaude", "claude.exe")
        Return If(File.Exists(exe), exe, "")
    End Function
End Class
