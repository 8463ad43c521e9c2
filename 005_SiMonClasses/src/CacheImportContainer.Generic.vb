''' <summary>
''' Container used for <see cref="CacheImportContainer"/> to handle importing specific object types
''' </summary>
''' <typeparam name="T">Type of handled object</typeparam>
Public Class CacheImportContainer(Of T)
    Inherits CacheImportContainer

    ''' <summary>
    ''' Invoked once per import call with only that call's entries; its return value decides whether
    ''' the overall import counts as successful.
    ''' </summary>
    Public ReadOnly Property CacheAddFunction As Func(Of Generic.IEnumerable(Of T), Boolean)

    ''' <summary>
    ''' Defines functionality for importing functionality and adding items to cache
    ''' </summary>
    Public ReadOnly Property FileImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult))

    ''' <summary>
    ''' Has the same signature as the file delegate but receives a resource name instead of a file
    ''' name.
    ''' </summary>
    Public ReadOnly Property ResourceImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult))

    ''' <summary>
    ''' Stores the three delegates as given without checking them, so a Nothing delegate only fails
    ''' when an import path invokes it.
    ''' </summary>
    Public Sub New(importIdentifier As SimonImportType,
                   defaultImportFileName As String,
                   cacheAddFunction As Func(Of Generic.IEnumerable(Of T), Boolean),
                   fileImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult)),
                   resourceImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult)))

        MyBase.New(importIdentifier, defaultImportFileName)
        Me.CacheAddFunction = cacheAddFunction
        Me.FileImportFunction = fileImportFunction
        Me.ResourceImportFunction = resourceImportFunction
    End Sub

    ''' <summary>
    ''' Exposes the typed list through the non-generic base signature; the list grows across every
    ''' file and resource import on this instance.
    ''' </summary>
    Public Overrides Function GetImportedItems() As Collections.IEnumerable
        Return ImportedItems
    End Function

    ''' <summary>
    ''' List of items imported during import cycle
    ''' </summary>
    Public ReadOnly Property ImportedItems As List(Of T) = New List(Of T)

    ''' <summary>
    ''' Routes through the shared import routine with the file delegate and the label used in debug
    ''' output.
    ''' </summary>
    Public Overrides Function ImportFromFile(settings As clsImportSettings,
                                             fileName As String) As ImportResult

        Return ImportAndDebug(settings, fileName, "file", FileImportFunction)
    End Function

    ''' <summary>
    ''' Uses the same routine as file imports, differing only in the delegate and the debug label.
    ''' </summary>
    Public Overrides Function ImportFromResource(settings As clsImportSettings,
                                                 resourceName As String) As ImportResult

        Return ImportAndDebug(settings, resourceName, "resource", ResourceImportFunction)
    End Function

    ''' <summary>
    ''' Runs the import delegate, appends its entries to ImportedItems, hands them to the cache
    ''' delegate, optionally emits a debug report, then combines both outcomes into one
    ''' ImportResult.
    ''' </summary>
    Private Function ImportAndDebug(settings As clsImportSettings,
                                    identifier As String,
                                    identifierType As String,
                                    importFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult))) As ImportResult

        Dim printDebug As Boolean = settings.PrintDebugMessages
        ' The builder exists only when debugging is on, so the null-conditional appends do nothing
        ' otherwise.
        Dim builder = If(printDebug, New Text.StringBuilder(), Nothing)
        builder?.AppendLine($"Attempting to import type '{ImportIdentifier}' from {identifierType} '{identifier}' (not the full path)")

        ' The delegate returns a tuple: Item1 is the entries and Item2 is the import outcome.
        Dim executionResults = importFunction.Invoke(settings, identifier)
        Dim importedEntries = executionResults.Item1
        Dim importOutcome = executionResults.Item2

        ' AddRange needs a non-Nothing sequence from the delegate.
        ImportedItems.AddRange(importedEntries)

        If printDebug Then
            ' The accumulated list is passed, so the printed count includes items from earlier
            ' calls on this container.
            PrintImportItemsCount(builder, ImportedItems)
        End If
        ' The cache delegate runs even when the import reported failure.
        Dim cacheAddSuccessful = CacheAddFunction.Invoke(importedEntries)

        If printDebug Then
            PrintAddToCacheResult(builder, cacheAddSuccessful)
        End If

        If printDebug Then
            PrintDebugMessage(settings, builder)
        End If

        Dim resultMessage = importOutcome.Message
        ' The import message is replaced only when the import succeeded but caching failed; a
        ' failed import keeps its own message.
        If importOutcome.Successful AndAlso Not cacheAddSuccessful Then
            resultMessage = "Items could not be added to the cache"
        End If

        ' Success requires both steps: an import that succeeds with a cache that returns False
        ' yields False with the cache message, while a failed import yields False whatever the
        ' cache returned.
        Dim result = New ImportResult(If(Not importOutcome.Successful, False, cacheAddSuccessful),
                                      importOutcome.ImportFileExisted,
                                      resultMessage)

        Return result
    End Function

    ''' <summary>
    ''' The "---" separator makes the message non-blank whenever a builder exists, so the handler is
    ''' skipped only when no builder was passed.
    ''' </summary>
    Private Sub PrintDebugMessage(settings As clsImportSettings, debugMessageBuilder As Text.StringBuilder)
        Dim debugHandler = settings.DebugMessageHandler
        debugMessageBuilder?.Append("---") ' This adds a nice bracket to each attempted object import. I like it
        Dim message As String = Nothing
        If debugMessageBuilder IsNot Nothing Then
            message = debugMessageBuilder.ToString()
        End If
        If Not String.IsNullOrWhiteSpace(message) Then
            debugHandler.Invoke(message)
        End If
    End Sub

    ''' <summary>
    ''' Count() enumerates the sequence to get its size.
    ''' </summary>
    Protected Sub PrintImportItemsCount(builder As Text.StringBuilder,
                                                importedItems As IEnumerable(Of T))

        Dim itemCount = importedItems.Count()
        builder?.AppendLine($"Import resulted in {itemCount} items")
    End Sub

    Protected Sub PrintAddToCacheResult(builder As Text.StringBuilder,
                                        success As Boolean)
        builder?.AppendLine($"Successfully added items to cache: {success}")
    End Sub
End Class

Public Module CacheImportContainerExtensions
    <Runtime.CompilerServices.Extension>
    Public Sub Add(Of T)(collection As Dictionary(Of SimonImportType, CacheImportContainer),
                         importIdentifier As SimonImportType,
                         defaultImportFileName As String,
                         cacheAddFunction As Func(Of Generic.IEnumerable(Of T), Boolean),
                         fileImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult)),
                         resourceImportFunction As Func(Of clsImportSettings, String, (Generic.IEnumerable(Of T), ImportResult)))
        ' Dictionary.Add throws if the identifier is already registered, so each import type can
        ' be added only once.
        Dim container = New CacheImportContainer(Of T)(importIdentifier, defaultImportFileName, cacheAddFunction, fileImportFunction, resourceImportFunction)
        collection.Add(importIdentifier, container)
    End Sub
End Module
