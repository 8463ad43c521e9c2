Imports System.Reflection
Imports SiMon_Classes

Public Class VBCodeCompilerFacade
    Implements ICodeCompiler

    ''' <summary>
    ''' When the caller leaves out additionalAssemblies, VBAssemblyCreator receives Nothing, not an
    ''' empty list.
    ''' </summary>
    Public Function CreateAssembly(ByRef sourceCode As String, ByRef CompileOutput As Microsoft.CodeAnalysis.Compilation, Optional additionalAssemblies As List(Of Reflection.Assembly) = Nothing) As Boolean Implements ICodeCompiler.CreateAssembly
        ' sourceCode and CompileOutput are ByRef, so the creator can replace both. The Boolean
        ' only reports success.
        Return VBAssemblyCreator.VBAssemblyCreation(sourceCode, CompileOutput, additionalAssemblies)
    End Function

    ''' <summary>
    ''' Unlike GetMacroCode, this also takes the cache and the compiler flags. Both write the
    ''' generated source into the ByRef output and report success as a Boolean.
    ''' </summary>
    Public Function GetFullMacroCode(cache As clsCacheBase, allgemeinerCode As String, usedMacroVs As IEnumerable(Of clsMacroVorlage), usedMacros As IEnumerable(Of clsMacro), compilerFlags As List(Of String), ByRef output As String, Optional symbols As Dictionary(Of String, String) = Nothing) As Boolean Implements ICodeCompiler.GetFullMacroCode
        ' symbols is optional and passed through as given. Callers going through modSimonCompiler
        ' never supply it.
        Return VBCodeBuilder.GetFullMacroCode(cache, allgemeinerCode, usedMacroVs, usedMacros, compilerFlags, output, symbols)
    End Function

    ''' <summary>
    ''' Takes the same shared code and macro inputs as GetFullMacroCode but has no cache or compiler
    ''' flags. An omitted symbols argument is forwarded as Nothing.
    ''' </summary>
    Public Function GetMacroCode(allgemeinerCode As String, usedMacroVs As IEnumerable(Of clsMacroVorlage), usedMacros As IEnumerable(Of clsMacro), ByRef output As String, Optional symbols As Dictionary(Of String, String) = Nothing) As Boolean Implements ICodeCompiler.GetMacroCode
        Return VBCodeBuilder.GetMacroCode(allgemeinerCode, usedMacroVs, usedMacros, output, symbols)
    End Function

    ''' <summary>
    ''' The ReplaceInMacro overloads return the builder's string directly and carry no Boolean
    ''' success flag, unlike the Get*Code members.
    ''' </summary>
    Public Function ReplaceInMacro(macro As clsMacro) As String Implements ICodeCompiler.ReplaceInMacro
        Return VBCodeBuilder.ReplaceInMacro(macro)
    End Function

    Public Function ReplaceInMacro(macroTemplate As clsMacroVorlage) As String Implements ICodeCompiler.ReplaceInMacro
        Return VBCodeBuilder.ReplaceInMacro(macroTemplate)
    End Function

    Public Function ReplaceInMacro(macroText As String, type As enumMacroTextType) As String Implements ICodeCompiler.ReplaceInMacro
        ' The three ReplaceInMacro overloads map one to one onto VBCodeBuilder. Overload
        ' resolution picks one by argument type, so a clsMacro never reaches the text form.
        Return VBCodeBuilder.ReplaceInMacro(macroText, type)
    End Function

    ''' <summary>
    ''' The messages (meldungen) are passed to the builder together with the rules, so rule code is
    ''' built with both.
    ''' </summary>
    Public Function GetRegelCode(usedRegeln As IEnumerable(Of clsRegel), meldungen As IEnumerable(Of clsMeldung), ByRef output As String) As Boolean Implements ICodeCompiler.GetRegelCode
        Return VBCodeBuilder.GetRegelCode(usedRegeln, meldungen, output)
    End Function

    Public Function GetFormelCode(usedFormeln As ObjectModel.ObservableCollection(Of clsFormel), ByRef output As String) As Boolean Implements ICodeCompiler.GetFormelCode
        Return VBCodeBuilder.GetFormelCode(usedFormeln, output)
    End Function

    Public Function GetFormelCode(usedFormeln As IEnumerable(Of clsFormel), ByRef output As String) As Boolean Implements ICodeCompiler.GetFormelCode
        Return VBCodeBuilder.GetFormelCode(usedFormeln, output)
    End Function

    Public Function CompileCode(settings As CodeCompilationSettings) As CodeCompilationResults Implements ICodeCompiler.CompileCode
        Return VBCodeCompiler.CompileCode(settings)
    End Function

    ''' <summary>
    ''' This form gives back the code through CodeOutput, collects messages into the
    ''' ObservableCollection, and reports success as a Boolean. It has no switch for ignoring
    ''' BC35000.
    ''' </summary>
    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef CodeOutput As String, ByRef AssemblyOutput As Type, ByRef ClassObjectOutput As Object, ByRef MessageOutput As ObjectModel.ObservableCollection(Of String), ByRef RefCache As clsCacheBase, Optional CompilerFlags As List(Of String) = Nothing, Optional AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing, Optional customImports As String = "") As Boolean Implements ICodeCompiler.CompileCode
        Return VBCodeCompiler.CompileCode(CodeInput, IdForLog, CodeOutput, AssemblyOutput, ClassObjectOutput, MessageOutput, RefCache, CompilerFlags, AdditionalAssemblies, customImports)
    End Function

    Public Function CompileCode(CodeInput As String, IdForLog As String, ByRef AssemblyOutput As Type, ByRef ClassObjectOutput As Object, ByRef RefCache As clsCacheBase, ByRef compileError As clsCodeCompileError, messageCallback As Action(Of String), Optional CompilerFlags As List(Of String) = Nothing, Optional ignoreBC35000CompilerError As Boolean = False, Optional AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing, Optional customImports As String = "") As Boolean Implements ICodeCompiler.CompileCode
        ' The only ByRef overload that accepts ignoreBC35000CompilerError. Errors arrive in
        ' compileError, and messages go through messageCallback rather than a collection.
        Return VBCodeCompiler.CompileCode(CodeInput, IdForLog, AssemblyOutput, ClassObjectOutput, RefCache, compileError, messageCallback, CompilerFlags, ignoreBC35000CompilerError, AdditionalAssemblies, customImports)
    End Function

    ''' <summary>
    ''' Looks a formula up by name on the compiled type and instance and returns whatever object the
    ''' invoker gives back.
    ''' </summary>
    Public Function InvokeFormel(name As String, ByRef FormelAssembly As Type, ByRef FormelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object Implements ICodeCompiler.InvokeFormel
        Return VBCodeInvoker.InvokeFormel(name, FormelAssembly, FormelClassObject, CacheRef)
    End Function

    ''' <summary>
    ''' Works the same way as InvokeFormel but runs a rule, and the invoker may reassign the ByRef
    ''' type, instance and cache.
    ''' </summary>
    Public Function InvokeRegel(name As String, ByRef RegelAssembly As Type, ByRef RegelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object Implements ICodeCompiler.InvokeRegel
        Return VBCodeInvoker.InvokeRegel(name, RegelAssembly, RegelClassObject, CacheRef)
    End Function

    Public Function InvokeMacro(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object Implements ICodeCompiler.InvokeMacro
        ' The ByRef parameters are forwarded ByRef, so the invoker can reassign the caller's type,
        ' instance, cache, macro or worker.
        Return VBCodeInvoker.InvokeMacro(id, MacroAssembly, MacroClassObject, CacheRef, MacroRef, _TriggerName, _Worker)
    End Function

    ''' <summary>
    ''' Takes exactly the same arguments as InvokeMacro, but the call is routed to the template
    ''' (Vorlage) entry point of the invoker.
    ''' </summary>
    Public Function InvokeMacroVorlage(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object Implements ICodeCompiler.InvokeMacroVorlage
        Return VBCodeInvoker.InvokeMacroVorlage(id, MacroAssembly, MacroClassObject, CacheRef, MacroRef, _TriggerName, _Worker)
    End Function

    ''' <summary>
    ''' Needs only the compiled type and instance, with no cache, macro or worker.
    ''' </summary>
    Public Function InvokeInitialize(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object Implements ICodeCompiler.InvokeInitialize
        Return VBCodeInvoker.InvokeInitialize(MacroAssembly, MacroClassObject)
    End Function

    ''' <summary>
    ''' Mirrors InvokeInitialize but calls the invoker's dispose entry point.
    ''' </summary>
    Public Function InvokeDispose(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object Implements ICodeCompiler.InvokeDispose
        Return VBCodeInvoker.InvokeDispose(MacroAssembly, MacroClassObject)
    End Function

    ''' <summary>
    ''' Fills the caller's list. Because output is ByRef, VBCompilerFlags may also swap in a
    ''' different list object.
    ''' </summary>
    Public Sub GetGarroDorCompilerFlags(input As Assembly, debuggerVersion As Boolean, ByRef output As List(Of String)) Implements ICodeCompiler.GetGarroDorCompilerFlags
        VBCompilerFlags.GetGarroDorCompilerFlags(input, debuggerVersion, output)
    End Sub

    Public Function GetGarroDorCompilerFlags(input As Assembly, debuggerVersion As Boolean) As List(Of String) Implements ICodeCompiler.GetGarroDorCompilerFlags
        ' Always starts from a new empty list, so flags from an earlier call never carry over into
        ' the result.
        Dim output As New List(Of String)
        ' Passing three arguments binds this call to the Sub overload above, which fills the new
        ' list before it is returned.
        GetGarroDorCompilerFlags(input, debuggerVersion, output)
        Return output
    End Function
End Class
