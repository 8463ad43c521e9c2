Imports System.IO
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Classes
Imports SiMon_Common
Imports SiMon_Common.Messages
Imports System.Windows.Markup
Imports System.Windows
Imports CommunityToolkit.Mvvm.ComponentModel
Imports SiMon_Common.Interfaces.Services
Imports SiMon_Common.Interfaces
Imports SiMon_Languages

Public Class GlobalResourceService
    Inherits ObservableRecipient
    Implements IGlobalResourceService
    Implements IRecipient(Of ResourcesHaveBeenSavedMessage)

    Private ReadOnly _Cache As clsCacheBase

    Public Sub New(cache As clsCacheBase, messenger As IMessenger)
        MyBase.New(messenger)
        _Cache = cache
        ' Setting IsActive registers Receive, so each resource save reloads the global resources.
        IsActive = True
    End Sub

    Public Sub CheckForGlobalResources() Implements IGlobalResourceService.CheckForGlobalResources
        ' Every exception is caught and logged, so this method never throws to its caller.
        Try
            'Search for a particular schema: "_GlobalResources". This schema will contain a ResourceDictionary, which needs to be added to the global resources.
            Dim _schema As clsSchemaXAML = _Cache.CachedSchemaXAML.FirstOrDefault(Function(s) String.Equals(s.sName, "_GlobalResources", StringComparison.InvariantCultureIgnoreCase))
            ' Without this schema nothing is added, and existing global entries stay.
            If _schema Is Nothing Then Return
            If _DebuggerVersion Then Logging.LogInfo(Resources.found_schema_for_global_resources)
            ' The schema body becomes the dictionary's content, so it may only contain elements
            ' that are valid inside a ResourceDictionary with these namespaces.
            Dim _template As String = "<ResourceDictionary xmlns=""http://schemas.microsoft.com/winfx/2006/xaml/presentation""
                xmlns:x=""http://schemas.microsoft.com/winfx/2006/xaml""
                xmlns:SimonVis=""clr-namespace:SimonVis;assembly=SiMon_ViewerLibrary"">
                    {0}
                </ResourceDictionary>"
            Dim _dictionaryString As String = String.Format(_template, _schema.bXAML)

            'Most of this code is taken directly from clsSchemaXAML.LoadXAML
            Dim _stream As Stream = New MemoryStream(Text.Encoding.UTF8.GetBytes(_dictionaryString))

            Dim resourceDictionary As ResourceDictionary = Nothing
            Dim xamlObject = Nothing
            Try
                xamlObject = XamlReader.Load(_stream)
                resourceDictionary = TryCast(xamlObject, ResourceDictionary)
            Catch ex As Exception
                ' A parse failure is logged and leaves resourceDictionary as Nothing, so no
                ' entries are added.
                Logging.LogError(ex)
            End Try

            'Simply add the entries from the dictionary to the global dictionary
            If resourceDictionary IsNot Nothing Then
                If _DebuggerVersion Then Logging.LogInfo(Resources.dictionary_successfully_parsed)
                For Each key In resourceDictionary.Keys
                    ' Existing keys are removed first because Add throws on a duplicate key, so a
                    ' later save replaces the old entries.
                    ' Only string keys are copied into the global resources.
                    If Not key.GetType = GetType(String) Then Continue For
                    If Application.Current.Resources.Contains(key) Then Application.Current.Resources.Remove(key)
                    Application.Current.Resources.Add(key, resourceDictionary(key))
                Next
                ' This count also includes keys that were skipped.
                If _DebuggerVersion Then Logging.LogInfo(resourceDictionary.Keys.Count & Resources.resources_added_successfully)
            Else
                If _DebuggerVersion Then Logging.LogInfo(Resources.dictionary_not_successfully_parsed)
            End If
        Catch ex As Exception
            'Can't do anything about this anyways
            Logging.LogError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Handles a Resource change in the cache.
    ''' </summary>
    ''' <param name="message"></param>
    ''' <remarks></remarks>
    Public Sub Receive(message As ResourcesHaveBeenSavedMessage) Implements IRecipient(Of ResourcesHaveBeenSavedMessage).Receive
        CheckForGlobalResources()
    End Sub
End Class
