Imports System.Runtime.CompilerServices
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup

Public Class simonMessageSiMonMulti
	Inherits SimonControlBase

	Public Sub New()
		' Dieser Aufruf ist für designer erforderlich.
		InitializeComponent()
	End Sub

End Class
