' Implements a text control that is tied to one data configuration key through TargetDataKonfig.
' Releasing the left mouse button with Ctrl held shows a popup naming that key. A plain click
' instead opens a modal winSimonTextChange dialog, passing the cache, the key, a new-versus-edit
' flag and a multi-line flag. Typ, MultiLine and showDatum are strings that the click handler
' interprets case-insensitively to pick those options and to decide whether a row of the dialog is
' hidden.
Imports SiMon_Classes
Imports SiMon_Languages
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Interaction logic for simonText.xaml
''' </summary>
Partial Public Class simonText
    Inherits SimonControlBase


    Sub New()
        InitializeComponent()
    End Sub

#Region "Events"

#End Region

#Region "Bindung"

    ''' <summary>
    ''' All four properties are strings with an empty-string default, including the ones that act as
    ''' flags.
    ''' </summary>
    Public Shared ReadOnly TargetDataKonfigProperty As DependencyProperty = DependencyProperty.Register(NameOf(TargetDataKonfig), GetType(String), GetType(simonText), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TargetDataKonfigChanged))
    Public Shared ReadOnly TypProperty As DependencyProperty = DependencyProperty.Register(NameOf(Typ), GetType(String), GetType(simonText), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf TypChanged))
    Public Shared ReadOnly showDatumProperty As DependencyProperty = DependencyProperty.Register(NameOf(showDatum), GetType(String), GetType(simonText), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf showDatumChanged))
    Public Shared ReadOnly MultiLineProperty As DependencyProperty = DependencyProperty.Register(NameOf(MultiLine), GetType(String), GetType(simonText), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, AddressOf MultiLineChanged))

    Public Property TargetDataKonfig As String
        Get
            Return DirectCast(GetValue(TargetDataKonfigProperty), String)
        End Get
        Set(value As String)
            SetValue(TargetDataKonfigProperty, value)
        End Set
    End Property
    Private Shared Sub TargetDataKonfigChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub


    Public Property Typ As String
        Get
            Return DirectCast(GetValue(TypProperty), String)
        End Get

        Set(ByVal value As String)
            SetValue(TypProperty, value)
        End Set
    End Property
    Private Shared Sub TypChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property showDatum As String
        Get
            Return DirectCast(GetValue(showDatumProperty), String)
        End Get
        Set(value As String)
            SetValue(showDatumProperty, value)
        End Set
    End Property

    Private Shared Sub showDatumChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    Public Property MultiLine As String
        Get
            Return DirectCast(GetValue(MultiLineProperty), String)
        End Get
        Set(value As String)
            SetValue(MultiLineProperty, value)
        End Set
    End Property

    Private Shared Sub MultiLineChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

#End Region 'Bindung

    Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
        Try
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This handles the MouseLeftButtonUp of userControl, so a click anywhere on the control
    ''' triggers it.
    ''' </summary>
    Private Sub lbContent_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
        Try
            ' The cache is fetched before the Ctrl test, although only the dialog branch uses it.
            Dim cachedb As clsCache = CacheInstance
            ' Or evaluates both key checks, but the result matches OrElse because each check only
            ' reads keyboard state.
            If (Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl)) Then
                Dim description As String = ""
                description = "DataKonfig: " & TargetDataKonfig
                Dim sp As Point = PointToScreen(Mouse.GetPosition(Me))
                ShowSimonInfoWithText(description, sp)
            Else
                Dim MultiLine_ As Boolean = False
                ' Only the text TRUE, in any letter case, turns multi-line on; an empty string,
                ' "1" or "yes" all leave it off.
                If UCase(MultiLine) = "TRUE" Then MultiLine_ = True
                Dim dk As String = TargetDataKonfig
                Dim stexc As winSimonTextChange
                ' Only NEW passes True as the third constructor argument. EDIT and every other
                ' value, including the empty default, construct the dialog the same way.
                Select Case UCase(Typ)
                    Case "EDIT"
                        stexc = New winSimonTextChange(cachedb, dk, False, MultiLine_)
                    Case "NEW"
                        stexc = New winSimonTextChange(cachedb, dk, True, MultiLine_)
                    Case Else
                        stexc = New winSimonTextChange(cachedb, dk, False, MultiLine_)
                End Select
                ' With the default empty string the row stays visible. Only FALSE, in any case,
                ' sets the height of row index 1 of the dialog's gdMain to zero, which needs at
                ' least two row definitions. A Nothing value would throw here and be logged below.
                If showDatum.ToUpper = "FALSE" Then
                    stexc.gdMain.RowDefinitions(1).Height = New GridLength(0)
                End If
                ' ShowDialog blocks until the window closes, and its result is not used.
                stexc.ShowDialog()
            End If
        Catch ex As Exception
            Logging.LogError(ex)

        End Try
    End Sub

End Class
