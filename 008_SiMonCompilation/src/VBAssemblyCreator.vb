Imports Microsoft.CodeAnalysis
Imports Microsoft.CodeAnalysis.VisualBasic
Imports SiMon_Unsafe

Imports SiMon_Classes
Imports SiMon_Common

Imports System.Reflection

Public Module VBAssemblyCreator

#Region "New Code"

    ''' <summary>
    ''' CompileOutput is assigned only on success. When False is returned, the caller's previous
    ''' value is left untouched and the exception has already been logged.
    ''' </summary>
    Friend Function VBAssemblyCreation(ByRef sourceCode As String,
                                           ByRef CompileOutput As Compilation,
                                           Optional ByVal additionalReferences As List(Of Assembly) = Nothing) As Boolean


        VBAssemblyCreation = False

        Try

#Region "Prepare compile infrastructure"

            'Log the current application directory
            LogAndTrace($"AppContext.BaseDirectory: {AppContext.BaseDirectory}", TraceType.Warning)

            'Generate the syntax-tree
            Dim parsedSyntaxTree = VisualBasicSyntaxTree.ParseText(sourceCode)

            ' With Option Strict Off, scripts may use late binding and implicit narrowing.
            ' Since the VB core runtime is not embedded, scripts that use runtime helpers need
            ' Microsoft.VisualBasic among the references gathered below.
            Dim compilerOptions = New VisualBasicCompilationOptions(OutputKind.DynamicallyLinkedLibrary,
                                                                    optionStrict:=OptionStrict.Off).WithEmbedVbCoreRuntime(False)

            'Add the parsed files (in this case only on!)
            Dim parsedSource As List(Of VisualBasicSyntaxTree) = New List(Of VisualBasicSyntaxTree) From {parsedSyntaxTree}

#End Region


#Region "Update references"

#Region "Find all references"

            'Create a list of assemblies (that need to be referenced)
            Dim referencedAssemblies As List(Of Assembly) = New List(Of Assembly)

            'Try to get the assemblies that all SiMon Host already references
            Dim commonAssemblies = GetCommonHostAssemblies()
            If commonAssemblies IsNot Nothing Then
                referencedAssemblies.AddRange(commonAssemblies)
            End If

            'Try to get all assemblies, that are currently in the memory
            Dim allAssembliesInMemory As Assembly() = AppDomain.CurrentDomain.GetAssemblies()

            ' Duplicates with the common host assemblies are expected here. They are removed
            ' later by simple name when the references are built.
            If allAssembliesInMemory IsNot Nothing Then

                'Try to add them all
                referencedAssemblies.AddRange(allAssembliesInMemory)

            End If

            'Add additional assemblies
            If (additionalReferences IsNot Nothing) Then
                referencedAssemblies.AddRange(additionalReferences)
            End If


            'Now find all required references!
            'Only looking at the entry assembly would not be enough, it might need to reference
            'other assemblies (dll) to, these as well...
            LogAndTrace("Looking for assemblies", TraceType.Trace)
            Dim knownAssemblies = referencedAssemblies.ToArray()
            Dim totalAssemblies = FindAssembliesRecursively(knownAssemblies)
            LogAndTrace($"Found assemblies: {totalAssemblies.Count}", TraceType.Trace)

#End Region

#Region "Create references"

            'Try to add each reference
            'Per default we add the references, being used oin the host-project as well, then
            'we use all actually used ones
            LogAndTrace("Starting to add assemblies", TraceType.Trace)
            Dim assembliesCollection = New Dictionary(Of String, AssemblyMetadataReference)
            ' The dictionary is keyed by simple name, so the first assembly seen for a name
            ' wins. Common host assemblies come first, then in-memory ones, then the
            ' additional references, so a later assembly with the same name but another
            ' version is never referenced.
            For Each currentAssembly In referencedAssemblies
                AddAssemblyToReferences(assembliesCollection, currentAssembly)
            Next
            For Each currentAssembly In totalAssemblies.Values
                AddAssemblyToReferences(assembliesCollection, currentAssembly)
            Next

            'Create list of compile references
            Dim compileReferences = assembliesCollection.Values.Where(Function(x) x.HasReference) _
                                                               .Select(Function(x) x.Reference) _
                                                               .ToArray()
            LogAndTrace($"Resulting meta-data references: {compileReferences.Length}", TraceType.Trace)
#End Region

#End Region

#Region "Compile"

            'Create a unique Assembly Name
            Dim dynamicAssemblyName = IO.Path.GetRandomFileName()

            ''Create the compilation
            CompileOutput = VisualBasicCompilation.Create(dynamicAssemblyName, parsedSource, compileReferences, compilerOptions)

