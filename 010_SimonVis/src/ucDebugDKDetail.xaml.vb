' A debug view that shows the LastValue of one clsDataKonfig in the AvalonLastValue editor and
' refreshes it whenever the item raises ValueChanged. The constructor binds the item as
' DataContext and subscribes to ValueChanged. The close button unsubscribes before raising
' WantsToClose, so closing through that path releases the item's reference to the view. JSON and
' XML toggles can reformat the text as indented output and exclude each other. Every text update
' goes through the application dispatcher.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Text.Json
Imports System.Xml
Imports SiMon_Classes

Public Class ucDebugDKDetail
    Implements INotifyPropertyChanged

    Sub New(selectedDK As clsDataKonfig)
        InitializeComponent()
        ' With no item, nothing is bound, the editor stays empty and no handler is attached.
        If selectedDK Is Nothing Then Return
        DataContext = selectedDK
        ' Assigns the backing field directly, so no PropertyChanged is raised during construction.
        _SelectedDK = selectedDK
        AvalonLastValue.Text = selectedDK.LastValue

        ' Subscribe changes of values
        AddHandler Me._SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged

    End Sub

    Private _SelectedDK As clsDataKonfig
    Public Property SelectedDK As clsDataKonfig
        Get
            Return _SelectedDK
        End Get
        Set(value As clsDataKonfig)
            ' Replacing the item only notifies bindings; the ValueChanged handler stays attached
            ' to the item that was passed to the constructor.
            _SelectedDK = value
            RaisePropertyChanged()
        End Set
    End Property



    Private _JsonFormatActive As Boolean = False
    Public Property JsonFormatActive As Boolean
        Get
            Return _JsonFormatActive
        End Get
        Set(value As Boolean)
            _JsonFormatActive = value
            RaisePropertyChanged()
        End Set
    End Property

    Private _XmlFormatActive As Boolean = False
    Public Property XmlFormatActive As Boolean
        Get
            Return _XmlFormatActive
        End Get
        Set(value As Boolean)
            _XmlFormatActive = value
            RaisePropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The text is parsed into a JsonElement and reserialized with indentation, so {"a":1} comes
    ''' back on three lines with the key indented. Text that fails to parse is returned unchanged.
    ''' </summary>
    Public Shared Function PrettyJson(unPrettyJson As String) As String
        Dim options As JsonSerializerOptions = New JsonSerializerOptions() With {.WriteIndented = True}
        Dim jsonElement As Object
        Try
            jsonElement = JsonSerializer.Deserialize(Of JsonElement)(unPrettyJson)
        Catch ex As Exception
            Return unPrettyJson
        End Try

        Return JsonSerializer.Serialize(jsonElement, options)
    End Function

    ''' <summary>
    ''' XDocument.ToString indents nested elements and omits any XML declaration; malformed input is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function PrettyXml(unPrettyXml As String) As String
        Try
            Dim doc As Xml.Linq.XDocument = Xml.Linq.XDocument.Parse(unPrettyXml)
            Return doc.ToString
        Catch ex As Exception
            Return unPrettyXml
        End Try
    End Function

    'Close-Event
    Public Event WantsToClose As EventHandler(Of WantsToCloseEventArgs)

    ''' <summary>
    ''' Unsubscribing first stops the item from calling back into a view that is being closed.
    ''' </summary>
    Private Sub CloseButton_Click(sender As Object, e As RoutedEventArgs)
        If _SelectedDK IsNot Nothing Then
            RemoveHandler _SelectedDK.ValueChanged, AddressOf clsDataKonfig_LastValueChanged
        End If
        RaiseWantsToClose()
    End Sub

    Private Sub RaiseWantsToClose()
        RaiseEvent WantsToClose(Me, New WantsToCloseEventArgs())
    End Sub

    Private Sub Button_Click_Json(sender As Object, e As RoutedEventArgs)

        ' Clicking JSON while XML is active undoes the click, and the text stays XML-formatted.
        If XmlFormatActive = True Then
            'Button reset, if active
            JsonButton.IsChecked = False
            JsonFormatActive = False
        Else

            'normal Toggle-Behaviour
            If JsonButton.IsChecked = True Then
                Dim lastValue = SelectedDK.LastValue
                Application.Current.Dispatcher.Invoke(Sub() AvalonLastValue.Text = PrettyJson(lastValue))
                JsonFormatActive = True
            Else
                ' Unchecking leaves the formatted text visible until the next value change, which
                ' then shows the raw value.
                JsonFormatActive = False
            End If
        End If
    End Sub

    Private Sub Button_Click_Xml(sender As Object, e As RoutedEventArgs)

        ' This mirrors the JSON handler: an XML click is undone while JSON is active.
        If JsonFormatActive = True Then
            'Button reset, if active
            XmlButton.IsChecked = False
            XmlFormatActive = False
        Else
            'normal Toggle-Behaviour

            If XmlButton.IsChecked = True Then
                Dim lastValue = SelectedDK.LastValue
                Application.Current.Dispatcher.Invoke(Sub() AvalonLastValue.Text = PrettyXml(lastValue))
                XmlFormatActive = True
            Else
                XmlFormatActive = False
            End If

        End If


    End Sub


    'Debug 
    Private Sub clsDataKonfig_LastValueChanged(sender As Object, e As PropertyChangedEventArgs)

        ' ValueChanged may be raised off the UI thread, so the text is set through
        ' Dispatcher.Invoke, which blocks the raiser until the editor is updated. JSON is checked
        ' before XML, but both flags are never true at the same time.
        Dim lastvalue = SelectedDK.LastValue
        If JsonFormatActive = True Then
            lastvalue = PrettyJson(lastvalue)
        ElseIf XmlFormatActive = True Then
            lastvalue = PrettyXml(lastvalue)
        End If
        Application.Current.Dispatcher.Invoke(Sub() AvalonLastValue.Text = lastvalue)

    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged


    ''' <summary>
    ''' CallerMemberName fills in the calling setter's property name, such as JsonFormatActive.
    ''' </summary>
    Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = "")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub


End Class
