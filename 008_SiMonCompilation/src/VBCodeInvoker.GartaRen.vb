' Calls members of a compiled type by name through reflection; each entry point catches and logs
' exceptions and returns Nothing instead of throwing. Formula, rule and macro calls build the
' member name from a prefix plus a name or id, and pass the cache, plus the macro's own data for
' macros, as arguments. Initialize and Dispose first run every member that carries the matching
' attribute, in ascending OrderNumber, then the member literally named Initialize or Dispose if
' the type has one.
Imports System.Reflection
Imports SiMon_Classes

Public Module VBCodeInvoker

    ''' <summary>
    ''' Matches names case-insensitively and finds static or instance members, whether public or
    ''' not.
    ''' </summary>
    Dim _bindFlags As BindingFlags = BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.[Static] Or
                                                      BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod

    ''' <summary>
    ''' Returns Nothing both on failure and for Subs, so callers cannot tell the two apart. For
    ''' instance members, MyClassObject must be an instance of MyAssembly.
    ''' </summary>
    Friend Function InvokeMember(name As String, MyAssembly As System.Type, MyClassObject As Object, ByRef args() As Object) As Object
        Dim RList As Object = Nothing
        Try
            RList = MyAssembly.InvokeMember(name, _bindFlags, Nothing, MyClassObject, args)

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try
        Return RList
    End Function

    Public Function InvokeFormel(name As String, ByRef FormelAssembly As System.Type, ByRef FormelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        Dim RList As Object = Nothing
        Try
            ' Example: the name Total invokes FuncTotal with the cache as its only argument.
            RList = InvokeMember($"Func{name}", FormelAssembly, FormelClassObject, {CacheRef})

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try
        Return RList
    End Function

    Public Function InvokeRegel(name As String, ByRef RegelAssembly As System.Type, ByRef RegelClassObject As Object, ByRef CacheRef As clsCacheBase) As Object
        Dim RList As Object = Nothing
        Try
            ' Example: the name Check invokes SubCheck with the cache as its only argument.
            RList = InvokeMember($"Sub{name}", RegelAssembly, RegelClassObject, {CacheRef})

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try
        Return RList
    End Function

    Public Function InvokeMacro(id As Long, ByRef MacroAssembly As System.Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase,
                                ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        Dim RList As Object = Nothing
        Try
            ' Seven arguments in a fixed order, so the generated method's parameter list must
            ' match them by position; a Nothing MacroRef throws here and is caught below.
            Dim PackageArguments = {CacheRef, MacroRef, MacroRef.sName, _TriggerName, _Worker, MacroRef.InputDKDictionary, MacroRef.OutputDKDictionary}

            ' Example: id 7 invokes SubSimple7.
            RList = InvokeMember($"SubSimple{id}", MacroAssembly, MacroClassObject, PackageArguments)

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try
        Return RList
    End Function

    Public Function InvokeMacroVorlage(id As Long, ByRef MacroAssembly As System.Type, ByRef MacroClassObject As Object, ByRef CacheRef As clsCacheBase,
                                       ByRef MacroRef As clsMacro, _TriggerName As String, ByRef _Worker As clsSiMonMFRBackgroundWorker) As Object
        Dim RList As Object = Nothing
        Try
            Dim PackageArguments = {CacheRef, MacroRef, MacroRef.sName, _TriggerName, _Worker, MacroRef.InputDKDictionary, MacroRef.OutputDKDictionary}

            ' Unlike InvokeMacro, the prefix here is plain Sub, so id 7 invokes Sub7.
            RList = InvokeMember($"Sub{id}", MacroAssembly, MacroClassObject, PackageArguments)

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try
        Return RList
    End Function


    ''' <summary>
    ''' The attributed members run before the plain Initialize member.
    ''' </summary>
    Public Function InvokeInitialize(ByRef MacroAssembly As System.Type, ByRef MacroClassObject As Object) As Object
        InvokeAttributedFunctions(Of MacroInitializeAttribute)(MacroAssembly, MacroClassObject)
        Return InvokeInitOrDispose(MacroAssembly, MacroClassObject, "Initialize")
    End Function

    Public Function InvokeDispose(ByRef MacroAssembly As System.Type, ByRef MacroClassObject As Object) As Object
        ' The attributed dispose members also run before the plain Dispose member.
        InvokeAttributedFunctions(Of MacroDisposeAttribute)(MacroAssembly, MacroClassObject)
        Return InvokeInitOrDispose(MacroAssembly, MacroClassObject, "Dispose")
    End Function

    Friend Function InvokeInitOrDispose(ByRef macroAssembly As System.Type, ByRef MacroClassObject As Object, Membername As String) As Object
        Dim RList As Object = Nothing

        Try

            If macroAssembly Is Nothing Then Return RList
            ' GetMember's default lookup covers only public members with the exact name, so a
            ' non-public Initialize or Dispose is never invoked even though the binding flags
            ' would find it.
            If Not macroAssembly.GetMember(Membername).Any Then Return RList

            ' Passes no arguments, so the member must take no parameters.
            RList = InvokeMember(Membername, macroAssembly, MacroClassObject, Nothing)

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)

        End Try

        Return RList
    End Function

    Friend Function InvokeAttributedFunctions(Of T As MacroAttributeBase)(ByRef MacroAssembly As System.Type, ByRef MacroClassObject As Object) As Object
        Dim RList As Object = Nothing

        Try

            If MacroAssembly Is Nothing Then Return RList
            If MacroClassObject Is Nothing Then Return RList

            ' GetMembers without flags returns public members only. OrderBy is stable, so members
            ' with equal OrderNumber keep their reflection order. Each member is invoked with no
            ' arguments.
            Dim infos = MacroAssembly.GetMembers()
            Dim attributedItems = infos.Where(Function(x) x.IsDefined(GetType(T)))
            Dim orderedAttributes = attributedItems.OrderBy(Function(x) x.GetCustomAttribute(Of T).OrderNumber)

            For Each item In orderedAttributes
                Dim custom As T = item.GetCustomAttribute(Of T)
                modLogWrapperCompileDLL.LogInfo($"[CompileDLL] Calling {custom.PackageName} with OrderNumber:{custom.OrderNumber}", True)

                InvokeMember(item.Name, MacroAssembly, MacroClassObject, Nothing)
            Next

        Catch ex As Exception
            modLogWrapperCompileDLL.LogError(ex, True)
        End Try

        ' Always returns Nothing; the results of the invoked members are discarded.
        Return RList
    End Function

End Module
