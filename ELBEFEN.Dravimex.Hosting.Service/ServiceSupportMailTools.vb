' Sends support alerts by email using settings that ConfigManager loads into the attributed
' private fields. Every alert is first written to the host service log as a warning, and mail is
' sent only if recipients are configured. The SMTP server, port, SSL flag, credentials and sender
' are applied only when set. No failure escapes the method; each one is written to the log
' instead.
Imports ELBEFEN.Dravimex.Logging
Imports ELBEFEN.Dravimex.Config

<ConfigModule("Host Service", sortOrder:=10)> _
<ConfigObject("Support Mail")> _
Friend Module ServiceSupportMailTools


    <ConfigProperty("Email Recipients", Description:="The email recipients who will receive email alerts pertaining to service errors and warnings.")> _
    Private _supportEmail As String = Nothing
    <ConfigProperty("Email Server", Description:="The SMTP server in which to connect for outgoing email messages.")> _
    Private _emailServer As String = Nothing
    <ConfigProperty("Email Server Port", DefaultValue:=25)> _
    Private _emailServerPort As Integer = 25
    <ConfigProperty("Email User Name")> _
    Private _emailServerUserName As String = Nothing
    <Password("Email Password")> _
    Private _emailServerPassword As String = Nothing
    <ConfigProperty("Email SSL")> _
    Private _emailServerSsl As Boolean = False
    <ConfigProperty("Email From", Description:="The From address of the outgoing email messages.")> _
    Private _emailFrom As String = Nothing

    Private ReadOnly _logCategory As Category = Category.Create("Support Email")

    ''' <summary>
    ''' A module's Sub New is its shared constructor, so the configuration is loaded once, before
    ''' the first call to SendSupportMail.
    ''' </summary>
    Sub New()
        ConfigManager.LoadConfig(GetType(ServiceSupportMailTools))
    End Sub

    Friend Sub SendSupportMail(ByVal subject As String, _
                                                ByVal message As String, _
                                                ByVal highPriority As Boolean)
        Try

            ' The alert is logged before the recipient check, so it is recorded even when no mail
            ' is sent.
            HostServiceLog.Instance.Write(LogEntryTypes.Log_Warning, _logCategory, subject, DataItem.Empty, message)

            If String.IsNullOrEmpty(_supportEmail) Then Exit Sub
            Using supportMail As New System.Net.Mail.MailMessage
                ' Recipients may be separated by commas or semicolons, and blank entries are
                ' skipped; for example, "a@x; ;b@y" yields two recipients.
                For Each to1 As String In _supportEmail.Split(","c, ";"c)
                    If String.IsNullOrEmpty(to1.Trim) Then Continue For
                    supportMail.To.Add(to1.Trim)
                Next
                supportMail.Subject = subject
                supportMail.Body = message
                If highPriority Then
                    supportMail.Priority = System.Net.Mail.MailPriority.High
                End If
                Using client As New System.Net.Mail.SmtpClient
                    ' The port is applied only together with a configured server; otherwise the
                    ' SmtpClient keeps its default host and port.
                    If Not String.IsNullOrEmpty(_emailServer) Then
                        client.Host = _emailServer
                        client.Port = _emailServerPort
                    End If
                    If _emailServerSsl Then
                        client.EnableSsl = True
                    End If
                    If Not String.IsNullOrEmpty(_emailServerUserName) Then
                        client.Credentials = New System.Net.NetworkCredential(_emailServerUserName, _emailServerPassword)
                        ' The user name is tried as the sender only when no From address is
                        ' configured; an explicit From below overrides it.
                        If String.IsNullOrEmpty(_emailFrom) Then
                            Try
                                supportMail.From = New System.Net.Mail.MailAddress(_emailServerUserName)
                            Catch
                                'ignore bad usernames
                            End Try
                        End If
                    End If
                    If Not String.IsNullOrEmpty(_emailFrom) Then
                        Try
                            supportMail.From = New System.Net.Mail.MailAddress(_emailFrom)
                        Catch fromEx As Exception
                            HostServiceLog.Instance.Write("Invalid Email From address for support email", fromEx)
                        End Try
                    End If
                    client.Send(supportMail)
                End Using
            End Using
        Catch ex As Exception

            ' Send and configuration errors are logged and swallowed, so callers such as the start
            ' retry loop continue unaffected.
            HostServiceLog.Instance.Write("Error sending support email", ex)
        End Try
    End Sub

End Module
