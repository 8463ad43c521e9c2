Imports System.IO
Imports System.Threading
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes

''' <summary>
''' Keeps the cache's images as files in a local folder: images whose file is missing are requested
''' from the host (their binaries arrive in clsBilder.Binary) and written to the folder; images whose
''' file exists get their binary from it.
''' </summary>
Public Module LocalImageHandler

    Public Async Function SynchronizeCachedImages(imageDir As String, cache As clsCacheBase, sender As IWebsocketSender, token As CancellationToken) As Task
        Dim missing As New List(Of clsBilder)
        For Each bild In cache.CachedImages.ToList()
            If String.IsNullOrEmpty(bild.dateiname) Then Continue For
            Dim filePath = Path.Combine(imageDir, bild.dateiname)
            If File.Exists(filePath) Then
                If bild.Binary Is Nothing OrElse bild.Binary.Length = 0 Then bild.Binary = Await File.ReadAllBytesAsync(filePath, token)
            ElseIf bild.Binary IsNot Nothing AndAlso bild.Binary.Length > 0 Then
                Await File.WriteAllBytesAsync(filePath, bild.Binary, token)
            Else
                missing.Add(bild)
            End If
        Next

        If missing.Count = 0 OrElse sender Is Nothing Then Return
        Dim received = Await Task.Run(Function() sender.RequestImageBinariesAndWaitForAnswer(missing, token), token)
        If Not received Then Return

        For Each bild In missing
            If bild.Binary Is Nothing OrElse bild.Binary.Length = 0 Then Continue For
            Await File.WriteAllBytesAsync(Path.Combine(imageDir, bild.dateiname), bild.Binary, token)
        Next
    End Function

End Module
