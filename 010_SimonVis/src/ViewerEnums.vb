''' <summary>Kind of chart a simonDiagramm2 draws.</summary>
Public Enum DiagramType
    Line
    Bar
    Pie
End Enum

''' <summary>Side of a diagram the legend stands on.</summary>
Public Enum LegendPlacement
    Left
    Right
End Enum

''' <summary>Which series a diagram refresh requests again: all, or only those without data.</summary>
Public Enum RefreshBehaviour
    All
    Missing
End Enum

''' <summary>What a changed diagram setting requires: new data, a new drawing (behaviour), or both.</summary>
Public Enum DiagramDataUpdateBehaviour
    Unset
    Data
    Behaviour
    DataAndBehaviour
End Enum

''' <summary>Look of the viewer's sliders.</summary>
Public Enum SliderTheme
    Regular
    RegularAlternative
    Flat
End Enum

''' <summary>Pages of the diagram options menu.</summary>
Public Enum DiagramMenuTarget
    Appearance
    ChartType
    Datakonfigs
    DeveloperMode
    Export
    Limits
    Reset
End Enum

''' <summary>Pages of the dashboard options menu.</summary>
Public Enum DashboardMenuTarget
    Content
    DeveloperMenu
End Enum

''' <summary>What a dashboard tile shows.</summary>
Public Enum DashboardItemContentType
    SimonXAML
End Enum

''' <summary>Axis of a diagram.</summary>
Public Enum AxisType
    XAxis
    YAxis
End Enum

''' <summary>Settings of the viewer that hold for the whole program.</summary>
Public Module AppSettings
    ''' <summary>True in the debug build of the viewer: extra log output.</summary>
    Public _DebuggerVersion As Boolean
End Module

''' <summary>How the numpad shows the digits typed: as asterisks (0) or as typed (1).</summary>
Public Enum PwDisplay
    Invisible = 0
    Visible = 1
End Enum
