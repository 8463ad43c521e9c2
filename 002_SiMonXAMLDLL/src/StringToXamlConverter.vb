' Turns a bound string into a WPF object tree by passing it to a shared DefaultXamlParserService,
' whose ParseXamlString supplies the default, x, SimonVis and CommonControls prefixes. A null or
' non-string value, or any parse failure, gives a placeholder TextBlock, and blank text gives an
' empty Grid.
Imports System.Windows.Data
Imports SiMon_Classes
Imports SiMon_Common.Interfaces.Services
Imports PelroVan.WPF.Services
Imports System.Windows.Controls
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Logging

Public Class StringToXamlConverter
    Implements IValueConverter

    ''' <summary>
    ''' One parser service is shared by every converter instance, and its parser context is set up
    ''' on the first parse.
    ''' </summary>
    Private Shared ReadOnly _Service As New DefaultXamlParserService(New WeakReferenceMessenger, New clsSimpleLogger("", True, True, clsMainLogger.LoggerPlatform.Windows, SimonLogLevel.Debug))
    '******************************************************************************************************************

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert


        Dim tb As New TextBlock With {.Text = "Unable to parse XAML"}

        Try


            If value Is Nothing Then Return tb
            If TypeOf (value) IsNot String Then Return tb
            Dim xamlString = DirectCast(value, String)

            ' Blank text is treated as nothing to show rather than as an error.
            If String.IsNullOrWhiteSpace(xamlString) Then Return New Grid

            Return _Service.ParseXamlString(xamlString)

        Catch ex As Exception
            'Something went wrong with the XAML, so return the 'empty' textblock
            Trace.WriteLine(ex)
        End Try
        Return tb

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
