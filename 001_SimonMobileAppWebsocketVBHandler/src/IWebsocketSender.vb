Imports SiMon_Classes
Imports System.Threading

''' <summary>
''' Contract for sending requests over a websocket; the members named AndWaitForAnswer or
''' WaitUntilFinished take a CancellationToken and a waiting interval and return a result, so the
''' caller gets an outcome instead of only sending the message.
''' </summary>
Public Interface IWebsocketSender
    ''' <summary>
    ''' Read-only: the sender exposes its IWebsocket, but the interface offers no way to replace it.
    ''' </summary>
    ReadOnly Property Socket As IWebsocket

    ''' <summary>
    ''' The enum overload returns nothing; the string overload returns a String.
    ''' </summary>
    Sub SendWebsocketRequest(request As clsCacheBase.WebsocketMessageType,
                                    Optional value As String = "",
                                    Optional callBackID As String = "",
                                    Optional nameForValue As String = "value",
                                    Optional paramKeyValues As Dictionary(Of String, String) = Nothing)
    ''' <summary>
    ''' The optional parameters match the enum overload; callbackid and nameforvalue differ only in
    ''' case from callBackID and nameForValue, which Visual Basic ignores for named arguments, so
    ''' named calls read the same for both overloads.
    ''' </summary>
    Function SendWebsocketRequest(method As String,
                                         Optional value As String = "",
                                         Optional callbackid As String = "",
                                         Optional nameforvalue As String = "value",
                                         Optional paramKeyValues As Dictionary(Of String, String) = Nothing) As String

    ''' <summary>
    ''' Carries clsWebsocketRequestArgs for an init request; handlers attach with AddHandler or
    ''' WithEvents.
    ''' </summary>
    Event InitRequestDone As EventHandler(Of clsWebsocketRequestArgs)

    ''' <summary>
    ''' waitingTimeInSeconds defaults to 100.
    ''' </summary>
    Function SendInitRequestAndWaitForAnswerAsync(token As System.Threading.CancellationToken,
                                                  Optional waitingTimeInSeconds As Integer = 100,
                                                  Optional progress As IProgress(Of ProgressArgs) = Nothing) As Threading.Tasks.Task(Of Boolean)
    ''' <summary>
    ''' Adds a leading clientInfo String before the token, so the three init overloads are told
    ''' apart by how many String arguments come before the CancellationToken.
    ''' </summary>
    Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String,
                                                  token As System.Threading.CancellationToken,
                                                  Optional waitingTimeInSeconds As Integer = 100,
                                                  Optional progress As IProgress(Of ProgressArgs) = Nothing) As Threading.Tasks.Task(Of Boolean)
    ''' <summary>
    ''' Adds clientVersion after clientInfo; all three init overloads return Task(Of Boolean) and
    ''' share the default wait of 100 and no progress.
    ''' </summary>
    Function SendInitRequestAndWaitForAnswerAsync(clientInfo As String,
                                                  clientVersion As String,
                                                  token As System.Threading.CancellationToken,
                                                  Optional waitingTimeInSeconds As Integer = 100,
                                                  Optional progress As IProgress(Of ProgressArgs) = Nothing) As Threading.Tasks.Task(Of Boolean)

    ''' <summary>
    ''' waitingInterval defaults to 10, as in CheckLoginDataAndWaitForAnswer.
    ''' </summary>
    Function SendSaveRequestAndWaitForAnswer(messageType As clsCacheBase.WebsocketMessageType,
                                             data As String,
                                             token As CancellationToken,
                                             Optional waitingInterval As Integer = 10,
                                             Optional progress As IProgress(Of String) = Nothing,
                                             Optional valueIdentifier As String = "value") As Boolean

    ''' <summary>
    ''' Credentials arrive as plain Strings, with no SecureString form as IHostLogin has, and the
    ''' Boolean result is returned directly instead of as a Task.
    ''' </summary>
    Function CheckLoginDataAndWaitForAnswer(username As String,
                                            password As String,
                                            token As CancellationToken,
                                            Optional waitingInterval As Integer = 10) As Boolean

    ''' <summary>
    ''' Image and DK requests default to a longer wait of 120.
    ''' </summary>
    Function RequestImageBinariesAndWaitForAnswer(images As List(Of clsBilder),
                                                  token As CancellationToken,
                                                  Optional waitingInterval As Integer = 120,
                                                  Optional progress As IProgress(Of String) = Nothing) As Boolean

    ''' <summary>
    ''' Unlike the image request, this one takes no list, only the token and the wait settings;
    ''' progress reports String messages, as in the other synchronous waits.
    ''' </summary>
    Function RequestDKsAndWaitForAnswer(token As CancellationToken,
                                        Optional waitingInterval As Integer = 120,
                                        Optional progress As IProgress(Of String) = Nothing) As Boolean

    ''' <summary>
    ''' The generic overload takes a typed value; the other takes a ready string.
    ''' </summary>
    Sub AnswerHostRequest(Of TValue)(requestId As String, value As TValue)
    ''' <summary>
    ''' When a String argument is passed, this non-generic overload is chosen, because Visual Basic
    ''' prefers it over the generic one with TValue inferred as String.
    ''' </summary>
    Sub AnswerHostRequest(requestId As String, answerValue As String)

    ''' <summary>
    ''' Four forms: DK by sName or by clsDataKonfig, value as Double or String; timestamp defaults
    ''' to empty.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfigSname As String, value As Double, Optional timestamp As String = "")
    ''' <summary>
    ''' String value form; a numeric argument selects the Double overload instead, so the declared
    ''' type of value decides which form runs.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfigSname As String, value As String, Optional timestamp As String = "")
    ''' <summary>
    ''' Takes the clsDataKonfig object itself instead of its sName, with a Double value.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As Double, Optional timestamp As String = "")
    ''' <summary>
    ''' Object with a String value; timestamp defaults to an empty String in all four forms.
    ''' </summary>
    Sub PostDKToWebsocket(datakonfig As clsDataKonfig, value As String, Optional timestamp As String = "")

    ''' <summary>
    ''' waitingInterval is a Double here, unlike the Integer intervals elsewhere, and defaults to
    ''' 60.
    ''' </summary>
    Function RequestDiagramDataAndWaitForResult(seriesDK As String,
                                                 usedVonDate As DateTime,
                                                 usedBisDate As DateTime,
                                                token As CancellationToken,
                                                 Optional waitingInterval As Double = 60) As List(Of clsValueDate)

    ''' <summary>
    ''' Sends without waiting; SendReloadHostRequestAndWaitUntilFinished waits, with a default
    ''' interval of 30.
    ''' </summary>
    Sub SendReloadHostRequest()

    ''' <summary>
    ''' Waiting counterpart of SendReloadHostRequest; it returns a Boolean, reports progress as
    ''' String, and the token lets the caller cancel the wait.
    ''' </summary>
    Function SendReloadHostRequestAndWaitUntilFinished(token As CancellationToken,
                                                       Optional waitingInterval As Integer = 30,
                                                       Optional progress As IProgress(Of String) = Nothing) As Boolean

End Interface
