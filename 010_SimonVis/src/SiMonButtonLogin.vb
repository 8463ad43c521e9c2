Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO.Ports
Imports SiMon_Classes
Imports SimonVis.Modules
Imports OxyPlot.Series
Imports System.Runtime.CompilerServices
Imports System.Windows.Documents
Imports System.Security.Cryptography
Imports HandyControl.Data
Imports Microsoft.Web.WebView2.Core
Imports HandyControl
Imports Simon_MobileAppWebsocketVBHandler
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Common
Imports SiMon_Common.Messages
Imports SiMon_Common.Interfaces.Services


Public Class clsSiMonButtonLogin


    ''' <summary>
    ''' Follows this logic:
    ''' - If a simple numpad password is required: Check if it matches with password in loginNames, e.g. @2468 -> Pw has to be 2468
    ''' - Otherwise: Check if user wanted different login or password: if yes: Ask for password -> Before sending it over to the device, the viewer or client will check if the password was entered correctly
    ''' </summary>
    ''' <param name="LoginInfo"></param>
    ''' <returns></returns>
    Public Shared Async Function CheckIfLoginNecessaryAndSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)

        'Nothing is set
        If String.IsNullOrEmpty(LoginInfo.LoginNames) Then
            ' With no login names configured the action is not protected and is allowed.
            Return True
        End If

        'User pressed cancel
        If String.Equals(LoginInfo.LoginNames, "?") Then
            'Reset the temp username
            LoginInfo.CacheInstance.TempUserName = "None"
            Trace.WriteLine("Resetting temp username")
            ' "?" allows the action after clearing the temporary user name.
            Return True
        End If

        Return Await WasLoginSuccessful(LoginInfo)

    End Function

    Private Shared Async Function WasLoginSuccessful(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)

        'Check if the user is at least a administrator, that mean there is no need to log in!
        Dim currentUserName As String = LoginInfo.CacheInstance.UserName
        ' The match on Benutzername is exact. If there are duplicates, the first cached entry
        ' wins.
        Dim currentUser = LoginInfo.CacheInstance.CachedUser.FirstOrDefault(Function(x) x.Benutzername = currentUserName)

        'Big problem, seems as if the logged in user itself was not even in cache!
        If currentUser Is Nothing Then
            ' A current user missing from the cache is denied without any dialog.
            Return False
        End If

        'Check if user exist and has sufficient rights, then no need to login
        If currentUser.IsAtLeastAdministrator Then
            ' Administrators skip both the numpad and the name checks, and nothing is
            ' reported.
            Return True
        End If

        'Logins are enabled and we have a normal user -> We need to check the login first
        If LoginInfo.LoginNames.StartsWith("@"c) Then
            'Numpad password style input
            Return Await AskAndCheckForCorrectNumpadPassword(LoginInfo)
        Else
            'Normal style input -> one or multiple usernames with same password, then check if login is required
            Dim allowedUserNames As List(Of String) = LoginInfo.LoginNames.Split("|", StringSplitOptions.None).ToList()

            'Check if the current user is one of the allowed users
            If LoginInfo.CacheInstance IsNot Nothing Then
                ' For example, "alice|bob" splits into "alice" and "bob", so user "bob" passes
                ' without a dialog. Empty entries from "alice||bob" stay in the list, but a
                ' blank current name never matches.
                Dim goodMatchBecauseOfAllowedUsername As Boolean = Not String.IsNullOrWhiteSpace(currentUserName) AndAlso allowedUserNames.Contains(currentUserName)
                If goodMatchBecauseOfAllowedUsername Then
                    Return True
                End If
            End If

            Dim successfulLogin = Await AskAndCheckForCorrectLoginAndPassword(allowedUserNames, LoginInfo)
            Return successfulLogin
        End If

    End Function

    ''' <summary>
    ''' Checks if entered password/username combination is allowed (just looking for the name in the string)
    ''' User is asked for username and password and it is then checked by the device
    ''' </summary>
    ''' <returns></returns>
    Private Shared Async Function AskAndCheckForCorrectLoginAndPassword(allowedUserNames As List(Of String), LoginInfo As clsSiMonLoginData) As Task(Of Boolean)

        'Open dialog and ask for username and password
        If LoginInfo.DialogService Is Nothing Then
            ' Without a dialog service no credentials can be requested, so access is denied.
            Trace.WriteLine("DialogService was null")
            Return False
        End If

        Dim title = SiMon_Languages.Resources.user_password_request_title
        Dim message = SiMon_Languages.Resources.user_password_request_message

        Dim result = Await LoginInfo.DialogService.SendLoginRequest(title, message)
        Dim username = result.Item1
        Dim password = result.Item2

        ' Blank or whitespace-only credentials are denied before the device is contacted, and
        ' they are not reported to the unsuccessful-login callback.
        If String.IsNullOrWhiteSpace(username) OrElse String.IsNullOrWhiteSpace(password) Then
            Trace.WriteLine("Username or password were empty or null")
            Return False
        End If

        ' Prepare and send message
        Dim websocket = LoginInfo.CacheInstance.WebsocketSender
        Dim cancelToken = CancellationToken.None

        Dim messenger = LoginInfo.DialogService.GetMessenger()

        Try
            Dim busyMessage As New BusyMessage(True, "Please wait, checking credentials", False, "")
            messenger.Send(busyMessage)

            ' The entered name must match one list entry exactly and case-sensitively. A name
            ' outside the list is rejected without contacting the device, and it is still
            ' reported as a failed attempt.
            If allowedUserNames.Contains(username) Then
                ' Task.Run runs the device check on a pool thread so the awaiting caller is
                ' not held while the answer is awaited. Only a True answer from the device
                ' grants access.
                Dim innerOutcome = Await Task.Run(Function() websocket.CheckLoginDataAndWaitForAnswer(username, password, cancelToken, 10))

                If innerOutcome Then
                    ' TempUserName keeps the name that passed the device check. A LoginNames
                    ' value of "?" resets it to "None".
                    LoginInfo.CacheInstance.TempUserName = username
                Else
                    LoginInfo.RaiseUnsuccessfulLoginCallback(username)
                End If

                Return innerOutcome
            Else
                LoginInfo.RaiseUnsuccessfulLoginCallback(username)
                Return False
            End If

        Finally
            ' The Finally clears the busy indicator on every exit from the Try: after the
            ' device answers, when a name is not in the list, and when the device check
            ' throws. Without it the busy overlay would stay on screen.
            messenger.Send(New BusyMessage(False, "", False, ""))
        End Try

    End Function

    ''' <summary>
    ''' Asks the user for the numpad password
    ''' </summary>
    ''' <returns></returns>
    Private Shared Async Function OpenNumpadPasswordDialog(LoginInfo As clsSiMonLoginData, Optional showNumpadPassword As Boolean = False) As Task(Of String)

        'Open dialog and ask for the numpad password
        Dim expectedPassword As String = GetExpectedNumpadPassword(LoginInfo.LoginNames)
        ' The dialog uses this to validate entries itself. The comparison is ordinal and
        ' case-sensitive.
        Dim numpadPasswordCheckFunc As Func(Of String, Boolean) = Function(enteredPassword) (String.Equals(enteredPassword, expectedPassword))
        Dim passwordNotCorrectError = SiMon_Languages.Resources.password_not_correct
        Dim numpadPassword As String = Await LoginInfo.DialogService.SendNumpadPasswordRequest(showNumpadPassword, numpadPasswordCheckFunc, passwordNotCorrectError)

        'User pressed cancel
        If numpadPassword Is Nothing Then
            Trace.WriteLine("Numpad password dialog was cancelled")
            Return Nothing
        End If

        'It is still possible that the user input is not correct
        Return numpadPassword
    End Function

    ''' <summary>
    ''' Extracts the necessary numpad password from a string and returns the result
    ''' </summary>
    ''' <param name="loginNameString"></param>
    ''' <returns></returns>
    Private Shared Function GetExpectedNumpadPassword(loginNameString As String) As String
        If String.IsNullOrWhiteSpace(loginNameString) Then
            Return Nothing
        End If
        If Not loginNameString.StartsWith("@") Then
            Return Nothing
        End If
        ' Everything after the leading '@' is the code, for example "@2468" gives "2468".
        Return loginNameString.Substring(1)
    End Function

    ''' <summary>
    ''' Checks whether the code input should be displayed to the user
    ''' </summary>
    ''' <param name="LoginInfo"></param>
    ''' <returns></returns>
    Private Shared Function ShouldNumpadCodeInputBeDisplayed(LoginInfo As clsSiMonLoginData) As Boolean
        ' Any non-zero value shows the typed digits, and only 0 masks them.
        Return Not Integer.Equals(LoginInfo.DisplayInput, 0)
    End Function

    ''' <summary>
    ''' Function for testing if the resulting value is the correct numpad password
    ''' </summary>
    ''' <param name="LoginInfo"></param>
    ''' <returns></returns>
    Private Shared Async Function AskAndCheckForCorrectNumpadPassword(LoginInfo As clsSiMonLoginData) As Task(Of Boolean)

        Dim expectedNumpadPwd = GetExpectedNumpadPassword(LoginInfo.LoginNames)

        Dim displayInput As Boolean = ShouldNumpadCodeInputBeDisplayed(LoginInfo)

        Dim numpadPassword As String = Await OpenNumpadPasswordDialog(LoginInfo, displayInput)

        'User pressed cancel
        If numpadPassword Is Nothing Then
            Return False
        End If

        ' The dialog gets its own check function, but it can still return a wrong code, so the
        ' code is compared again here. Only a mismatch passes the entered code to the
        ' callback.
        Dim successfulNumpadPassword = String.Equals(expectedNumpadPwd, numpadPassword)
        If Not successfulNumpadPassword Then
            LoginInfo.RaiseUnsuccessfulLoginCallback(numpadPassword)
        End If
        Return successfulNumpadPassword
    End Function

End Class

Public Class clsSiMonLoginData

    Public Sub New(loginNames As String, cacheInstance As clsCache, dialogService As ISimonDialogService, displayInput As Integer, unsuccessfulLoginCallback As delUnsuccessfulLoginCallback)
        Me.LoginNames = loginNames
        Me.CacheInstance = cacheInstance
        Me.DialogService = dialogService
        Me.DisplayInput = displayInput
        Me.UnsuccessfulLoginCallback = unsuccessfulLoginCallback
    End Sub

    Public Property LoginNames As String
    Public Property CacheInstance As clsCache
    Public Property DialogService As ISimonDialogService
    Public Property DisplayInput As Integer
    Public Property UnsuccessfulLoginCallback As delUnsuccessfulLoginCallback

    Public Delegate Sub delUnsuccessfulLoginCallback(input As String)

    ''' <summary>
    ''' The callback is optional. It receives the entered user name, or the entered code in
    ''' numpad mode.
    ''' </summary>
    Public Sub RaiseUnsuccessfulLoginCallback(input As String)
        If UnsuccessfulLoginCallback IsNot Nothing Then
            UnsuccessfulLoginCallback.Invoke(input)
        End If
    End Sub

End Class
