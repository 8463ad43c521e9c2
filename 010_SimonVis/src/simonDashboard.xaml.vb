' Adds the SettingsDK dependency property, the key InitSettingsDK looks up in the cache, and the
' options-window key handler that toggles developer mode.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports MahApps.Metro.IconPacks
Imports SiMon_Languages
Imports SiMon_Classes
Imports SiMon_Logging
Imports Newtonsoft.Json
Imports SiMon_Common.Interfaces

Partial Public Class simonDashboard

#Region "Data Konfig Property"

    ' Using a DependencyProperty as the backing store for SettingsDK.  This enables animation, styling, binding, etc...
    Public Shared ReadOnly SettingsDKProperty As DependencyProperty = DependencyProperty.Register("SettingsDK", GetType(String), GetType(simonDashboard), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Read only while the control loads; once a config object has been resolved, later changes
    ''' have no effect.
    ''' </summary>
    Public Property SettingsDK As String
        Get
            Return CStr(Me.GetValue(SettingsDKProperty))
        End Get
        Set
            Me.SetValue(SettingsDKProperty, Value)
        End Set
    End Property

    <Obsolete("Moved settings dk search and set to InitSettingsDK that is called during loaded event")>
    Private Shared Sub SettingsDKChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
    End Sub

#End Region 'Data Konfig Property


#Region "Dashboard"


    ''' <summary>
    ''' Only the left Ctrl, Alt and Shift with D count; switching on awaits an administrator check,
    ''' and switching off does not.
    ''' </summary>
    Private Async Sub OptionWindowKeyDownHandler(sender As Object, e As KeyEventArgs)
        Try
            If sender Is Nothing OrElse Not TypeOf sender Is Window Then
                Return
            End If
            Dim senderWindow As Window = CType(sender, Window)
            Dim windowContent As Object = senderWindow.Content
            If windowContent Is Nothing OrElse Not TypeOf windowContent Is simonDashboardOptions Then
                Return
            End If
            Dim options As simonDashboardOptions = CType(windowContent, simonDashboardOptions)
            If e.Key = Key.D AndAlso Keyboard.IsKeyDown(Key.LeftCtrl) AndAlso Keyboard.IsKeyDown(Key.LeftAlt) AndAlso Keyboard.IsKeyDown(Key.LeftShift) Then
                ' The state is captured before the await, so the toggle flips the value that was
                ' current when the key was pressed.
                Dim developerModePreviousState As Boolean = Me._DeveloperModeActive
                If developerModePreviousState = False Then
                    Dim isAdmin As Boolean = Await Me.VerifyAdministrator()
                    If isAdmin = False Then
                        Return
                    End If
                End If
                Me._DeveloperModeActive = Not developerModePreviousState
                options.SetDeveloperMode(Me._DeveloperModeActive)
                Dim consoleText As String = String.Format(SiMon_Languages.Resources.developer_mode, Me._DeveloperModeActive)
                Console.WriteLine(consoleText)
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region

End Class
