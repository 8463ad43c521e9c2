' Turns a cached export definition into a websocket answer for one client. ExportRequestByName
' finds the definition in the cache by name and hands it to ExportRequest. ExportRequest runs the
' export through the cache, reads the resulting file or files from disk, Base64-encodes them and
' sends an exportanswer message tagged with the caller's callbackID.
Imports System.Text
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports WebSockets.Common


Public Class ExportService

    Implements GarroDor.Library.IExportService

    ' Injizierte Dependencies
    Private ReadOnly _Cache As GarroDor.Library.clsCache
    Private ReadOnly _WebsocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender

    ' Konstruktor mit Dependency Injection
    Public Sub New(cache As GarroDor.Library.clsCache,
                   websocketSender As Simon_MobileAppWebsocketVBHandler.IHostWebsocketSender)
        _Cache = cache
        _WebsocketSender = websocketSender
    End Sub

    ''' <summary>
    ''' Matching is exact on sName, and with duplicates the first cached entry wins. With no match
    ''' Nothing is passed on, so ExportRequest exits without sending any answer.
    ''' </summary>
    Public Sub ExportRequestByName(exportName As String, ByRef answerSocket As WebSocketBase, callbackID As String) _
    Implements GarroDor.Library.IExportService.ExportRequestByName

        Try
            Dim export As clsExport = _Cache.CachedExports.FirstOrDefault(Function(x) x.sName = exportName)
            ExportRequest(export, answerSocket, callbackID)
        Catch ex As Exception
            LogError(ex, False, False)
        End Try

    End Sub
    Public Sub ExportRequest(exportItem As clsExport, ByRef answerSocket As WebSocketBase, callbackID As String) _
        Implements GarroDor.Library.IExportService.ExportRequest

        Try
            If exportItem Is Nothing Then
                Exit Sub
            End If

            ' The export step runs before any file is read, so the reads below see the files as
            ' they are after it returns.
            _Cache.DoExport(exportItem)

            ' Export an Client senden
            If exportItem.Typ = enumExportTyp.None Then
                ' In this branch one file is read per TargetDataKonfigs entry, named
                ' filename_index. For example, with filename report, two entries and DateiTyp csv
                ' it reads report_0.csv and report_1.csv and sends |simonsplit|b64 of
                ' 0|simonsplit|b64 of 1|simonsplit|csv, so the answer begins with a separator and
                ' ends with the extension.
                If exportItem.singleFile = 0 AndAlso exportItem.Vorlage = "" Then
                    Dim fileTypeExtension As String = GetFileTypeExtension(exportItem.DateiTyp)
                    Dim multiFileAnswer As New StringBuilder()
                    ' Alle Dateien in base64 konvertieren
                    For Each v As clsExportDataKonfigs In exportItem.TargetDataKonfigs
                        Dim filename As String = IO.Path.Combine(exportItem.pfad,
                                                     exportItem.filename & "_" & exportItem.TargetDataKonfigs.IndexOf(v))
                        ' ChangeExtension replaces whatever follows the last dot in the name, so a
                        ' filename containing a dot loses its suffix part, e.g. a.b_0 becomes
                        ' a.xlsx.
                        filename = IO.Path.ChangeExtension(filename, fileTypeExtension)
                        ' A missing file throws; the catch logs it and sends an empty
                        ' answer.
                        Dim bytes As Byte() = IO.File.ReadAllBytes(filename)
                        Dim base64 As String = Convert.ToBase64String(bytes)
                        multiFileAnswer.Append("|simonsplit|").Append(base64)
                    Next
                    multiFileAnswer.Append("|simonsplit|").Append(fileTypeExtension)
                    Dim answer = multiFileAnswer.ToString
                    _WebsocketSender.SendMessageToSingleClient(answerSocket, "exportanswer", answer, "value", callbackID)
                Else
                    Dim filename As String = IO.Path.Combine(exportItem.pfad, exportItem.filename)
                    Dim fileTypeExtension As String = GetFileTypeExtension(exportItem.DateiTyp)
                    filename = IO.Path.ChangeExtension(filename, fileTypeExtension)
                    Dim bytes As Byte() = IO.File.ReadAllBytes(filename)
                    Dim base64 As String = Convert.ToBase64String(bytes)
                    ' The single-file answer has no leading separator: Base64 data, separator,
                    ' extension.
                    Dim answer As String = base64 & "|simonsplit|" & fileTypeExtension
                    _WebsocketSender.SendMessageToSingleClient(answerSocket, "exportanswer", answer, "value", callbackID)
                End If
            Else
                ' Keine Daten senden, wenn es sich um einen Directory Export handelt
                _WebsocketSender.SendMessageToSingleClient(answerSocket, "exportanswer", "", "value", callbackID)
            End If
        Catch ex As Exception
            ' Any failure, including a failed send, is logged and followed by one attempt to send
            ' an empty answer. A failure of that attempt is only logged, so nothing escapes the
            ' method.
            LogError(ex, False, False)
            Try
                _WebsocketSender.SendMessageToSingleClient(answerSocket, "exportanswer", "", "value", callbackID)
            Catch sendEx As Exception
                LogError(sendEx, False, False)
            End Try
        End Try
    End Sub

    Private Function GetFileTypeExtension(fileType As String) As String
        ' Any value other than csv, including Nothing, yields xlsx.
        Dim result As String = "xlsx"
        Select Case fileType
            Case "xls"
                result = "xlsx"
            Case "csv"
                result = "csv"
        End Select
        Return result
    End Function
End Class