#End Region

            ' True only means the compilation object was built. VisualBasicCompilation.Create
            ' neither emits nor reports source errors, so callers must read the diagnostics or
            ' emit from CompileOutput.
            Return True


        Catch ex As Exception

            'Some error was found
            LogError(ex, True)
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Reading GetType(...).Assembly forces each library to be loaded. Several types may live
    ''' in one assembly, so the list can contain the same assembly more than once.
    ''' </summary>
    Friend Function GetCommonHostAssemblies() As List(Of Assembly)

        'Return All Assemblies
        Return New List(Of Assembly) From {GetType(System.ComponentModel.BackgroundWorker).Assembly,
                                           GetType(FirebirdSql.Data.Services.FbStreamingBackup).Assembly,
                                           GetType(System.Uri).Assembly,
                                           GetType(CryptWithSalt).Assembly,
                                           GetType(System.IO.BACnet.BacnetClient).Assembly,
                                           GetType(clsCacheBase).Assembly,
                                           GetType(SiMon_Common.Interfaces.IDataKonfigNameService).Assembly,
                                           GetType(SiMon.SQLDBHandlingBase).Assembly,
                                           GetType(Simon_MobileAppWebsocketVBHandler.IWebsocketSender).Assembly,
                                           GetType(SiMon_NeuralNetwork.NeuralNetwork).Assembly,
                                           GetType(SiMon_Unsafe.RawAssemblyDataProvider).Assembly,
                                           GetType(WebSockets.Client.WebSocketClient).Assembly,
                                           GetType(WebSockets.Common.WebSocketBase).Assembly,
                                           GetType(WebSockets.Server.SimonWebSocketService).Assembly}

    End Function

    Private Function FindAssembliesRecursively(assemblies As Assembly()) As Dictionary(Of String, Assembly)
        Dim foundAssemblies = New Dictionary(Of String, Assembly)
        Dim alreadyFoundAssemblies = New HashSet(Of String)
        For Each currentAssembly In assemblies

            ' The simple name ignores version, culture and key, so two versions of one library
            ' count as one entry.
            Dim assemblyNameWithoutVersion = currentAssembly.GetName().Name
            If String.IsNullOrWhiteSpace(assemblyNameWithoutVersion) Then
                Continue For
            End If
            ' The starting assemblies are marked as checked first, so a reference to one of
            ' them is not loaded again.
            alreadyFoundAssemblies.Add(assemblyNameWithoutVersion)
            FindAssembliesRecursively(foundAssemblies, alreadyFoundAssemblies, currentAssembly)
        Next
        Return foundAssemblies
    End Function

    Private Sub FindAssembliesRecursively(assembliesWeFound As Dictionary(Of String, Assembly),
                                          assembliesWeAlreadyChecked As HashSet(Of String),
                                          sourceAssembly As Assembly)
        'Check for referenced assemblies!
        Dim referencedAssemblies = sourceAssembly.GetReferencedAssemblies()
        For Each referencedAssemblyName In referencedAssemblies

            Dim referencedAssemblyNameWithoutVersion = referencedAssemblyName.Name
            If String.IsNullOrWhiteSpace(referencedAssemblyNameWithoutVersion) Then
                Continue For
            End If

            'Check if we already have added an assembly with the same name
            If assembliesWeAlreadyChecked.Contains(referencedAssemblyNameWithoutVersion) Then
                Continue For
            End If
            assembliesWeAlreadyChecked.Add(referencedAssemblyNameWithoutVersion)

            'If this is not the case - and we also can find it, check their dependencies as well!!
            Dim foundAssembly As Assembly = Nothing
            ' Load failures are skipped without logging, so a missing dependency only lowers
            ' the count.
            If Not TryLoadingAssembly(referencedAssemblyName, foundAssembly) Then
                'We could not load the assembly / using the name, so move on to the next one
                Continue For
            End If
            LogAndTrace("Found assembly!", TraceType.Info)
            LogAndTraceAssemblyInformation(foundAssembly)
            ' Add cannot hit a duplicate key, because the name was put into the checked set
            ' before loading.
            assembliesWeFound.Add(referencedAssemblyNameWithoutVersion, foundAssembly)
            FindAssembliesRecursively(assembliesWeFound, assembliesWeAlreadyChecked, foundAssembly)
        Next
    End Sub


    Private Sub LogAndTraceAssemblyInformation(targetAssembly As Assembly)
    End Sub


    Private Function TryLoadingAssembly(nameToLoad As AssemblyName, ByRef foundAssembly As Assembly) As Boolean

        ' Reset first so the caller sees Nothing whenever False is returned.
        foundAssembly = Nothing

        Try
            foundAssembly = Assembly.Load(nameToLoad)
        Catch ex As Exception
            Return False
        End Try

        Return foundAssembly IsNot Nothing

    End Function

    ''' <summary>
    ''' Recursion ends because each assembly enters the collection before its own references are
    ''' visited, and names already present are skipped.
    ''' </summary>
    Private Sub AddAssemblyReferencesRecursively(collection As Dictionary(Of String, AssemblyMetadataReference),
                                                 sourceAssembly As Assembly)


        'Add current one
        AddAssemblyToReferences(collection, sourceAssembly)

        Dim referencedAssemblies = sourceAssembly.GetReferencedAssemblies()
        For Each referencedAssemblyName In referencedAssemblies

            Dim referencedAssemblyNameWithoutVersion = referencedAssemblyName.Name
            If String.IsNullOrWhiteSpace(referencedAssemblyNameWithoutVersion) Then
                Continue For
            End If

            'Check if we already have added an assembly with the same name
            If collection.ContainsKey(referencedAssemblyNameWithoutVersion) Then
                Continue For
            End If

            'If this is not the case - and we also can find it, check their dependencies as well!!
            Dim foundAssembly As Assembly = Nothing
            Try
                LogAndTrace($"Trying to load assembly '{referencedAssemblyName}'", TraceType.Info)
                foundAssembly = Assembly.Load(referencedAssemblyName)
                LogAndTrace($"Finished loading assembly '{referencedAssemblyName}'", TraceType.Info)
            Catch ex As Exception
                LogError(ex, True)
                Continue For
            End Try
            If foundAssembly Is Nothing Then
                'We could not load the assembly / using the name, so move on to the next one
                Continue For
            End If

            'Let's add this one and their references!
            AddAssemblyToReferences(collection, foundAssembly)
            AddAssemblyReferencesRecursively(collection, foundAssembly)

        Next

    End Sub

    Private Sub AddAssemblyToReferences(referenceCollection As Dictionary(Of String, AssemblyMetadataReference),
                                        sourceAssembly As Assembly)

        'Add the refence
        Dim assemblyIdentifier = sourceAssembly.GetName().Name
        If String.IsNullOrWhiteSpace(assemblyIdentifier) Then
            Return
        End If
        ' The first assembly added under a name wins. Later ones with the same simple name are
        ' ignored.
        If referenceCollection.ContainsKey(assemblyIdentifier) Then
            Return
        End If
        Dim reference = CreateAndLogMetadataReference(sourceAssembly, assemblyIdentifier)

        'Add the collection entry
        Dim referenceEntry = New AssemblyMetadataReference(reference)
        referenceCollection.Add(assemblyIdentifier, referenceEntry)

    End Sub


    Private Function CreateAndLogMetadataReference(sourceAssembly As Assembly, logIdentifier As String) As MetadataReference

        LogAndTrace($"Trying to create metadata-reference from in-memory assembly '{sourceAssembly.GetName().Name}' (based on '{logIdentifier}')", TraceType.Info)

        'Try to add this reference
        Dim metadataRef As MetadataReference
        ' A failure here yields Nothing instead of an exception. AssemblyMetadataReference
        ' then records HasReference as False.
        Try
            metadataRef = RawAssemblyDataProvider.LoadMetaDataReferenceFromMemory(sourceAssembly)
        Catch ex As Exception
            metadataRef = Nothing
        End Try

        Return metadataRef

    End Function

    Private Function CreateAndLogMetadataReference(path As String, logIdentifier As String) As MetadataReference
        LogAndTrace($"Trying to create metadata-reference from path '{path}' (based on '{logIdentifier}')", TraceType.Info)
        If String.IsNullOrWhiteSpace(path) Then
            LogAndTrace($"Skipping '{logIdentifier}', because path was empty", TraceType.Warning)
            Return Nothing
        End If
        ' Unlike the in-memory overload, CreateFromFile throws when the file cannot be read.
        Return MetadataReference.CreateFromFile(path)
    End Function

    ''' <summary>
    ''' HasReference is True exactly when Reference is not Nothing. A default instance has False
    ''' and Nothing.
    ''' </summary>
    Public Structure AssemblyMetadataReference

        Sub New(targetReference As MetadataReference)
            Me.New()
            Me.Reference = targetReference
            Me.HasReference = (targetReference IsNot Nothing)
        End Sub

        Public Property HasReference As Boolean
        Public Property Reference As MetadataReference
    End Structure

    Public Enum TraceType
        [Error]
        Warning
        Info
        Trace
    End Enum

    Private Sub LogAndTrace(message As String,
                               Optional logType As TraceType = TraceType.Info)
    End Sub

    ''' <summary>
    ''' With asError True, the message goes to the error log and Trace.TraceError. Otherwise it
    ''' goes to the info log and Trace.TraceInformation.
    ''' </summary>
    Private Sub LogAndTrace(message As String, asError As Boolean)
        If asError Then
            LogError(New Exception(message), True)
            Trace.TraceError(message)
        Else
            LogInfo(message, True)
            Trace.TraceInformation(message)
        End If
    End Sub
#End Region

End Module
