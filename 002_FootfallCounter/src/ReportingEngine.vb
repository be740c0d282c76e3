' Sends a daily email report on a one-second timer. The constructor attaches the tick handler, and
' StartTimer must then be called to begin checking. Each tick reads the report settings and calls
' SendReportNow when a report is due. SendReportNow builds the recipient list, takes the subject
' from the location name in the database, sends through SMTP and stores the send time. The
' isCurrentlySending flag, shared by both methods, makes a tick return at once while a send is in
' progress.
Option Strict On
Option Explicit On
Imports System.Net.Mail
Imports System.Windows

Public Class ReportingEngine
    ''' <summary>
    ''' A Timers.Timer raises Elapsed on a thread-pool thread, so a tick can arrive while the
    ''' previous one is still running.
    ''' </summary>
    Dim tmr As New Timers.Timer
    Private isCurrentlySending As Boolean = False
    Public Sub StartTimer()
        ' Interval is in milliseconds, and a call while the timer is already running leaves it
        ' running.
        tmr.Interval = 1000
        If tmr.Enabled = False Then tmr.Start()
    End Sub

    Public Sub New()
        AddHandler tmr.Elapsed, AddressOf tmr_Elapsed
    End Sub

    Public Sub SendReportNow(ByVal DateToSend As Date, Optional ByVal MarkAsSent As Boolean = True)
        isCurrentlySending = True
        Try
            Dim msg As New MailMessage

            msg.From = New MailAddress(My.Settings.SMTPSenderEmail)
            Dim EmailArray = My.Settings.EmailAddressList.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To EmailArray.Count - 1
                msg.To.Add(New MailAddress(EmailArray(i)))
            Next
            
            Using db As New TorbeVioEntities(My.Application.TorbeVioConnString)
                Dim CurLoc = (From tbl In db.ru_Customers_Location Where tbl.LocationID = My.Settings.Location).FirstOrDefault
                msg.Subject = "Your Daily Statistics - " & CurLoc.LocationName
                msg.Body = "Entries on " & DateToSend.Date & ": " & get_EntryCount(DateToSend) & " entries."
            End Using

            Dim SMTPClient As New SmtpClient(My.Settings.SMTPServer, CInt(My.Settings.SMTPPort))
            ' Credentials are set only when a username setting exists.
            If IsNothing(My.Settings.SMTPUsername) = False Then SMTPClient.Credentials = New System.Net.NetworkCredential(My.Settings.SMTPUsername, My.Settings.SMTPPassword)
            If My.Settings.SMTPSSL = True Then SMTPClient.EnableSsl = True
            SMTPClient.Send(msg)
            msg.Dispose()
            ' Storing the send time is what stops the tick handler from sending again on the same
            ' day.
            My.Settings.LastReportSent = Now
            My.Settings.Save()
        Catch ex As Exception
            Logger.Log.Error("Error sending email.", ex)
            ' After a failure the timer stays stopped until StartTimer is called again.
            tmr.Stop()
            MessageBox.Show("Error Sending Report. Please check your report settings.", "Mail Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        isCurrentlySending = False
    End Sub

    Private Sub tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        If isCurrentlySending = True Then Exit Sub
        isCurrentlySending = True
        If My.Settings.isSendingReport = True Then
            ' This is true when the last send was before midnight today; a send at 22:00 yesterday
            ' is earlier than 00:00 today.
            If DateTime.Compare(My.Settings.LastReportSent, Now.Date) < 0 Then
                ' From the set hour on: a 22:00 setting first sends at 22:00.
                If Now.Hour >= My.Settings.ReportSendTime.Hour Then
                    SendReportNow(Now, True)
                End If
            End If
            ' For example, with a last send on Monday at 20:00 and the time now Wednesday at
            ' 09:00, that is 37 hours, so yesterday's report is sent.
            If DateDiff(DateInterval.Hour, My.Settings.LastReportSent, Now) > 25 Then
                'Last email was more than a day ago so catch up!
                SendReportNow(DateAdd(DateInterval.Day, -1, Now), True)
            End If
        End If
        isCurrentlySending = False
    End Sub
End Class
