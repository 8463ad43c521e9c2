' Shows the current and the newer version from a VersionUpdate and opens a hyperlink's target
' outside the app. The constructor copies both versions into properties that raise
' PropertyChanged, so bindings show them. The hyperlink handler launches the URI through the shell
' and reports failures in a message box.
Imports System.Windows.Navigation
Imports System.ComponentModel
Imports SiMon_Common.Models
Imports System.Runtime.CompilerServices
Imports System.Diagnostics


Public Class winNewVersionNotification
    Inherits MahApps.Metro.Controls.MetroWindow
    Implements INotifyPropertyChanged

    ' Fields
    Private _CurrentVersion As Version
    Private _UpdatedVersion As Version

    ' Events

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New(updateData As VersionUpdate)

        InitializeComponent()

        ' updateData must not be Nothing; both versions are set after InitializeComponent, so the
        ' loaded bindings receive the change notifications.
        Me.CurrentVersion = updateData.CurrentVersion
        Me.UpdatedVersion = updateData.UpdatedVersion


    End Sub

    Private Sub Hyperlink_RequestNavigate(sender As Object, e As RequestNavigateEventArgs)
        Try
            ' UseShellExecute True lets the operating system open the URI with its registered
            ' handler, such as the default browser, instead of treating it as an executable.
            Process.Start(New ProcessStartInfo(e.Uri.AbsoluteUri) With {.UseShellExecute = True})

        Catch ex As Exception
            Logging.LogError(ex)
            MessageBox.Show(Me, e.Uri.AbsoluteUri & Environment.NewLine & ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
        End Try
        ' Marked handled on success and on failure alike, so the event stops routing either way.
        e.Handled = True
    End Sub

    ' Public Properties
    Public Property CurrentVersion As Version
        Get
            Return _CurrentVersion
        End Get
        Set(value As Version)
            _CurrentVersion = value
            RaisePropertyChanged
        End Set
    End Property

    Public Property UpdatedVersion As Version
        Get
            Return _UpdatedVersion
        End Get
        Set(value As Version)
            _UpdatedVersion = value
            RaisePropertyChanged
        End Set
    End Property

    ' Private Methods    
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As string= "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
