Imports System.Reflection
Imports SiMon_Classes

Public Module modSimonCompiler

    Public ReadOnly Property CodeCompilerFacade As ICodeCompiler = New VBCodeCompilerFacade

    ''' <summary>
    ''' The facade takes an optional symbols map here. It is not passed on, so the back end always
    ''' receives Nothing for it from this path.
    ''' </summary>
    Public Function GetFullMacroCode(cache As clsCacheBase, allgemeinerCode As String, usedMacroVs As IEnumerable(Of clsMacroVorlage), usedMacros As IEnumerable(Of clsMacro), compilerFlags As List(Of String), ByRef output As String) As Boolean
        Return CodeCompilerFacade.GetFullMacroCode(cache, allgemeinerCode, usedMacroVs, usedMacros, compilerFlags, output)
    End Function

    ''' <summary>
    ''' As with GetFullMacroCode, no symbols map is passed on. The Boolean reports success, and the
    ''' generated source comes back through output.
    ''' </summary>
    Public Function GetMacroCode(allgemeinerCode As String, usedMacroVs As IEnumerable(Of clsMacroVorlage), usedMacros As IEnumerable(Of clsMacro), ByRef output As String) As Boolean
        Return CodeCompilerFacade.GetMacroCode(allgemeinerCode, usedMacroVs, usedMacros, output)
    End Function

    Public Function GetRegelCode(usedRegeln As IEnumerable(Of clsRegel), meldungen As IEnumerable(Of clsMeldung), ByRef output As String) As Boolean
        Return CodeCompilerFacade.GetRegelCode(usedRegeln, meldungen, output)
    End Function

    ''' <summary>
    ''' Kept next to the IEnumerable overload. Visual Basic picks this more specific one for
    ''' ObservableCollection arguments, and each reaches the matching back-end overload.
    ''' </summary>
    Public Function GetFormelCode(usedFormeln As ObjectModel.ObservableCollection(Of clsFormel), ByRef output As String) As Boolean
        Return CodeCompilerFacade.GetFormelCode(usedFormeln, output)
    End Function

    Public Function GetFormelCode(usedFormeln As IEnumerable(Of clsFormel), ByRef output As String) As Boolean
        Return CodeCompilerFacade.GetFormelCode(usedFormeln, output)
    End Function

    ''' <summary>
    ''' Kompiliert Code mittels Roslyn. Gibt True bei erfolgreicher Kompilierung zurück.
    ''' RefCache zB gCache
    ''' </summary>
    ''' <param name="CodeInput">Der Code in VB.net/C#, welcher kompiliert werden soll.</param>
    ''' <param name="CodeOutput">Der fertige Code, wie er kompiliert wurde. In CodeInput steht der Originalcode.</param>
    ''' <param name="AssemblyOutput">Die kompilierte Assembly (= Typ darauf)</param>
    ''' <param name="ClassObjectOutput">Ein Objekt,</param>
    ''' <param name="RefCache">Optional, muss angegeben werden, wenn Programmier- und/oder Debug-Code (mit "GCache" gefunden) im Code enthalten ist, bzw. um event. Fehler-Log-Infos zu erhalten</param>
    ''' <param name="CompilerFlags">Optional, Liefert die Möglichkeit, Parameter an den compiler zu übergeben</param>
    ''' <param name="CustomImports">Optional, Liefert die Möglichkeit, Imports angeben zu dürfen (vom Code abhängig) (wie im Visual Basic üblich, die Keywords "Imports" bzw. "using" sind nicht anzugeben)</param>
    ''' <param name="AdditionalAssemblies">Optional, zB um VB-tags mitzugeben</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CompileCode(
            CodeInput As String,
            IdForLog As String,
            ByRef CodeOutput As String,
            ByRef AssemblyOutput As Type,
            ByRef ClassObjectOutput As Object,
            ByRef MessageOutput As ObjectModel.ObservableCollection(Of String),
            ByRef RefCache As clsCacheBase,
            Optional CompilerFlags As List(Of String) = Nothing,
            Optional AdditionalAssemblies As List(Of Assembly) = Nothing,
            Optional customImports As String = "") As Boolean
        Return CodeCompilerFacade.CompileCode(CodeInput, IdForLog, CodeOutput, AssemblyOutput, ClassObjectOutput, MessageOutput, RefCache, CompilerFlags, AdditionalAssemblies, customImports)
    End Function

    Public Function CompileCode(
            CodeInput As String,
            IdForLog As String,
            ByRef AssemblyOutput As Type,
            ByRef ClassObjectOutput As Object,
            ByRef RefCache As clsCacheBase,
            ByRef compileError As clsCodeCompileError,
            messageCallback As Action(Of String),
            Optional CompilerFlags As List(Of String) = Nothing,
            Optional ignoreBC35000CompilerError As Boolean = False,
            Optional AdditionalAssemblies As List(Of Assembly) = Nothing,
            Optional customImports As String = "") As Boolean
        ' Unlike the form above, this one reports failures through compileError and
        ' messageCallback and returns no generated code. It is the only form here that passes
        ' ignoreBC35000CompilerError on.
        Return CodeCompilerFacade.CompileCode(CodeInput, IdForLog, AssemblyOutput, ClassObjectOutput, RefCache, compileError, messageCallback, CompilerFlags, ignoreBC35000CompilerError, AdditionalAssemblies, customImports)
    End Function


    ''' <summary>
    ''' Ändert übergeben macro-Text so ab, dass er via Kompilierer kompiliert werden kann, also zB das "End Sub" anpassen
    ''' </summary>
    ''' <param name="macroText"></param>
    ''' <param name="type"></param>
    ''' <returns></returns>
    Public Function ReplaceInMacro(macroText As String, type As enumMacroTextType) As String
        Return CodeCompilerFacade.ReplaceInMacro(macroText, type)
    End Function

    ''' <summary>
    ''' Ändert übergeben macroTemplate so ab, dass er via Kompilierer kompiliert werden kann
    ''' </summary>
    ''' <param name="macroTemplate"></param>
    ''' <returns></returns>
    Public Function ReplaceInMacro(macroTemplate As clsMacroVorlage) As String
        Return CodeCompilerFacade.ReplaceInMacro(macroTemplate)
    End Function

    Public Function ReplaceInMacro(macro As clsMacro) As String
        Return CodeCompilerFacade.ReplaceInMacro(macro)
    End Function

    ''' <summary>
    ''' Liefert als Object einen Rückgabewert.
    ''' FormelAssembly und -Class müssen mittels CompileCode() in globalen Variablen abgelegt werden
    ''' </summary>
    ''' <param name="name">Name der Formel</param>
    ''' <param name="FormelAssembly">Formel-Assembly</param>
    ''' <param name="FormelClassObject">Formel-Class</param>
    ''' <param name="CacheRef">Referenz auf Cache, für gCache</param>
    ''' <returns>Rückgabewert der Formel</returns>
    Public Function InvokeFormel(name As String, ByRef FormelAssembly As Type, ByRef FormelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        ' The ByRef arguments are passed on ByRef, so any reassignment in the back end reaches the
        ' caller's variables.
        Return CodeCompilerFacade.InvokeFormel(name, FormelAssembly, FormelClassObject, CacheRef)
    End Function

    ''' <summary>
    ''' Liefert als Object einen Rückgabewert
    ''' RegelAssembly und -Class müssen mittels CompileCode() in globalen Variablen abgelegt werden
    ''' </summary>
    ''' <param name="name">Name der Regel</param>
    ''' <param name="RegelAssembly">Regel-Assembly</param>
    ''' <param name="RegelClassObject">Regel-Class</param>
    ''' <param name="CacheRef">Referenz auf Cache, für gCache</param>
    ''' <returns>Rückgabewert der Regel</returns>
    Public Function InvokeRegel(name As String, ByRef RegelAssembly As Type, ByRef RegelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        Return CodeCompilerFacade.InvokeRegel(name, RegelAssembly, RegelClassObject, CacheRef)
    End Function

    ''' <summary>
    ''' Ausführen für ein Macro
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="MacroAssembly"></param>
    ''' <param name="MacroClassObject"></param>
    ''' <param name="CacheRef"></param>
    ''' <param name="MacroRef"></param>
    ''' <param name="_TriggerName"></param>
    ''' <returns></returns>
    Public Function InvokeMacro(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        ' Same signature as InvokeMacroVorlage. The two differ only in which back-end method they
        ' call.
        Return CodeCompilerFacade.InvokeMacro(id, MacroAssembly, MacroClassObject, CacheRef, MacroRef, _TriggerName, _Worker)
    End Function

    ''' <summary>
    ''' Ausführung für ein bestimmtes Macro
    ''' </summary>
    ''' <param name="id"></param>
    ''' <param name="MacroAssembly"></param>
    ''' <param name="MacroClassObject"></param>
    ''' <param name="CacheRef"></param>
    ''' <param name="MacroRef"></param>
    ''' <param name="_TriggerName"></param>
    ''' <returns></returns>
    Public Function InvokeMacroVorlage(id As Long, ByRef MacroAssembly As Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase, ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        Return CodeCompilerFacade.InvokeMacroVorlage(id, MacroAssembly, MacroClassObject, CacheRef, MacroRef, _TriggerName, _Worker)
    End Function

    Public Function InvokeInitialize(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object
        ' Takes only the type and the instance, with no cache, macro or worker, unlike
        ' InvokeMacro.
        Return CodeCompilerFacade.InvokeInitialize(MacroAssembly, MacroClassObject)
    End Function

    Public Function InvokeDispose(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object
        Return CodeCompilerFacade.InvokeDispose(MacroAssembly, MacroClassObject)
    End Function

    ''' <summary>
    ''' Build Compiler Parameters
    ''' </summary>
    ''' <param name="input"></param>
    ''' <param name="debuggerVersion"></param>
    ''' <param name="output"></param>
    Public Sub GetGarroDorCompilerFlags(input As Assembly, debuggerVersion As Boolean, ByRef output As List(Of String))
        ' Fills the caller's list. The facade also offers a form that returns a new list, which
        ' this module does not expose.
        CodeCompilerFacade.GetGarroDorCompilerFlags(input, debuggerVersion, output)
    End Sub
End Module
