Imports System.IO
Imports Calbelia
Imports Xunit

''' <summary>
''' The setup window's settings: saved under LocalApplicationData, and a failed save reported.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SaveTellsWhetherTheSettingsReachedTheDisk()
        Dim appData As String = Environment.GetEnvironmentVariable("XDG_DATA_HOME")
        Dim folder As String = Path.Combine(Path.GetTempPath(), "calbelia-settings")
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)
        Try
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(folder, "appdata"))
            CalbeliaSettings.SmtpServer = "smtp.test"
            Assert.True(CalbeliaSettings.Save())
            ' The file where Save and Load put it, whatever the path separator of the system.
            Dim config As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\Calbelia" & "\user.config"
            Assert.Contains("<SmtpServer>smtp.test</SmtpServer>", File.ReadAllText(config))
            File.WriteAllText(Path.Combine(folder, "file"), "")
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(folder, "file", "appdata"))
            Assert.False(CalbeliaSettings.Save())
        Finally
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", appData)
        End Try
    End Sub

End Class
