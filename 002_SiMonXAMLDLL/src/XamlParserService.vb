' Provides a websocket sender for the viewer that does no network work and only writes each call
' to System.Diagnostics.Trace when asked to. It also provides an exception that pairs a XAML parse
' failure with the text being parsed, and the contract of the XAML parser service.
' TracingWebsocketSender can be passed wherever an IViewerWebsocketSender is required. Every
' member checks the flag fixed at construction, may write one trace line naming the call, and then
' returns at once with a constant result. XamlParseWithCodeException keeps the original
' XamlParseException as its inner exception, so callers can report both the parser message and the
' source text. IXamlParserService declares parsing from raw strings and from schemas held in a
' clsCacheBase, plus building a library cache for the lazy parse.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports Newtonsoft.Json
Imports SiMon_Classes
Imports SiMon_Common
Imports SimonVis
Imports SiMon_ViewerLibrary

''' <summary>
''' Members ignore their cancellation tokens, waiting intervals and progress reporters, so no call
''' blocks or waits. Results are constants: empty lists, empty strings, False, True or 1, depending
''' on the member.
''' </summary>
Public Class TracingWebsocketSender
    Implements SimonVis.IViewerWebsocketSender

    ''' <summary>
    ''' Set only in the constructor, so tracing cannot be switched on or off for an existing
    ''' instance; create a new sender to change it.
    ''' </summary>
    Private ReadOnly _Trace As Boolean
    Public Sub New(trace As Boolean)
        _Trace = trace
    End Sub
    ''' <summary>
    ''' Has no setter and is not assigned in the constructor, so it always returns Nothing.
    ''' </summary>
    Public ReadOnly Property Socket As Simon_MobileAppWebsocketVBHandler.IWebsocket _
   Implements SimonVis.IViewerWebsocketSender.Socket

    Public Event InitRequestDone As EventHandler(Of Simon_MobileAppWebsocketVBHandler.clsWebsocketRequestArgs) _
   Implements SimonVis.IViewerWebsocketSender.InitRequestDone

    ''' <summary>
    ''' Only the user name goes into the trace; the password argument is not written anywhere.
    ''' </summary>
    Public Sub SendPasswordChange(username As String, password As String) Implements IViewerWebsocketSender.SendPasswordChange
        If _Trace Then
            ' The quoted text inside the braces is a constant string, so the written line reads
            ' like "SendPasswordChange: user1".
            Trace.WriteLine($"{"SendPasswordChange"}: {username}")
        End If
    End Sub

    Public Sub SendViewerMacro(macro As clsMacro) Implements IViewerWebsocketSender.SendViewerMacro
        If _Trace Then
            ' The null-conditional keeps a Nothing macro from throwing; it yields an empty name,
            ' so the line ends in "SendViewerMacro: ".
            Trace.WriteLine($"{"SendViewerMacro"}: {macro?.sName}")
        End If
    End Sub

    Public Sub RequestXamls() Implements IViewerWebsocketSender.RequestXamls
        If _Trace Then
            Trace.WriteLine($"{"RequestXamls"}")
        End If
    End Sub

    Public Sub RequestHostVersion() Implements IViewerWebsocketSender.RequestHostVersion
        If _Trace Then
            Trace.WriteLine($"{"RequestHostVersion"}")
        End If
    End Sub

    ''' <summary>
    ''' Only request, value and nameForValue are traced. With all defaults the line ends in ",
    ''' (value)" because value is empty and nameForValue is "value"; callBackID and paramKeyValues
    ''' are never read.
    ''' </summary>
    Public Sub SendWebsocketRequest(request As clsCacheBase.WebsocketMessageType, Optional value As String = "", Optional callBackID As String = "", Optional nameForValue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing) Implements IViewerWebsocketSender.SendWebsocketRequest
        If _Trace Then
            Trace.WriteLine($"{"SendWebsocketRequest"}: {request}, {value} ({nameForValue})")
        End If
    End Sub

    ''' <summary>
    ''' The four PostDKToWebsocket overloads differ only in whether the key is a name or a
    ''' clsDataKonfig and whether the value is a String or a Double. None of them reads the
    ''' timestamp.
    ''' </summary>
    Public Sub PostDKToWebsocket(datakonfigSname As String, value As String, Optional timestamp As String = "") Implements IViewerWebsocketSender.PostDKToWebsocket
        If _Trace Then
            Trace.WriteLine($"{"PostDKToWebsocket"}: {datakonfigSname} ({value})")
        End If
    End Sub

    ''' <summary>
    ''' datakonfig is dereferenced without a check, so with tracing on it must not be Nothing; with
    ''' tracing off it is never touched.
    ''' </summary>
    Public Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As String, Optional timestamp As String = "") Implements IViewerWebsocketSender.PostDKToWebsocket
        If _Trace Then
            Trace.WriteLine($"{"PostDKToWebsocket"}: {datakonfig.sName} ({value})")
        End If
    End Sub

    ''' <summary>
    ''' The Double is formatted by string interpolation with the current culture, so 21.5 prints as
    ''' "21,5" under a German culture and "21.5" under an invariant one.
    ''' </summary>
    Public Sub PostDKToWebsocket(datakonfigSname As String, value As Double, Optional timestamp As String = "") Implements IViewerWebsocketSender.PostDKToWebsocket
        If _Trace Then
            Trace.WriteLine($"{"PostDKToWebsocket"}: {datakonfigSname} ({value})")
        End If
    End Sub

    Public Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As Double, Optional timestamp As String = "") Implements IViewerWebsocketSender.PostDKToWebsocket
        If _Trace Then
            Trace.WriteLine($"{"PostDKToWebsocket"}: {datakonfig.sName} ({value})")
        End If
    End Sub

    ''' <summary>
    ''' Both dates go through the ToWebsocketString extension only when tracing is on. A new empty
    ''' list is returned, so callers get zero data points rather than Nothing.
    ''' </summary>
    Public Function RequestDiagramDataAndWaitForResult(seriesDK As String, usedVonDate As Date, usedBisDate As Date, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsValueDate) Implements IViewerWebsocketSender.RequestDiagramDataAndWaitForResult
        If _Trace Then
            Trace.WriteLine($"{"RequestDiagramDataAndWaitForResult"}: {seriesDK} ({usedVonDate.ToWebsocketString()} - {usedBisDate.ToWebsocketString()})")
        End If
        Return New List(Of clsValueDate)
    End Function


    ''' <summary>
    ''' Returns an empty string regardless of the export name or path; no file is written by this
    ''' method.
    ''' </summary>
    Public Function RequestExportByNameAndWaitForAnswer(exportName As String, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportByNameAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"RequestExportByNameAndWaitForAnswer"}: {exportName} ({exportFilePath})")
        End If
        Return ""
    End Function
    ''' <summary>
    ''' export.sName is read without a check, so export must not be Nothing when tracing is on.
    ''' </summary>
    Public Function RequestExportAndWaitForAnswer(export As clsExport, exportFilePath As String, token As CancellationToken, Optional waitingInterval As Double = 60) As String Implements IViewerWebsocketSender.RequestExportAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"RequestExportAndWaitForAnswer"}: {export.sName} ({exportFilePath})")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' numberOfRequestValues is only traced; the returned list is always empty, for example a
    ''' request for 10 values yields Count 0.
    ''' </summary>
    Public Function RequestValueListAndWaitForAnswer(datakonfigSName As String, numberOfRequestValues As Integer, token As CancellationToken, Optional waitingInterval As Double = 60) As List(Of clsWertMig) Implements IViewerWebsocketSender.RequestValueListAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"RequestValueListAndWaitForAnswer"}: {datakonfigSName} ({numberOfRequestValues})")
        End If
        Return New List(Of clsWertMig)
    End Function

    ''' <summary>
    ''' Returns the constant code 1 whatever credentials are passed; only the user name is traced.
    ''' </summary>
    Public Function RequestPWChangeLoginAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Double = 60) As Integer Implements IViewerWebsocketSender.RequestPWChangeLoginAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"RequestPWChangeLoginAndWaitForAnswer"}: {username}")

        End If
        Return 1
    End Function

    ''' <summary>
    ''' This overload takes the method as a free-text string and returns a String (always empty
    ''' here). The Sub overload above takes the message type enum and returns nothing.
    ''' </summary>
    Public Function SendWebsocketRequest(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value", Optional paramKeyValues As Dictionary(Of String, String) = Nothing) As String Implements IViewerWebsocketSender.SendWebsocketRequest
        If _Trace Then
            Trace.WriteLine($"{"SendWebsocketRequest"}: {method}, {value}, {nameforvalue}")
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Task.FromResult hands back an already completed task, so an Await continues synchronously
    ''' with False.
    ''' </summary>
    Public Function SendInitRequestAndWaitForAnswerAsync(token As CancellationToken, Optional waitingTimeInSeconds As Integer = 100, Optional progress As IProgress(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs) = Nothing) As Task(Of Boolean) Implements IViewerWebsocketSender.SendInitRequestAndWaitForAnswerAsync
        If _Trace Then
            Trace.WriteLine($"{"SendInitRequestAndWaitForAnswerAsync"}")
        End If
        Return Task.FromResult(False)
    End Function

    ''' <summary>
    ''' clientInfo is not traced, so all three init overloads produce the same trace line.
    ''' </summary>
    Public Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String, token As CancellationToken, Optional waitingTimeInSeconds As Integer = 100, Optional progress As IProgress(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs) = Nothing) As Task(Of Boolean) Implements IViewerWebsocketSender.SendInitRequestAndWaitForAnswerAsync
        If _Trace Then
            Trace.WriteLine($"{"SendInitRequestAndWaitForAnswerAsync"}")
        End If
        Return Task.FromResult(False)
    End Function

    ''' <summary>
    ''' clientInfo and clientVersion are both ignored, so this overload behaves exactly like the
    ''' other two.
    ''' </summary>
    Public Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String, clientVersion As String, token As CancellationToken, Optional waitingTimeInSeconds As Integer = 100, Optional progress As IProgress(Of Simon_MobileAppWebsocketVBHandler.ProgressArgs) = Nothing) As Task(Of Boolean) Implements IViewerWebsocketSender.SendInitRequestAndWaitForAnswerAsync
        If _Trace Then
            Trace.WriteLine($"{"SendInitRequestAndWaitForAnswerAsync"}")
        End If
        Return Task.FromResult(False)
    End Function

    ''' <summary>
    ''' Returns False for every user name and password, so any login check made through this sender
    ''' fails.
    ''' </summary>
    Public Function CheckLoginDataAndWaitForAnswer(username As String, password As String, token As CancellationToken, Optional waitingInterval As Integer = 10) As Boolean Implements IViewerWebsocketSender.CheckLoginDataAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"CheckLoginDataAndWaitForAnswer"}: {username}")

        End If
        Return False
    End Function

    ''' <summary>
    ''' Reports success with True although no binaries are fetched; the images list is never read,
    ''' so Nothing is accepted too.
    ''' </summary>
    Public Function RequestImageBinariesAndWaitForAnswer(images As List(Of clsBilder), token As CancellationToken, Optional waitingInterval As Integer = 120, Optional progress As IProgress(Of String) = Nothing) As Boolean Implements IViewerWebsocketSender.RequestImageBinariesAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"RequestImageBinariesAndWaitForAnswer"}")
        End If
        Return True
    End Function

    ''' <summary>
    ''' data and valueIdentifier are not read; only the message type is traced, and the result is
    ''' always False.
    ''' </summary>
    Public Function SendSaveRequestAndWaitForAnswer(messageType As clsCacheBase.WebsocketMessageType, data As String, token As CancellationToken, Optional waitingInerval As Integer = 10, Optional progress As IProgress(Of String) = Nothing, Optional valueIdentifier As String = "value") As Boolean Implements IViewerWebsocketSender.SendSaveRequestAndWaitForAnswer
        If _Trace Then
            Trace.WriteLine($"{"SendSaveRequestAndWaitForAnswer"}: {messageType}")
        End If
        Return False
    End Function

    ''' <summary>
    ''' The progress reporter is not called, so callers that wait for progress messages receive none
    ''' before False comes back.
    ''' </summary>
    Public Function RequestDKsAndWaitForAnswer(token As CancellationToken, Optional waitingInterval As Integer = 120, Optional progress As IProgress(Of String) = Nothing) As Boolean Implements IViewerWebsocketSender.RequestDKsAndWaitForAnswer
        If _Trace Then


            Trace.WriteLine($"{"RequestDKsAndWaitForAnswer"}")
        End If
        Return False
    End Function

    ''' <summary>
    ''' Generic overload: neither TValue nor value is read, so any type is accepted and only the
    ''' request id is traced.
    ''' </summary>
    Public Sub AnswerHostRequest(Of TValue)(requestId As String, value As TValue) Implements IViewerWebsocketSender.AnswerHostRequest
        If _Trace Then


            Trace.WriteLine($"{"AnswerHostRequest"}: {requestId}")
        End If
    End Sub


    ''' <summary>
    ''' The String overload traces the same text as the generic one, so trace output cannot tell the
    ''' two apart.
    ''' </summary>
    Public Sub AnswerHostRequest(requestId As String, answerValue As String) Implements IViewerWebsocketSender.AnswerHostRequest
        If _Trace Then


            Trace.WriteLine($"{"AnswerHostRequest"}: {requestId}")
        End If
    End Sub

    ''' <summary>
    ''' Fire-and-forget variant; the waiting variant below returns False.
    ''' </summary>
    Public Sub SendReloadHostRequest() Implements IViewerWebsocketSender.SendReloadHostRequest
        If _Trace Then


            Trace.WriteLine($"{"SendReloadHostRequest"}")
        End If
    End Sub

    ''' <summary>
    ''' Returns False at once instead of waiting up to waitingInterval seconds.
    ''' </summary>
    Public Function SendReloadHostRequestAndWaitUntilFinished(token As CancellationToken, Optional waitingInterval As Integer = 30, Optional progress As IProgress(Of String) = Nothing) As Boolean Implements IViewerWebsocketSender.SendReloadHostRequestAndWaitUntilFinished
        If _Trace Then


            Trace.WriteLine($"{"SendReloadHostRequestAndWaitUntilFinished"}")
        End If
        Return False
    End Function
