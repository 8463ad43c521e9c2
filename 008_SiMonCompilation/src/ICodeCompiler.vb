Imports Microsoft.CodeAnalysis
Imports SiMon_Classes

#Disable Warning BC42105, BC42099 'Funktionswerte zweier partieller Methoden sind gegenseitig unzugänglich


''' <summary>
''' Interface für unsere Typ-Compiler. (Wird noch kommen!)
''' Derzeit nur als Hilfe für uns, damit wir stiften gehen können :-) (/s)
''' </summary>
Public Interface ICodeCompiler

    ''' <summary>
    ''' Both sourceCode and CompileOutput are passed ByRef, so an implementation can replace the
    ''' caller's source text as well as hand back a Microsoft.CodeAnalysis Compilation. Callers
    ''' should read both after the call, not just the Boolean. additionalAssemblies defaults to
    ''' Nothing, so implementations have to accept a call without an extra reference list.
    ''' </summary>
    Function CreateAssembly(ByRef sourceCode As String,
                                   ByRef CompileOutput As Compilation,
                                   Optional additionalAssemblies As List(Of Reflection.Assembly) = Nothing) As Boolean


    ''' <summary>
    ''' Generiert den Macro-Code aus den übergebenen Macros/Macro-Vorlagen und allgemeinem Code
    ''' </summary>
    ''' <param name="cache">Cache</param>
    ''' <param name="allgemeinerCode">Allgemeiner Code, z. B. allgemeiner MacroCode aus einem Modul</param>
    ''' <param name="usedMacroVs">Zu verwendente Makrokommandos</param>
    ''' <param name="usedMacros">Zu verwendente Marko-Vorlagen</param>
    ''' <param name="compilerFlags">Liste an Compilerflags</param>
    ''' <param name="output">Ausgabe des Codes</param>
    ''' <param name="symbols">Symbolische Pfade</param>
    ''' <returns>True, wenn der Erfolg groß genug ist</returns>
    Function GetFullMacroCode(ByVal cache As clsCacheBase,
                          ByVal allgemeinerCode As String,
                          ByVal usedMacroVs As IEnumerable(Of clsMacroVorlage),
                          ByVal usedMacros As IEnumerable(Of clsMacro),
                          ByVal compilerFlags As List(Of String),
                          ByRef output As String,
                          Optional symbols As Dictionary(Of String, String) = Nothing) As Boolean


    ''' <summary>
    ''' This takes the same inputs as GetFullMacroCode minus the cache and the compiler flags, so
    ''' callers cannot pass #Const flags through this entry. output is ByRef and receives the
    ''' generated text. symbols is optional and arrives as Nothing when omitted.
    ''' </summary>
    Function GetMacroCode(ByVal allgemeinerCode As String,
                          ByVal usedMacroVs As IEnumerable(Of clsMacroVorlage),
                          ByVal usedMacros As IEnumerable(Of clsMacro),
                          ByRef output As String,
                          Optional symbols As Dictionary(Of String, String) = Nothing) As Boolean

    ''' <summary>
    ''' Ersetzt die in einer Macro-Instanz vorhandenen Variablen-Werte
    ''' </summary>
    ''' <param name="macro">Macro, die durchsucht werden soll</param>
    ''' <returns>Der Text mit ersetzten Variablen</returns>
    Overloads Function ReplaceInMacro(ByVal macro As clsMacro) As String

    ''' <summary>
    ''' Ersetzt die in einer Macro-Vorlage vorhandenen Variablen-Werte
    ''' </summary>
    ''' <param name="macroTemplate">Macro-Vorlage, die durchsucht werden soll</param>
    ''' <returns>Der Text mit ersetzten Variablen</returns>
    Overloads Function ReplaceInMacro(ByVal macroTemplate As clsMacroVorlage) As String

    ''' <summary>
    ''' This takes raw text plus its kind, so one method can serve both macro code and common macro
    ''' code. The kind must be chosen by the caller. unknown is the zero value of enumMacroTextType,
    ''' so an argument that was never set arrives as unknown.
    ''' </summary>
    Overloads Function ReplaceInMacro(ByVal macroText As String, type As enumMacroTextType) As String

    ''' <summary>
    ''' Adaptiert die Regeln, die übergeben werden
    ''' </summary>
    ''' <param name="usedRegeln">Regeln, die vom Code betroffen werden</param>
    ''' <param name="meldungen">Meldungen, die vom Configurator bereitgestellt werden, also die verknüpft sind</param>
    Function GetRegelCode(ByVal usedRegeln As IEnumerable(Of clsRegel),
                          ByVal meldungen As IEnumerable(Of clsMeldung),
                          ByRef output As String) As Boolean


    ''' <summary>
    ''' ObservableCollection(Of clsFormel) also implements IEnumerable(Of clsFormel). Overload
    ''' resolution picks this overload whenever the argument's declared type is the collection.
    ''' Which overload runs therefore depends on the variable's type, not on the object passed. Both
    ''' overloads must give the same output for the same formulas, or results will differ by call
    ''' site.
    ''' </summary>
    Overloads Function GetFormelCode(ByVal usedFormeln As ObjectModel.ObservableCollection(Of clsFormel),
                                     ByRef output As String) As Boolean

    ''' <summary>
    ''' This also receives ObservableCollection instances when they are passed through a variable
    ''' typed as IEnumerable(Of clsFormel). output is ByRef and receives the generated text. The
    ''' Boolean reports whether generation succeeded.
    ''' </summary>
    Overloads Function GetFormelCode(ByVal usedFormeln As IEnumerable(Of clsFormel),
                                     ByRef output As String) As Boolean

    ''' <summary>
    ''' neue Funktion, also Compile mit Daten und alles
    ''' </summary>
    Overloads Function CompileCode(ByVal settings As CodeCompilationSettings) As CodeCompilationResults

    ''' <summary>
    ''' Konkretes Ausführen des Compile befehles
    ''' </summary>
    ''' <param name="CompilerFlags">Zusätzliche CompilerFlags</param>
    ''' <param name="AdditionalAssemblies">Zusätzliche CompilerAssemblies, damit wir es im GarroDor kompilieren können</param>
    Overloads Function CompileCode(ByVal CodeInput As String,
                         ByVal IdForLog As String,
                         ByRef CodeOutput As String,
                         ByRef AssemblyOutput As Type,
                         ByRef ClassObjectOutput As Object,
                         ByRef MessageOutput As ObjectModel.ObservableCollection(Of String),
                         ByRef RefCache As clsCacheBase,
                         Optional CompilerFlags As List(Of String) = Nothing,
                         Optional AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing,
                         Optional customImports As String = "") As Boolean

    ''' <summary>
    ''' Verarbeiten der CompilerErgebnisse
    ''' </summary>
    ''' <param name="CodeInput">Sourcecode</param>
    ''' <param name="IdForLog">PseudoId</param>
    ''' <param name="AssemblyOutput">Ausgabe der Assembly</param>
    ''' <param name="ClassObjectOutput">Ausgabe der SiMon-Klasse</param>
    ''' <param name="RefCache">Cache</param>
    ''' <param name="compileError">Fehler-Ausgabeobjekt</param>
    ''' <param name="CompilerFlags">Liste an Compilerflags</param>
    ''' <param name="AdditionalAssemblies">Liste an Assemblies, zusätzlich zu der GarroDor-List</param>
    ''' <returns>True, wenn Compilierungserfolg eingetreten ist</returns>
    Overloads Function CompileCode(ByVal CodeInput As String,
                         ByVal IdForLog As String,
                        ByRef AssemblyOutput As Type,
                        ByRef ClassObjectOutput As Object,
                        ByRef RefCache As clsCacheBase,
                        ByRef compileError As clsCodeCompileError,
                        ByVal messageCallback As Action(Of String),
                        Optional ByVal CompilerFlags As List(Of String) = Nothing,
                        Optional ByVal ignoreBC35000CompilerError As Boolean = False,
                        Optional ByVal AdditionalAssemblies As List(Of Reflection.Assembly) = Nothing,
                        Optional customImports As String = "") As Boolean

    ''' <summary>
    ''' Aufrufen eine Formel aus einer übergebenen Assembly
    ''' </summary>
    Function InvokeFormel(ByVal name As String,
                               ByRef FormelAssembly As Type,
                               ByRef FormelClassObject As Object,
                               ByRef CacheRef As clsCacheBase) As Object



    ''' <summary>
    ''' Ausführen einer Regel in einer fremden Assembly
    ''' </summary>
    Function InvokeRegel(ByVal name As String,
                              ByRef RegelAssembly As Type,
                              ByRef RegelClassObject As Object,
                              ByRef CacheRef As clsCacheBase) As Object

    ''' <summary>
    ''' Ausführen einer Macro und deren Ergebnis
    ''' </summary>
    ''' <param name="id">Id der Macro</param>
    ''' <param name="MacroAssembly">Zu aufrufende Assembly</param>
    ''' <param name="MacroClassObject">Zur aufrufende Klasse</param>
    ''' <param name="CacheRef">Cache</param>
    ''' <param name="MacroRef">Macro</param>
    ''' <param name="_TriggerName">Triggername</param>
    ''' <param name="_Worker">Worker, falls ein Auftrag verwendet wird</param>
    ''' <returns>Ergebnis der aufzurufenden Macro</returns>
    Function InvokeMacro(ByVal id As Long,
                              ByRef MacroAssembly As Type,
                              ByRef MacroClassObject As Object,
                              ByRef CacheRef As clsCacheBase,
                              ByRef MacroRef As clsMacro,
                              ByVal _TriggerName As String,
                              ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object

    ''' <summary>
    ''' Ausführen einer Macro-Vorlage und deren Ergebnis
    ''' </summary>
    ''' <param name="id">Id der Macro</param>
    ''' <param name="MacroAssembly">Zu aufrufende Assembly</param>
    ''' <param name="MacroClassObject">Zur aufrufende Klasse</param>
    ''' <param name="CacheRef">Cache</param>
    ''' <param name="MacroRef">Macro</param>
    ''' <param name="_TriggerName">Triggername</param>
    ''' <param name="_Worker">Worker, falls ein Auftrag verwendet wird</param>
    ''' <returns>Ergebnis der aufzurufenden Macro</returns>
    Function InvokeMacroVorlage(ByVal id As Long,
                              ByRef MacroAssembly As Type,
                              ByRef MacroClassObject As Object,
                              ByRef CacheRef As clsCacheBase,
                              ByRef MacroRef As clsMacro,
                              ByVal _TriggerName As String,
                              ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object

    ''' <summary>
    ''' Initialisiere Macro-Instanz
    ''' </summary>
    ''' <param name="MacroAssembly">Macro-Type</param>
    ''' <param name="MacroClassObject">Macro-Klassen-Objekt</param>
    ''' <returns>Irgendwas, was schief gehen kann.</returns>
    ''' <remarks>(Eingestampft, weil es gar nie um "was" in diesem Kontext geht) :-)</remarks>
    Function InvokeInitialize(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object

    ''' <summary>
    ''' Initialisiere Macro-Instanz
    ''' </summary>
    ''' <param name="MacroAssembly">Macro-Type</param>
    ''' <param name="MacroClassObject">Macro-Klassen-Objekt</param>
    ''' <returns>Irgendwas, was schief gehen kann.</returns>
    ''' <remarks>(Eingestampft, weil es gar nie um "was" in diesem Kontext geht) :-)</remarks>
    Function InvokeDispose(ByRef MacroAssembly As Type, ByRef MacroClassObject As Object) As Object

    ''' <summary>
    ''' Generiert die Compilerflags für den SiMon Host
    ''' </summary>
    ''' <param name="input">Assembly, die standardmäßig als kompiliert ausgegeben wird</param>
    ''' <param name="debuggerVersion">Kompiliere es als Debugger-Version</param>
    ''' <returns>Neue Liste, anstatt die Referenz zu nutzen (Fall: keine Parameter übergeben)</returns>
    Function GetGarroDorCompilerFlags(ByVal input As Reflection.Assembly,
                                              ByVal debuggerVersion As Boolean) As List(Of String)

    ''' <summary>
    ''' Generiert die Compilerflags für den SiMon Host
    ''' </summary>
    ''' <param name="input">Assembly, die standardmäßig als kompiliert ausgegeben wird</param>
    ''' <param name="debuggerVersion">Kompiliere es als Debugger-Version</param>
    ''' <param name="output">Referenz parameter, sodass man eine bestehende Liste befüllen kann.</param>
    Sub GetGarroDorCompilerFlags(ByVal input As Reflection.Assembly,
                                         ByVal debuggerVersion As Boolean,
                                         ByRef output As List(Of String))

End Interface

#Enable Warning BC42105, BC42099 'Funktionswerte zweier partieller Methoden sind gegenseitig unzugänglich
