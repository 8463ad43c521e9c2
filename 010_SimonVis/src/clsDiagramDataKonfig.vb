' Links a diagram to a data configuration and stores how its series is drawn: color, line
' thickness and visibility. Only DKSName and the display settings are serialized, not the DK
' object itself. After deserialization through the parameterless constructor, DK stays Nothing and
' only the name is restored.
Imports System.ComponentModel
Imports System.Windows.Media
Imports Newtonsoft.Json
Imports SiMon_Classes
Imports PelroVan.WPF.Business

<JsonObject(MemberSerialization.OptIn)>
Public Class clsDiagramDataKonfig
  Implements INotifyPropertyChanged


  <JsonProperty()>
  Public Property DKSName As String
    Get
      Return _DKSName
    End Get
    Set(value As String)
      _DKSName = value
      RaisePropertyChanged()
    End Set
  End Property
  Dim _DKSName As String

  Public Property DK As clsDataKonfig

  ''' <summary>
  ''' Derived from DiagramColorString rather than stored. Reading falls back to black when the
  ''' string cannot be parsed, and setting Nothing is ignored. Change notifications come from
  ''' DiagramColorString, not from this property.
  ''' </summary>
  Public Property DiagramColor As Color?
    Get
      Dim color = ColorParser.ParseStringColorToColor(Me.DiagramColorString)
      If (Not color.HasValue) Then
        Return Colors.Black
      Else
        Return color
      End If
    End Get
    Set(value As Color?)
      If (Not value.HasValue) Then Return
      Me.DiagramColorString = ColorParser.ParseColorToHex(value.Value)
    End Set
  End Property

  <JsonProperty()>
  Public Property DiagramColorString As String
    Get
      ' A null or blank stored value also reads as opaque black.
      If String.IsNullOrWhiteSpace(_DiagramColorString) Then Return "#FF000000"
      Return _DiagramColorString
    End Get
    Set(value As String)
      _DiagramColorString = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _DiagramColorString As String = "#FF000000"


  <JsonProperty()>
  Public Property LineThickness As Double
    Get
      Return _LineThickness
    End Get
    Set(value As Double)
      _LineThickness = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _LineThickness As Double = 1

  <JsonProperty()>
  Public Property IsHidden As Boolean
    Get
      Return _IsHidden
    End Get
    Set(value As Boolean)
      _IsHidden = value
      RaisePropertyChanged()
    End Set
  End Property
  Private _IsHidden As Boolean = False

  Public Sub New()
    ' Only for deserialization
  End Sub

  Public Sub New(dk As clsDataKonfig)
    MyBase.New
    ' A configuration is required. DKSName is copied from its sName, so later changes to the
    ' configuration's name are not reflected here.
    If dk Is Nothing Then Throw New ArgumentNullException(NameOf(dk))
    Me.DK = dk
    Me.DKSName = dk.sName
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
  Private Sub RaisePropertyChanged(<System.Runtime.CompilerServices.CallerMemberName>
                                  Optional ByVal propertyName As String = "")
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
  End Sub
End Class
