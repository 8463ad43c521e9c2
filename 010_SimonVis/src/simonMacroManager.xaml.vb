Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Markup
Imports SiMon_Classes

Public Class simonMacroManager
	Inherits SimonControlBase

	''' <summary>
	''' Holds the cached macro matched by TargetMacro. It stays Nothing until a match is found, and
	''' in that case saving does nothing.
	''' </summary>
	Dim Macro As clsMacro = Nothing

	Public Sub New()
		' Dieser Aufruf ist für designer erforderlich.
		InitializeComponent()
	End Sub

#Region "Dependency Properties"
	Public Shared ReadOnly TargetMacroProperty As DependencyProperty = DependencyProperty.Register(
		"TargetMacro", GetType(String), GetType(simonMacroManager), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsRender, New PropertyChangedCallback(AddressOf TargetMacroChanged)))
	Public Property TargetMacro As String
		Get
			Return DirectCast(GetValue(TargetMacroProperty), String)
		End Get
		Set(ByVal value As String)
			SetValue(TargetMacroProperty, value)
		End Set
	End Property
	Private Shared Sub TargetMacroChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
		Try
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub
#End Region

	Private Sub userControl_Loaded(sender As Object, e As RoutedEventArgs) Handles userControl.Loaded
		Try
			' The macro is found by exact sName match. With no match, nothing is loaded and the
			' control stays empty.
			If CacheInstance.CachedMacros.Any(Function(x) x.sName = TargetMacro) Then
				Macro = CacheInstance.CachedMacros.First(Function(x) x.sName = TargetMacro)

				lbName.Content = Macro.sName
				' The first template whose sName equals the macro's refMacroVorlage supplies the
				' XAML that renders the macro.
				For Each vorlage As clsMacroVorlage In CacheInstance.CachedMacroVorlagen
					If vorlage.sName = Macro.refMacroVorlage Then
						' The parser context maps the default and "x" prefixes to the standard WPF
						' XAML namespaces and "SimonVis" to the control library, so template XAML
						' can use these prefixes without declaring them.
						Dim context As New ParserContext()
						context.XmlnsDictionary.Add("", "http://schemas.microsoft.com/winfx/2006/xaml/presentation")
						context.XmlnsDictionary.Add("x", "http://schemas.microsoft.com/winfx/2006/xaml")
						context.XmlnsDictionary.Add("SimonVis", "clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary")

						'Convert string to stream
						Dim ByteArray As Byte() = System.Text.Encoding.UTF8.GetBytes(vorlage.MacroXAML)
						' XamlReader.Load reads from a stream here, so the template string is
						' wrapped in a UTF-8 memory stream.
						Dim stream As System.IO.Stream = New System.IO.MemoryStream(ByteArray)
						gdMacManMain.Children.Add(XamlReader.Load(stream, context))

						' This assumes the template's root element is a Grid and is the only child
						' of gdMacManMain. Bindings inside the template then resolve against the
						' macro object, so edits in the UI change Macro directly. A non-Grid root
						' makes the cast throw, and the error is logged.
						CType(gdMacManMain.Children(0), Grid).DataContext = Macro

						Exit For
					End If
				Next
			End If

		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

	Private Sub btSpeichern_Click(sender As Object, e As RoutedEventArgs) Handles btSpeichern.Click
		Try
			If Macro Is Nothing Then Return

			' Sends the macro as currently edited through the template bindings.
			CacheInstance.WebsocketSender.SendViewerMacro(Macro)
		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub

	Private Sub userControl_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles userControl.MouseLeftButtonUp
		Try
			' A Ctrl+click shows diagnostic text: the target name, the referenced template, and
			' that template's macro text and XAML.
			If Keyboard.IsKeyDown(Key.LeftCtrl) Or Keyboard.IsKeyDown(Key.RightCtrl) Then
				Dim msg As String = ""
				msg = "TargetMacro: " & TargetMacro

				If CacheInstance.CachedMacros.Any(Function(x) x.sName = TargetMacro) Then
					' This also reassigns the Macro field that the save button uses.
					Macro = CacheInstance.CachedMacros.First(Function(x) x.sName = TargetMacro)
					msg = msg & Environment.NewLine & "MacroVorlage: " & Macro.refMacroVorlage
					For Each vorlage As clsMacroVorlage In CacheInstance.CachedMacroVorlagen
						If vorlage.sName = Macro.refMacroVorlage Then
							msg = msg & Environment.NewLine & "Macro: " & Environment.NewLine & vorlage.MacroText
							msg = msg & Environment.NewLine & "MacroXAML: " & Environment.NewLine & vorlage.MacroXAML
							Exit For
						End If

					Next
				End If

				' The mouse position is converted to screen coordinates for placing the info
				' popup.
				Dim pos As Point = PointToScreen(Mouse.GetPosition(Me))
				ShowSimonInfoWithText(msg, pos)
			End If

		Catch ex As Exception
			Logging.LogError(ex)
		End Try
	End Sub
End Class
