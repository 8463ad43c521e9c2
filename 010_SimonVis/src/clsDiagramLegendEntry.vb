' Provides one bindable legend row for a diagram data configuration, showing its title, unit,
' colours, current X and Y values, and hidden state. Each property setter stores its field and
' raises PropertyChanged under the property's own name, so WPF bindings update. Changing
' IsCurrentlyHidden also raises LegendRefreshRequest, letting the owner redraw the legend.
' UpdateLegendValues changes both readouts at once with a single notification.
Imports System.ComponentModel
Imports System.Windows.Media

Public Class clsDiagramLegendEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raised only from the IsCurrentlyHidden setter, after PropertyChanged. It fires even when the
    ''' new value equals the old one.
    ''' </summary>
    Public Event LegendRefreshRequest As EventHandler

    Private _DiagramDK As clsDiagramDataKonfig
    Private _EntryTitle As String
    Private _EntryTextColorBrush As SolidColorBrush
    Private _EntryColorString As String
    Private _EntryBrushColor As SolidColorBrush
    Private _X As String
    Private _Y As String
    Private _ValueUnit As String
    Private _IsCurrentlyHidden As Boolean
    Private _CurrentlyExistingValues As Long

    Public Property DiagramDK As clsDiagramDataKonfig
        Get
            Return Me._DiagramDK
        End Get
        Set(value As clsDiagramDataKonfig)
            Me._DiagramDK = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property EntryTitle As String
        Get
            Return Me._EntryTitle
        End Get
        Set(value As String)
            Me._EntryTitle = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property EntryTextColorBrush() As SolidColorBrush
        Get
            Return Me._EntryTextColorBrush
        End Get
        Set(value As SolidColorBrush)
            Me._EntryTextColorBrush = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property EntryColorString As String
        Get
            Return Me._EntryColorString
        End Get
        Set(value As String)
            Me._EntryColorString = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property EntryBrushColor() As SolidColorBrush
        Get
            Return Me._EntryBrushColor
        End Get
        Set(value As SolidColorBrush)
            Me._EntryBrushColor = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property X As String
        Get
            Return Me._X
        End Get
        Set(value As String)
            Me._X = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property Y As String
        Get
            Return Me._Y
        End Get
        Set(value As String)
            Me._Y = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property ValueUnit As String
        Get
            Return Me._ValueUnit
        End Get
        Set(value As String)
            Me._ValueUnit = value
            RaisePropertyChanged()
        End Set
    End Property

    Public Property IsCurrentlyHidden As Boolean
        Get
            Return Me._IsCurrentlyHidden
        End Get
        Set(value As Boolean)
            Me._IsCurrentlyHidden = value
            RaisePropertyChanged()

            RaiseEvent LegendRefreshRequest(Me, EventArgs.Empty)
        End Set
    End Property

    Public Property CurrentlyExistingValues As Long
        Get
            Return Me._CurrentlyExistingValues
        End Get
        Set(value As Long)
            Me._CurrentlyExistingValues = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Writes the backing fields directly, bypassing the setters, so two value changes cost one
    ''' notification instead of two.
    ''' </summary>
    Public Sub UpdateLegendValues(x As String, y As String)
        Me._X = x
        Me._Y = y

        ' A Nothing property name tells WPF bindings that every property on this object may have
        ' changed, so X and Y are both re-read.
        RaisePropertyChanged(Nothing)
    End Sub


    ''' <summary>
    ''' diagdk must not be Nothing because its DK supplies the title and unit. The setters raise
    ''' PropertyChanged here, but no handler can be attached yet.
    ''' </summary>
    Public Sub New(diagdk As clsDiagramDataKonfig)
        Me.DiagramDK = diagdk
        Me.EntryTitle = diagdk.DK.bez
        Me.ValueUnit = diagdk.DK.Einheit
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Setters call this with no argument, so CallerMemberName supplies the calling property's
    ''' name.
    ''' </summary>
    Private Sub RaisePropertyChanged( <System.Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

End Class
