' Shows a gallery of brush resources. Once the window has loaded, a fixed list of resource keys is
' looked up, and each match whose type is a Brush is wrapped in a ResourceIcon. The results are
' added to the observable Icons collection, which the view can bind to.
Imports System.Collections.ObjectModel
Imports System.Windows.Media

Public Class winResourceIcons
    Public ReadOnly Property Icons As New ObservableCollection(Of ResourceIcon)

    ''' <summary>
    ''' Keys to display. Each must name a resource this window can reach, and a duplicate key would
    ''' add the same icon twice.
    ''' </summary>
    Private ReadOnly _ResourceNames As New List(Of String) From {"StarStyle", "PV01", "Holzbrenner01", "Oelbrenner01", "BHKW01", "Brunnen01", "Gaskessel01", "Schichtspeicher01", "Pumpe01", "Pumpe02", "Pumpe02running", "Waermepumpe01", "inkfox_Warning_notification", "pixelowl_home", "home_black", "linebird_housesilhouette", "PenLightBulb1", "PenLightBulb2", "vectorhare_Lightbulb_OnOff_2", "vectorhare_Lightbulb_OnOff_1", "PenFlame1", "flame1", "glyphwren_red_green_OK_not_OK_Icons_3", "glyphwren_red_green_OK_not_OK_Icons_1", "PenBattery1", "PenBattery2", "PenBattery3", "sketchmole_Car_Battery", "Simon_Logo", "xNet_Logo", "battery_Brush1", "battery", "batterycaution", "power_buttons_Brush1", "power_buttons_Brush2", "power_buttons_OFF", "power_buttons_Brush3", "power_buttons_ON", "MovieBrush1", "MovieBrush2", "Movie", "Cloud", "Kaminkehrer01", "Clock01_Brush1", "Clock01", "ThermometerBrush1", "ThermometerBrush2", "ThermometerBrush3", "ThermometerPen1", "ThermometerPen2", "ThermometerPen3", "Thermometer01", "Waermetauscher01", "UndoArrow_Black", "Close_Black"}

    Public Sub New()
        InitializeComponent()
        AddHandler Loaded, AddressOf LoadedHandler
    End Sub

    Private Sub LoadedHandler(sender As Object, e As EventArgs)
        LoadLocalResources()
    End Sub

    Private Sub LoadLocalResources()
        'load all BrushResources and display them on screen
        For Each resourceName As String In _ResourceNames.Order
            Dim resource As Object = FindResource(resourceName)
            If resource Is Nothing Then Continue For
            ' Only resources whose runtime type derives from Brush are kept. Resources of any
            ' other type are skipped silently, so a key can stay in the list without producing an
            ' icon.
            If Not resource.GetType.IsAssignableTo(GetType(Brush)) Then
                Continue For
            End If

            Dim newIcon As New ResourceIcon With {
                .ResourceName = resourceName,
                .ResourceObject = resource
            }
            Icons.Add(newIcon)
        Next
    End Sub
End Class
