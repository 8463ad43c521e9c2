' Gives the cache's host-facing overrides for FTP uploads, macro triggers, push notifications,
' macro cancellation, user passwords and system values. The overloads that take names resolve a
' macro through CachedMacros and a data config through xNetDB._newDataConfigCache, then forward to
' the overload that takes objects, which alone talks to the macro module. Push and user-change
' messages reach desktop clients by writing values onto the data configs xNetDKPush and
' xNetDKUserPropertyChanged through xNetDB. Errors are mostly caught and then logged or turned
' into False.
Imports System.Runtime.Serialization.Formatters.Binary
Imports SiMon.DataExchangeProtocol
Imports SiMon.GRPC
Imports SiMon.SQLDBHandlingBase
Imports SiMon_Classes
Imports SiMon_Classes.GuidListenerInstance
Imports WebSockets.Common
Imports WebSockets.Server

Partial Public Class clsCache
    Inherits SiMon_Classes.clsCacheBase

    ''' <summary>
    ''' Lets FluentFTP connect with the given credentials and uploads the bytes to the remote path.
    ''' Any exception becomes False, and the Using block disposes the client on both paths.
    ''' </summary>
    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _data As Byte()) As Boolean
        Try
            Using ftp = New FluentFTP.FtpClient(_uri, _user, _pass)
                ftp.AutoConnect()
                ftp.UploadBytes(_data, _remotepath)
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Works like the byte overload but uploads a local file by its path, so a missing local file
    ''' also ends in False.
    ''' </summary>
    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _localfile As String) As Boolean
        Try
            Using ftp = New FluentFTP.FtpClient(_uri, _user, _pass)
                ftp.AutoConnect()
                ftp.UploadFile(_localfile, _remotepath)
            End Using
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#Region "DKs"

    ''' <summary>
    ''' Passes on the init info held by xNetDB as it is.
    ''' </summary>
    Public Overrides Function DBWgetFullInitInfo() As SiMon_Classes.clsIniOutput
        Return xNetDB.FullInitInfo
    End Function

#End Region

    ''' <summary>
    ''' Marks dk as a trigger input of macro, then registers the pair with the macro module so a new
    ''' value on dk starts the macro. It returns False only for a null argument and True otherwise.
    ''' </summary>
    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        If IsNothing(dk) Then Return False
        If IsNothing(macro) Then Return False

        'Bekommt die dk einen neuen Wert, soll das Makro ausgelöst werden

        'Trigger-Flag setzen, um später auf die DK schreiben zu können
        Dim usedIo = macro.UsedInputAndTriggerDKs.FirstOrDefault(Function(x) x.SName = dk.sName)
        ' With skipIfRegistered, an existing trigger entry ends the call before the module is
        ' touched. With False, the module registration runs again even for a known trigger.
        If skipIfRegistered AndAlso Not IsNothing(usedIo) AndAlso usedIo.IsTrigger Then
            Return True
        End If

        ' A known input is only flagged. An unknown DK gets a new input entry whose Header and
        ' PName are "OnTheFly" plus the DK name, so DK "Temp1" gives "OnTheFlyTemp1".
        If Not IsNothing(usedIo) Then
            usedIo.IsTrigger = True
        Else
            usedIo = New SiMon_Classes.clsIODKMetaData(SiMon_Classes.IOElementType.Input)
            usedIo.DKType = dk.valuetyp
            usedIo.Header = "OnTheFly" & dk.sName
            usedIo.PName = "OnTheFly" & dk.sName
            usedIo.IsTrigger = True
            usedIo.SName = dk.sName

            macro.UsedInputAndTriggerDKs.Add(usedIo)
        End If

        ' Runs after the metadata update, so the macro already lists dk as a trigger when the
        ' module registers it.
        DirectCast(GetModule(SiMonModuleID.Macros), MacroModule).RegisterTrigger(macro, dk)

        Return True
    End Function

    ''' <summary>
    ''' Takes the first cached macro with that sName. An empty or unknown name gives False, and a
    ''' null dk is rejected by the target overload.
    ''' </summary>
    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        If String.IsNullOrEmpty(macro) Then Return False

        Dim dummy = CachedMacros.FirstOrDefault(Function(x) x.sName = macro)
        If IsNothing(dummy) Then Return False

        Return DBWregisterMacroTrigger(dk, dummy, skipIfRegistered)
    End Function

    ''' <summary>
    ''' A DK name that is not in the data config cache gives False without touching the macro.
    ''' </summary>
    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        If String.IsNullOrEmpty(dk) Then Return False

        Dim dummy As clsDataKonfig = Nothing
        If xNetDB._newDataConfigCache.TryGetValue(dk, dummy) Then
            Return DBWregisterMacroTrigger(dummy, macro, skipIfRegistered)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Resolves the macro first and then the DK, and either lookup failing returns False.
    ''' </summary>
    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        If String.IsNullOrEmpty(dk) Then Return False
        If String.IsNullOrEmpty(macro) Then Return False

        Dim dummy As SiMon_Classes.clsMacro = CachedMacros.FirstOrDefault(Function(x) x.sName = macro)
        If IsNothing(dummy) Then Return False
        Dim dummy_DataKonfig As clsDataKonfig = Nothing
        If xNetDB._newDataConfigCache.TryGetValue(dk, dummy_DataKonfig) Then
            Return DBWregisterMacroTrigger(dummy_DataKonfig, dummy, skipIfRegistered)
        End If

        Return False

    End Function

    ''' <summary>
    ''' Only unregisters at the macro module. The macro's UsedInputAndTriggerDKs entry keeps its
    ''' IsTrigger flag, so a later register call with skipIfRegistered returns early.
    ''' </summary>
    Public Overrides Function DBWderegisterMacroTrigger(dk As SiMon_Classes.clsDataKonfig, macro As SiMon_Classes.clsMacro) As Boolean
        If IsNothing(dk) Then Return False
        If IsNothing(macro) Then Return False

        DirectCast(GetModule(SiMonModuleID.Macros), MacroModule).UnregisterTrigger(macro, dk, True)
        Return True
    End Function

    ''' <summary>
    ''' Resolves both names the same way as the registration overloads and forwards to the object
    ''' overload.
    ''' </summary>
    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean
        If String.IsNullOrEmpty(dk) Then Return False
        If String.IsNullOrEmpty(macro) Then Return False

        Dim dummy As SiMon_Classes.clsMacro = CachedMacros.FirstOrDefault(Function(x) x.sName = macro)
        If IsNothing(dummy) Then Return False
        Dim dummy_DataKonfig As clsDataKonfig = Nothing
        If xNetDB._newDataConfigCache.TryGetValue(dk, dummy_DataKonfig) Then
            Return DBWderegisterMacroTrigger(dummy_DataKonfig, dummy)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Resolves only the macro name; a null dk is then rejected by the object overload.
    ''' </summary>
    Public Overrides Function DBWderegisterMacroTrigger(dk As SiMon_Classes.clsDataKonfig, macro As String) As Boolean
        If String.IsNullOrEmpty(macro) Then Return False

        Dim dummy As SiMon_Classes.clsMacro = CachedMacros.FirstOrDefault(Function(x) x.sName = macro)
        If IsNothing(dummy) Then Return False

        Return DBWderegisterMacroTrigger(dk, dummy)
    End Function

    ''' <summary>
    ''' Resolves only the DK name; a DK missing from the cache gives False.
    ''' </summary>
    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As SiMon_Classes.clsMacro) As Boolean
        If String.IsNullOrEmpty(dk) Then Return False

        Dim dummy As clsDataKonfig = Nothing
        If xNetDB._newDataConfigCache.TryGetValue(dk, dummy) Then
            Return DBWderegisterMacroTrigger(dummy, macro)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Hands every argument to the OneSignal module and returns that module's result.
    ''' </summary>
    Public Overrides Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Dim onesignal = DirectCast(Me.GetModule(SiMonModuleID.OneSignal), OneSignalModule)
        Return onesignal.SendNotification(Headers, Contents, Tags, Users, Segments)
    End Function

    ''' <summary>
    ''' targets is a flag set, so MobileViewers Or DesktopViewers runs both branches. True is
    ''' returned whatever targets holds, including when neither flag is set.
    ''' </summary>
    Public Overrides Function DBWSendPushNotification(header As String, content As String, targets As PushTarget) As Boolean
        If targets.HasFlag(PushTarget.MobileViewers) Then
            Dim onesignal = DirectCast(Me.GetModule(SiMonModuleID.OneSignal), OneSignalModule)
            ' The header and the content each go under the "en" language key only.
            Dim dummyHeaders As New Dictionary(Of String, String) From {
                {"en", header}
            }
            Dim dummyContents As New Dictionary(Of String, String) From {
                {"en", content}
            }
            onesignal.SendSimpleNotification(dummyHeaders, dummyContents)
        End If
        If targets.HasFlag(PushTarget.DesktopViewers) Then
            ' Desktop clients get the header and the content joined by a newline, written as a new
            ' value of xNetDKPush and stamped with Date.Now.
            xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKPush, CInt(xNetDKPush.valuetyp), Date.Now, 0, 0, 0, header & System.Environment.NewLine & content, False, False, Nothing, Date.MinValue)
        End If

        Return True
    End Function

