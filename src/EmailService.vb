' Sends HTML alert and test emails over SMTP, reading the host, port, SSL flag, credentials,
' sender and recipients from application settings. SendAlert is the path the alert checks use: it
' does nothing when the host or recipients are unset, and it swallows every send error.
' TestConnection sets up the client the same way but reports the outcome as a status string. Both
' hand the markup to private builders that return a complete HTML page with inline styles, so each
' message is marked as HTML before sending.
Imports System.Net.Mail

Public Class EmailService

    ''' <summary>
    ''' Severity drives both the uppercased subject tag and the header colour in the body; details
    ''' is optional and is left out of the body when blank.
    ''' </summary>
    Public Shared Sub SendAlert(clusterName As String, alertType As String, message As String,
                                severity As String, Optional details As String = "")
        Try
            ' A missing host or recipient list means email is not configured, so the call returns
            ' before building anything.
            If String.IsNullOrWhiteSpace(My.Settings.SmtpHost) Then Return
            If String.IsNullOrWhiteSpace(My.Settings.EmailRecipients) Then Return

            Dim subject = $"[{severity.ToUpper()}] Hyper-V This! — {alertType} on {clusterName}"
            Dim body = BuildEmailBody(clusterName, alertType, message, severity, details)

            Using smtp As New SmtpClient(My.Settings.SmtpHost, My.Settings.SmtpPort)
                smtp.EnableSsl = My.Settings.SmtpUseSsl
                ' SmtpClient.Timeout is in milliseconds, so a synchronous send blocks for at most
                ' 15 seconds before it throws into the silent catch.
                smtp.Timeout = 15000
                ' Credentials are attached only when a user name is set; otherwise the client
                ' sends without explicit credentials.
                If Not String.IsNullOrWhiteSpace(My.Settings.SmtpUser) Then
                    smtp.Credentials = New Net.NetworkCredential(My.Settings.SmtpUser,
                                                                  My.Settings.SmtpPassword)
                End If

                Using msg As New MailMessage()
                    msg.From = New MailAddress(My.Settings.SmtpFrom)
                    ' Recipients may be separated by semicolons or commas; for example a value of
                    ' "one; ,two" yields "one" and "two" once empty entries are dropped and each
                    ' piece is trimmed.
                    For Each r In My.Settings.EmailRecipients.Split({";"c, ","c},
                                                                      StringSplitOptions.RemoveEmptyEntries)
                        Dim addr = r.Trim()
                        ' Trimming can turn an all-space piece into an empty string, so the piece
                        ' is checked again before it is added.
                        If Not String.IsNullOrEmpty(addr) Then msg.To.Add(addr)
                    Next
                    msg.Subject = subject
                    msg.Body = body
                    msg.IsBodyHtml = True
                    smtp.Send(msg)
                End Using
            End Using
        Catch ex As Exception
            ' Email failure is silent — must never crash the polling engine
        End Try
    End Sub

    ''' <summary>
    ''' Returns a readable result instead of throwing, so a settings screen can show the text
    ''' directly; any exception comes back as its message with an error prefix.
    ''' </summary>
    Public Shared Function TestConnection() As String
        Try
            If String.IsNullOrWhiteSpace(My.Settings.SmtpHost) Then Return "SMTP host is not configured."
            If String.IsNullOrWhiteSpace(My.Settings.EmailRecipients) Then Return "No email recipients configured."

            Using smtp As New SmtpClient(My.Settings.SmtpHost, My.Settings.SmtpPort)
                smtp.EnableSsl = My.Settings.SmtpUseSsl
                ' The 10 second timeout keeps an interactive test shorter than the 15 seconds
                ' allowed for a real alert send.
                smtp.Timeout = 10000
                If Not String.IsNullOrWhiteSpace(My.Settings.SmtpUser) Then
                    smtp.Credentials = New Net.NetworkCredential(My.Settings.SmtpUser,
                                                                  My.Settings.SmtpPassword)
                End If
                Using msg As New MailMessage()
                    msg.From = New MailAddress(My.Settings.SmtpFrom)
                    ' Only the first listed recipient receives the test. If the setting holds
                    ' nothing but separators, the split array is empty, indexing it throws, and
                    ' the catch returns that error message.
                    Dim firstRecipient = My.Settings.EmailRecipients.Split({";"c, ","c},
                                            StringSplitOptions.RemoveEmptyEntries)(0).Trim()
                    msg.To.Add(firstRecipient)
                    msg.Subject = "[Hyper-V This!] Test Email"
                    msg.Body = BuildTestEmailBody()
                    msg.IsBodyHtml = True
                    smtp.Send(msg)
                End Using
            End Using
            Return "✔ Test email sent successfully!"
        Catch ex As Exception
            Return "✘ Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds one HTML document with inline styles: a coloured header showing the severity, then a
    ''' table of cluster, alert type, message, optional details and send time.
    ''' </summary>
    Private Shared Function BuildEmailBody(clusterName As String, alertType As String,
                                           message As String, severity As String,
                                           details As String) As String
        ' The severity check ignores case through ToUpper: "critical" gives red, "Warning" gives
        ' orange, and any other value, such as "Info", falls through to blue.
        Dim color = If(severity.ToUpper() = "CRITICAL", "#C0392B",
                   If(severity.ToUpper() = "WARNING", "#E67E22", "#2980B9"))
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("<html><body style='font-family:Segoe UI,Arial,sans-serif;background:#f4f4f4;padding:20px'>")
        sb.AppendLine("<div style='max-width:620px;margin:auto;background:white;border-radius:8px;overflow:hidden;box-shadow:0 2px 8px rgba(0,0,0,.15)'>")
        sb.AppendLine($"<div style='background:{color};padding:20px 30px'>")
        sb.AppendLine("<h2 style='color:white;margin:0'>Hyper-V This! Alert</h2>")
        sb.AppendLine($"<p style='color:rgba(255,255,255,.85);margin:5px 0 0'>Severity: <strong>{severity.ToUpper()}</strong></p>")
        sb.AppendLine("</div>")
        sb.AppendLine("<div style='padding:30px'>")
        sb.AppendLine("<table style='width:100%;border-collapse:collapse'>")
        sb.AppendLine($"<tr><td style='padding:8px 0;color:#666;width:140px;vertical-align:top'>Cluster:</td><td style='font-weight:bold'>{clusterName}</td></tr>")
        sb.AppendLine($"<tr><td style='padding:8px 0;color:#666;vertical-align:top'>Alert Type:</td><td>{alertType}</td></tr>")
        sb.AppendLine($"<tr><td style='padding:8px 0;color:#666;vertical-align:top'>Message:</td><td>{message}</td></tr>")
        If Not String.IsNullOrWhiteSpace(details) Then
            ' pre-line makes the line breaks that callers embed in details with vbCrLf display as
            ' separate lines.
            sb.AppendLine($"<tr><td style='padding:8px 0;color:#666;vertical-align:top'>Details:</td><td style='white-space:pre-line'>{details}</td></tr>")
        End If
        ' The timestamp is the local clock at the moment the body is built, not the time of the
        ' triggering event.
        sb.AppendLine($"<tr><td style='padding:8px 0;color:#666;vertical-align:top'>Time:</td><td>{DateTime.Now:yyyy-MM-dd HH:mm:ss}</td></tr>")
        sb.AppendLine("</table>")
        sb.AppendLine("<hr style='border:none;border-top:1px solid #eee;margin:20px 0'>")
        sb.AppendLine("<p style='color:#aaa;font-size:12px;margin:0'>Sent by Hyper-V This! — vendor.example</p>")
        sb.AppendLine("</div></div></body></html>")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Fixed body used only by TestConnection; the local send time is its only variable part.
    ''' </summary>
    Private Shared Function BuildTestEmailBody() As String
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("<html><body style='font-family:Segoe UI,Arial,sans-serif;background:#f4f4f4;padding:20px'>")
        sb.AppendLine("<div style='max-width:620px;margin:auto;background:white;border-radius:8px;overflow:hidden;box-shadow:0 2px 8px rgba(0,0,0,.15)'>")
        sb.AppendLine("<div style='background:#00D4FF;padding:20px 30px'>")
        sb.AppendLine("<h2 style='color:white;margin:0'>Hyper-V This! — Test Email</h2>")
        sb.AppendLine("</div><div style='padding:30px'>")
        sb.AppendLine("<p>Your SMTP configuration is working correctly.</p>")
        sb.AppendLine($"<p style='color:#666;font-size:13px'>Sent: {DateTime.Now:yyyy-MM-dd HH:mm:ss}</p>")
        sb.AppendLine("</div></div></body></html>")
        Return sb.ToString()
    End Function

End Class
