' Polls POP3 mailboxes, writes each fetched message's sender, subject and plain-text body to the
' database as data values, and marks those messages for deletion on the server. Loading only wires
' up a timer and a background worker; polling begins when TimerStart is called. Each timer tick
' starts the worker unless it is still busy. The worker walks a snapshot of the cached mailbox
' configurations and reconnects each one, keeping its open client in a dictionary keyed by the
' configuration. Unloading stops the timer, waits for the worker, then disconnects and disposes
' every stored client.
Imports System.Threading.Tasks
Imports MailKit.Net.Pop3
Imports MimeKit
Imports SiMon_Classes
Imports GarroDor.Library.Classes
Imports GarroDor.Library.Modules
Imports GarroDor.Library.Modules.Core
Imports System.Threading

Public Class MailingModule
    Inherits SiMonModuleBase

    Private MailTimer As New Timers.Timer
    Private MailBW As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Holds the latest client per mailbox configuration; closing sets the value to Nothing instead
    ''' of removing the key, so keys stay until unload clears the dictionary.
    ''' </summary>
    Private ReadOnly _Clients As New Dictionary(Of clsMail, Pop3Client)
    ''' <summary>
    ''' Seconds between polls after the worker has started, e.g. 30 gives an interval of 30000 ms.
    ''' </summary>
    Private TimerInterval As Integer = 30

    Public Sub New(cacheinstance As clsCacheBase)
        MyBase.New(cacheinstance)
    End Sub

    Public Overrides Property ModuleID As SiMonModuleID = SiMonModuleID.Mailing
    Public Overrides Property InitOrderNumber As Long = 4
    Public Overrides Property ShutDownOrderNumber As Long = 12
    Public Overrides Property SystemName As String = "[Mailing]"

#Region "LifeCycle"

    Public Overrides Async Function LoadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        ' CopiedLoad catches and logs its own exceptions, so the result is success even when
        ' initialisation logged an error.
        Await Task.Run(AddressOf CopiedLoad)
        Return SiMonModuleResult.success
    End Function

    Public Overrides Async Function UnloadModuleAsync(ct As CancellationToken) As Task(Of SiMonModuleResult)
        Await Task.Run(AddressOf CopiedUnLoad)
        Return SiMonModuleResult.success
    End Function

    Private Sub CopiedLoad()
        Try
            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init")

            ' The first tick comes after 5 seconds (5000 ms), but only once TimerStart has started
            ' the timer.
            MailTimer.Interval = New TimeSpan(0, 0, 5).TotalMilliseconds
            AddHandler MailTimer.Elapsed, AddressOf MailTimer_Tick
            AddHandler MailBW.DoWork, AddressOf MailBW_DoWork

            modLogWrapperHost.LogInfoForHostStartUpAndPush($"{Me.SystemName} init done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try
    End Sub

    Private Sub CopiedUnLoad()
        Try

            LogInfo($"{Me.SystemName} Unloading...")

            MailTimer.Stop()
            RemoveHandler MailTimer.Elapsed, AddressOf MailTimer_Tick
            ' Waits in 100 ms steps for a running poll to finish, so no client is created after
            ' the dictionary is cleared below.
            Do While MailBW.IsBusy
                Thread.Sleep(100)
            Loop
            RemoveHandler MailBW.DoWork, AddressOf MailBW_DoWork

            ' Copies the keys first because CloseAndDisposePop3Client writes back into _Clients
            ' during the loop.
            Dim operationalClientsList As List(Of clsMail) = _Clients.Keys.ToList()
            For Each client As clsMail In operationalClientsList
                CloseAndDisposePop3Client(client)
            Next

            _Clients.Clear()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    Public Sub TimerStart()
        Try
            MailTimer.Start()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

    Private Sub MailTimer_Tick(sender As Object, e As EventArgs)
        Try
            ' An idle worker is started and the next tick is set TimerInterval seconds ahead; a
            ' busy one makes the timer retry in 5 seconds.
            If Not MailBW.IsBusy Then
                MailTimer.Interval = New TimeSpan(0, 0, TimerInterval).TotalMilliseconds
                MailBW.RunWorkerAsync()
            Else
                MailTimer.Interval = New TimeSpan(0, 0, 5).TotalMilliseconds
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#Region "Stress Test"

    ''' <summary>
    ''' Opens, authenticates and closes a fresh connection count + 1 times, because the loop runs
    ''' from 0 to count inclusive, e.g. count 20 gives 21 logins; the first failure ends the loop.
    ''' </summary>
    Private Sub StressTest(count As Long, mail As clsMail)

        'eingestellt bei Default Clients
        'Fehler GMX 54 connection while ..... - Simon macht mehr als 20 Verbindungen pro IP pro Stunde auf

        Try
            Dim lokalCache As clsCache = Me.HostCacheInstance
            For i As Long = 0 To count
                ' Create POP3 client
                Dim client As New Pop3Client()

                Dim port As Integer = 110
                If (mail.Port > 0) Then port = mail.Port

                ' Connect to server
                client.Connect(mail.Server, port, mail.SSL)

                ' Remove the 'XOAUTH2' mechanism as it's not supported
                client.AuthenticationMechanisms.Remove("XOAUTH2")

                ' Authenticate
                client.Authenticate(mail.Username, BasicSiMonCrypt.DecryptWithParameters(mail.Passwort, lokalCache.xNetDB.FullInitInfo.CryptPW))

                ' Disconnect from server
                client.Disconnect(True)
                client.Dispose()
                client = Nothing
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

#End Region

    Private Sub MailBW_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            Dim lokalCache As clsCache = Me.HostCacheInstance

            ' Works on a copy of the cached configurations; each mailbox has its own Try, so one
            ' failing server does not stop the others.
            Dim mailClientsList As List(Of clsMail) = lokalCache.CachedMailClients.ToList()
            For Each client As clsMail In mailClientsList
                Try
                    InitialiseMailClient(client)
                Catch ex As Exception
                    LogError(ex)
                End Try
            Next


        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces any previous connection for this configuration with a new one, downloads every
    ''' message in index order and stores its fields. The password is decrypted with the key held in
    ''' the cache.
    ''' </summary>
    Private Sub InitialiseMailClient(mailItem As clsMail)
        If mailItem Is Nothing Then Exit Sub

        Dim lokalCache As clsCache = Me.HostCacheInstance

        CloseAndDisposePop3Client(mailItem)

        ' Create POP3 client
        Dim client As New Pop3Client()

        Dim port As Integer = 110
        If (mailItem.Port > 0) Then port = mailItem.Port
        Dim server As String = mailItem.Server
        Dim ssl As Boolean = mailItem.SSL
        Dim username As String = mailItem.Username
        Dim passwort As String = mailItem.Passwort
        Dim cryptPw As Security.SecureString = lokalCache.xNetDB.FullInitInfo.CryptPW
        Dim decryptPw As String = BasicSiMonCrypt.DecryptWithParameters(passwort, cryptPw)
        Dim mailboxName As String = mailItem.sName

        Dim deleteList As New List(Of Integer)

        ' The client is registered before connecting, so a later close or unload still reaches it
        ' if Connect or Authenticate throws.
        SetClient(mailItem, client)
        ' Connect to server
        client.Connect(server, port, ssl)

        ' Remove the 'XOAUTH2' mechanism as it's not supported
        client.AuthenticationMechanisms.Remove("XOAUTH2")

        ' Authenticate
        client.Authenticate(username, decryptPw)

        ' An empty mailbox gives -1 here, so the loop does not run and nothing is deleted.
        Dim idx As Integer = client.Count - 1

        For i As Integer = 0 To idx Step 1
            Dim message As MimeMessage = client.GetMessage(i)

            FillMessageInformation(message, mailboxName)

            ' The index is queued only after FillMessageInformation returns. That method logs its
            ' own errors, so a message whose storage failed is still deleted. If GetMessage
            ' throws, this sub exits before DeleteMessages.
            deleteList.Add(i)

        Next

        'löscht die Mehreren Mails die bereits in Dll ausgelesen sind
        If deleteList.Count > 0 Then
            ' POP3 only marks these messages here. They are removed when the client is later
            ' disconnected with quit set to True in CloseAndDisposePop3Client.
            client.DeleteMessages(deleteList)
        End If
    End Sub

    ''' <summary>
    ''' Looks up three data configurations named by the mailbox name plus a suffix, e.g. mailbox
    ''' "Info" uses "InfoSender", "InfoBetreff" and "InfoText". A missing key skips that field, and
    ''' each value is written with the current time.
    ''' </summary>
    Private Sub FillMessageInformation(message As MimeMessage, mailDataKonfig As String)
        Try
            Dim lokalCache As clsCache = Me.HostCacheInstance
            Dim DK As clsDataKonfig = Nothing

            If lokalCache.NewDKCacheDictionary.TryGetValue(mailDataKonfig & "Sender", DK) Then
                ' Formats the whole From address list as one string.
                Dim Value As String = message.From.ToString()
                lokalCache.xNetDB.schreibeDataWert2DB(DK.sName, CInt(DK.valuetyp), DateTime.Now, 0, 0, 0, Value, False)
            End If

            Dim DK2 As clsDataKonfig = Nothing

            If lokalCache.NewDKCacheDictionary.TryGetValue(mailDataKonfig & "Betreff", DK2) Then
                Dim Value As String = message.Subject
                lokalCache.xNetDB.schreibeDataWert2DB(DK2.sName, CInt(DK2.valuetyp), DateTime.Now, 0, 0, 0, Value, False)
            End If

            Dim DK3 As clsDataKonfig = Nothing

            If lokalCache.NewDKCacheDictionary.TryGetValue(mailDataKonfig & "Text", DK3) Then
                Dim MailText As String = ""

                ' The plain-text part is used; a message without one gives an empty text.
                MailText = If(message.GetTextBody(MimeKit.Text.TextFormat.Plain), "")

                lokalCache.xNetDB.schreibeDataWert2DB(DK3.sName, CInt(DK3.valuetyp), DateTime.Now, 0, 0, 0, MailText, False)
            End If
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when the configuration has no entry or its client is already Nothing. If
    ''' Disconnect throws, Dispose and the reset are skipped and the entry keeps the client.
    ''' </summary>
    Private Sub CloseAndDisposePop3Client(mailItem As clsMail)
        If mailItem Is Nothing Then Exit Sub

        Dim operationalClient As Pop3Client = Nothing
        If Not _Clients.TryGetValue(mailItem, operationalClient) Then Exit Sub

        If operationalClient Is Nothing Then Exit Sub

        Try
            operationalClient.Disconnect(True)
            operationalClient.Dispose()
            _Clients(mailItem) = Nothing
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Adds or replaces the entry without disposing a replaced client, so callers close the old one
    ''' first, as InitialiseMailClient does.
    ''' </summary>
    Private Sub SetClient(mailItem As clsMail, client As Pop3Client)
        Dim operationalClient As Pop3Client = Nothing
        Dim containsKey As Boolean = _Clients.TryGetValue(mailItem, operationalClient)

        If containsKey Then
            _Clients(mailItem) = client
        Else
            _Clients.Add(mailItem, client)
        End If
    End Sub

#Region "Logging"

    Private Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info)
    End Sub

    Private Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex)
    End Sub

#End Region

End Class
