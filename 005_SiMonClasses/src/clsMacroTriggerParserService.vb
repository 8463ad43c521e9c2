''' <summary>
''' Provides logging adapters, a trigger parser for macros and templates, and a line-ending
''' normaliser. TraceLogger writes to System.Diagnostics Trace, while clsSimpleLogger and
''' clsExtendedLogger forward each call to a SiMon_Logging.clsMainLogger they create in their
''' constructors. clsPushLogger also sends formatted messages through a push delegate, guarded by a
''' can-push function. MacroTriggerParserService finds macros and templates by name in a cache and
''' gathers trigger names from the first code line, from parameter values and from parsed metadata.
''' WhitespaceNormaliseService turns bare line feeds into Environment.NewLine.
''' </summary>
Public Class TraceLogger
    Implements ILogger

    Public Sub LogInfo(msg As String) Implements ILogger.LogInfo
        Trace.TraceInformation(msg)
    End Sub

    ''' <summary>
    ''' The full ex.ToString is written, including the stack trace, so ex must not be Nothing.
    ''' </summary>
    Public Sub LogError(ex As Exception) Implements ILogger.LogError
        Trace.TraceError(ex.ToString)
    End Sub

    Public Sub LogDebug(msg As String) Implements ILogger.LogDebug
        ' Debug messages are written at information level and cannot be told apart from LogInfo
        ' output.
        Trace.TraceInformation(msg)
    End Sub

End Class

Public Class clsSimpleLogger
    Implements ILogger

    ''' <summary>
    ''' Protected so clsExtendedLogger writes through the same underlying logger as the base
    ''' methods.
    ''' </summary>
    Protected ReadOnly _Logger As SiMon_Logging.clsMainLogger

    Public Sub New(loggingSystem As String, Optional logConsole As Boolean = True, Optional logFile As Boolean = True, Optional platform As SiMon_Logging.clsMainLogger.LoggerPlatform = Nothing, Optional logLevel As SiMon_Logging.SimonLogLevel = SiMon_Logging.SimonLogLevel.Info)
        ' The argument order differs from this constructor's own order: logConsole, logFile,
        ' loggingSystem, platform, then a fixed True and Nothing in the fifth and sixth positions,
        ' with logLevel last.
        _Logger = New SiMon_Logging.clsMainLogger(logConsole, logFile, loggingSystem, platform, True, Nothing, logLevel)
    End Sub

    Public Sub LogInfo(message As String) Implements ILogger.LogInfo
        _Logger.LogInfo(message)
    End Sub

    Public Sub LogError(exception As Exception) Implements ILogger.LogError
        _Logger.LogError(exception)
    End Sub

    Public Sub LogDebug(message As String) Implements ILogger.LogDebug
        ' Debug maps to the underlying logger's trace call, not to its info call.
        _Logger.LogTrace(message)
    End Sub


End Class

