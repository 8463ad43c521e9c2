Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports SiMon_Classes
Imports SiMon_Languages
Imports System.Windows
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.CompilerServices.RuntimeHelpers
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' A message board control configured by a single TargetSystem string; it inherits from
''' SimonControlBase like the other controls.
''' </summary>
Public Class simonMessageBoard
	Inherits SimonControlBase

	Public Sub New()
		' Dieser Aufruf ist für designer erforderlich.
		InitializeComponent()
	End Sub

#Region "Dependency Properties"
	''' <summary>
	''' TargetSystem is a string dependency property defaulting to "". Because it is flagged
	''' AffectsRender, setting it invalidates the control's rendering and raises
	''' TargetSystemChanged.
	''' </summary>
	Public Shared ReadOnly TargetSystemProperty As DependencyProperty = DependencyProperty.Register(
		"TargetSystem", GetType(String), GetType(simonMessageBoard), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetSystemChanged)))
	Public Property TargetSystem As String
		Get
			Return DirectCast(GetValue(TargetSystemProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(TargetSystemProperty, value)
		End Set
	End Property
	Private Shared Sub TargetSystemChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Try
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub
#End Region

	Private Sub lbDel_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles lbDel.MouseLeftButtonUp
		Try

		Catch ex As Exception
			' The exception is logged rather than rethrown, so a failure in this click handler
			' does not reach the WPF dispatcher.
			Logging.LogError(ex)
		End Try
	End Sub
End Class
