' Reports an exception by logging it, then mailing its type, message, inner message and stack
' trace over SMTP with SSL on port 587. The password is read from app settings.
Imports System.Net.Mail
Public Class ExceptionHandler
    Sub New(ByVal exToProcess As Exception)
        Log.Error("Error", exToProcess)
        ' A failed send is only logged and never rethrown, so callers in catch blocks carry on.
        Try
            Dim mailClient As New SmtpClient()
            Dim message As New MailMessage()
            With message
                .Subject = "ERR-" & My.Settings.Username & "," & My.Settings.Location & " " & exToProcess.GetType().ToString()
                ' The inner message part is empty when there is no inner exception.
                .Body = exToProcess.Message & "-" & If(exToProcess.InnerException IsNot Nothing, exToProcess.InnerException.Message, "") & vbNewLine & exToProcess.StackTrace
                .To.Add("error-reports@mailhost.example")
                .From = New MailAddress("error-reports@mailhost.example")
            End With
            With mailClient
                .EnableSsl = True
                .Port = 587
                .Host = "smtp.gmail.com"
                .Credentials = New System.Net.NetworkCredential("error-reports@mailhost.example", System.Configuration.ConfigurationManager.AppSettings("ErrorReportPassword"))
                .Send(message)
            End With
        Catch ex As Exception
            Log.Error("Attempt to send exception failed", ex)
        End Try

    End Sub


End Class
