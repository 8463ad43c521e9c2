' Handles the chart type buttons of the diagram options. The click handler reads the clicked
' element's tag as the requested DiagramType and compares it with the type currently selected in
' the settings. It raises ChangeDiagramType only when the two differ, leaving the actual switch to
' whoever handles the event.
Imports System.ComponentModel
Imports System.Windows
Imports SiMon_Classes

Public Class simonDiagramChartTypeOption
    Private ReadOnly _DiagramSettings As clsDiagramSettings

    Public Sub New(settings As clsDiagramSettings)

        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        _DiagramSettings = settings

    End Sub


    Private Sub SetDiagramTypeHandler(sender As Object, e As RoutedEventArgs)
        Try

            Dim cdt As DiagramType = _DiagramSettings.SelectedDiagramType
            Dim ndt As DiagramType = DiagramType.Line

            If TypeOf sender Is FrameworkElement Then
                Dim ntypetemp As DiagramType = CType(sender, FrameworkElement).GetTag(Of DiagramType)()
                ' A tag value of 0, or a sender that is not a FrameworkElement, falls back to
                ' Line.
                If Not ntypetemp = 0 Then
                    ndt = ntypetemp
                End If
            End If

            If cdt = ndt Then
                Exit Sub
            End If

            RaiseChangeDiagramType(ndt)

        Catch ex As Exception
            ' Errors are logged and not rethrown, so a bad click never escapes the handler.
            Logging.LogError(ex)
        End Try

    End Sub

    Public Event ChangeDiagramType As EventHandler(Of DiagramType)

    Private Sub RaiseChangeDiagramType(newType As DiagramType)

        RaiseEvent ChangeDiagramType(Me, newType)

    End Sub


End Class
