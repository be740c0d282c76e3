Imports System.IO

''' <summary>
''' Fetches the update package beside the exe and hands over to FootfallUpdater.exe, which closes this
''' process, extracts the package and starts the counter again.
''' </summary>
Public Class Updater
    Public Sub UpdateProgram()
        Dim exePath As String = Reflection.Assembly.GetExecutingAssembly().Location
        Dim folder As String = Path.GetDirectoryName(exePath)
        Using client As New Net.WebClient
            client.DownloadFile(My.Settings.UpdateURL, Path.Combine(folder, "footfallupdate.zip"))
        End Using
        Process.Start(Path.Combine(folder, "FootfallUpdater.exe"),
                      "-p " & Process.GetCurrentProcess().Id & " -z footfallupdate.zip -e """ & Path.GetFileName(exePath) & """")
    End Sub
End Class
