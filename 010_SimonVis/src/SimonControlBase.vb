' Base UserControl with shared plumbing for derived controls: property-change notification, a
' bubbling TriggerAnimation routed event and logging tagged with the concrete control type. It
' also provides a single info tooltip window shared by all instances and an administrator check.
' CacheInstance supplies the dispatcher for the tooltip and the profile, users, services and
' websocket sender used by VerifyAdministrator, so it must be set before those are called.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports SiMon_Classes
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Languages

''' <summary>
''' simon ControlBase
''' </summary>
''' <remarks></remarks>
Public Class SimonControlBase
    Inherits UserControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared by every instance and visible to derived types, this is a fixed de-DE culture that
    ''' does not depend on the machine's settings.
    ''' </summary>
    Protected Friend Shared _ViewerInputCulture As New CultureInfo("de-DE")


#Region "Informations Window..."

#Region "Simon Info text..."
    ''' <summary>
    ''' One window serves all controls. It is created on first use and then moved and given new text
    ''' instead of being created again.
    ''' </summary>
    Private Shared _InfoWin As winSimonInfoToolTip

    ''' <summary>
    ''' Shows a Simon InfoWindow at given MousePos
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="mousePos"></param>
    ''' <remarks></remarks>
    Public Sub ShowSimonInfoWithText(txt As String, mousePos As Point)
        Try
            ' The shared window is updated through the cache's dispatcher service, and nothing is
            ' shown without one. If CacheInstance is not set, the resulting exception is only
            ' logged.
            Dim dispatcher = CacheInstance.DispatcherService
            If (dispatcher Is Nothing) Then
                Return
            End If
            dispatcher.Invoke(Sub() ShowSimonInfo(txt, mousePos))
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a Simon InfoWindow at given MousePos
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="mousePos"></param>
    ''' <remarks></remarks>
    Private Shared Sub ShowSimonInfo(txt As String, mousePos As Point)
        Try
            If IsNothing(_InfoWin) Then
                _InfoWin = New winSimonInfoToolTip()
            End If
            _InfoWin.setText(txt)
            ' Offsets the window by 15 so it opens under the pointer: a mouse at (200, 100) places
            ' it at 185, 85.
            _InfoWin.Left = mousePos.X - 15
            _InfoWin.Top = mousePos.Y - 15
            If _InfoWin.Visibility <> Visibility.Visible Then
                _InfoWin.Visibility = Visibility.Visible
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

#End Region

    Protected Sub LogControl(message As String)
        Dim logMsg = $"[{Me.[GetType]().[Name]}] {message}"
        Trace.WriteLine(logMsg)
        Logging.LogInfo(logMsg)
    End Sub

    Protected Sub LogControl(ex As Exception)
        ' Trace gets the exception text with the type prefix, but the log gets the bare exception.
        Dim logMsg = $"[{Me.[GetType]().[Name]}] {ex}"
        Trace.WriteLine(logMsg)
        Logging.LogError(ex)
    End Sub

#Region "Events..."

#Region "INotifyPropertyChanged Members..."

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub SetProperty(Of T)(ByRef [property] As T, value As T, <CallerMemberName> Optional propertyName As String = "")
        Try
            ' Object.Equals handles Nothing on either side and boxed values, so equal values raise
            ' no event. Failures, including ones thrown by handlers, reach only Debug output.
            If Object.Equals([property], value) Then
                Return
            End If
            [property] = value
            RaisePropertyChanged(propertyName)
        Catch ex As Exception
            Debug.WriteLine(ex)
        End Try
    End Sub
#End Region

#Region "BubbleRoutedEvent..."
    ''' <summary>
    ''' Bubble routing means handlers on parent elements receive the event after the control that
    ''' raised it.
    ''' </summary>
    Public Shared ReadOnly TriggerAnimationEvent As RoutedEvent = EventManager.RegisterRoutedEvent("TriggerAnimation", RoutingStrategy.Bubble, GetType(RoutedEventHandler), GetType(SimonControlBase))

    ' Provide CLR accessors for the event 
    Public Custom Event TriggerAnimation As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            Me.AddHandler(TriggerAnimationEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            Me.RemoveHandler(TriggerAnimationEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            ' Raise the routed event 
            Me.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Sub RaiseAnimationEvent()
        Dim args As RoutedEventArgs = New System.Windows.RoutedEventArgs(SimonControlBase.TriggerAnimationEvent)
        Me.RaiseEvent(args)
    End Sub

#End Region

#End Region

    Public Property CacheInstance As clsCache

    Public Property DialogService As ISimonDialogService
    Public Property IsPreviewView As Boolean

    ''' <summary>
    ''' The checks run in order. A missing cache, profile, websocket sender or profile service
    ''' returns False without prompting, and an administrator profile returns True. Only after that
    ''' is the user asked for credentials.
    ''' </summary>
    Protected Async Function VerifyAdministrator() As Task(Of Boolean)
        Dim cache = Me.CacheInstance
        If (cache Is Nothing) Then
            Return False
        End If
        Dim profile As clsUserProfile = cache.LoggedInProfile
        If (profile Is Nothing) Then
            Return False
        End If
        Dim websocket = cache.WebsocketSender
        If (websocket Is Nothing) Then
            Return False
        End If
        Dim profileService = cache.ProfileInformationService
        If (profileService Is Nothing) Then
            Return False
        End If
        Dim isAdmin = profileService.IsAdministratorUserProfile(profile)
        If (isAdmin) Then
            Return True
        End If

        Dim credentials = Await Me.DialogService.SendLoginRequest("Enter administrator credentials", "This feature requires administrator credentials, please provide them:")
        Dim username = credentials.Item1
        Dim password = credentials.Item2
        If (String.IsNullOrWhiteSpace(username)) Then
            Return False
        End If
        ' The name is first matched against the cached users and checked for admin rights locally,
        ' so only such accounts reach the server check.
        Dim user = cache.CachedUser.FirstOrDefault(Function(x) x.Benutzername = username)
        If (user Is Nothing) Then
            Return False
        End If
        Dim isAdminUser = profileService.IsAdminUser(user)
        If (Not isAdminUser) Then
            Return False
        End If

        Dim cts = New CancellationTokenSource()
        Dim ct = cts.Token
        ' Runs the websocket credential check on the thread pool, and its answer is the final
        ' decision.
        Dim result = Await Task.Run(Function() websocket.CheckLoginDataAndWaitForAnswer(username, password, ct, 10))
        Return result
    End Function


End Class