#Region "Macros"

    ''' <summary>
    ''' CancelSingleMacro catches the errors of each worker itself, so this catch only sees failures
    ''' in the module lookup or the enumeration.
    ''' </summary>
    Public Overrides Sub DBWCancelMacros()
        Try
            For Each Macro In DirectCast(Me.GetModule(SiMonModuleID.Macros), MacroModule).macroList
                CancelSingleMacro(Macro)
            Next
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    Public Overrides Sub DBWCancelSingleMacro(sName As String)
        Try
            ' Matches on RefSName, so every listed worker for that macro name is cancelled. The
            ' query is lazy and runs again for Any and for the loop.
            Dim dummy = From x In DirectCast(Me.GetModule(SiMonModuleID.Macros), MacroModule).macroList Where x.RefSName = sName
            If Not IsNothing(dummy) AndAlso dummy.Any Then


                For Each aMacro In dummy
                    CancelSingleMacro(aMacro)

                Next

            End If
        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' CancelAsync only requests cancellation, and the worker itself decides when to stop.
    ''' </summary>
    Private Sub CancelSingleMacro(input As clsSiMonMFRBackgroundWorker)
        Try
            input.CancelAsync()
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

#End Region

#Region "User"

    ''' <summary>
    ''' Sets the password and writes the user by username. An empty password is replaced by a
    ''' generated one. The password is put into AdditionalInfo before the write, so the caller can
    ''' pass it on.
    ''' </summary>
    Public Overrides Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
        Dim vRes As New strctDBWResult
        Try

            If IsNothing(UserObj) Then Return vRes.SetReasonAndReturn("User is nothing")
            If IsNothing(CachedUser) Then Return vRes.SetReasonAndReturn("CachedUsers is nothing")
            If String.IsNullOrEmpty(UserPass) Then UserPass = GenerateRandomPassword(0, "ABCDEFGHIJKLMNOPQRSTUFWXYZabcdefghijklmnopqrstuvwxyz1234567890!?&%$-_.", Nothing, 15, 20)
            vRes.AdditionalInfo = UserPass


            UserObj.SetPassword(UserPass)

            ' The write must report exactly 1; any other count returns "Write Error" before anyone
            ' is notified.
            If xNetDB.schreibeUserByUsername(UserObj) <> 1 Then Return vRes.SetReasonAndReturn("Write Error")

            ' The change notice is sent only after a successful write. Its own failures are only
            ' logged, so the call still returns success.
            SendUserChangedInfo(New clsUserChangedInfo(UserObj.Benutzername, "Passwort"))

            Return vRes.SetResultAndReturn(True)

        Catch ex As Exception
            LogError(ex)
            ' The error path sets the reason and also sets the result to False.
            Return vRes.SetReasonAndReturn($"Unexpected Error: {ex.Message}").SetResultAndReturn(False)
        End Try
    End Function

    Private Sub SendUserChangedInfo(input As clsUserChangedInfo)
        Try
            ' The change info is sent as JSON, written to xNetDKUserPropertyChanged and stamped
            ' with the last value of xNetDKDateTime parsed as a date rather than with local time.
            Dim aResult As String = Newtonsoft.Json.JsonConvert.SerializeObject(input)
            xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKUserPropertyChanged,
                                                    CInt(xNetDKUserPropertyChanged.valuetyp),
                                                    Date.Parse(xNetDKDateTime.LastValue), 0, 0, 0, aResult, False, False, Nothing, Date.MinValue)
        Catch ex As Exception
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' An empty username or password returns False without asking the database. Otherwise any user
    ''' object returned by the login lookup counts as verified.
    ''' </summary>
    Public Overrides Function DBWVerifyUser(username As String, userpass As String) As Boolean
        If String.IsNullOrEmpty(username) Then Return False
        If String.IsNullOrEmpty(userpass) Then Return False

        Dim dummy As clsUser = xNetDB.UserLoginWithUserReturningWithDB(username, userpass)

        Return Not IsNothing(dummy)
    End Function
