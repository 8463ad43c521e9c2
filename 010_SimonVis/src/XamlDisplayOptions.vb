Imports System.Globalization

''' <summary>
''' Holds options for the simonViewerDisplayControl which is responsible for editing the options here.
''' </summary>
Public Class XamlDisplayOptions
    ''' <summary>
    ''' Indicates wether or not the SiMon Xaml Viewer should start the logging thread, for actively update data.
    ''' </summary>
    ''' <returns></returns>
    Public Property StartLoggingThread As Boolean = True

    ''' <summary>
    ''' Indicates, wether the schema, that is loaded will be used in preview-mode.
    ''' If so, the active name of a schema might change to (preview!).
    ''' </summary>
    ''' <returns></returns>
    Public Property IsPreview As Boolean = False

    ''' <summary>
    ''' Gets or sets a boolean value, which indicates the state of child (popout) window.
    ''' </summary>
    ''' <returns></returns>
    Public Property IsPopoutWindow As Boolean = False

    ''' <summary>
    ''' Indicates, wether exceptions and debug information on the control should be shown or hidden. Set it to True to show this information.
    ''' </summary>
    ''' <returns></returns>
    Public Property ShowExceptionContent As Boolean = False

    ''' <summary>
    ''' Controls the visibility of the viewerdisplaycontrol's nav bar at the top of the screen. Set this to false in your code to hide the nav-bar.
    ''' </summary>
    ''' <returns></returns>
    Public Property HasNavigation As Boolean = True

    ''' <summary>
    ''' Get or set the culture, the simon pro displays its control with.
    ''' </summary>
    ''' <returns></returns>
    Public Property Culture As CultureInfo = Nothing


    ''' <summary>
    ''' The version of the viewer. Used to check for compatibility.
    ''' </summary>
    ''' <returns></returns>
    Public Property ViewerVersion As Version = Nothing
End Class
