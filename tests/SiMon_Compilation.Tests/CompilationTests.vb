Imports Castle.DynamicProxy
Imports SiMon_Classes
Imports SiMon_Compilation
Imports Xunit

Public Class CompilationTests

    ' No clsCacheBase implementer builds yet (007 clsCache): a Castle proxy of clsCacheBase stands in,
    ' its MacroWert / RegelWert / Wert read and write the data points in NewDKCacheDictionary.
    Private Class DataPointCache
        Implements IInterceptor
        Public Sub Intercept(inv As IInvocation) Implements IInterceptor.Intercept
            ' Every intercepted call lands here. Names matching none of the cases are not passed
            ' on to clsCacheBase, since Proceed is never called.
            Dim dks = CType(inv.Proxy, clsCacheBase).NewDKCacheDictionary
            Select Case inv.Method.Name
                Case "get_MacroWert", "get_RegelWert", "Wert" : inv.ReturnValue = dks(CStr(inv.Arguments(0))).LastValue
                ' For a property setter the assigned value is the last argument, after the index,
                ' so the name still comes from the first argument.
                Case "set_MacroWert", "set_RegelWert" : dks(CStr(inv.Arguments(0))).LastValue = CStr(inv.Arguments.Last())
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Castle proxies intercept overridable members of clsCacheBase. Each given data point is
    ''' registered under its sName so generated code can reach it by name.
    ''' </summary>
    Private Shared Function NewCache(ParamArray dks As clsDataKonfig()) As clsCacheBase
        Dim cache = CType(New ProxyGenerator().CreateClassProxy(GetType(clsCacheBase), New DataPointCache), clsCacheBase)
        For Each dk In dks : cache.NewDKCacheDictionary(dk.sName) = dk : Next
        Return cache
    End Function

    ''' <summary>
    ''' Generates the macro source with an empty first argument and no templates, failing the test
    ''' if generation returns False.
    ''' </summary>
    Private Shared Function MacroCode(macro As clsMacro) As String
        Dim code As String = Nothing
        Assert.True(modSimonCompiler.GetMacroCode("", New List(Of clsMacroVorlage), {macro}, code))
        Return code
    End Function

    <Fact>
    Public Sub MacroReadsOneDataPointAndWritesAnother()
        Dim b = New clsDataKonfig With {.sName = "B", .LastValue = "0"}
        Dim cache = NewCache(New clsDataKonfig With {.sName = "A", .LastValue = "41"}, b)
        ' <<A>> and <<B>> are data-point references; A is "41", so running the macro must store 41
        ' + 1 = 42 in B as text, through the proxied cache.
        Dim macro = New clsMacro With {.ID = 7, .sName = "Plus1", .MacroText = "<<B>> = <<A>> + 1"}
        Dim type As Type = Nothing, obj As Object = Nothing, err As clsCodeCompileError = Nothing
        Assert.True(modSimonCompiler.CompileCode(MacroCode(macro), "macro", type, obj, cache, err, Nothing))
        ' InvokeMacro gets the macro's ID 7, the compiled type and instance, the cache, the macro
        ' itself and the name "A".
        modSimonCompiler.InvokeMacro(7, type, obj, cache, macro, "A", Nothing)
        Assert.Equal("42", b.LastValue)
    End Sub

    <Fact>
    Public Sub FormulaComputesItsResultFromItsInputs()
        Dim cache = NewCache(New clsDataKonfig With {.sName = "A", .LastValue = "3"}, New clsDataKonfig With {.sName = "B", .LastValue = "4"})
        Dim code As String = Nothing
        ' With A = 3 and B = 4, the formula gives 3 * 2 + 4 = 10. It is later invoked by its
        ' sName, Sum.
        Assert.True(modSimonCompiler.GetFormelCode({New clsFormel With {.sName = "Sum", .formel = "<<A>> * 2 + <<B>>"}}, code))
        Dim type As Type = Nothing, obj As Object = Nothing, err As clsCodeCompileError = Nothing
        Assert.True(modSimonCompiler.CompileCode(code, "formula", type, obj, cache, err, Nothing))
        Assert.Equal(10.0, CDbl(modSimonCompiler.InvokeFormel("Sum", type, obj, cache)))
    End Sub

    <Fact>
    Public Sub RuleWhoseConditionHoldsWritesItsTarget()
        Dim b = New clsDataKonfig With {.sName = "B", .LastValue = "0"}
        ' R1 is registered as a data point too, under the rule's own name.
        Dim cache = NewCache(New clsDataKonfig With {.sName = "A", .LastValue = "7"}, b, New clsDataKonfig With {.sName = "R1", .LastValue = "0"})
        Dim rule = New clsRegel With {.sName = "R1", .IstAktiv = 1, .BOperator = "And"}
        ' One condition, A > 5 compared against a plain value. A is 7, so it holds.
        rule.RegelDetails.Add(New clsRegelDetail With {.refDataKonfig = "A", .COperator = ">", .CTyp = clsRegel.RegelCTyp.Value, .CValue = "5"})
        ' One Value result that writes "1" into B when the condition is true, so B changes from
        ' "0" to "1".
        rule.RegelErg.Add(New clsRegelErg With {.RegTyp = clsRegel.RegelCTyp.Value, .ErgTyp = True, .ErgValue = "1", .TargetDataKonfig = "B"})
        Dim code As String = Nothing
        Assert.True(modSimonCompiler.GetRegelCode({rule}, New ObjectModel.ObservableCollection(Of clsMeldung), code))
        Dim type As Type = Nothing, obj As Object = Nothing, err As clsCodeCompileError = Nothing
        Assert.True(modSimonCompiler.CompileCode(code, "rule", type, obj, cache, err, Nothing))
        modSimonCompiler.InvokeRegel("R1", type, obj, cache)
        Assert.Equal("1", b.LastValue)
    End Sub

    <Fact>
    Public Sub SyntaxErrorComesBackAsCompileErrorsWithLineNumbers()
        ' The stray 2 after = 1 is a syntax error.
        Dim macro = New clsMacro With {.ID = 1, .sName = "Broken", .MacroText = "Dim x As Integer = 1 2"}
        Dim type As Type = Nothing, obj As Object = Nothing, err As clsCodeCompileError = Nothing
        Assert.False(modSimonCompiler.CompileCode(MacroCode(macro), "broken", type, obj, NewCache(), err, Nothing))
        ' The error's start line is zero-based and indexes GetCompiledCodeLines directly, so that
        ' list covers the whole generated source, not only the macro text.
        Dim line = err.Errors(0).Location.GetLineSpan().StartLinePosition.Line
        Assert.Contains("= 1 2", err.GetCompiledCodeLines()(line))
    End Sub

    ' Records what the rule passes to MeldungTextReplace; everything else as DataPointCache.
    Private Class MailTextCache
        Implements IInterceptor
        ''' <summary>
        ''' Collects the first argument of each MeldungTextReplace call, in call order.
        ''' </summary>
        Public ReadOnly Texts As New List(Of String)
        Public Sub Intercept(inv As IInvocation) Implements IInterceptor.Intercept
            ' Every other call goes to a new DataPointCache, which holds no state, so one per call
            ' behaves the same as a shared one.
            If inv.Method.Name = "MeldungTextReplace" Then Texts.Add(CStr(inv.Arguments(0))) Else Call New DataPointCache().Intercept(inv)
        End Sub
    End Class

    <Fact>
    Public Sub RuleMailWithAQuoteAndCrLfInItsTextCompilesAndKeepsTheText()
        Dim recorder = New MailTextCache
        Dim cache = CType(New ProxyGenerator().CreateClassProxy(GetType(clsCacheBase), recorder), clsCacheBase)
        cache.NewDKCacheDictionary("A") = New clsDataKonfig With {.sName = "A", .LastValue = "7"}
        cache.NewDKCacheDictionary("R1") = New clsDataKonfig With {.sName = "R1", .LastValue = "0"}
        Dim rule = New clsRegel With {.sName = "R1", .IstAktiv = 1, .BOperator = "And"}
        rule.RegelDetails.Add(New clsRegelDetail With {.refDataKonfig = "A", .COperator = ">", .CTyp = clsRegel.RegelCTyp.Value, .CValue = "5"})
        ' The result is of type Meldung with M1 as its target, so firing the rule hands M1's Text1
        ' to MeldungTextReplace.
        rule.RegelErg.Add(New clsRegelErg With {.RegTyp = clsRegel.RegelCTyp.Meldung, .ErgTyp = True, .TargetDataKonfig = "M1"})
        ' A double quote and a CR LF must both survive being embedded in generated source; the
        ' recorded text must equal this string exactly.
        Dim text = "Say ""hi""" & vbCrLf & "line 2"
        Dim notifications = New ObjectModel.ObservableCollection(Of clsMeldung) From {New clsMeldung With {.sName = "M1", .Typ = clsMeldung.MeldungTyp.Email, .Text1 = text, .Ziel = "a@b.c"}}
        Dim code As String = Nothing
        Assert.True(modSimonCompiler.GetRegelCode({rule}, notifications, code))
        Dim type As Type = Nothing, obj As Object = Nothing, err As clsCodeCompileError = Nothing
        Assert.True(modSimonCompiler.CompileCode(code, "rule", type, obj, cache, err, Nothing))
        modSimonCompiler.InvokeRegel("R1", type, obj, cache)
        Assert.Equal(text, recorder.Texts(0))
    End Sub

End Class
