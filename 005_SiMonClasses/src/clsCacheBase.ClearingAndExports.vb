' Empties the cache's collections on request and writes several of them to text files in a given
' directory. ClearCacheFromWebsocket passes each cached and config collection to
' ClearCacheCollection, which clears and logs only the non-empty ones, and then calls SetS7Parents
' once the S7 collection is empty. The Export methods share one pattern: an XmlSerializer built
' for an ObservableCollection of the element class turns the collection, or a filtered copy of it,
' into an XML string. An optional CryptWithSalt encrypts that string, and the result replaces the
' content of a file named by each method. BuildCacheCollectionInfo and GetDevOpsSaveType describe
' a collection by its element type, its count and the save type that a newly constructed element
' reports.
Option Explicit On
Option Infer On

Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.ExceptionServices
Imports System.Runtime.InteropServices
Imports System.Runtime.Serialization.Formatters
Imports System.Text
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.ComponentModel
Imports CommunityToolkit.Mvvm.Messaging
Imports SiMon_Logging
Partial Public MustInherit Class clsCacheBase
    Inherits ObservableObject


#Region "Base-Informationen des Systems"

    ''' <summary>
    ''' Clears the collections one after another in the order below, and each call is independent,
    ''' so an empty collection does not stop the rest. The cache must not be Nothing, because the
    ''' first property access would throw. With a logger, each non-empty collection produces one
    ''' info line that names the label passed here; for example, clearing 12 rules logs "Cleared 12
    ''' items in collection regeln".
    ''' </summary>
    Public Shared Sub ClearCacheFromWebsocket(ByVal cache As clsCacheBase, Optional ByVal logger As ILogger = Nothing)

        ' The labels are used only in the log text and select nothing, so renaming one changes
        ' only the log output.
        ClearCacheCollection(cache.NewDKCacheDictionary, "dks", logger)
        ClearCacheCollection(cache.NewDKCacheDictionaryX, "dks-escaped-dots", logger)
        ClearCacheCollection(cache.CachedSchemaXAML, "schemaxaml", logger)
        ClearCacheCollection(cache.CachedImages, "bilder", logger)
        ClearCacheCollection(cache.CachedRegeln, "regeln", logger)
        ClearCacheCollection(cache.CachedMeldungen, "meldungen", logger)
        ClearCacheCollection(cache.CachedFormeln, "formeln", logger)
        ClearCacheCollection(cache.CachedUser, "benutzer", logger)
        ClearCacheCollection(cache.CachedExports, "exports", logger)
        ClearCacheCollection(cache.CachedMacros, "macros", logger)
        ClearCacheCollection(cache.CachedMacroVorlagen, "macrovorlagen", logger)
        ClearCacheCollection(cache.CachedMailClients, "email", logger)
        ClearCacheCollection(cache.CachedFilterIN, "eingangsfilter", logger)
        ClearCacheCollection(cache.CachedXNSystem, "ini", logger)
        ClearCacheCollection(cache.CachedXNSystemHistory, "systemhistory", logger)
        ClearCacheCollection(cache.CachedBasicUDP, "basicudp", logger)
        ClearCacheCollection(cache.CachedHostWebsocketConnectors, "websocketconnectors", logger)

        ' The Config…_Collect collections go through the same generic helper as the cached lists,
        ' so each of them must implement ICollection(Of T) to compile here.
        ClearCacheCollection(cache.ConfigCGIRead_Collect_Data, "configcgidata", logger)
        ClearCacheCollection(cache.ConfigCGIRead_Collect_Net, "configcginet", logger)
        ClearCacheCollection(cache.ConfigUDPCMIRead_Collect, "configudpread", logger)
        ClearCacheCollection(cache.ConfigUDPCMIWrite_Collect, "configudpwrite", logger)
        ClearCacheCollection(cache.ConfigKNXNet_Collect, "configknxnet", logger)
        ClearCacheCollection(cache.ConfigKNXDataR_Collect, "configknxr", logger)
        ClearCacheCollection(cache.ConfigKNXDataW_Collect, "configknxw", logger)
        ClearCacheCollection(cache.ConfigBACnetTransport_Collect, "configbacnett", logger)
        ClearCacheCollection(cache.ConfigBACnetProperty_Collect, "configbacnetp", logger)
        ClearCacheCollection(cache.ConfigBACnetServerProperty_Collect, "configbacnetserverp", logger)
        ClearCacheCollection(cache.ConfigBeckhoff_Collect, "configbeckhoff", logger)
        ClearCacheCollection(cache.ConfigNModBusMaster_Collect, "configmodbusm", logger)
        ClearCacheCollection(cache.ConfigNModBusSlave_Collect, "configmodbuss", logger)
        ClearCacheCollection(cache.ConfigMQTT_Collect, "configmqtt", logger)
        ClearCacheCollection(cache.CachedNeuralNetConfig, "neuralnets", logger)
        ClearCacheCollection(cache.ConfigOPCClient_Collect, "opcclients", logger)
        ClearCacheCollection(cache.ConfigApiClass_Collect, "configapiclasses", logger)
        ClearCacheCollection(cache.ConfigApiMethod_Collect, "configapimethods", logger)
        ClearCacheCollection(cache.ConfigSNMPManager_Collect, "configsnmp", logger)

        ' The S7 collection is cleared last so that SetS7Parents runs against its emptied state;
        ' moving SetS7Parents above this line would make it run against the old entries.
        ClearCacheCollection(cache.CachedS7Config, "s7config", logger)
        SetS7Parents(cache)

    End Sub

    ''' <summary>
    ''' Generic over the element type, so any ICollection(Of T) can be passed in. The count is read
    ''' before Clear because afterwards it would be zero and the log line would lose its number.
    ''' </summary>
    Private Shared Sub ClearCacheCollection(Of T)(ByVal collection As ICollection(Of T), ByVal collectionName As String, Optional ByVal logger As ILogger = Nothing)

        Dim itemsCount As Integer = collection.Count
        ' An empty collection returns here without Clear being called, so any notification that
        ' Clear would raise is skipped and nothing is logged.
        If itemsCount = 0 Then Return

        collection.Clear()
        ' The logger is optional; without one the collection is still cleared, but silently.
        If logger Is Nothing Then Return

        logger.LogInfo($"Cleared {itemsCount} items in collection {collectionName}")

    End Sub

    ''' <summary>
    ''' Describes an observable collection by its owning cache, element type, item count and save
    ''' type. The element type comes from the runtime type's generic arguments rather than from T,
    ''' so for an ObservableCollection(Of clsRegel) it is clsRegel.
    ''' </summary>
    Private Shared Function BuildCacheCollectionInfo(Of T As IDevOpsChangeable)(ByVal cache As clsCacheBase, ByVal collection As ObservableCollection(Of T)) As CacheCollectionInfo

        Dim collectionType = collection.GetType
        Dim collectionElementType As Type = Nothing
        Dim genericArgs = collectionType.GenericTypeArguments

        ' A runtime type with no generic arguments, such as a non-generic subclass of the
        ' collection, leaves the element type Nothing, which GetDevOpsSaveType turns into Unknown.
        If genericArgs.Length > 0 Then collectionElementType = genericArgs(0)

        ' Für den Save-Typ muss ich eine Instanz des IDevOpsChangeable-Typs erstellen. Das geht nur über ObjectValue.
        Dim saveType As DevOpsSaveType = GetDevOpsSaveType(collectionElementType)

        ' ItemCount is taken at this moment, so it is a snapshot and does not follow later changes
        ' to the collection.
        Dim result As New CacheCollectionInfo With {
            .Cache = cache,
            .CollectionElementType = collectionElementType,
            .Collection = collection,
            .DevOpsSaveType = saveType,
            .ItemCount = collection.Count
        }

        Return result

    End Function

    ''' <summary>
    ''' Overload for any sequence of IDevOpsChangeable. The element type is again read from the
    ''' runtime type, so a List(Of X) yields X, while an array yields Nothing because array types
    ''' expose no generic type arguments.
    ''' </summary>
    Private Shared Function BuildCacheCollectionInfo(ByVal cache As clsCacheBase, ByVal collection As IEnumerable(Of IDevOpsChangeable)) As CacheCollectionInfo

        Dim collectionType = collection.GetType
        Dim collectionElementType As Type = Nothing
        Dim genericArgs = collectionType.GenericTypeArguments

        If genericArgs.Length > 0 Then collectionElementType = genericArgs(0)

        ' Für den Save-Typ muss ich eine Instanz des IDevOpsChangeable-Typs erstellen. Das geht nur über ObjectValue.
        Dim saveType As DevOpsSaveType = clsCacheBase.GetDevOpsSaveType(collectionElementType)

        ' Count here is the LINQ extension on IEnumerable, which walks the whole sequence when it
        ' is not a collection, so a lazy query passed in is run once just to fill ItemCount.
        Dim result As New CacheCollectionInfo With {
            .Cache = cache,
            .CollectionElementType = collectionElementType,
            .Collection = collection,
            .DevOpsSaveType = saveType,
            .ItemCount = collection.Count
        }

        Return result

    End Function

    ''' <summary>
    ''' Finds the save type by building a throwaway instance of the element type with its
    ''' parameterless constructor and asking that instance. A Nothing type, an abstract type or a
    ''' type without such a constructor throws; the exception is traced as a warning and the method
    ''' yields Unknown.
    ''' </summary>
    Private Shared Function GetDevOpsSaveType(ByVal elementType As Type) As DevOpsSaveType

        Dim defaultSaveType As DevOpsSaveType = DevOpsSaveType.Unknown

        Try

            Dim instance As Object = Activator.CreateInstance(elementType)
            ' A type that constructs but does not implement IDevOpsChangeable also yields Unknown,
            ' and no warning is traced for it.
            If TryCast(instance, IDevOpsChangeable) Is Nothing Then Return defaultSaveType

            Dim changeable As IDevOpsChangeable = DirectCast(instance, IDevOpsChangeable)
            ' The answer comes from a freshly constructed element that holds no data, so it can
            ' only reflect what the type reports by default.
            Return changeable.GetDevOpsSaveType()

        Catch ex As Exception
            ' elementType?.Name keeps the message from failing when the type is Nothing; the
            ' exception details themselves are not included in the trace.
            Trace.TraceWarning($"Failed to create an instance for type {elementType?.Name}")
        End Try

        Return defaultSaveType

    End Function

#End Region


#Region "Funktions-Zugriff"

#End Region


#Region "Ein-/Ausgänge"

#End Region


#Region "Formeln - Regeln und Dyn. Meldungen"
    ''' <summary>
    ''' Ermittelt den letzten Simon-Common-Code als String
    ''' </summary>
    ''' <param name="code"></param>
    ''' <returns></returns>
    Public Function TryGetCachedCommonMacroCode(ByRef code As String) As Boolean

        ' code is reset first, so every False return leaves the caller with an empty string
        ' instead of a stale value.
        code = String.Empty

        ' The collection reference is read once, so the count check and the query below both run
        ' on the same collection instance.
        Dim currentSnapshot = Me.CachedXNSystem

        If currentSnapshot.Count = 0 Then Return False

        ' The first entry whose BEZ equals "macrocode" ignoring case wins, so "MacroCode" matches
        ' as well, and any later duplicates are ignored.
        Dim CacheXN = (From x In currentSnapshot Where x.BEZ.Equals("macrocode", StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault
        If CacheXN Is Nothing Then Return False

        ' Whatever WERTTEXT holds is returned with True, even when it is empty.
        code = CacheXN.WERTTEXT

        Return True

    End Function
#End Region


#Region "User"

    ''' <summary>
    ''' Writes the user list as XML to Benutzer.txt in directoryPath, encrypted when an encrypter is
    ''' given; within this method the ByRef encrypter is only read.
    ''' </summary>
    Public Sub ExportUsers(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            ' Path.Combine only builds the path string; if directoryPath does not exist, the file
            ' calls below throw and the Catch logs the failure.
            Dim DestinationPath As String = Path.Combine(directoryPath, "Benutzer.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsUser)))
            Using textWriter As StringWriter = New StringWriter()


                ' Create a copy, as otherwise the auto-generaded OS entry gets removed from in-memory collection:
                Dim copyX As New ObservableCollection(Of clsUser)(From x As clsUser In Me.CachedUser Where x.Benutzername <> "xNetAdmin")

                ' The filtered copy is what gets serialized, so the xNetAdmin account is absent
                ' from the file while it stays in CachedUser.
                serializer.Serialize(textWriter, copyX)            ' <-- besser Stream, aber lt. Microsoft sicherer...
                ' Without an encrypter the plain XML is written. With one, the whole XML string is
                ' encrypted into a single string and that string goes into the file, so reading it
                ' back requires decrypting it first.
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            ' Both branches end the same way. A StreamWriter opened on a path without an append
            ' flag replaces any existing content, so the file holds only toWrite followed by one
            ' line terminator. The stream from File.Create is disposed at once so that its handle
            ' does not block the writer.
            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                ' Writing an empty string adds nothing, because the file was already truncated
                ' when the writer was opened.
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            ' Any failure in serialization, encryption or file access ends here. The exception
            ' goes to LogError and the method returns normally, so the caller gets no exception
            ' from a failed export.
            LogError(ex, True)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Writes a short plain-text Simon.info holding the version and the export time. This file is
    ''' never encrypted, and WriteAllText replaces an existing file.
    ''' </summary>
    Public Sub ExportBaseInformation(directoryPath As String)

        Try

            Dim fileName As String = Path.Combine(directoryPath, "Simon.info")
            Dim sbInfo As New StringBuilder
            Dim version As String = xNetDKHostAssemblyVersion?.LastValue
            If version Is Nothing Then version = "< 3.6.0.0"
            sbInfo.Append("Simon-Version: ").AppendLine(version)
            ' DateTime.Now.ToString gives local time in the current culture's format, so the
            ' timestamp text differs between machines with different regional settings.
            sbInfo.Append("Timestamp: ").AppendLine(DateTime.Now.ToString)
            System.IO.File.WriteAllText(fileName, sbInfo.ToString)

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Same pattern as ExportUsers for the input filters, but the live CachedFilterIN is serialized
    ''' directly, with no copy and no filtering, and the output goes to FilterIN.txt.
    ''' </summary>
    Public Sub ExportFilterIN(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "FilterIN.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsFilterIN)))
            Using textWriter As StringWriter = New StringWriter()


                serializer.Serialize(textWriter, Me.CachedFilterIN)            ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports CachedMeldungen as stored to Meldungen.txt, with the same encryption, overwrite and
    ''' error handling as the other exports.
    ''' </summary>
    Public Sub ExportMeldungen(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "Meldungen.txt")

            Dim toWrite As String = ""

            Dim serializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsMeldung)))
            Using textWriter As StringWriter = New StringWriter()

                serializer.Serialize(textWriter, Me.CachedMeldungen)            ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports CachedBasicUDP unfiltered to BasicUDP.txt; a failure leaves any earlier file as it
    ''' was only if the exception occurs before the writer is opened.
    ''' </summary>
    Public Sub ExportBasicUDP(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "BasicUDP.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsBasicUDP)))
            Using textWriter As StringWriter = New StringWriter()


                serializer.Serialize(textWriter, Me.CachedBasicUDP)            ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports CachedFormeln unfiltered to Formeln.txt, following the same serialize, optionally
    ''' encrypt, then overwrite steps.
    ''' </summary>
    Public Sub ExportFormeln(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "Formeln.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsFormel)))
            Using textWriter As StringWriter = New StringWriter()


                serializer.Serialize(textWriter, Me.CachedFormeln)         ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports CachedRegeln unfiltered to Regeln.txt, following the same serialize, optionally
    ''' encrypt, then overwrite steps.
    ''' </summary>
    Public Sub ExportRegeln(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "Regeln.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsRegel)))
            Using textWriter As StringWriter = New StringWriter()

                serializer.Serialize(textWriter, Me.CachedRegeln)           ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Exports CachedNeuralNetConfig to a file named NeuralNet.txt, so anything that reads the
    ''' export back must use that exact name.
    ''' </summary>
    Public Sub ExportNeuralNets(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "NeuralNet.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigNeuralNet)))
            Using textWriter As StringWriter = New StringWriter()


                serializer.Serialize(textWriter, Me.CachedNeuralNetConfig)          ' <-- besser Stream, aber lt. Microsoft sicherer...

                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' S7 entries are serialized as clsConfigS7Base. No extra types are passed to this
    ''' XmlSerializer, so any derived S7 class in the collection must be made known to XmlSerializer
    ''' through attributes on the types, or Serialize throws and the Catch logs it.
    ''' </summary>
    Public Sub ExportS7(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "s7.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsConfigS7Base)))
            Using textWriter As StringWriter = New StringWriter()

                serializer.Serialize(textWriter, Me.CachedS7Config)           ' <-- besser Stream, aber lt. Microsoft sicherer...


                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Convenience overload that writes to Schemas.txt and passes every other argument through
    ''' unchanged.
    ''' </summary>
    Public Sub ExportSchemas(directoryPath As String, Optional ByVal onlyselected As Boolean = False, Optional ByRef myEncrypter As CryptWithSalt = Nothing, Optional selectedItems As IEnumerable(Of clsSchemaXAML) = Nothing)

        ExportSchemas(directoryPath, "Schemas.txt", onlyselected, myEncrypter, selectedItems)

    End Sub

    ''' <summary>
    ''' onlyselected chooses the source. With False the whole CachedSchemaXAML is written and
    ''' selectedItems is ignored; with True only selectedItems is written.
    ''' </summary>
    Public Sub ExportSchemas(directoryPath As String, fileName As String, Optional ByVal onlyselected As Boolean = False, Optional ByRef myEncrypter As CryptWithSalt = Nothing, Optional selectedItems As IEnumerable(Of clsSchemaXAML) = Nothing)

        Try

            ' A missing selection becomes an empty sequence, so onlyselected = True with no items
            ' writes an XML document holding an empty collection rather than failing.
            selectedItems = If(selectedItems Is Nothing, Enumerable.Empty(Of clsSchemaXAML), selectedItems) ' This simplifies code with selected items
            Dim DestinationPath As String = Path.Combine(directoryPath, fileName)

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsSchemaXAML)))


            If onlyselected = False Then
                ' All items het selected => just export everything
                Using textWriter As StringWriter = New StringWriter()

                    serializer.Serialize(textWriter, Me.CachedSchemaXAML)  ' <-- besser Stream, aber lt. Microsoft sicherer..

                    If (myEncrypter Is Nothing) Then
                        toWrite = textWriter.ToString()
                    Else
                        Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                        toWrite = enc
                    End If

                End Using
                ' Create a temporary collection with only selected items
            Else

                ' The selection is copied into an ObservableCollection because the serializer was
                ' created for exactly that type; the copy holds the same schema objects in the
                ' order they were enumerated.
                Dim filteredCollection As New ObservableCollection(Of clsSchemaXAML)
                For Each schema As clsSchemaXAML In selectedItems
                    filteredCollection.Add(schema)
                Next

                Using textWriter As StringWriter = New StringWriter()
                    serializer.Serialize(textWriter, filteredCollection)

                    If (myEncrypter Is Nothing) Then
                        toWrite = textWriter.ToString()
                    Else
                        Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                        toWrite = enc
                    End If
                End Using
                filteredCollection = Nothing

            End If

            If Not File.Exists(DestinationPath) Then

                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' With exportIdentifier False, the entries whose BEZ is tdb or iname are removed from a copy
    ''' before System.txt is written; the comparison is done in lower case, so TDB matches too. With
    ''' True, every entry is exported.
    ''' </summary>
    Public Sub ExportXNSYSTEM(directoryPath As String, exportIdentifier As Boolean, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try


            Dim DestinationPath As String = Path.Combine(directoryPath, "System.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsXNSystem)))
            Using textWriter As StringWriter = New StringWriter()

                ' Create a copy, as otherwise the identifier entries get removed from in-memory collection:
                Dim x As New ObservableCollection(Of clsXNSystem)(Me.CachedXNSystem)

                If exportIdentifier = False Then
                    Dim tdbEntry = (From y In x Where y.BEZ.ToLower = "tdb").FirstOrDefault
                    Dim inameEntry = (From y In x Where y.BEZ.ToLower = "iname").FirstOrDefault
                    ' Only the first match of each name is removed, so a second tdb entry would
                    ' still be exported. When no match exists, FirstOrDefault gives Nothing and
                    ' Remove just returns False, so a system without these entries still exports
                    ' normally.
                    x.Remove(tdbEntry)
                    x.Remove(inameEntry)
                End If

                serializer.Serialize(textWriter, x)           ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If
                x = Nothing

            End Using


            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike ExportXNSYSTEM, no copy is made here: x is the cached collection itself, and setting
    ''' x to Nothing afterwards only drops the local reference while the cache keeps its entries.
    ''' </summary>
    Public Sub ExportXNSYSTEMHistory(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)

        Try

            Dim DestinationPath As String = Path.Combine(directoryPath, "SystemHistory.txt")

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsXNSystemHistory)))
            Using textWriter As StringWriter = New StringWriter()

                Dim x = Me.CachedXNSystemHistory

                serializer.Serialize(textWriter, x)  ' <-- besser Stream, aber lt. Microsoft sicherer...
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If
                x = Nothing

            End Using

            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If


        Catch ex As Exception
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    ''' Convenience overload that writes to Macros.txt.
    ''' </summary>
    Public Sub ExportMacros(directoryPath As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        ExportMacros(directoryPath, "Macros.txt", myEncrypter)
    End Sub

    ''' <summary>
    ''' Exports all of CachedMacros unfiltered under the given file name inside directoryPath, with
    ''' the same optional encryption and overwrite behaviour as the other exports.
    ''' </summary>
    Public Sub ExportMacros(directoryPath As String, fileName As String, Optional ByRef myEncrypter As CryptWithSalt = Nothing)
        Try

            Dim DestinationPath As String = Path.Combine(directoryPath, fileName)

            Dim toWrite As String = ""

            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(GetType(ObservableCollection(Of clsMacro)))
            Using textWriter As StringWriter = New StringWriter()


                serializer.Serialize(textWriter, Me.CachedMacros)
                If (myEncrypter Is Nothing) Then
                    toWrite = textWriter.ToString()
                Else
                    Dim enc As String = myEncrypter.Encrypt(textWriter.ToString())
                    toWrite = enc
                End If

            End Using

            If Not File.Exists(DestinationPath) Then
                File.Create(DestinationPath).Dispose()

                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            Else
                Dim objWriter As New System.IO.StreamWriter(DestinationPath)
                objWriter.Write("")
                objWriter.WriteLine(toWrite)
                objWriter.Close()
            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub


#Region "Reading-Interfaces"

#End Region

#Region "Sending-Interfaces"

#End Region

End Class
