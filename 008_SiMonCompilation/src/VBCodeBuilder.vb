' Turns stored macros, macro templates, rules and formulas into Visual Basic source text for a
' later compile step. GetFullMacroCode assembles the macro file in a fixed order: compiler-flag
' text, then CodeStartupHeader (the Imports plus the opening of Class1 with its shared Cache
' field), then the subs built by GetMacroCode, then End Class. Rule and formula text is appended
' to a caller's ByRef string as Public Shared members, so it has to be placed inside a class body
' such as the one CodeStartupHeader opens. Placeholders such as <<name>> in user text are
' rewritten into calls on whichever SI or Cache variable is in scope where the text lands. Most
' entry points catch exceptions, log them with LogError and report False instead of throwing.
Imports SiMon_Classes

Public Module VBCodeBuilder

#Region "Macro Code"

    ''' <summary>
    ''' Builds the whole macro source file into output and returns True. On any exception it logs,
    ''' returns False and leaves output unassigned. When symbols is given, GetMacroCode fills it
    ''' with each macro or template name mapped to its generated sub name.
    ''' </summary>
    Public Function GetFullMacroCode(ByVal cache As clsCacheBase,
                                         ByVal commonMacroCode As String,
                                         ByVal usedMacroVs As IEnumerable(Of clsMacroVorlage),
                                         ByVal usedMacros As IEnumerable(Of clsMacro),
                                         ByVal compilerFlags As List(Of String),
                                             ByRef output As String,
                                             Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            ' The null-conditional gives Nothing when xNetDKMacroImports is missing. The custom
            ' imports block then adds no text, because StringBuilder.Append of a null string
            ' appends nothing.
            Dim CustomImports As String = cache.xNetDKMacroImports?.LastValue
            Dim macroCode As String = ""
            Dim sOutput As String = ""

            ' The Boolean result is not read here. On failure GetMacroCode has already logged and
            ' does not assign its output, so macroCode stays an empty string.
            GetMacroCode(commonMacroCode, usedMacroVs, usedMacros, macroCode, symbols)

            ' This text is placed ahead of the Imports lines in the generated file.
            sOutput = GenerateCodeForCompilerFlags(compilerFlags)
            sOutput &= vbNewLine & CodeStartupHeader(CustomImports)

            sOutput &= vbNewLine & macroCode
            ' Closes the Class1 that CodeStartupHeader opened without closing.
            sOutput &= vbNewLine & "End Class"

            output = sOutput
            ReturnValue = True

        Catch ex As Exception
            LogError(ex)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Concatenates three groups into output in this order: the common macro code, one sub per used
    ''' template, and one sub per standalone macro. Entries with empty text contribute nothing, and
    ''' an empty result is a valid empty string. If anything throws, it returns False after logging
    ''' and output is not assigned.
    ''' </summary>
    Public Function GetMacroCode(ByVal commonMacroCode As String,
                                 ByVal usedMacroVs As IEnumerable(Of clsMacroVorlage),
                                 ByVal usedMacros As IEnumerable(Of clsMacro),
                                 ByRef output As String,
                                 Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            Dim result As New Text.StringBuilder

            'Common macro code
            If Not String.IsNullOrWhiteSpace(commonMacroCode) Then
                result.Append(vbNewLine).Append("' [COMMON MACRO CODE START]")
                result.Append(vbNewLine).Append(ReplaceInMacro(commonMacroCode, enumMacroTextType.allgemeinerMacroCode))
                result.Append(vbNewLine).Append("' [COMMON MACRO CODE END]")
                result.Append(vbNewLine)
                result.Append(vbNewLine)
            End If

            'Alle verwendeten Macrovorlagen in den Produktivcode übergeben
            For Each macroV As clsMacroVorlage In usedMacroVs
                ' Each template becomes one Sub<ID>. Templates whose MacroText is Nothing or empty
                ' are skipped and get no entry in symbols.
                If Not String.IsNullOrEmpty(macroV.MacroText) Then result.Append(GetMacroTemplateAsSourceCode(macroV, symbols))
            Next

            'Alle selbständigen, selbstgeschriebenen Macros in den Produktivcode übergeben
            For Each Macro In usedMacros.Where(Function(x) (String.IsNullOrEmpty(x.refMacroVorlage) AndAlso x.MetaData Is Nothing) OrElse x.MacroTypeBasedOnMetaData = MetaMacroType.CustomMacro)
                If Not String.IsNullOrEmpty(Macro.MacroText) Then result.Append(GetMacroAsSourceCode(Macro, symbols))
            Next

            output = result.ToString
            ReturnValue = True

        Catch ex As Exception
            LogError(ex, True)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Convenience overload that renders one macro into a fresh builder and returns its text.
    ''' </summary>
    Friend Function GetMacroAsSourceCode(ByVal macro As clsMacro,
                                            Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As String

        Dim sb As New Text.StringBuilder

        GetMacroAsSourceCode(macro, sb, symbols)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Appends one custom macro as a Public Shared sub to codeBuilder and returns the same builder
    ''' for chaining. The sub's parameter names SI and MyName match what ReplaceInMacro writes into
    ''' the text, so rewritten placeholders resolve to these parameters. The body is wrapped in
    ''' Try/Catch, so a run-time error in user code is logged twice through SI.ErrorLogForMacros,
    ''' first raw and then with the enhanced log, instead of escaping the sub.
    ''' </summary>
    Friend Function GetMacroAsSourceCode(ByVal macro As clsMacro,
                                            ByVal codeBuilder As Text.StringBuilder,
                                            Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As Text.StringBuilder

        'Replace operations on main macro
        Dim macroText As String = ReplaceInMacro(macro)
        'Handle symbols
        Dim macroName As String = macro.sName
        ' The sub is named from the ID rather than the macro name, so the identifier is valid
        ' whatever sName holds; for example, ID 17 gives SubSimple17. The SubSimple prefix keeps
        ' it apart from template subs, which use Sub<ID>, when a macro and a template share an ID.
        Dim funcName As String = $"SubSimple{macro.ID}"
        ' The indexer assignment overwrites, so if two macros share an sName, the last one
        ' processed wins the mapping.
        If symbols IsNot Nothing Then symbols(macroName) = funcName
        'Build StringBuilder
        codeBuilder.Append(vbNewLine).Append("' [CUSTOM MACRO START]: ").Append(macroName)
        codeBuilder.Append(vbNewLine).Append("Public Shared Sub ").Append(funcName).Append("(ByRef SI As clsCacheBase, ByRef Macro as clsMacro, ByRef MyName as String, ByRef Trigger as String, ByRef Worker as clsSiMonMFRBackgroundWorker, ByRef InputDKs as clsMacroDictionary(of string, clsDataKonfig), ByRef OutputDKs as clsMacroDictionary(of string, clsDataKonfig))")
        codeBuilder.Append(vbNewLine).Append("Try")
        codeBuilder.Append(vbNewLine).Append(macroText)
        codeBuilder.Append(vbNewLine).Append("Catch ex as Exception")
        codeBuilder.Append(vbNewLine).Append("SI.ErrorLogForMacros(ex)")
        codeBuilder.Append(vbNewLine).Append("SI.ErrorLogForMacros(New Exception(SI.GetEnhancedMacroErrorLog(ex, Macro)))")
        codeBuilder.Append(vbNewLine).Append("End Try")
        codeBuilder.Append(vbNewLine).Append("End Sub")
        codeBuilder.Append(vbNewLine).Append("' [CUSTOM MACRO END]")
        codeBuilder.Append(vbNewLine)
        codeBuilder.Append(vbNewLine)

        Return codeBuilder

    End Function

    ''' <summary>
    ''' Convenience overload that renders one template into a fresh builder and returns its text.
    ''' </summary>
    Friend Function GetMacroTemplateAsSourceCode(ByVal macroTemplate As clsMacroVorlage,
                                                    Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As String

        Dim sb As New Text.StringBuilder

        GetMacroTemplateAsSourceCode(macroTemplate, sb, symbols)

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Same shape as the custom macro overload, with identical parameters, so either kind of sub
    ''' can be called the same way. Only the name prefix and the marker comments differ.
    ''' </summary>
    Friend Function GetMacroTemplateAsSourceCode(ByVal macroTemplate As clsMacroVorlage,
                                                    ByVal codeBuilder As Text.StringBuilder,
                                                    Optional ByVal symbols As Dictionary(Of String, String) = Nothing) As Text.StringBuilder

        'Replace operations on main macro
        Dim macroText As String = ReplaceInMacro(macroTemplate)
        'Handle symbols
        Dim macroName As String = macroTemplate.sName
        ' For example, ID 5 gives Sub5. symbols maps the template's sName to it, and a later
        ' template with the same name overwrites the earlier entry.
        Dim funcName As String = $"Sub{macroTemplate.ID}"
        If symbols IsNot Nothing Then symbols(macroName) = funcName
        'Build StringBuilder
        codeBuilder.Append(vbNewLine).Append("' [TEMPLATE START]: ").Append(macroName)
        codeBuilder.Append(vbNewLine).Append("Public Shared Sub ").Append(funcName).Append("(ByRef SI As clsCacheBase, ByRef Macro as clsMacro, ByRef MyName as String, ByRef Trigger as String, ByRef Worker as clsSiMonMFRBackgroundWorker, ByRef InputDKs as clsMacroDictionary(of string, clsDataKonfig), ByRef OutputDKs as clsMacroDictionary(of string, clsDataKonfig))")
        codeBuilder.Append(vbNewLine).Append("Try")
        codeBuilder.Append(vbNewLine).Append(macroText)
        codeBuilder.Append(vbNewLine).Append("Catch ex as Exception")
        codeBuilder.Append(vbNewLine).Append("SI.ErrorLogForMacros(ex)")
        codeBuilder.Append(vbNewLine).Append("SI.ErrorLogForMacros(New Exception(SI.GetEnhancedMacroErrorLog(ex, Macro)))")
        codeBuilder.Append(vbNewLine).Append("End Try")
        codeBuilder.Append(vbNewLine).Append("End Sub")
        codeBuilder.Append(vbNewLine).Append("' [TEMPLATE END]")
        codeBuilder.Append(vbNewLine)
        codeBuilder.Append(vbNewLine)


        Return codeBuilder

    End Function

    ''' <summary>
    ''' Rewrites a template's MacroText for use inside a generated sub, using the SI form. If
    ''' rewriting throws, the raw MacroText is returned after logging.
    ''' </summary>
    Public Function ReplaceInMacro(ByVal macroTemplate As clsMacroVorlage) As String

        Dim result As String = macroTemplate.MacroText

        Try
            result = ReplaceInMacro(result, enumMacroTextType.macroCode)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Same as the template overload, applied to a standalone macro's MacroText.
    ''' </summary>
    Public Function ReplaceInMacro(ByVal macro As clsMacro) As String

        Dim result As String = macro.MacroText

        Try
            result = ReplaceInMacro(result, enumMacroTextType.macroCode)

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Rewrites placeholder syntax into calls on cacheVarName, and the order matters: &gt;&gt;(
    ''' must be handled before &gt;&gt;, otherwise &lt;&lt;T&gt;&gt;(1) would become
    ''' ...MacroWert("T")(1). With "SI", &lt;&lt;T&gt;&gt; gives SI.MacroWert("T"),
    ''' &lt;&lt;T&gt;&gt;(1) gives SI.MacroWert("T",1), {{T}} gives SI.DKBeforeLastValue("T") and
    ''' [[T]] gives SI.DKCourse("T"). Replacement is plain text over the whole string, so these
    ''' character pairs are also rewritten inside string literals and comments.
    ''' </summary>
    Friend Function ReplaceInMacro(ByVal macroText As String, cacheVarName As String) As String

        Dim sb As New Text.StringBuilder(macroText)

        Try
            sb.Replace("<<", cacheVarName & ".MacroWert(""")
            sb.Replace(">>(", """,")
            sb.Replace(">>", """)")
            sb.Replace("{{", cacheVarName & ".DKBeforeLastValue(""")
            sb.Replace("}}", """)")
            sb.Replace("[[", cacheVarName & ".DKCourse(""")
            sb.Replace("]]", """)")

            ' $NAME$ becomes " & MyName & ", which only forms valid code inside a string literal.
            ' For example, "Hi $NAME$" turns into "Hi " & MyName & "".
            sb.Replace("$NAME$", """ & MyName & """)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Chooses the variable that the rewritten calls target. Macro and template bodies get SI,
    ''' because they run inside subs with an SI parameter, and common code at class level gets
    ''' Cache. Any other enum value returns the text untouched.
    ''' </summary>
    Public Function ReplaceInMacro(ByVal macroText As String, type As enumMacroTextType) As String

        Dim result As String = macroText
        Dim cacheName As String = ""

        Select Case type
            Case enumMacroTextType.macroCode
                cacheName = "SI"
            Case enumMacroTextType.allgemeinerMacroCode
                cacheName = "Cache"

            Case Else
                Return result
        End Select

        result = ReplaceInMacro(macroText, cacheName)

        Return result

    End Function

#End Region

#Region "Rule Code"

    ''' <summary>
    ''' Appends one Public Shared Sub per active rule to output, keeping whatever output already
    ''' held. Only rules with IstAktiv = 1 and at least one detail produce code. If anything throws,
    ''' it returns False after logging, and output keeps the subs appended so far.
    ''' </summary>
    Public Function GetRegelCode(ByVal usedRules As IEnumerable(Of clsRegel),
                                 ByVal notifications As IEnumerable(Of clsMeldung),
                                 ByRef output As String) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            For Each rule As clsRegel In usedRules

                If (rule.IstAktiv = 1 AndAlso rule.RegelDetails.Count > 0) Then
                    output &= vbNewLine & "' [RULE START]: " & rule.sName
                    ' The rule name becomes part of the identifier Sub<name>. RegelToCode also
                    ' embeds it unescaped in string literals, so it must be valid identifier text
                    ' with no quotes. The Cache parameter shadows the shared Cache field of
                    ' Class1. It is typed Object: the rule code calls members only the host's
                    ' clsCache has (MailZielReplace, SendSMSForRegeln, ...), bound at run time.
                    output &= vbNewLine & "Public Shared Sub Sub" & rule.sName & "(ByRef Cache As Object)"
                    output &= vbNewLine & "Try"
                    ' notifications must really be an ObservableCollection. DirectCast throws
                    ' otherwise, which ends the loop and makes this method return False.
                    output &= vbNewLine & RegelToCode(rule, DirectCast(notifications, ObjectModel.ObservableCollection(Of clsMeldung)))
                    output &= vbNewLine & "Catch ex As Exception"
                    output &= vbNewLine & "Cache.LogErrorForRegeln(ex)"
                    output &= vbNewLine & "End Try"
                    output &= vbNewLine & "End Sub"
                    output &= vbNewLine & "' [RULE END]"
                    output &= vbNewLine
                    output &= vbNewLine
                End If

            Next

            ReturnValue = True

        Catch ex As Exception
            LogError(ex, True)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

#End Region

#Region "Formula Code"

    ''' <summary>
    ''' Overload picked for ObservableCollection arguments; it behaves the same as the IEnumerable
    ''' one below. Each formula with non-empty text is appended to output as one Func&lt;name&gt;
    ''' function.
    ''' </summary>
    Public Function GetFormelCode(ByVal usedFormeln As ObjectModel.ObservableCollection(Of clsFormel),
                                      ByRef output As String) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            For Each formel As clsFormel In usedFormeln
                If Not String.IsNullOrEmpty(formel.formel) Then ReturnValue = ReturnSingleFormelFunction(formel.formel, formel.sName, output)
            Next

            ReturnValue = True

        Catch ex As Exception
            LogError(ex, True)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Appends one function per formula to output, keeping its earlier content. Formulas with empty
    ''' text are skipped.
    ''' </summary>
    Public Function GetFormelCode(ByVal usedFormeln As IEnumerable(Of clsFormel),
                                  ByRef output As String) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            For Each formel As clsFormel In usedFormeln
                If Not String.IsNullOrEmpty(formel.formel) Then ReturnValue = ReturnSingleFormelFunction(formel.formel, formel.sName, output)
            Next

            ReturnValue = True

        Catch ex As Exception
            LogError(ex, True)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Turns one formula into a Public Shared Func&lt;formelName&gt; that takes SI and returns the
    ''' formula's value as Object. Placeholders are rewritten first, then lines beginning with an
    ''' apostrophe are dropped so comment lines never end up after Return. For example, "' note"
    ''' CRLF "&lt;&lt;A&gt;&gt; + 1" yields Return SI.Wert("A") + 1.
    ''' </summary>
    Friend Function ReturnSingleFormelFunction(ByVal input As String, formelName As String, ByRef output As String) As Boolean

        Dim ReturnValue As Boolean = False

        Try
            Dim sCopy As String = ""

            sCopy = ReplaceInFormel(input)

            ' Splits only on vbNewLine (CR LF), so a bare LF does not split. A comment line
            ' indented by a space is kept, because it does not start with the apostrophe.
            Dim resultArray = sCopy.Split(New String() {vbNewLine}, StringSplitOptions.None)
            Dim separator As String = vbNewLine
            Dim result As String = String.Join(separator, resultArray.Where(Function(x) Not x.StartsWith("'"c)))

            ' formelName goes straight into the identifier, so it must be valid identifier text.
            ' The remaining lines must together form one expression, since they follow Return.
            output &= vbNewLine & "Public Shared Function Func" & formelName & "(ByVal SI As clsCacheBase) As Object"
            output &= vbNewLine & "Return " & result
            output &= vbNewLine & "End Function"

            ReturnValue = True

        Catch ex As Exception
            LogError(ex, True)
            ReturnValue = False
        End Try

        Return ReturnValue

    End Function

    ''' <summary>
    ''' Rewrites a formula object's text. On an exception the unchanged text is returned.
    ''' </summary>
    Friend Function ReplaceInFormel(ByVal formel As clsFormel) As String

        Dim result As String = formel.formel

        Try
            result = ReplaceInFormel(result)

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Formula variant of the placeholder rewrite: &lt;&lt;X&gt;&gt; gives SI.Wert("X") and {{X}}
    ''' gives SI.DKBeforeLastValue("X"). Unlike the macro rewrite, it has no &gt;&gt;( form and no
    ''' [[ ]] or $NAME$ handling. SI is fixed because the generated function's parameter is named
    ''' SI.
    ''' </summary>
    Friend Function ReplaceInFormel(ByVal formulaText As String) As String

        Dim sb As New Text.StringBuilder(formulaText)

        Try
            sb.Replace("<<", "SI.Wert(""")
            sb.Replace(">>", """)")
            sb.Replace("{{", "SI.DKBeforeLastValue(""")
            sb.Replace("}}", """)")

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return sb.ToString

    End Function

#End Region

#Region "Common Code"

    ''' <summary>The text with its quotes doubled, so it stands inside a generated string literal.</summary>
    Private Function QuotesDoubled(ByVal text As String) As String
        ' For example, He said "hi" becomes He said ""hi"". Nothing yields Nothing, so callers
        ' that chain .Replace on the result need non-null text.
        Return text?.Replace("""", """""")
    End Function

    ''' <summary>
    ''' Generates a rule sub's body: an outer if over the rule's conditions, with a true branch and
    ''' an else branch. Each branch first checks the rule's stored state (RegelWert with valuetyp
    ''' 2). It runs its actions only when that state differs from the branch's value (1 for true, 0
    ''' for false) or TriggerAlways is true, then stores the new state. Actions therefore fire when
    ''' the outcome changes, not on every evaluation. On an exception the partially built text is
    ''' returned after logging.
    ''' </summary>
    Friend Function RegelToCode(ByVal rule As clsRegel, ByVal notifications As ObjectModel.ObservableCollection(Of clsMeldung)) As String

        Dim ReturnValue As New Text.StringBuilder

        Try
            'Regel

            ReturnValue.Append("if ")

            Dim RegelPart As New Text.StringBuilder
            For Each rDetail As clsRegelDetail In rule.RegelDetails
                Dim regelPartTmp As New Text.StringBuilder("")

                ' The left side of every condition is the detail's refDataKonfig value read with
                ' valuetyp 4; only the IsNothing case replaces it.
                Dim ctypValue As String = "Cache.RegelWert(""" & rDetail.refDataKonfig & """, asTemp:=False, valuetyp:=4)"
                Dim cvalueValue As String = "0"

                ' The right side depends on CTyp: another data value, a formula result via
                ' GetFormelErg, or CValue as a quoted string literal without escaping, so a Value
                ' of 5 compares against "5". Unknown CTyp values keep the default 0.
                Select Case rDetail.CTyp
                    Case clsRegel.RegelCTyp.DK
                        cvalueValue = "Cache.RegelWert(""" & rDetail.CValue & """, asTemp:=False, valuetyp:=4)"
                    Case clsRegel.RegelCTyp.Formel
                        cvalueValue = "Cache.GetFormelErg(""" & rDetail.CValue & """)"
                    Case clsRegel.RegelCTyp.Value
                        cvalueValue = """" & rDetail.CValue & """"
                    ' IsNothing produces (True = True), a condition that always holds. It also
                    ' writes "=" into the detail's COperator, so generating code changes the rule
                    ' object.
                    Case clsRegel.RegelCTyp.IsNothing
                        ctypValue = "True"
                        cvalueValue = ctypValue
                        rDetail.COperator = "="
                End Select

                ' Any operator not listed drops the detail entirely through Continue For, adding
                ' no condition and no BOperator join for it. The text operators call Contains,
                ' StartsWith or EndsWith on the left value. The prefix and suffix checks
                ' lower-case both sides first, while Contains gets no lower-casing.
                Select Case rDetail.COperator
                    Case "="
                        regelPartTmp.Append(ctypValue).Append(" = ").Append(cvalueValue)
                    Case ">"
                        regelPartTmp.Append(ctypValue).Append(" > ").Append(cvalueValue)
                    Case "<"
                        regelPartTmp.Append(ctypValue).Append(" < ").Append(cvalueValue)
                    Case "<="
                        regelPartTmp.Append(ctypValue).Append(" <= ").Append(cvalueValue)
                    Case ">="
                        regelPartTmp.Append(ctypValue).Append(" >= ").Append(cvalueValue)
                    Case "<>"
                        regelPartTmp.Append(ctypValue).Append(" <> ").Append(cvalueValue)
                    Case "enthaelt"
                        regelPartTmp.Append(ctypValue).Append(".Contains(").Append(cvalueValue).Append(") = True")
                    Case "enthaelt nicht"
                        regelPartTmp.Append(ctypValue).Append(".Contains(").Append(cvalueValue).Append(") = False")
                    Case "beginnt mit"
                        regelPartTmp.Append(ctypValue).Append(".ToLower().StartsWith(").Append(cvalueValue).Append(".ToLower()) = True")
                    Case "endet mit"
                        regelPartTmp.Append(ctypValue).Append(".ToLower().EndsWith(").Append(cvalueValue).Append(".ToLower()) = True")
                    Case Else
                        Continue For
                End Select

                ' Parts are joined with BOperator between them. For example, with BOperator And
                ' and the details A > 5 (Value) and B = C (DK), the result is
                ' (Cache.RegelWert("A", asTemp:=False, valuetyp:=4) > "5") And
                ' (Cache.RegelWert("B", ...) = Cache.RegelWert("C", ...)).
                If RegelPart.Length <> 0 Then RegelPart.Append(" "c).Append(rule.BOperator).Append(" "c)
                RegelPart.Append("("c).Append(regelPartTmp).Append(")"c)
            Next
            RegelPart.Append(" Then")

            Dim RegelTruePart As New Text.StringBuilder
            Dim RegelFalsPart As New Text.StringBuilder

            ' TriggerAlways is appended as text, so its string form must be a valid VB expression
            ' such as True or False.
            RegelTruePart.Append(Environment.NewLine).Append("If (1 <> Cache.RegelWert(""").Append(rule.sName).Append(""", asTemp:=False, valuetyp:=2)) Or (").Append(rule.TriggerAlways).Append(" = True) Then")
            RegelFalsPart.Append(Environment.NewLine).Append("If (0 <> Cache.RegelWert(""").Append(rule.sName).Append(""", asTemp:=False, valuetyp:=2)) Or (").Append(rule.TriggerAlways).Append(" = True) Then")

            ' Each result goes to the true branch when ErgTyp is true and to the else branch
            ' otherwise.
            For Each regelerg As clsRegelErg In rule.RegelErg
                Select Case regelerg.RegTyp
                    Case clsRegel.RegelCTyp.Export
                        Dim regelTmp As New Text.StringBuilder
                        ' Variable names carry the result's index in RegelErg (for example
                        ' Export2), so several results in one branch do not declare the same name.
                        regelTmp.Append(Environment.NewLine).Append("Dim Export").Append(rule.RegelErg.IndexOf(regelerg)).Append(" = Cache.ReturnExportFirstOrDefault(""").Append(regelerg.ErgValue).Append(""")")
                        regelTmp.Append(Environment.NewLine).Append("If Not (Export").Append(rule.RegelErg.IndexOf(regelerg)).Append(" is nothing) Then")
                        regelTmp.Append(Environment.NewLine).Append("    " & "Cache.DoExport(Export").Append(rule.RegelErg.IndexOf(regelerg)).Append(")")
                        regelTmp.Append(Environment.NewLine).Append("End If")
                        If regelerg.ErgTyp Then
                            RegelTruePart.Append(regelTmp)
                        Else
                            RegelFalsPart.Append(regelTmp)
                        End If
                    Case clsRegel.RegelCTyp.Meldung
                        Dim regelTmp As New Text.StringBuilder
                        ' Notifications are matched by sName against TargetDataKonfig. When none
                        ' matches, this result emits nothing.
                        Dim notification As clsMeldung = notifications.FirstOrDefault(Function(x) x.sName = regelerg.TargetDataKonfig)
                        If Not PortingFromFramework.IsNothing(notification) Then
                            Select Case notification.Typ
                                Case clsMeldung.MeldungTyp.Email
                                    ' The Mail variable holds the Cache object itself.
                                    ' SendMacroMail is called on it, and the variable is cleared
                                    ' afterwards.
                                    regelTmp.Append(Environment.NewLine).Append("Dim Mail").Append(rule.RegelErg.IndexOf(regelerg)).Append(" = Cache")
                                    ' Subject lines are joined without a line break: each LF
                                    ' becomes a closing quote, &, a new line and an opening quote.
                                    ' So a, LF, b yields "a" & newline "b", which evaluates to ab.
                                    ' The body below inserts & vbLf & instead, which keeps its
                                    ' line breaks.
                                    Dim mailSubject As String = QuotesDoubled(notification.Text1).Replace(vbLf, """ &" & vbLf & """")
                                    regelTmp.Append(Environment.NewLine).Append("Mail").Append(rule.RegelErg.IndexOf(regelerg)).Append(".SendMacroMail(Cache.MeldungTextReplace(""").Append(QuotesDoubled(notification.getFullTextForEmail).Replace(vbLf, """ & vbLf &" & vbLf & """")).Append("""), Cache.MailZielReplace(""").Append(notification.Ziel).Append("""), Cache.MeldungTextReplace(""").Append(mailSubject).Append("""))")
                                    regelTmp.Append(Environment.NewLine).Append("Mail").Append(rule.RegelErg.IndexOf(regelerg)).Append(" = Nothing")
                                Case clsMeldung.MeldungTyp.PNP_WCF
                                    ' These three notification kinds emit lines that start with an
                                    ' apostrophe. They therefore land as comments in the generated
                                    ' code and do nothing when it runs.
                                    regelTmp.Append(Environment.NewLine).Append("'Cache.MessageWCFInst.WriteMsg(""").Append(notification.Ziel).Append(""", 1, """", ").Append(3).Append(", ").Append(0).Append(", """", Cache.MeldungTextReplace(""").Append(notification.Text1 & """), Cache.MeldungTextReplace(""").Append(notification.Text2).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text3).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text4).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text5).Append("""))")
                                Case clsMeldung.MeldungTyp.Net_WCF
                                    regelTmp.Append(Environment.NewLine).Append("'Cache.MessageWCFInst.WriteMsg(""").Append(notification.Ziel).Append(""", ").Append(2).Append(", """", ").Append(0).Append(", ").Append(0).Append(", """", Cache.MeldungTextReplace(""").Append(notification.Text1).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text2).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text3).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text4).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text5).Append("""))")
                                Case clsMeldung.MeldungTyp.CollectiveMessage
                                    regelTmp.Append(Environment.NewLine).Append("'Cache.MessageWCFInst.WriteMsg(-1, ").Append(4).Append(", """", ").Append(4).Append(", ").Append(0).Append(", """", Cache.MeldungTextReplace(""").Append(notification.Text1).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text2).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text3).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text4).Append("""), Cache.MeldungTextReplace(""").Append(notification.Text5).Append("""))")
                                Case clsMeldung.MeldungTyp.Snapshot
                                    ' Snapshot fetches the notification by TargetDataKonfig at run
                                    ' time and writes it out with MeldungToFile. The variable
                                    ' M<index> is named per result, like the exports.
                                    regelTmp.Append(Environment.NewLine).Append("Dim M").Append(rule.RegelErg.IndexOf(regelerg)).Append(" = Cache.ReturnMeldungSingleForRegeln(""").Append(regelerg.TargetDataKonfig).Append(""")")
                                    regelTmp.Append(Environment.NewLine).Append("Cache.MeldungToFile(M").Append(rule.RegelErg.IndexOf(regelerg)).Append(")")
                                Case clsMeldung.MeldungTyp.SMS
                                    ' SMS packs Text1 to Text4 into one literal separated by
                                    ' Environment.NewLine, and passes Text5 and the notification
                                    ' name as further arguments. Unlike PUSH, the texts are not
                                    ' passed through MeldungTextReplace.
                                    regelTmp.Append(Environment.NewLine).Append("Cache.SendSMSForRegeln(""").Append(notification.Ziel).Append(""", """).Append(QuotesDoubled(notification.Text1)).Append(Environment.NewLine).Append(QuotesDoubled(notification.Text2)).Append(Environment.NewLine).Append(QuotesDoubled(notification.Text3)).Append(Environment.NewLine).Append(QuotesDoubled(notification.Text4)).Append(""", """).Append(QuotesDoubled(notification.Text5)).Append(""", """).Append(notification.sName).Append(""")")
                                Case clsMeldung.MeldungTyp.PUSH
                                    regelTmp.Append(Environment.NewLine).Append("Cache.SendPUSHForRegeln(Cache.MeldungTextReplace(""").Append(QuotesDoubled(notification.Text1)).Append("""), Cache.MeldungTextReplace(""").Append(QuotesDoubled(notification.Text2)).Append("""), Cache.MeldungTextReplace(""").Append(QuotesDoubled(notification.Text3)).Append("""))")
                            End Select

                            If regelerg.ErgTyp Then
                                RegelTruePart.Append(regelTmp)
                            Else
                                RegelFalsPart.Append(regelTmp)
                            End If
                        End If
                    Case clsRegel.RegelCTyp.Macro
                        Dim regelTmp As New Text.StringBuilder
                        ' Runs the macro named by ErgValue, passing the rule's name as the second
                        ' argument.
                        regelTmp.Append(Environment.NewLine).Append("Cache.MacroAusfuehrenForRegel(""").Append(regelerg.ErgValue).Append(""",""").Append(rule.sName).Append(""")")
                        If regelerg.ErgTyp Then
                            RegelTruePart.Append(regelTmp)
                        Else
                            RegelFalsPart.Append(regelTmp)
                        End If

                    ' The remaining result types assign a value to the TargetDataKonfig entry.
                    ' Value results that pass IsNumeric are emitted bare (for example 42), and
                    ' others as a quoted literal. IsNothing results are skipped.
                    Case Else
                        Dim tmpValue As New Text.StringBuilder("")
                        Select Case regelerg.RegTyp
                            Case clsRegel.RegelCTyp.DK
                                tmpValue.Append("Cache.RegelWert(""").Append(regelerg.ErgValue).Append(""", asTemp:=False, valuetyp:=4)")
                            Case clsRegel.RegelCTyp.Value
                                If PortingFromFramework.IsNumeric(regelerg.ErgValue) Then
                                    tmpValue.Append(regelerg.ErgValue)
                                Else
                                    tmpValue.Append("""").Append(regelerg.ErgValue).Append("""")
                                End If
                            Case clsRegel.RegelCTyp.Formel
                                tmpValue.Append("Cache.GetFormelErg(""").Append(regelerg.ErgValue).Append(""")")
                            Case clsRegel.RegelCTyp.IsNothing
                                Continue For
                        End Select
                        If regelerg.ErgTyp Then
                            RegelTruePart.Append(Environment.NewLine).Append("Cache.RegelWert(""").Append(regelerg.TargetDataKonfig).Append(""", asTemp:=False, valuetyp:=4) = ").Append(tmpValue)
                        Else
                            RegelFalsPart.Append(Environment.NewLine).Append("Cache.RegelWert(""").Append(regelerg.TargetDataKonfig).Append(""", asTemp:=False, valuetyp:=4) = ").Append(tmpValue)
                        End If
                End Select
            Next

            ' The branch outcome is stored last, inside the inner If, so it is only written when
            ' the branch's actions ran.
            RegelTruePart.Append(Environment.NewLine).Append("Cache.RegelWert(""").Append(rule.sName).Append(""", asTemp:=False, valuetyp:=2) = 1")
            RegelFalsPart.Append(Environment.NewLine).Append("Cache.RegelWert(""").Append(rule.sName).Append(""", asTemp:=False, valuetyp:=2) = 0")

            ReturnValue.Append(RegelPart)

            'If of True Part
            ReturnValue.Append(RegelTruePart)

            ' Closes the inner If of the true branch and opens the else of the outer if. The final
            ' End if pair below closes the false branch's inner If and then the outer if.
            ReturnValue.Append(Environment.NewLine).Append("End if").Append(Environment.NewLine).Append("else")

            'If of False Part
            ReturnValue.Append(RegelFalsPart)

            ReturnValue.Append(Environment.NewLine).Append("End if").Append(Environment.NewLine).Append("End if")

        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return ReturnValue.ToString

    End Function

    ''' <summary>
    ''' Returns the imports plus the opening of Class1 as a string, using the builder overload.
    ''' </summary>
    Friend Function CodeStartupHeader(ByVal CustomImports As String) As String

        Dim ReturnValue As New Text.StringBuilder

        CodeStartupHeader(CustomImports, ReturnValue)

        Return ReturnValue.ToString

    End Function

    ''' <summary>
    ''' Writes the imports, then opens Public Class Class1 without closing it; the caller appends
    ''' members and the End Class. The private parameterless constructor means Class1 can only be
    ''' created from outside through the constructor that takes a cache.
    ''' </summary>
    Friend Function CodeStartupHeader(ByVal customImports As String, ByRef codeBuilder As Text.StringBuilder) As Text.StringBuilder

        CodeStartupImports(customImports, codeBuilder)

        codeBuilder.Append(vbNewLine)
        codeBuilder.Append("Public Class Class1").Append(vbNewLine)
        ' The field is Shared so the shared subs and class-level common code can reach it without
        ' an instance. It stays Nothing until a Class1 is constructed, and each construction
        ' replaces it.
        codeBuilder.Append(vbTab).Append("Shared Cache As clsCacheBase = nothing").Append(vbNewLine)
        codeBuilder.Append(vbTab).Append("private sub new()").Append(vbNewLine)
        codeBuilder.Append(vbTab).Append("end sub").Append(vbNewLine)
        codeBuilder.Append(vbTab).Append("public sub new(ByRef RefCache As clsCacheBase)").Append(vbNewLine)
        codeBuilder.Append(vbTab).Append(vbTab).Append("Cache = RefCache").Append(vbNewLine)
        codeBuilder.Append(vbTab).Append("end sub").Append(vbNewLine)

        Return codeBuilder

    End Function

    ''' <summary>
    ''' Returns the standard imports, a line break and customImports, with no trailing line break.
    ''' The builder overload below differs: it adds no leading break and one trailing break.
    ''' </summary>
    Public Function CodeStartupImports(ByVal customImports As String) As String

        Dim ReturnValue As New Text.StringBuilder

        AppendCodeStartupImports(ReturnValue)

        ReturnValue.Append(vbNewLine)
        ReturnValue.Append(customImports)

        Return ReturnValue.ToString

    End Function

    ''' <summary>
    ''' Appends the fixed Imports list, each entry on its own line, and returns the same builder.
    ''' Imports statements must come before any type declaration in a VB source file, which is why
    ''' this text is written first in the header.
    ''' </summary>
    Public Function AppendCodeStartupImports(ByVal codeBuilder As Text.StringBuilder) As Text.StringBuilder

        codeBuilder.Append("Imports Microsoft.VisualBasic").Append(vbNewLine)
        codeBuilder.Append("Imports Microsoft.VisualBasic.CompilerServices").Append(vbNewLine)
        codeBuilder.Append("Imports Microsoft.VisualBasic.CompilerServices.Operators").Append(vbNewLine)
        codeBuilder.Append("Imports Newtonsoft.Json").Append(vbNewLine)
        codeBuilder.Append("Imports Newtonsoft.Json.Linq").Append(vbNewLine)
        codeBuilder.Append("Imports SIMON").Append(vbNewLine)
        codeBuilder.Append("Imports SiMon_Classes").Append(vbNewLine)
        codeBuilder.Append("Imports GarroDor").Append(vbNewLine)
        codeBuilder.Append("Imports GarroDor.Library").Append(vbNewLine)
        codeBuilder.Append("Imports System").Append(vbNewLine)
        codeBuilder.Append("Imports System.Collections").Append(vbNewLine)
        codeBuilder.Append("Imports System.Collections.Generic").Append(vbNewLine)
        codeBuilder.Append("Imports System.Data.Common").Append(vbNewLine)
        codeBuilder.Append("Imports System.Diagnostics").Append(vbNewLine)
        codeBuilder.Append("Imports System.Linq").Append(vbNewLine)
        codeBuilder.Append("Imports System.Linq.Expressions").Append(vbNewLine)
        codeBuilder.Append("Imports System.Math").Append(vbNewLine)
        codeBuilder.Append("Imports System.Net").Append(vbNewLine)
        codeBuilder.Append("Imports System.Runtime").Append(vbNewLine)
        codeBuilder.Append("Imports System.Text").Append(vbNewLine)
        codeBuilder.Append("Imports System.Text.RegularExpressions").Append(vbNewLine)
        codeBuilder.Append("Imports System.ValueTuple").Append(vbNewLine)

        Return codeBuilder

    End Function

    ''' <summary>
    ''' customImports lands between the fixed Imports and the class declaration, so it may only hold
    ''' text that is valid there, such as further Imports statements. Because every fixed line ends
    ''' with vbNewLine, customImports starts on a line of its own.
    ''' </summary>
    Friend Function CodeStartupImports(ByVal customImports As String, ByVal codeBuilder As Text.StringBuilder) As Text.StringBuilder

        AppendCodeStartupImports(codeBuilder)
        codeBuilder.Append(customImports).Append(vbNewLine)

        Return codeBuilder
    End Function

#End Region

End Module
