' Turns a snippet of VB source into a loaded in-memory assembly and a live instance of its type
' named Class1. BuildCodeForCompilation wraps the input with compiler-flag code, a startup header
' and a closing End Class. VBAssemblyCreator produces the Roslyn compilation, Emit writes it to
' memory streams, and Assembly.Load brings it into the process. The instance comes from calling
' the type's first listed constructor with the cache object as its single argument. When emit
' fails, the diagnostics become messages; the collection-based overload also uses
' TryFindFaultyMacroCode, which walks back from the error line to the nearest start-tag comment to
' name the macro, template or rule involved.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.Emit
Imports Microsoft.CodeAnalysis.VisualBasic
Imports SiMon_Classes

Public Module VBCodeCompiler

    ''' <summary>
    ''' Unpacks the settings and forwards them to the ByRef overload, then packs its outputs into a
    ''' result object; on failure the result still carries the generated source so it can be logged.
    ''' </summary>
    Public Function CompileCode(settings As CodeCompilationSettings) As CodeCompilationResults

        Dim s = settings.CodeInput
        Dim CompilerFlags = settings.CompilerFlags
        Dim customImports = settings.CustomImports
        Dim bundles = settings.AdditionalAssemblies
        Dim id = settings.IdForLog
        Dim Cache = settings.CacheReference

        ' Receives the full generated source text from the overload below, not an assembly name.
        Dim retAssamblyName = String.Empty
        Dim retCompiledType As Type = Nothing
        Dim retObjectType As Object = Nothing
        Dim OutputMessage = New ObservableCollection(Of String)

        Dim b = CompileCode(s, id, retAssamblyName, retCompiledType, retObjectType, OutputMessage, Cache, CompilerFlags, bundles, customImports)

        If b = True Then
            Return New CodeCompilationResults(retAssamblyName, retCompiledType, retObjectType, OutputMessage)
        Else
            Return CodeCompilationResults.Failure(OutputMessage, retAssamblyName)
        End If

    End Function

    ''' <summary>
    ''' Kompiliert den angegebenen VB Code-Input zu einer Assembly und Klasse und gibt die Kompilierungsinformation als Out-Parameter zurück.
    ''' </summary>
    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef CodeOutput As String, ByRef AssemblyOutput As Type,
                                ByRef ClassObjectOutput As Object, ByRef MessageOutput As ObservableCollection(Of String),
                                ByRef RefCache As clsCacheBase,
                                Optional CompilerFlags As List(Of String) = Nothing,
                                Optional AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing,
                                Optional customImports As String = "") As Boolean
        Try

            ' Cleared first so that a failing call never leaves a type from an earlier call in the
            ' caller's variable.
            AssemblyOutput = Nothing

            ' The caller's collection is reused and emptied, so messages from a previous compile
            ' do not mix with this one; a Nothing argument gets a fresh collection, which is
            ' handed back through ByRef.
            If MessageOutput Is Nothing Then MessageOutput = New ObservableCollection(Of String)
            MessageOutput.Clear()

            ' A lambda cannot use a ByRef parameter, so it writes through a local holding the same collection.
            Dim logMessages = MessageOutput

            Dim logAction = Sub(message As Object)
                                logMessages.Add(message)
                            End Sub

            ' The compiled text is the input plus a generated prefix and an End Class suffix, so
            ' every line number the compiler reports refers to this combined text rather than to
            ' CodeInput.
            Dim stringBuilder As System.Text.StringBuilder = BuildCodeForCompilation(CodeInput, CompilerFlags, customImports)
            Dim code As String = stringBuilder.ToString
            CodeOutput = code ' Nur für LOG-Zwecke

            Dim assembly As VisualBasicCompilation = Nothing

            ' The compilation comes back through the ByRef argument; on False the failure is only
            ' logged and MessageOutput stays empty.
            Dim CreateAssemblyBoolean As Boolean = VBAssemblyCreator.VBAssemblyCreation(code, assembly, AdditionalAssemblies)

            If Not CreateAssemblyBoolean Then
                modLogWrapperCompileDLL.LogError(New Exception($"Error in Assembly Creation of {IdForLog}"), True)
                modLogWrapperCompileDLL.LogInfo($"Error in Assembly Creation of {IdForLog}", True)
                Return False
            End If

            ' Emitting a PDB alongside the DLL keeps debug symbols with the loaded assembly; both
            ' streams are disposed at End Using, after their bytes have been copied by ToArray.
            Using streamDLL = New IO.MemoryStream, streamPDB = New IO.MemoryStream

                Dim result As EmitResult = assembly.Emit(streamDLL, streamPDB)
                If Not result.Success Then

                    LogCompileErrors(result, code, logAction, IdForLog)

                    Return False
                End If

                streamDLL.Seek(0, IO.SeekOrigin.Begin)
                streamPDB.Seek(0, IO.SeekOrigin.Begin)
                ' Each successful call loads one more assembly into the current process.
                Dim callingAssembly As Reflection.Assembly = System.Reflection.Assembly.Load(streamDLL.ToArray(), streamPDB.ToArray())

                logAction.Invoke("Keine Fehler!")
                ' GetType returns Nothing if the generated code has no top-level type named
                ' Class1; the constructor call below then throws, the exception is caught, and the
                ' method returns False.
                AssemblyOutput = callingAssembly.GetType("Class1")

            End Using

            ' Takes whichever constructor is first in the returned array and passes the cache as
            ' its only argument, so the generated class needs a constructor with a single
            ' parameter that accepts clsCacheBase.
            ClassObjectOutput = AssemblyOutput.GetConstructors()(0).Invoke(New Object() {RefCache})


            Return True

        Catch ex As Exception
            ' Exceptions from any step, including loading and construction, end here;
            ' MessageOutput keeps whatever was added before the failure.
            modLogWrapperCompileDLL.LogError(ex, True)
            modLogWrapperCompileDLL.LogInfo($"Ex in CompileCode of {IdForLog}", True)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Kompiliert den angegebenen VB Code-Input zu einer Assembly und Klasse und gibt die Kompilierungsinformation als Out-Parameter zurück.
    ''' </summary>
    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef AssemblyOutput As Type,
                                ByRef ClassObjectOutput As Object, ByRef RefCache As clsCacheBase, ByRef compileError As clsCodeCompileError,
                                messageCallback As Action(Of String),
                                Optional CompilerFlags As List(Of String) = Nothing,
                                Optional ignoreBC35000CompilerError As Boolean = False,
                                Optional AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing,
                                Optional customImports As String = "") As Boolean
        ' Runs the same pipeline as the overload above, but without PDB symbols or macro-source
        ' lookup, and reports errors through messageCallback and compileError instead of a
        ' collection.
        Dim imStatus As Boolean = False
        Try

            AssemblyOutput = Nothing
            ' Stays Nothing unless emitting fails.
            compileError = Nothing

            Dim stringBuilder As System.Text.StringBuilder = BuildCodeForCompilation(CodeInput, CompilerFlags, customImports)
            Dim code As String = stringBuilder.ToString

            Dim assembly As VisualBasicCompilation = Nothing

            Dim CreateAssemblyBoolean As Boolean = VBAssemblyCreator.VBAssemblyCreation(code, assembly, AdditionalAssemblies)

            If Not CreateAssemblyBoolean Then
                imStatus = False
                modLogWrapperCompileDLL.LogError(New Exception($"Error in Assembly Creation of {IdForLog}"), True)
                modLogWrapperCompileDLL.LogInfo($"Error in Assembly Creation of {IdForLog}", True)
                Return imStatus
            End If

            Using streamDLL = New IO.MemoryStream

                Dim result As EmitResult = assembly.Emit(streamDLL)
                If Not result.Success Then


                    ' Keeps errors and warnings promoted to errors; the loop then drops the
                    ' promoted warnings, so only diagnostics with Error severity are reported.
                    Dim compileErrors = result.Diagnostics.Where(Function(diagnostic)
                                                                     Return diagnostic.IsWarningAsError OrElse diagnostic.Severity = DiagnosticSeverity.Error
                                                                 End Function)

                    Dim OnlyErrors As New List(Of Diagnostic)

                    For Each wtf In compileErrors
                        If wtf.IsWarningAsError Then Continue For

                        Dim ErrorNumber As String = wtf.Id

                        ' With the flag set, diagnostics whose Id is BC35000 (in any letter case)
                        ' are skipped: they are not logged, reported or stored in compileError,
                        ' yet the method still returns False.
                        If ignoreBC35000CompilerError = True AndAlso String.Equals(ErrorNumber, "bc35000", StringComparison.OrdinalIgnoreCase) Then Continue For

                        modLogWrapperCompileDLL.LogError(New Exception($"Error in {IdForLog}: {ErrorNumber} || {wtf.GetMessage()}"), True)
                        Console.Error.WriteLine("{0}: {1}", wtf.Id, wtf.GetMessage())

                        OnlyErrors.Add(wtf)

                        ' If a diagnostic has no location, the null-conditional operators leave
                        ' the line/column part empty instead of throwing.
                        Dim messageText = String.Format("Text: {0}, line/column: {1}", wtf.GetMessage(), wtf?.Location?.GetLineSpan())
                        ' The error has already been logged and collected at this point, so a
                        ' missing callback only suppresses the per-error message.
                        If messageCallback Is Nothing Then Continue For
                        messageCallback.Invoke(messageText)

                    Next

                    ' Pairs the generated source with the collected errors, so callers can relate
                    ' diagnostic positions to the combined text.
                    compileError = New clsCodeCompileError(code, OnlyErrors, vbCrLf)

                    Return False
                End If

                streamDLL.Seek(0, IO.SeekOrigin.Begin)

                Dim callingAssembly As Reflection.Assembly = System.Reflection.Assembly.Load(streamDLL.ToArray())

                If messageCallback Is Nothing Then
                Else

                    messageCallback.Invoke("Keine Fehler")

                End If

                AssemblyOutput = callingAssembly.GetType("Class1")

            End Using

            ' Same constructor rule as in the overload above: the first listed constructor
            ' receives the cache as its single argument.
            ClassObjectOutput = AssemblyOutput.GetConstructors()(0).Invoke(New Object() {RefCache})


            imStatus = True

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)
            modLogWrapperCompileDLL.LogInfo($"Ex in CompileCode of {IdForLog}", True)
            imStatus = False
        End Try
        Return imStatus
    End Function

    ''' <summary>
    ''' Turns each diagnostic with Error severity into a framed message block, adding the macro,
    ''' template or rule position when one is found, then logs it and writes it to standard error.
    ''' With no callback, the messages go to Trace.
    ''' </summary>
    Private Function LogCompileErrors(emitResult As EmitResult, assemblyCode As String, messageCallBack As Action(Of String), idForLog As String) As clsCodeCompileError
        ' Falls back to Trace output so the loop can invoke the callback without a null check.
        messageCallBack = If(messageCallBack, Sub(message As String) Trace.TraceInformation(message))


        Dim OnlyErrors As New List(Of Diagnostic)
        Dim compileErrors = emitResult.Diagnostics.Where(Function(diagnostic)
                                                             Return diagnostic.IsWarningAsError OrElse diagnostic.Severity = DiagnosticSeverity.Error
                                                         End Function)

        For Each wtf In compileErrors
            If wtf.IsWarningAsError Then Continue For

            Dim foundFaultyMacroCode As String = ""

            ' Lookup problems, such as an index outside the split lines, are only written to debug
            ' output, so one bad location does not stop the rest of the errors from being
            ' reported.
            Try
                TryFindFaultyMacroCode(assemblyCode, wtf.Location, foundFaultyMacroCode)
            Catch ex As Exception
                Debug.WriteLine(ex)
            End Try

            Dim sbError As New System.Text.StringBuilder
            sbError.Append(vbCrLf)
            ' The same separator line of ### around 100 dashes opens and closes each block,
            ' keeping errors visually apart in a long log.
            sbError.Append("###").Append(New String("-"c, 100)).Append("###").Append(vbCrLf)
            If Not String.IsNullOrWhiteSpace(foundFaultyMacroCode) Then
                sbError.Append("> Source: ").Append(foundFaultyMacroCode).Append(vbCrLf)
            End If
            sbError.Append("> Text:   ").Append(wtf.GetMessage).Append(vbCrLf)
            sbError.Append("###").Append(New String("-"c, 100)).Append("###").Append(vbCrLf)

            Dim errorMessage As String = sbError.ToString
            messageCallBack.Invoke(errorMessage)

            modLogWrapperCompileDLL.LogError(New Exception($"Error in {idForLog}: {wtf.Id} || {wtf.GetMessage()} || {foundFaultyMacroCode}"), True)

            Console.Error.WriteLine("{0}: {1}", wtf.Id, wtf.GetMessage())
        Next

        Return New clsCodeCompileError(assemblyCode, OnlyErrors, vbCrLf)
    End Function

    ''' <summary>
    ''' Versucht anhand der Line der Location im assemblyCode die Makro- oder Targeting-Zeile herauszufinden. Zurückgegben wird die Textzeile
    ''' und es wird in foundResult das Ergebnis als String zurückgegeben. Enthält Zeilennummer und Macro/Target-Name. Macro bzw Target Nummer bleibt anonym.
    ''' </summary>
    ''' <param name="fullCode">Der Code der zur Analyse durchsucht werden soll.</param>
    ''' <param name="location">Enthält gibt die Zeilen- und Spaltennummer des Problems bwz. des Fehlers zurück.</param>
    ''' <param name="foundResult">Ergebnis already mapped = Rückgabewert; Kann nothing sein, dann wurde nicht gefunden.</param>
    ''' <returns>True: Fund position, False: die position ist unbekannt. Siehe foundResult. </returns>
    Friend Function TryFindFaultyMacroCode(fullCode As String, location As Location, ByRef foundResult As String) As Boolean
        ' Roslyn line positions are zero-based, which matches the indices of the split array
        ' below.
        Dim errorLine As Integer = location.GetLineSpan().StartLinePosition.Line

        ' Splitting on LF alone leaves a trailing CR on each line; the Trim in getValueUsingMatch
        ' strips it from captured names.
        Dim lines() = fullCode.Split(vbLf)

        Dim codeType As CodeType = CodeType.Unknown
        Dim m As Match = Nothing

        Dim getValueUsingMatch As Func(Of Match, String) = Function(match As Match)
                                                               Dim macroName As String = match.Groups(1).Value
                                                               macroName = macroName.Trim
                                                               Return macroName
                                                           End Function

        For lineNumber = errorLine - 1 To 0 Step -1
            Dim currentLine = lines(lineNumber)

            If TryMatchCodeLineToCodeTypeStartTag(currentLine, codeType, m) Then

                ' Example: a tag at index 40 and an error at index 50 give realLineNumber 10 (the
                ' offset from the tag) and innerLineNumber 8 (two lines less).
                Dim innerLineNumber As Integer = errorLine - (lineNumber + 2)
                Dim realLineNumber As Integer = errorLine - lineNumber

                Select Case codeType
                    Case CodeType.Unknown
                        Continue For
                    Case CodeType.CommonMacroCode
                        ' Common macro code reports the offset from its tag, whereas the named
                        ' kinds below report the offset reduced by two.
                        foundResult = $"Common macro code (Line: {realLineNumber})"
                    Case CodeType.Template
                        Dim templateName As String = getValueUsingMatch(m)
                        foundResult = $"Template {templateName} (Line: {innerLineNumber})"
                    Case CodeType.Macro
                        Dim macroName As String = getValueUsingMatch(m)
                        foundResult = $"Macro {macroName} (Line: {innerLineNumber})"
                    Case CodeType.Rule
                        Dim ruleName As String = getValueUsingMatch(m)
                        foundResult = $"Rule {ruleName} (Line: {innerLineNumber})"
                End Select

                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Each pattern matches a VB comment tag anywhere in a line, ignoring case; group 1 captures
    ''' the rest of the line as the name. The common-macro tag has no capture group, so no name is
    ''' read for it.
    ''' </summary>
    Friend _MacroCodeStartRegex As New Regex("\' \[CUSTOM MACRO START\]: (.*)", RegexOptions.IgnoreCase)
    Friend _TemplateStartRegex As New Regex("\' \[TEMPLATE START\]: (.*)", RegexOptions.IgnoreCase)
    Friend _RuleStartRegex As New Regex("\' \[RULE START\]: (.*)", RegexOptions.IgnoreCase)
    Friend _CommonMacroCodeStartRegex As New Regex("\' \[COMMON MACRO CODE START\]", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Tests the tags in a fixed order (macro, template, common macro, rule) and stops at the first
    ''' hit. On no hit, codeType stays Unknown and match is set to Nothing.
    ''' </summary>
    Friend Function TryMatchCodeLineToCodeTypeStartTag(line As String, ByRef codeType As CodeType, ByRef match As Match) As Boolean

        codeType = CodeType.Unknown

        match = _MacroCodeStartRegex.Match(line)
        If match.Success Then
            codeType = CodeType.Macro
            Return True
        End If

        match = _TemplateStartRegex.Match(line)
        If match.Success Then
            codeType = CodeType.Template
            Return True
        End If

        match = _CommonMacroCodeStartRegex.Match(line)
        If match.Success Then
            codeType = CodeType.CommonMacroCode
            Return True
        End If

        match = _RuleStartRegex.Match(line)
        If match.Success Then
            codeType = CodeType.Rule
            Return True
        End If

        match = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Emits the compiler-flag code first, then the header with the custom imports, then the input.
    ''' Only End Class is appended after the input, so the input is expected to be class members,
    ''' and the class it closes must be opened in the generated prefix.
    ''' </summary>
    Friend Function BuildCodeForCompilation(code As String, compilerFlags As List(Of String), customImports As String) As System.Text.StringBuilder
        Dim codeForCompilation As New System.Text.StringBuilder
        VBCompilerFlags.GenerateCodeForCompilerFlags(compilerFlags, codeForCompilation)
        Call VBCodeBuilder.CodeStartupHeader(customImports, codeForCompilation)
        codeForCompilation.Append(code).Append(vbCrLf)
        codeForCompilation.Append("End Class").Append(vbCrLf)
        Return codeForCompilation
    End Function

End Module