End Class

''' <summary>
''' Lets callers of the parser see which XAML text caused a parse failure, next to the parser's own
''' message.
''' </summary>
Public Class XamlParseWithCodeException
    Inherits Exception

    Public ReadOnly Property RelatingCode As String
    ''' <summary>
    ''' exception must not be Nothing, since its Message is read while the base constructor
    ''' arguments are built.
    ''' </summary>
    Public Sub New(exception As XamlParseException, relatingCode As String)
        ' Reusing the parser's message keeps Message identical to the wrapped one. The original,
        ' with its line and position details, stays reachable through InnerException.
        MyBase.New(exception.Message, exception)
        ' Writes the property's implicit backing field; the property has no setter outside the
        ' class.
        _RelatingCode = relatingCode
    End Sub


End Class

''' <summary>
''' Service zum Parsen von Xaml-Strings.
''' Achtung: Für Xaml müssen die im Xaml verwendeten Libraries referenziert werden (Gerade bei Setter-Tags
''' wird die Assembly aufgelöst, indem alle Referenzen durchsucht werden.
''' Achtung: Momentan müssen die Haupt-Namespaces vorhanden sein
''' - SiMon_Classes
''' - PelroVan
''' </summary>
Public Interface IXamlParserService

    Function AddParentContainerWithNamespaces(xamlString As String) As String

    ''' <summary>
    ''' Returns Object because the root element type depends on the XAML; the dictionary variant
    ''' fixes the result type to ResourceDictionary.
    ''' </summary>
    Function ParseXamlString(xamlString As String) As Object
    Function ParseXamlStringAsResourceDictionary(xamlString As String) As ResourceDictionary

    ''' <summary>
    ''' Zum Parsen des übergebenen Schemas. Das zugehörige Schema-String wird anhand der UserTag aus dem Cache gezogen
    ''' </summary>
    ''' <param name="cache">Aktueller Cache, aus dem das Schema bezogen werden soll.</param>
    ''' <param name="schemaname">Name des Schemas</param>
    ''' <param name="showExceptionContent">Ausführliche Exceptiondetails anzeigen , js/n.</param>
    ''' <param name="targetSchemaIsXamlString">Nein -> Instanziierung von SimonDataLib(Standard - für eigentliche Käufer), Ja (Für Tests - dann soll hier xmlString übergeben werden. </param>
    Function ParseXamlSchema(cache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional viewerVersion As Version = Nothing) As Object


    ''' <summary>
    ''' Zum Parsen des übergebenen Schemas. Das zugehörige Schema-String wird anhand der UserTag aus dem Cache gezogen
    ''' </summary>
    ''' <param name="cache">Aktueller Cache, aus dem das Schema bezogen werden soll.</param>
    ''' <param name="schemaname">Name des Schemas</param>
    ''' <param name="showExceptionContent">Ausführliche Exceptiondetails anzeigen , js/n.</param>
    ''' <param name="targetSchemaIsXamlString">Nein -> Instanziierung von SimonDataLib(Standard - für eigentliche Käufer), Ja (Für Tests - dann soll hier xmlString übergeben werden. </param>
    Function ParseXamlSchemaLazy(cache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional hasNavigation As Boolean = True, Optional viewerVersion As Version = Nothing) As Object

    ''' <summary>
    ''' Takes a separate libCache beside cache, unlike the other lazy overload.
    ''' CreateLazyLibraryCache returns a clsCacheBase that fits this parameter.
    ''' </summary>
    Function ParseXamlSchemaLazy(cache As clsCacheBase, libCache As clsCacheBase, schemaname As String, logger As ILogger, Optional showExceptionContent As Boolean = False, Optional targetSchemaIsXamlString As Boolean = False, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional hasNavigation As Boolean = True, Optional viewerVersion As Version = Nothing) As Object

    ''' <summary>
    ''' Both overloads take the usertag explicitly; this one locates the schema by name, the next
    ''' takes the clsSchemaXAML directly.
    ''' </summary>
    Function GetFullXamlSchemaString(cache As clsCacheBase, schemaname As String, usertag As String, logger As ILogger) As String
    Function GetFullXamlSchemaString(cache As clsCacheBase, schema As clsSchemaXAML, usertag As String, logger As ILogger) As String

    ''' <summary>
    ''' The defaults load global resources and turn diagram timers off, with no socket and websocket
    ''' push disabled.
    ''' </summary>
    Function CreateLazyLibraryCache(cacheBase As clsCacheBase, Optional socket As Simon_MobileAppWebsocketVBHandler.IWebsocket = Nothing, Optional allowWebsocketPush As Boolean = False, Optional loadGlobalResources As Boolean = True, Optional disableDiagramTimers As Boolean = True) As clsCacheBase
End Interface