#End Region

    ''' <summary>
    ''' The XNSystemInfoAttribute on the enum member supplies the bezString key for the read. A
    ''' member without the attribute returns an empty string without reading anything.
    ''' </summary>
    Public Overrides Function DBWGetXNSystemValue(input As XNSystemValue) As String
        Dim vResult As String = ""
        Dim dummy = input.GetEnumAttribute(Of XNSystemInfoAttribute)

        If dummy Is Nothing Then Return vResult
        vResult = xNetDB.ReadFromXNSystem(dummy.bezString, "", 1)

        Return vResult
    End Function

    ''' <summary>
    ''' Both log helpers forward to the host log wrapper, which logs and pushes the message, always
    ''' passing False.
    ''' </summary>
    Private Shared Sub LogInfo(info As String)
        modLogWrapperHost.LogInfoAndPush(info, False)
    End Sub

    Private Shared Sub LogError(ex As Exception)
        modLogWrapperHost.LogErrorAndPush(ex, False)
    End Sub

    Public Overrides Sub AddHostLogMessage(message As String, Optional timestamp As Date? = Nothing)

    End Sub

    Public Overrides Sub ClearHostLogMessages()

    End Sub

    ''' <summary>
    ''' Awaits the factory's reload of the given module and passes Nothing as its second argument.
    ''' </summary>
    Public Async Function ReloadModule(input As SiMonModuleID) As Task
        Await DefaultModuleFactory.Modules_CallReLoad(input, Nothing)
    End Function
End Class
