Imports System.Globalization

Public Module modCultureExtensions
    ''' <summary>
    ''' Both cultures use German formats, with a comma as decimal separator and a period as group
    ''' separator, so 1234.5 prints as 1234,5.
    ''' </summary>
    Public ReadOnly _WebsocketCulture As New CultureInfo("de-DE")
    Public ReadOnly _ViewerInputCulture As New CultureInfo("de-DE")

    ''' <summary>
    ''' Converts the double value to a string in the language of the viewer.
    ''' </summary>
    ''' <param name="value">The value to convert.</param>
    ''' <returns>The string.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToWebsocketString(value As Double) As String
        ' The output follows _WebsocketCulture whatever the thread's current culture is.
        Return value.ToString(_WebsocketCulture)
    End Function

    ''' <summary>
    ''' Converts the datetime value to a string in the language of the viewer.
    ''' </summary>
    ''' <param name="value">The value to convert.</param>
    ''' <returns>The string.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToWebsocketString(value As DateTime) As String
        ' Uses the German general pattern: day, month and year separated by periods, then a
        ' 24-hour time.
        Return value.ToString(_WebsocketCulture)
    End Function

    ''' <summary>
    ''' Converts the double value to a string in the language of the viewer input cultur.
    ''' </summary>
    ''' <param name="value">The value to convert.</param>
    ''' <returns>The string.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToViewerInputString(value As Double) As String
        Return value.ToString(_WebsocketCulture)
    End Function

    ''' <summary>
    ''' Converts the datetime value to a string in the language of the viewer input cultur.
    ''' </summary>
    ''' <param name="value">The value to convert.</param>
    ''' <returns>The string.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function ToViewerInputString(value As DateTime) As String
        Return value.ToString(_WebsocketCulture)
    End Function

    ''' <summary>
    ''' Convert a double value from a string which was deliverd by a webocket client. If the string would not convertible the default value will be used instead.
    ''' </summary>
    ''' <param name="value">The value which has to be converted.</param>
    ''' <param name="defaultIfNotParsable">Optional default value. If the string not convertible then the default value i returned. If no defaultvalue was given, then zero is the default.</param>
    ''' <returns>The converted double or the default value, if the convertion is not possible.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function FromWebsocketToDouble(value As String, Optional defaultIfNotParsable As Double = 0) As Double
        Dim parsedValue As Double = defaultIfNotParsable
        ' TryParse sets the out value to zero on failure, so the default has to be returned
        ' explicitly. NumberStyles.Any accepts group separators and currency symbols, so "1.234,5"
        ' parses as 1234.5.
        If Double.TryParse(value, NumberStyles.Any, _WebsocketCulture, parsedValue) Then
            Return parsedValue
        Else
            Return defaultIfNotParsable
        End If
    End Function

    ''' <summary>
    ''' Convert a datetime value from a string which was deliverd by a webocket client. If the string would not convertible then the default value will be used instead.
    ''' </summary>
    ''' <param name="value">The value which has to be converted.</param>
    ''' <param name="defaultIfNotParsable">Optional default value. If the string not convertible then the default value i returned.</param>
    ''' <returns>The converted datetime or the default value, if the convertion is not possible.</returns>
    <Runtime.CompilerServices.Extension()>
    Public Function FromWebsocketToDateTime(value As String, Optional defaultIfNotParsable As DateTime? = Nothing) As DateTime?
        Dim parsedValue As DateTime = Nothing
        ' Without a supplied default, unparsable or Nothing input returns Nothing rather than
        ' DateTime.MinValue.
        If DateTime.TryParse(value, _WebsocketCulture, DateTimeStyles.None, parsedValue) Then
            Return parsedValue
        Else
            Return defaultIfNotParsable
        End If
    End Function

    ''' <summary>
    ''' Try to parse a double value from a string which was typed by the user in a gui.
    ''' </summary>
    ''' <param name="stringValue">The typed value of the user.</param>
    ''' <param name="resultValue">The parsed value, if the parse operation was succesful.</param>
    ''' <returns>True, if the operation was successful.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function TryParseDoubleForViewerCulture(stringValue As String, ByRef resultValue As Double) As Boolean
        resultValue = 0
        ' Blank input fails before parsing. resultValue is then zero, as it is after any failed
        ' parse.
        If String.IsNullOrWhiteSpace(stringValue) Then Return False
        Return Double.TryParse(stringValue, NumberStyles.Any, _ViewerInputCulture, resultValue)
    End Function

    ''' <summary>
    ''' Try to parse a datetime value from a string which was typed by the user in a gui.
    ''' </summary>
    ''' <param name="stringValue">The typed value of the user.</param>
    ''' <param name="resultValue">The parsed value, if the parse operation was succesful.</param>
    ''' <returns>True, if the operation was successful.</returns>
    <Runtime.CompilerServices.Extension>
    Public Function TryParseDateTimeForViewerCulture(stringValue As String, ByRef resultValue As DateTime) As Boolean
        resultValue = Date.Now
        ' Blank input leaves resultValue at the current time, but a failed parse overwrites it
        ' with DateTime.MinValue, so callers must check the return value.
        If String.IsNullOrWhiteSpace(stringValue) Then Return False
        Return DateTime.TryParse(stringValue, _ViewerInputCulture, DateTimeStyles.None, resultValue)
    End Function
End Module
