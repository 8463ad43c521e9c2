Imports PelroVan.WPF.Controls

''' <summary>Window that shows (or edits, unless IsReadOnly) a piece of code in an AvalonEdit editor.</summary>
Public Class CodeEditorWindow
    Inherits Window

    Private ReadOnly _Editor As New BindableAvalonEditor

    Public Sub New(title As String, text As String)
        Me.Title = title
        Width = 900
        Height = 600
        _Editor.Text = text
        Content = _Editor
    End Sub

    Public Property IsReadOnly As Boolean
        Get
            Return _Editor.IsReadOnly
        End Get
        Set(value As Boolean)
            _Editor.IsReadOnly = value
        End Set
    End Property

    Public ReadOnly Property Text As String
        Get
            Return _Editor.Text
        End Get
    End Property
End Class
