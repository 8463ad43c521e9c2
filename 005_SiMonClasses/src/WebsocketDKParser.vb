''' <summary>
''' Parses a real-time websocket line, name|value with an optional trailing |timestamp, into its
''' data configuration, value and time. The first overload only takes the dictionary from a cache
''' object and delegates. Results come back through ByRef parameters, and the Boolean says whether
''' they are usable.
''' </summary>
Public Class WebsocketDKParser

    Public Shared Function ParseRealTimeDK(input As String, cacheobj As clsCacheBase,
                                           ByRef outputDK As clsDataKonfig,
                                           ByRef outputValue As String,
                                           ByRef outputDate As Date,
                                           ByRef outputSplittedData As String()) As Boolean
        ' A missing cache or an empty dictionary fails early and leaves every output untouched.
        If cacheobj Is Nothing Then Return False
        If cacheobj.NewDKCacheDictionary.IsEmpty Then Return False

        Return ParseRealTimeDK(input, cacheobj.NewDKCacheDictionary, outputDK, outputValue, outputDate, outputSplittedData)
    End Function

    Public Shared Function ParseRealTimeDK(input As String, mydict As clsObservableConcurrentDictionary(Of String, clsDataKonfig),
                                           ByRef outputDK As clsDataKonfig,
                                           ByRef outputValue As String,
                                           ByRef outputDate As Date,
                                           ByRef outputSplittedData As String()) As Boolean

        If String.IsNullOrEmpty(input) Then Return False

        ' None keeps empty segments, so "A||x" yields three parts, the middle one empty.
        outputSplittedData = input.Split(New String() {"|"}, StringSplitOptions.None)

        If outputSplittedData.Length < 2 Then Return False

        Dim myDKSName = outputSplittedData(0)

        If Not mydict.TryGetValue(myDKSName, outputDK) Then Return False

        ' The current time is the fallback when the line carries no timestamp.
        outputDate = Date.Now

        outputValue = outputSplittedData(1)

        'Return here if no further Date and Value part exists
        If outputSplittedData.Length < 3 Then Return True

        Dim lastPart = outputSplittedData(outputSplittedData.Length - 1)

        Dim beginIndexOfValue = outputSplittedData.Length - 1

        Dim dateResult As DateTime
        ' Only the last segment is tried as a date. For "A|x|y|<date>" the count becomes 2 and the
        ' value is "x|y". Otherwise the count stays at Length-1, so every segment after the name
        ' is rejoined.
        If DateTime.TryParse(lastPart, dateResult) Then
            'Last part is Date
            beginIndexOfValue -= 1

            outputDate = dateResult

            'Only join normal values => In Strings the "|" is not replaced
            outputValue = String.Join("|", outputSplittedData, 1, beginIndexOfValue)

            Return True
        Else
            'Last part is not date
            'Value is not date
            'LastPart is part of value
            If outputDK.valuetyp = clsDataKonfig.DataKonfigTyp._String OrElse
                outputDK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML Then

                'Maybe String contains | and must be restored
                outputValue = String.Join("|", outputSplittedData, 1, beginIndexOfValue)
            Else
                ' Non-text types with extra segments and no trailing date are rejected, though
                ' outputDK and outputValue are already set.
                Return False
            End If
        End If

        Return True
    End Function

End Class
