' Describes one dashboard item and raises PropertyChanged on every set so WPF bindings follow. The
' item covers its content kind, XAML name and replacements, header, background, size, position and
' stacking order. Because of the opt-in mode, only members marked JsonProperty are serialized, so
' the background is stored as a string while the Color and brush exist only at run time. Setting
' BackgroundColor keeps the string and brush in step, but setting the string alone leaves them as
' they were.
Imports System.ComponentModel
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports PelroVan.WPF.Business

<JsonObject(MemberSerialization.OptIn)>
Public Class clsDashboardItemSetting
  Implements INotifyPropertyChanged
  <JsonProperty()>
  Public Property ContentType As DashboardItemContentType
    Get
      Return _ContentType
    End Get
    Set(value As DashboardItemContentType)
      _ContentType = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _ContentType As DashboardItemContentType
  <JsonProperty()>
  Public Property XAMLName As String
    Get
      Return _XAMLName
    End Get
    Set(value As String)
      _XAMLName = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _XAMLName As String

  <JsonProperty()>
  Public Property XAMLReplaces As String
    Get
      Return _XAMLReplaces
    End Get
    Set(value As String)
      _XAMLReplaces = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _XAMLReplaces As String

  <JsonProperty()>
  Public Property ItemHeader As String
    Get
      Return _ItemHeader
    End Get
    Set(value As String)
      _ItemHeader = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _ItemHeader As String


  ''' <summary>
  ''' This is the persisted form of the background and defaults to "Transparent". This class does
  ''' not parse it back into BackgroundColor or BackgroundColorBrush, so after loading from JSON
  ''' those two keep their defaults until BackgroundColor is set.
  ''' </summary>
  <JsonProperty()>
  Public Property BackgroundColorString As String
    Get
      Return _BackgroundColorString
    End Get
    Set(value As String)
      _BackgroundColorString = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _BackgroundColorString As String = "Transparent"


  ''' <summary>
  ''' Not serialized. The setter raises change events for BackgroundColorString and
  ''' BackgroundColorBrush through their own setters before its own, so listeners see the derived
  ''' values before BackgroundColor is reported.
  ''' </summary>
  Public Property BackgroundColor As Color
    Get
      Return _BackgroundColor
    End Get
    Set(value As Color)
      _BackgroundColor = value
      BackgroundColorString = ColorParser.ParseColorToHex(value)
      BackgroundColorBrush = ColorParser.ColorToSolidColorBrush(value)
      RaisePropertyChanged()
    End Set
  End Property
  Private _BackgroundColor As Color


  Public Property BackgroundColorBrush As SolidColorBrush
    Get
      Return _BackgroundColorBrush
    End Get
    Set(value As SolidColorBrush)
      _BackgroundColorBrush = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _BackgroundColorBrush As SolidColorBrush

  ''' <summary>
  ''' Size, position and ZIndex are plain values with no validation here, and every set raises
  ''' PropertyChanged even when the value is unchanged.
  ''' </summary>
  <JsonProperty()>
  Public Property Height As Double
    Get
      Return _Height
    End Get
    Set(value As Double)
      _Height = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _Height As Double

  <JsonProperty()>
  Public Property Width As Double
    Get
      Return _Width
    End Get
    Set(value As Double)
      _Width = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _Width As Double

  <JsonProperty()>
  Public Property PosX As Double
    Get
      Return _PosX
    End Get
    Set(value As Double)
      _PosX = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _PosX As Double


  <JsonProperty()>
  Public Property PosY As Double
    Get
      Return _PosY
    End Get
    Set(value As Double)
      _PosY = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _PosY As Double


  <JsonProperty()>
  Public Property ZIndex As Integer
    Get
      Return _ZIndex
    End Get
    Set(value As Integer)
      _ZIndex = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _ZIndex As Integer


  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  ''' <summary>
  ''' CallerMemberName fills in the calling property's name, so each setter reports itself without a
  ''' string literal.
  ''' </summary>
  Private Sub RaisePropertyChanged(<CallerMemberName>
                                  Optional ByVal propertyName As String = "")
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class
