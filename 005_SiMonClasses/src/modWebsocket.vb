' Packs objects into compact text for transport inside JSON messages, and unpacks that text into
' collections the caller owns. On the way out, SerialiseAndCompress serialises a value, gzips it
' behind a four-byte length prefix and Base64-encodes it. On the way in,
' TryReadDataDecompressAndDeserialize reads a value by key from a JObject and, through
' DecompressAndDeserialize, reverses those steps. The UpdateCollectionIfKeyExists family passes
' that result to an UpdateMyCollection overload, which either refills an ObservableCollection in
' place or adds entries to a BlockingCollection or a ConcurrentDictionary keyed by sName. Failures
' in the compression helpers become an empty string, and failures while filling collections are
' logged instead of thrown.
Imports Newtonsoft.Json.Linq
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports SiMonLanguages_V2
Imports SiMon_Logging

Public Module modWebsocket

    ''' <summary>
    ''' The output is Base64 of a four-byte length of the uncompressed UTF-8 data, followed by the
    ''' gzip stream; DecompressString expects exactly this layout.
    ''' </summary>
    Public Function CompressString(text As String) As String
        Try
            Dim inputBytes As Byte() = Encoding.UTF8.GetBytes(text)
            Dim memoryStream As New MemoryStream()
            Dim compressedData As Byte(), gZipBuffer As Byte()
            ' leaveOpen True keeps memoryStream usable after the Using block disposes the
            ' GZipStream, and that disposal is what flushes the final compressed block into it.
            Using zipStream As New GZipStream(memoryStream, CompressionMode.Compress, True)
                zipStream.Write(inputBytes, 0, inputBytes.Length)
            End Using
            ' Writing left the position at the end, so it is reset before the compressed bytes are
            ' read back.
            memoryStream.Position = 0
            compressedData = New Byte(CInt(memoryStream.Length - 1)) {}
            memoryStream.Read(compressedData, 0, compressedData.Length)
            gZipBuffer = New Byte(compressedData.Length + 3) {}
            Buffer.BlockCopy(compressedData, 0, gZipBuffer, 4, compressedData.Length)
            ' BitConverter writes in machine byte order; for "abc" (3 UTF-8 bytes) on a
            ' little-endian machine the prefix is 03 00 00 00.
            Buffer.BlockCopy(BitConverter.GetBytes(inputBytes.Length), 0, gZipBuffer, 0, 4)
            Return Convert.ToBase64String(gZipBuffer)
        Catch ex As Exception
            ' Any failure, including a Nothing input, which makes GetBytes throw, yields an empty
            ' string and not an exception.
            Return ""
        End Try
    End Function

    Public Function DecompressString(compressedText As String) As String
        Try
            ' Nothing or empty input gives an empty string without trying to decode it.
            If String.IsNullOrEmpty(compressedText) Then Return ""
            Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)
            Using memoryStream As New MemoryStream()
                Dim dataLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
                ' Only the bytes after the four-byte length prefix are copied, so the GZipStream
                ' sees pure gzip data.
                memoryStream.Write(gZipBuffer, 4, gZipBuffer.Length - 4)
                Dim decompressedBytes As Byte() = New Byte(dataLength - 1) {}
                ' The stream position is at the end after Write, and without this reset
                ' decompression would see no data.
                memoryStream.Position = 0
                Using outputStream As New MemoryStream()
                    Using zipStream As New GZipStream(memoryStream, CompressionMode.Decompress)
                        zipStream.CopyTo(outputStream)
                        ' The returned text length comes from what the gzip stream actually
                        ' produces, not from the stored prefix.
                        decompressedBytes = outputStream.ToArray()
                    End Using
                    Return Encoding.UTF8.GetString(decompressedBytes)
                End Using
            End Using
        Catch ex As Exception
            ' Invalid Base64, a buffer shorter than four bytes or corrupt gzip data all end here
            ' as an empty string.
            Return ""
        End Try
    End Function

    ''' <summary>
    '''     Passes the specific value from the JObject
    ''' </summary>
    ''' <param name="myData"></param>
    ''' <param name="valueToRead"></param>
    ''' <returns></returns>
    Public Function TryReadData(myData As JObject, valueToRead As String) As String

        ' A missing key, or a failure such as a Nothing JObject, leaves this empty string as the
        ' result.
        Dim returnValue As String = ""

        Try
            Dim foundToken As JToken = Nothing

            ' The key lookup is case-sensitive, and ToString on a string token gives the raw text
            ' without JSON quotes, which is the form the decompression helpers expect.
            If myData.TryGetValue(valueToRead, foundToken) Then returnValue = foundToken.ToString()
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return returnValue

    End Function


    ''' <summary>
    ''' This is the sending side of DecompressAndDeserialize; if compression fails the result is an
    ''' empty string, which readers treat as no data.
    ''' </summary>
    Public Function SerialiseAndCompress(Of T)(value As T) As String
        Dim serialisedData As String = Serialize(Of T)(value)
        Dim compressedData As String = CompressString(serialisedData)
        Return compressedData
    End Function

    ''' <summary>
    '''     If a Key with the name dataIdentifier exists in the dataObject, the targetCollection is replaced with the new data
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="targetCollection"></param>
    ''' <param name="dataObject"></param>
    ''' <param name="dataIdentifier"></param>
    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)

        ' A blank identifier or a key absent from the message leaves the target collection exactly
        ' as it was.
        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return
        ' Nothing comes back here when the stored value is blank; for a value that fails to
        ' decompress, the result depends on what Deserialize does with an empty string.
        Dim newData As ObservableCollection(Of T) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of T))(dataObject, dataIdentifier)
        If newData Is Nothing Then
            If logger Is Nothing Then

            Else
                logger.LogInfo($"No data for identifier {dataIdentifier}")
            End If
        Else
            Dim itemCountBefore As Integer = targetCollection.Count
            UpdateMyCollection(Of T)(targetCollection, newData)
            Dim itemCountAfter As Integer = targetCollection.Count
            ' This is a net change, so it can be negative: replacing 5 cached items with 3 new
            ' ones logs "Added -2".
            Dim addedItems As Integer = itemCountAfter - itemCountBefore
            If logger Is Nothing Then
            Else
                logger.LogInfo($"Added {addedItems} {GetType(T).Name} to cache")
            End If
        End If
    End Sub

    ''' <summary>
    ''' This works like the ILogger overload but reports through a plain callback and logs no item
    ''' counts; a Nothing callback skips the message silently.
    ''' </summary>
    Public Sub UpdateCollectionIfKeyExists(Of T)(targetCollection As ObservableCollection(Of T), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))

        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If dataObject.ContainsKey(dataIdentifier) Then
            Dim newData As ObservableCollection(Of T) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of T))(dataObject, dataIdentifier)
            If newData Is Nothing Then
                If loggingAction Is Nothing Then

                Else
                    loggingAction($"No data for identifier {dataIdentifier}")
                End If
            Else
                UpdateMyCollection(Of T)(targetCollection, newData)
            End If
        End If
    End Sub

    ''' <summary>
    '''     If a Key with the name dataIdentifier exists in the dataObject, the targetCollection is replaced with the new data
    ''' </summary>
    ''' <param name="targetCollection"></param>
    ''' <param name="dataObject"></param>
    ''' <param name="dataIdentifier"></param>
    Public Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing, Optional isSecondDictionary As Boolean = False)

        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If dataObject.ContainsKey(dataIdentifier) Then
            Dim newData As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
            If newData Is Nothing Then
                If logger Is Nothing Then

                Else
                    logger.LogInfo($"No data for identifier {dataIdentifier}")
                End If
            Else
                UpdateMyCollection(targetCollection, newData, isSecondDictionary)
            End If
        End If
    End Sub

    ''' <summary>
    '''     If a Key with the name dataIdentifier exists in the dataObject, the targetCollection is replaced with the new data
    ''' </summary>
    Public Sub UpdateCollectionsIfKeyExists(datakonfigCollections As List(Of DatakonfigCollection), dataObject As JObject, dataIdentifier As String, Optional logger As ILogger = Nothing)

        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return
        ' The payload is decompressed and deserialised once, and the same clsDataKonfig instances
        ' are then shared by every target dictionary.
        Dim newData As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If newData Is Nothing Then
            If logger Is Nothing Then
            Else
                logger.LogInfo($"No data for identifier {dataIdentifier}")
            End If
            Return
        End If

        For Each datakonfigCollection As DatakonfigCollection In datakonfigCollections
            Dim collectionToAdd As ConcurrentDictionary(Of String, clsDataKonfig) = datakonfigCollection.Datakonfigs
            Dim snameKeySelectorFunction As Func(Of String, String) = datakonfigCollection.SNameKeySelectorFunction
            Dim description As String = datakonfigCollection.Description

            Dim itemCountBefore As Integer = collectionToAdd.Count
            ' Each collection builds its keys with its own selector, so one payload can fill
            ' dictionaries keyed differently by sName.
            UpdateMyCollection(collectionToAdd, newData, snameKeySelectorFunction)
            Dim itemCountAfter As Integer = collectionToAdd.Count
            ' Keys that already existed are not re-added, so this count only includes new keys.
            Dim addedItems As Integer = itemCountAfter - itemCountBefore
            If logger Is Nothing Then
            Else
                logger.LogInfo($"Added {addedItems} datakonfigs to collection ({description})")
            End If
        Next

    End Sub

    ''' <summary>
    '''     If a Key with the name dataIdentifier exists in the dataObject, the targetCollection is replaced with the new data
    ''' </summary>
    ''' <param name="targetCollection"></param>
    ''' <param name="dataObject"></param>
    ''' <param name="dataIdentifier"></param>
    Public Sub UpdateCollectionIfKeyExists(targetCollection As ConcurrentDictionary(Of String, clsDataKonfig), dataObject As JObject, dataIdentifier As String, loggingAction As Action(Of String))

        If String.IsNullOrWhiteSpace(dataIdentifier) Then Return
        If Not dataObject.ContainsKey(dataIdentifier) Then Return
        Dim newData As ObservableCollection(Of clsDataKonfig) = TryReadDataDecompressAndDeserialize(Of ObservableCollection(Of clsDataKonfig))(dataObject, dataIdentifier)
        If newData Is Nothing Then
            If loggingAction Is Nothing Then

            Else
                loggingAction($"No data for identifier {dataIdentifier}")
            End If
        Else
            ' Always uses the plain sName key, never the dot-replaced form.
            UpdateMyCollection(targetCollection, newData, False)
        End If
    End Sub

    ''' <summary>
    '''     Removes all items from the collection and adds each item from the new collection.
    '''     Keeps the same ObservableCollection-instance so that no changes are to WPF Views need to be applied
    ''' </summary>
    ''' <param name="myTargetCollection">targetCollection</param>
    ''' <param name="mySourceCollection">newCollection</param>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As ObservableCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        ' Clear and then Add on the same instance raises a Reset notification followed by one Add
        ' notification per item, so anything bound to the collection stays attached.
        Try
            myTargetCollection.Clear()
            For Each singleDaten As T In mySourceCollection
                myTargetCollection.Add(singleDaten)
            Next
        Catch ex As Exception
            ' If an Add fails partway through, the collection keeps the items added so far,
            ' because the Clear has already happened.
            LogError(ex, True)
        End Try

    End Sub

    ''' <summary>
    '''     Adds each item from the new collection.
    '''     Keeps the same ObservableCollection-instance so that no changes are to WPF Views need to be applied
    ''' </summary>
    ''' <param name="myTargetCollection">targetCollection</param>
    ''' <param name="mySourceCollection">newCollection</param>
    Public Sub UpdateMyCollection(Of T)(myTargetCollection As BlockingCollection(Of T), mySourceCollection As ObservableCollection(Of T))
        ' Items are only appended, never cleared; Add blocks when a bounded collection is full and
        ' throws once adding has been marked complete, which ends up in the log.
        Try
            For Each singleDaten As T In mySourceCollection
                myTargetCollection.Add(singleDaten)
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    '''     Adds each item from the new collection.
    '''     Keeps the same ObservableCollection-instance so that no changes are to WPF Views need to be applied
    ''' </summary>
    ''' <param name="myTargetCollection">targetCollection</param>
    ''' <param name="mySourceCollection">newCollection</param>
    Public Sub UpdateMyCollection(myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As ObservableCollection(Of clsDataKonfig), Optional isSecondDictionary As Boolean = False)
        Try
            ' The second dictionary stores keys with every "." turned into "%", for example
            ' "A.B.C" becomes "A%B%C".
            If isSecondDictionary Then
                For Each singleDatakonfig As clsDataKonfig In mySourceCollection
                    Dim key As String = singleDatakonfig.sName
                    key = key.Replace(".", "%")
                    ' A Nothing sName makes Replace or TryAdd throw, and the catch then skips all
                    ' remaining items.
                    myTargetCollection.TryAdd(key, singleDatakonfig)
                Next
            Else
                For Each singleDatakonfig As clsDataKonfig In mySourceCollection
                    myTargetCollection.TryAdd(singleDatakonfig.sName, singleDatakonfig)
                Next

            End If

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    '''     Adds each item from the new collection.
    '''     Keeps the same ObservableCollection-instance
    ''' </summary>
    ''' <param name="myTargetCollection">targetCollection</param>
    ''' <param name="mySourceCollection">newCollection</param>
    Public Sub UpdateMyCollection(myTargetCollection As ConcurrentDictionary(Of String, clsDataKonfig), mySourceCollection As ObservableCollection(Of clsDataKonfig), snameKeySelector As Func(Of String, String))
        Try
            For Each singleDatakonfig As clsDataKonfig In mySourceCollection
                ' When two sNames map to the same key, the first one added stays and later ones
                ' are ignored by TryAdd.
                Dim datakonfigKey As String = snameKeySelector(singleDatakonfig.sName)
                myTargetCollection.TryAdd(datakonfigKey, singleDatakonfig)
            Next
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String) As TOut

        Dim resultString As String = TryReadData(dataItem, dataIdentifier)
        ' A missing or blank value returns the default of TOut, which is Nothing for reference
        ' types; exceptions from Deserialize are not caught here.
        If String.IsNullOrWhiteSpace(resultString) Then
            Return Nothing
        Else
            Dim result As TOut = DecompressAndDeserialize(Of TOut)(resultString)
            Return result
        End If
    End Function


    ''' <summary>
    ''' Unlike the overload above, this one catches and logs failures, and it reports success only
    ''' when a non-Nothing result was produced.
    ''' </summary>
    Public Function TryReadDataDecompressAndDeserialize(Of TOut)(dataItem As JObject, dataIdentifier As String, ByRef result As TOut) As Boolean
        result = Nothing
        Try

            Dim resultString As String = TryReadData(dataItem, dataIdentifier)
            If String.IsNullOrWhiteSpace(resultString) Then Return False
            result = DecompressAndDeserialize(Of TOut)(resultString)
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return result IsNot Nothing
    End Function

    ''' <summary>
    ''' A payload that fails to decompress reaches Deserialize as an empty string, so what is
    ''' returned then depends on Deserialize.
    ''' </summary>
    Public Function DecompressAndDeserialize(Of TOut)(dataString As String) As TOut
        Dim decompressedData As String = DecompressString(dataString)
        Dim result As TOut = Deserialize(Of TOut)(decompressedData)
        Return result
    End Function

End Module
