Imports System.ComponentModel

''' <summary>
''' Holds one schema entry whose three properties each raise PropertyChanged from their setters,
''' even when the assigned value is unchanged.
''' </summary>
Public Class XAMLSchemaItem : Implements INotifyPropertyChanged
  Private _SchemaName As String

  Public Property SchemaName As String
    Get
      Return _SchemaName
    End Get
    Set(value As String)
      _SchemaName = value
      ' No argument is passed, so CallerMemberName supplies "SchemaName" as the changed property's
      ' name.
      RaisePropertyChanged()
    End Set
  End Property

  Private _Description As String

  ''' <summary>
  ''' Falls back to SchemaName when no description is set. Changing SchemaName raises a notification
  ''' only for SchemaName, not for Description.
  ''' </summary>
  Public Property Description As String
    Get
      ' Whitespace-only text also counts as unset, so a Description of "  " reads back as
      ' SchemaName.
      If String.IsNullOrWhiteSpace(_Description) Then Return Me.SchemaName
      Return _Description
    End Get
    Set(value As String)
      _Description = value
      RaisePropertyChanged()
    End Set
  End Property

  Private _ReplaceTags As String

  Public Property ReplaceTags As String
    Get
      Return _ReplaceTags
    End Get
    Set(value As String)
      _ReplaceTags = value
      RaisePropertyChanged()
    End Set
  End Property

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' The compiler fills propertyName with the calling member's name.
  ''' </summary>
  Private Sub RaisePropertyChanged(<System.Runtime.CompilerServices.CallerMemberName>
                                  Optional ByVal propertyName As String = "")
    ' RaiseEvent does nothing when no handler is attached.
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub

End Class