Public Class clsExtendedLogger
    Inherits clsSimpleLogger
    Implements IExtendedLogger

    Public Sub New(loggingSystem As String, Optional logConsole As Boolean = True, Optional logFile As Boolean = True, Optional platform As SiMon_Logging.clsMainLogger.LoggerPlatform = Nothing, Optional logLevel As SiMon_Logging.SimonLogLevel = SiMon_Logging.SimonLogLevel.Info)
        MyBase.New(loggingSystem, logConsole, logFile, platform, logLevel)
    End Sub

    ''' <summary>
    ''' The message is logged first, then the exception as a separate entry; a Nothing exception
    ''' leaves only the message.
    ''' </summary>
    Public Overloads Sub LogError(message As String, exception As Exception) Implements IExtendedLogger.LogError
        _Logger.LogError(message)
        If exception IsNot Nothing Then _Logger.LogError(exception)
    End Sub

    Public Overloads Sub LogError(message As String) Implements IExtendedLogger.LogError
        _Logger.LogError(message)
    End Sub

    Public Sub LogWarning(message As String) Implements IExtendedLogger.LogWarning
        _Logger.LogWarning(message)
    End Sub

    ''' <summary>
    ''' Success has no level of its own and is logged as info.
    ''' </summary>
    Public Sub LogSuccess(message As String) Implements IExtendedLogger.LogSuccess
        _Logger.LogInfo(message)
    End Sub

    Public Sub LogTrace(message As String) Implements IExtendedLogger.LogTrace
        _Logger.LogTrace(message)
    End Sub

End Class

Public Class clsPushLogger
    Private ReadOnly _Logger As SiMon_Logging.clsMainLogger
    Private ReadOnly _PushAction As Action(Of String)
    ''' <summary>
    ''' Called before every push that is not forced, and never Nothing after construction.
    ''' </summary>
    Private ReadOnly _CanPushFunction As Func(Of Boolean)

    ''' <summary>
    ''' Default empty action, so we don't end up with uninitialized ("Nothing") delegates during power-down
    ''' </summary>
    Public Shared ReadOnly DefaultEmptyPushAction As Action(Of String) = Sub(x)
                                                                         End Sub
    ''' <summary>
    ''' Default empty function that always reports 'false', as the empty default push action would not send anything anyway
    ''' </summary>
    Public Shared ReadOnly DefaultEmptyCanPushFunction As Func(Of Boolean) = Function()
                                                                                 Return False
                                                                             End Function

    Public Sub New(loggingSystem As String, pushAction As Action(Of String), canPushFunc As Func(Of Boolean), Optional logConsole As Boolean = True, Optional logFile As Boolean = True, Optional WriteStartMessage As Boolean = False)
        ' The platform argument is left out, so clsMainLogger's default applies, and
        ' WriteStartMessage goes in the fifth position.
        _Logger = New SiMon_Logging.clsMainLogger(logConsole, logFile, loggingSystem, , WriteStartMessage)
        ' Both delegates are replaced together, so a push action supplied without a can-push
        ' function is dropped, and every push becomes a no-op.
        If pushAction Is Nothing OrElse canPushFunc Is Nothing Then
            _PushAction = DefaultEmptyPushAction
            _CanPushFunction = DefaultEmptyCanPushFunction
        Else
            _PushAction = pushAction
            _CanPushFunction = canPushFunc
        End If
    End Sub

    Public Sub LogInfo(info As String, Optional pushToClients As Boolean = False)
        _Logger.LogInfo(info)
        ' Sends the message with a time prefix, but only if CanPush allows it, so pushToClients
        ' True may still send nothing.
        If pushToClients Then PushLogInfo(info, True)
    End Sub

    Public Sub LogInfoAndPush(info As String)
        LogInfo(info, True)
    End Sub

    Public Sub PushLogInfo(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        ' forcePush skips the can-push check; with the default delegates the empty action still
        ' runs and sends nothing.
        If Not forcePush AndAlso Not CanPush() Then Return
        Dim msg As String = $"[INF] {info}"
        If prependDateString Then
            ' For example, info "Started" at 14:03:07.125 becomes "[14:03:07.125]: [INF] Started".
            msg = $"{GetFormattedTime()}: {msg}"
        End If
        _PushAction.Invoke(msg)
    End Sub

    Public Sub LogError(ex As Exception, Optional pushToClients As Boolean = False)
        _Logger.LogError(ex)
        If pushToClients Then PushLogError(ex, True)
    End Sub

    Public Sub LogError(info As String, Optional pushToClients As Boolean = False)
        _Logger.LogError(info)
        If pushToClients Then PushLogError(info, True)
    End Sub

    Public Sub LogErrorAndPush(ex As Exception)
        LogError(ex, True)
    End Sub

    Public Sub PushLogError(ex As Exception, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        If Not forcePush AndAlso Not CanPush() Then Return
        ' The exception is inserted through its ToString, so the pushed text carries the type,
        ' message and stack trace.
        Dim msg As String = $"[ERR] {ex}"
        If prependDateString Then
            msg = $"{GetFormattedTime()}: {msg}"
        End If
        _PushAction.Invoke(msg)
    End Sub

    Public Sub PushLogError(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False)
        If Not forcePush AndAlso Not CanPush() Then Return
        Dim msg As String = $"[ERR] {info}"
        If prependDateString Then
            msg = $"{GetFormattedTime()}: {msg}"
        End If
        _PushAction.Invoke(msg)
    End Sub

    Public Sub PushLogCustom(info As String, Optional prependDateString As Boolean = True, Optional forcePush As Boolean = False, Optional messageIdentifier As String = "[???]")
        If Not forcePush AndAlso Not CanPush() Then Return
        ' A Nothing identifier becomes empty, which leaves a leading space, for example " text".
        Dim symbol As String = If(messageIdentifier, "")
        Dim msg As String = $"{symbol} {info}"
        If prependDateString Then
            msg = $"{GetFormattedTime()}: {msg}"
        End If
        _PushAction.Invoke(msg)
    End Sub

    Private Function CanPush() As Boolean
        'This function is a fallback, so the external PushLog can be turned off when nobody is watching
        Return _CanPushFunction.Invoke
    End Function

    Private Function GetFormattedTime() As String
        ' Local time of day in 24-hour form with milliseconds; no calendar date is added despite
        ' the parameter name prependDateString.
        Return Date.Now.ToString("[HH:mm:ss.fff]")
    End Function

    Public Sub LogEventLog(input As String)
        _Logger.LogEventLog(input)
    End Sub

End Class

Public Class MacroTriggerParserService
    Implements IMacroTriggerParserService
    ''' <summary>
    ''' Supplies the macro and template lists; names are matched with case-sensitive ordinal
    ''' String.Equals, and the first match wins.
    ''' </summary>
    Private ReadOnly _Cache As clsCacheBase

    Public Sub New(cache As clsCacheBase)
        _Cache = cache
    End Sub

    Public Function HasTriggers(item As clsMacro) As Boolean Implements IMacroTriggerParserService.HasTriggers
        ' Passing Nothing is allowed because the called overload makes its own list; the result is
        ' True when any source gives at least one entry.
        Return TryGetTriggers(item, Nothing)
    End Function

    Public Function HasTriggers(item As clsMacroVorlage) As Boolean Implements IMacroTriggerParserService.HasTriggers
        Return TryGetTriggers(item, Nothing)
    End Function

    Public Function GetTriggers(item As clsMacro) As List(Of String) Implements IMacroTriggerParserService.GetTriggers
        Dim result As New List(Of String)
        If TryGetTriggers(item, result) Then
            ' Distinct removes duplicates across the code line, parameters, template and replace
            ' sources, and keeps the order of first occurrence.
            Return result.Distinct.ToList
        End If
        Return New List(Of String)
    End Function

    Public Function GetTriggers(item As clsMacroVorlage) As List(Of String) Implements IMacroTriggerParserService.GetTriggers
        Dim result As New List(Of String)
        If TryGetTriggers(item, result) Then
            Return result.Distinct.ToList
        End If
        Return New List(Of String)
    End Function

    ''' <summary>
    ''' Unknown names and other invoke types give an empty list, never Nothing.
    ''' </summary>
    Public Function GetTriggers(itemName As String, macroType As ManualMacroInvokeType) As List(Of String) Implements IMacroTriggerParserService.GetTriggers

        Select Case macroType
            Case ManualMacroInvokeType.macro
                Dim item = _Cache.CachedMacros.FirstOrDefault(Function(x) String.Equals(x.sName, itemName))
                If item IsNot Nothing Then
                    Return GetTriggers(item)
                End If
            Case ManualMacroInvokeType.macrovorlage
                Dim item = _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, itemName))
                If item IsNot Nothing Then
                    Return GetTriggers(item)
                End If
        End Select
        Return New List(Of String)
    End Function

    Friend Function TryGetTriggers(item As clsMacro, ByRef resultItems As List(Of String)) As Boolean
        ' The caller's list is always replaced here, while the template overload fills a list only
        ' when it is Nothing.
        resultItems = New List(Of String)
        Dim itemTriggersCode As List(Of String) = GetTriggersFromCode(item)
        Dim itemTriggersParams As List(Of String) = GetTriggersFromParamNames(item)
        Dim itemIOTriggers As New List(Of String)
        Dim templateIOTriggers As New List(Of String)
        'check recursively check inheriting macrovorlagen
        Dim refMacroVorlageName = item.refMacroVorlage
        If Not String.IsNullOrWhiteSpace(refMacroVorlageName) Then
            Dim macroMacroVorlage = _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, refMacroVorlageName))
            If macroMacroVorlage IsNot Nothing Then
                'get the Macrotriggers from the macrovorlage via metadata (or params)
                '   but not the DKTriggers as thise are replaced anyway by the macroDK
                TryGetTriggers(macroMacroVorlage, templateIOTriggers, False)
            End If
        Else
            'derive templateName from the MacroReplaces
            Dim parserMacro As New clsMacroMetaDataParser(item, True)
            Dim metaDataMacro As clsMacroMetaData = Nothing
            ' If parsing fails, refMacroVorlageName keeps the blank value read from
            ' refMacroVorlage and is searched for as it is.
            If parserMacro.TryGetFullMetaData(metaDataMacro) Then
                refMacroVorlageName = metaDataMacro.MacroTemplate
            End If
            Dim vorlage = _Cache.CachedMacroVorlagen.FirstOrDefault(Function(x) String.Equals(x.sName, refMacroVorlageName))
            If vorlage IsNot Nothing Then
                'get the Macrotriggers from the templates code
                TryGetTriggers(vorlage, templateIOTriggers, True)
                'get the Macrotriggers from the replaces of the macro
                Dim templateInputs = GetTemplateInputIOTriggerInputs(vorlage)
                ' Placeholder names become data points through the macro's replaces; for example,
                ' trigger placeholder "IN1" with a DataKonfig replace value "DK_A" adds "DK_A".
                TryGetMacroMetaTriggers(item, templateInputs, itemIOTriggers)
            End If
        End If
        ' Sources are added in a fixed order: code line, parameters, template, then replace
        ' triggers; duplicates stay until GetTriggers applies Distinct.
        resultItems.AddRange(itemTriggersCode)
        resultItems.AddRange(itemTriggersParams)
        resultItems.AddRange(templateIOTriggers)
        resultItems.AddRange(itemIOTriggers)
        Return resultItems.Count > 0
    End Function

    Friend Function TryGetMacroMetaTriggers(item As clsMacro, templateInputs As List(Of String), ByRef resultItems As List(Of String)) As Boolean
        ' Appends to a list the caller passes in and creates one only when it is Nothing.
        If resultItems Is Nothing Then resultItems = New List(Of String)
        'derive templateName from the MacroReplaces
        Dim parserMacro As New clsMacroMetaDataParser(item, True)
        ' Uses GetFullMetaData directly and returns False, adding nothing, when it yields Nothing.
        Dim metaDataMacro As clsMacroMetaData = parserMacro.GetFullMetaData
        If metaDataMacro Is Nothing Then Return False
        Dim macroTriggerDKs As List(Of String) = metaDataMacro.MacroTriggerDKs
        Dim replaceMetaData As Dictionary(Of String, clsMacroReplacesMetaData) = metaDataMacro.Replaces
        For Each templateInput In templateInputs
            Dim MacroReplaceMetaData As clsMacroReplacesMetaData = Nothing
            ' Placeholders with no replace entry are skipped, and only replaces that name a
            ' data point supply their Value.
            If replaceMetaData.TryGetValue(templateInput, MacroReplaceMetaData) Then
                Select Case MacroReplaceMetaData.InputType
                    Case MetaValueInputType.DataKonfig
                        resultItems.Add(MacroReplaceMetaData.Value)
                    Case Else 'do nothing, not a trigger
                End Select
            End If
        Next
        ' Metadata trigger data points are added after the replace values; the result also counts
        ' entries that were already in the list.
        resultItems.AddRange(macroTriggerDKs)
        Return resultItems.Count > 0
    End Function

    Friend Function TryGetTriggers(item As clsMacroVorlage, ByRef resultItems As List(Of String), Optional checkMetaTriggers As Boolean = True) As Boolean
        If resultItems Is Nothing Then resultItems = New List(Of String)
        Dim itemTriggersCode As List(Of String) = GetTriggersFromCode(item)
        Dim itemTriggersParams As List(Of String) = GetTriggersFromParamNames(item)
        Dim itemIOTriggers As New List(Of String)
        If checkMetaTriggers Then
            Dim parserTemplate As New clsMacroTemplateMetaDataParser(item, True)
            Dim metaDataTemplate As clsMacroTemplateMetaData = Nothing
            If parserTemplate.TryGetFullMetaData(metaDataTemplate) Then
                If metaDataTemplate IsNot Nothing Then
                    For Each inputDK In metaDataTemplate.InputDKs
                        ' Only inputs marked as triggers count, and placeholders give no entry
                        ' here because their data point comes only from a macro's replaces.
                        If Not inputDK.IsTrigger Then Continue For
                        Dim inputDKEntry As String
                        If inputDK.IsPlaceholder Then
                            inputDKEntry = Nothing
                        Else
                            inputDKEntry = inputDK.SName
                        End If
                        If String.IsNullOrWhiteSpace(inputDKEntry) Then Continue For
                        itemIOTriggers.Add(inputDKEntry)
                    Next
                End If
            End If
        End If
        resultItems.AddRange(itemTriggersCode)
        resultItems.AddRange(itemTriggersParams)
        resultItems.AddRange(itemIOTriggers)
        ' True only for entries found in this call, not for entries that were already in
        ' resultItems.
        Return itemTriggersCode.Count > 0 OrElse itemTriggersParams.Count > 0 OrElse itemIOTriggers.Count > 0
    End Function

    ''' <summary>
    ''' Returns the placeholder names (PName) of trigger inputs, not data points;
    ''' TryGetMacroMetaTriggers maps them to replace values.
    ''' </summary>
    Friend Function GetTemplateInputIOTriggerInputs(item As clsMacroVorlage)
        Dim triggerPlaceholders As New List(Of String)
        Dim parserTemplate As New clsMacroTemplateMetaDataParser(item, True)
        Dim metaDataTemplate As clsMacroTemplateMetaData = Nothing
        If parserTemplate.TryGetFullMetaData(metaDataTemplate) Then
            If metaDataTemplate IsNot Nothing Then
                For Each inputDK In metaDataTemplate.InputDKs
                    If Not inputDK.IsTrigger Then Continue For
                    If Not inputDK.IsPlaceholder Then Continue For
                    triggerPlaceholders.Add(inputDK.PName)
                Next
            End If
        End If
        Return triggerPlaceholders
    End Function

    Friend Function GetTriggersFromCode(item As clsMacro) As List(Of String)
        Return GetTriggersFromCode(item.MacroText)
    End Function

    Friend Function GetTriggersFromCode(item As clsMacroVorlage) As List(Of String)
        Return GetTriggersFromCode(item.MacroText)
    End Function

    Friend Function GetTriggersFromCode(code As String) As List(Of String)
        Dim result As New List(Of String)
        Dim uniques As New HashSet(Of String)
        'code must start with TriggerDK-Line
        If String.IsNullOrWhiteSpace(code) Then Return result
        ' The marker must be the very first characters, so leading whitespace or different letter
        ' case gives no triggers.
        If Not code.StartsWith("'TriggerDK:") Then Return result
        'TriggerDK-Line is limited to first line
        Dim firstLineEnd = code.IndexOf(vbLf)
        ' Code with no line feed at all, even a lone TriggerDK line, gives nothing.
        If firstLineEnd = -1 Then Return result
        ' With a CRLF ending the last part keeps a carriage return, which Trim removes below.
        Dim firstLine = code.Substring(0, firstLineEnd)
        Dim parts = firstLine.Substring("'TriggerDK:".Length)
        ' For example, "'TriggerDK: B, A,,B" plus CRLF splits into " B", " A" and "B" with a
        ' carriage return; trimming and deduplication give A, B. An entry of only spaces survives
        ' the split and becomes an empty string.
        Dim triggerDks = parts.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        If triggerDks Is Nothing OrElse triggerDks.Length = 0 Then Return result
        For Each triggerDK In triggerDks
            Dim trimmedTriggerDK = triggerDK.Trim
            If uniques.Contains(trimmedTriggerDK) Then Continue For
            uniques.Add(trimmedTriggerDK)
        Next
        ' Sorted with the default string comparer, so code-line triggers come back in alphabetical
        ' order rather than as written.
        result.AddRange(uniques.OrderBy(Function(x) x))
        Return result
    End Function

    Friend Function GetTriggersFromParamNames(item As clsMacro) As List(Of String)
        Dim result = New List(Of String)
        ' Parameters 1 to 10 are read; blank values are skipped, and the rest are taken as they
        ' are, without trimming or deduplication.
        For index = 1 To 10
            Dim triggerName = item.GetParamValue(index)
            If String.IsNullOrWhiteSpace(triggerName) Then Continue For
            result.Add(triggerName)
        Next
        Return result
    End Function

    Friend Function GetTriggersFromParamNames(item As clsMacroVorlage) As List(Of String)
        Dim result = New List(Of String)
        ' Same rule as the macro overload: parameters 1 to 10, with blank values skipped.
        For index = 1 To 10
            Dim triggerName = item.GetParamValue(index)
            If String.IsNullOrWhiteSpace(triggerName) Then Continue For
            result.Add(triggerName)
        Next
        Return result
    End Function

End Class

Public Class WhitespaceNormaliseService
    Implements IWhitespaceNormaliseService
    ''' <summary>
    ''' Matches a line feed that has no carriage return before it, so existing CRLF pairs and lone
    ''' carriage returns are left as they are.
    ''' </summary>
    Private Shared ReadOnly _FindNewLinesWithoutCarriageReturnRegex As New Text.RegularExpressions.Regex("((?<!\r)\n)")

    Public Function HasNewLineCharactersToNormalise(input As String) As Boolean Implements IWhitespaceNormaliseService.HasNewLineCharactersToNormalise
        ' Whitespace-only input, such as a single line feed, reports False even though it contains
        ' a bare line feed.
        If String.IsNullOrWhiteSpace(input) Then Return False
        Return _FindNewLinesWithoutCarriageReturnRegex.IsMatch(input)
    End Function

    Public Function NormaliseNewLineCharacters(input As String) As String Implements IWhitespaceNormaliseService.NormaliseNewLineCharacters
        If String.IsNullOrWhiteSpace(input) Then Return input
        ' Each bare line feed becomes Environment.NewLine; on Windows "a\nb\r\nc" becomes
        ' "a\r\nb\r\nc", and where NewLine is "\n" the text is unchanged.
        Return _FindNewLinesWithoutCarriageReturnRegex.Replace(input, Function() Environment.NewLine)
    End Function

End Class
