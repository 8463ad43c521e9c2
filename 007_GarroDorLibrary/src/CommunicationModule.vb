Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports System.IO
Imports System.Security
Imports System.Threading
Imports SiMon_Classes
Imports SiMon_Classes.PortingFromFramework

''' <summary>
''' Offers e-mail and SMS sending to the host; both paths log failures through the shared logging
''' helpers and do not rethrow to the caller.
''' </summary>
Public Class CommunicationModule
    Inherits SiMonModuleBase

    ''' <summary>
    ''' Fixes the module identity and the system name on every instance; the cache instance passed
    ''' in is handed to the base class, which exposes it as HostCacheInstance.
    ''' </summary>
    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
        Me.ModuleID = SiMonModuleID.Communication
        Me.SystemName = "[Calc]"
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID
    Public Overrides Property SystemName As String

    ''' <summary>
    ''' LoadModuleAsync runs this on a thread-pool thread.
    ''' </summary>
    Private Sub CopiedLoad()

    End Sub
    ''' <summary>
    ''' UnloadModuleAsync runs this on a thread-pool thread.
    ''' </summary>
    Private Sub CopiedUnLoad()

    End Sub

    ''' <summary>
    ''' Sends one message to every valid address in the semicolon-separated _to list. Built-in
    ''' server settings are used unless the cache holds a complete mail configuration. Any exception
    ''' is logged and not rethrown. Callers cannot tell whether the mail went out except through the
    ''' log.
    ''' </summary>
    Public Sub sendMail(_bodyText As String, _to As String, Optional _subject As String = "Meldung xNet SiMon", Optional _attachments As List(Of String) = Nothing)
        Try
            Dim myCache = HostCacheInstance
            LogInfo("[Notification] start SendMail")
            Dim _from As String : Dim _mailuser As String, _mailpw As SecureString
            Dim _mailhost As String, MailUseSSL As Boolean, _mailport As Integer
            ' A null or empty recipient list returns before anything is logged about silent mode
            ' or sent.
            If IsNothing(_to) Then Exit Sub
            If _to = "" Then Exit Sub
            ' In silent mode nothing is sent; the recipient, subject and body go to the info log
            ' instead.
            If HostSettings.SilentMode Then
                LogInfo("[Notification] SendMail exit due to silent mode")
                Dim msg = ""
                If _attachments IsNot Nothing Then
                    If _attachments.Count > 0 Then
                        msg = $"{Environment.NewLine}Attachments: "
                        For Each _attachment In _attachments
                            msg &= $"{Environment.NewLine}{Convert.ToChar(9)}{_attachment}"
                        Next
                    End If
                End If
                LogInfo($"[Notification] MailInfo: To: {_to}{Environment.NewLine}Subject: {_subject}{Environment.NewLine}Body: {_bodyText}")
                Exit Sub
            End If
            ' These defaults stay in effect unless every cache field checked below is usable.
            _from = "notification@mailer.example" ' from mail address
            _mailuser = "notification@mailer.example"
            _mailpw = New System.Net.NetworkCredential("", "<SMTP_PASSWORD>").SecurePassword
            _mailhost = "smtp.strato.de"    ' smtp host
            _mailport = 587                   ' smtp port
            MailUseSSL = True

            Dim _MailDisplayName As String = "SiMon Meldung"    ' display name
            Dim SmtpClient As New SmtpClient

            ' The cached settings replace the defaults only when mailbox, host, port, user and SSL
            ' flag are all non-empty. The password may be empty only when email_ssl is "0". For
            ' example, email_ssl "1" with an empty email_pass keeps the built-in defaults.
            If Not String.IsNullOrEmpty(myCache.email_box) AndAlso
                Not String.IsNullOrEmpty(myCache.email_host) AndAlso
                (Not String.IsNullOrEmpty(myCache.email_pass) Or myCache.email_ssl = "0") AndAlso
                Not String.IsNullOrEmpty(myCache.email_port) AndAlso
                Not String.IsNullOrEmpty(myCache.email_user) AndAlso
                Not String.IsNullOrEmpty(myCache.email_ssl) Then
                _mailhost = myCache.email_host
                ' A non-numeric cached port makes Convert.ToInt32 throw, so the outer catch logs
                ' it and no mail is sent.
                _mailport = Convert.ToInt32(myCache.email_port)
                _mailpw = New System.Net.NetworkCredential("", BasicSiMonCrypt.DecryptWithParameters(myCache.email_pass, myCache.xNetDB.FullInitInfo.CryptPW, Nothing)).SecurePassword
                _mailuser = myCache.email_user
                _from = myCache.email_box
                _MailDisplayName = myCache.email_box
                ' Only the exact string "1" enables SSL; "0" or any other value turns it off.
                MailUseSSL = myCache.email_ssl = "1"
            End If
            SmtpClient.Host = _mailhost
            SmtpClient.Port = _mailport
            SmtpClient.EnableSsl = MailUseSSL
            SmtpClient.Credentials = New System.Net.NetworkCredential(_mailuser, _mailpw)

            Dim mail As New MailMessage With {
                .From = New MailAddress(_from, _MailDisplayName),
                .Subject = _subject,
                .Body = _bodyText}
            ' Invalid entries are skipped silently, and are logged only in debugger builds. If no
            ' entry is valid, the recipient list stays empty and the failed send is logged by the
            ' inner catch.
            Dim emailAddresses = _to.Split(";"c)
            For Each emailAddress In emailAddresses
                If IsValidEmailAddress(emailAddress) Then mail.To.Add(emailAddress) Else If HostSettings.DebuggerVersion Then LogInfo($"[Notification] SendMail {emailAddress} is no valid e-mail address")
            Next
            If _attachments IsNot Nothing Then
                Try
                    ' Each entry is a file path attached as application/octet-stream. If one
                    ' cannot be opened, the message and client are disposed and the exception is
                    ' rethrown to the outer catch, so nothing is sent.
                    For Each _attachment In _attachments
                        Dim attachment = New System.Net.Mail.Attachment(_attachment, System.Net.Mime.MediaTypeNames.Application.Octet)
                        mail.Attachments.Add(attachment)
                    Next
                Catch
                    mail.Dispose()
                    SmtpClient.Dispose()
                    Throw
                End Try
            End If

            ' Send errors are logged here rather than rethrown. The Finally disposes every
            ' attachment, which releases the files, and then the client, whether or not the send
            ' succeeded.
            Try
                SmtpClient.Send(mail)
                LogInfo($"[Notification] SendMail SendSuccessful {_to}")
            Catch exc As Exception
                LogError(exc)
                LogInfo("[Notification] SendMail not sent:" & exc.Message)
            Finally
                If mail IsNot Nothing AndAlso mail.Attachments IsNot Nothing Then
                    For Each att In mail.Attachments
                        att.Dispose()
                    Next
                End If
                SmtpClient.Dispose()
            End Try
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Private Function IsValidEmailAddress(mail As String) As Boolean
        Try
            If String.IsNullOrWhiteSpace(mail) OrElse String.IsNullOrEmpty(mail) Then
                Return False
            Else
                Dim pattern As String = "^[A-Za-z0-9._%+-]+@[A-Za-z0-9.-]+\.[A-Za-z]{2,}$"

                Return Regex.IsMatch(mail.Trim.ToUpper, pattern)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Builds an XML job containing the credentials, the message, an optional sender and one sms
    ''' element per recipient, and posts it with DoSMSPost. Every user-supplied value is
    ''' XML-escaped. Silent mode returns without logging, and a null recipient string ends in the
    ''' catch.
    ''' </summary>
    Public Sub SendSMS(empfaenger As String, msg As String, sender As String, sName As String)
        Try
            If HostSettings.SilentMode Then Exit Sub
            Dim myCache = HostCacheInstance
            Dim oSms = New Text.StringBuilder
            oSms.Append("<httptosms> ").Append("<user>").Append(SecurityElement.Escape(myCache.SMSUser)).Append("</user> ").
                Append("<pwd>").Append(SecurityElement.Escape(BasicSiMonCrypt.DecryptWithParameters(myCache.SMSPwd, myCache.xNetDB.FullInitInfo.CryptPW, Nothing))).Append("</pwd> ").
                Append("<custid>").Append(SecurityElement.Escape(myCache.SMSCustID)).Append("</custid> ").
                Append("<details>2</details> ")
            ' Debugger builds mark the job with the test flag.
            If HostSettings.DebuggerVersion Then oSms.Append("<test>1</test> ")
            oSms.Append("<job> ").Append("<msg>").Append(SecurityElement.Escape(msg)).Append("</msg> ")
            If Not String.IsNullOrEmpty(sender) Then
                ' The sender is cut to 11 characters and is included only if at least 6 remain.
                ' For example, "Station12345XY" becomes "Station1234" and is sent, while "Alarm"
                ' (5 characters) is left out.
                If sender.Length > 11 Then sender = sender.Substring(0, 11)
                If sender.Length >= 6 Then oSms.Append("<sender>").Append(SecurityElement.Escape(sender)).Append("</sender> ")
            End If
            ' The send date is the current local time, formatted with the current culture's short
            ' date and time patterns.
            oSms.Append("<senddate>").Append(Date.Now.ToShortDateString).Append(" ").Append(Date.Now.ToShortTimeString).Append("</senddate> ")
            oSms.Append("<replyto>replies@mailer.example</replyto> ")
            ' Recipients are separated by "|" with empty pieces dropped; if none remain, the job
            ' is never closed or posted.
            Dim empfsplit As String() = empfaenger.Split(New String() {"|"}, StringSplitOptions.RemoveEmptyEntries)
            If empfsplit.Length > 0 Then
                For Each munin In empfsplit
                    oSms.Append("<sms> <to>").Append(SecurityElement.Escape(munin)).Append("</to> </sms> ")
                Next
                oSms.Append("</job> ")
                oSms.Append(" </httptosms>")
                Dim SmsToSend As String = oSms.ToString
                ' The whole XML document is URL-encoded and sent as the single form field "xml".
                DoSMSPost("https://www.sms4.de/cgi-bin/sms_xml.pl", "xml=" & WebUtility.UrlEncode(SmsToSend), "application/x-www-form-urlencoded", sName, "", "")
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' POSTs the data as UTF-8 without a proxy, then parses the reply as XML. A reply whose text
    ''' does not start with "0OK" is stored in the database under _sName plus "ErrorLog"; for
    ''' example, "Pump" gives "PumpErrorLog". Network and parse errors are only logged.
    ''' </summary>
    Public Sub DoSMSPost(_uri As String, _postData As String, _ContentType As String, _sName As String, Optional HeaderName As String = "", Optional HeaderValue As String = "")
        Try
            Dim myCache = HostCacheInstance
            Dim req As WebRequest = WebRequest.Create(_uri)
            req.Method = "POST"
            If HeaderName <> "" Then req.Headers.Add(HeaderName, HeaderValue)
            req.PreAuthenticate = False
            req.UseDefaultCredentials = True
            req.Proxy = Nothing
            Dim byteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(_postData)
            ' Write the content header
            req.ContentType = _ContentType
            ' ContentLength must be set from the encoded byte count before the request stream is
            ' opened; for example, "ä" counts as two bytes.
            req.ContentLength = byteArray.Length
            ' Write the request
            Dim dataStream As Stream = req.GetRequestStream()
            dataStream.Write(byteArray, 0, byteArray.Length)
            dataStream.Close()

            ' Get the response
            Dim resp As WebResponse = req.GetResponse()
            'Check for error
            If Not IsNothing(resp) Then
                Dim resphttp As HttpWebResponse = CType(resp, HttpWebResponse)
                Dim erg As String = resphttp.StatusDescription
                Dim erg2 = resphttp.StatusCode
                ' Get the response stream
                dataStream = resp.GetResponseStream()
                ' Open the stream using a StreamReader for easy access
                Dim reader As New StreamReader(dataStream)
                Try
                    ' Read the content, this is what gets parsed for the exception
                    Dim responseFromServer As String = reader.ReadToEnd()
                    Dim xmlreturn As XElement = XElement.Load(New StringReader(responseFromServer))
                    ' Value joins the text of all descendant elements. A reply shorter than three
                    ' characters makes Substring throw, and the outer catch logs it instead of
                    ' writing to the database.
                    If xmlreturn.Value.Substring(0, 3) <> "0OK" Then
                        myCache.xNetDB.schreibeDataWert2DB($"{_sName}ErrorLog", 4, Date.Now, 0, 0, 0.0, xmlreturn.Value)
                    End If
                Finally
                    reader.Close()
                    resp.Close()
                End Try
            End If
            dataStream.Close()

        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Both helpers forward to the shared logging functions with the flag set to False.
    ''' </summary>
    Private Shared Sub LogInfo(info As String)
        LogInfoAndPush(info, False)
    End Sub

    Private Shared Sub LogError(ex As Exception)
        LogErrorAndPush(ex, False)
    End Sub

    ''' <summary>
    ''' Runs CopiedUnLoad on the thread pool and reports success once it completes; the token is not
    ''' consulted.
    ''' </summary>
    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    ''' <summary>
    ''' Runs CopiedLoad on the thread pool and reports success once it completes; the token is not
    ''' consulted.
    ''' </summary>
    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

End Class
