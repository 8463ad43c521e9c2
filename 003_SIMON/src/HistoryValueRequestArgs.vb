' Carries one history-value request: the data configuration, the date range, the answer packet and
' the object the answer goes to. The two constructors differ only in the receiver type, and each
' sets WasRouter to match it. Values is the only writable member and is left empty at
' construction.
Imports Newtonsoft.Json.Linq
Imports Simon_MobileAppWebsocketVBHandler
Imports SiMon_Classes
Imports WebSockets.Common

Public Class HistoryValueRequestArgs
    Public Sub New(_dk As clsDataKonfig,
                   _vonDatum As Date,
                   _bisDatum As Date,
                   _answerPacket As JObject,
                   _answerReceiverObject As clsWSClientHostRouter)

        DK = _dk
        VonDatum = _vonDatum
        BisDatum = _bisDatum
        WasRouter = True
        AnswerPacket = _answerPacket
        AnswerReceiverObject = _answerReceiverObject
    End Sub

    Public Sub New(_dk As clsDataKonfig,
                   _vonDatum As Date,
                   _bisDatum As Date,
                   _answerPacket As JObject,
                   _answerReceiverObject As WebSocketBase)

        DK = _dk
        VonDatum = _vonDatum
        BisDatum = _bisDatum
        WasRouter = False
        AnswerPacket = _answerPacket
        AnswerReceiverObject = _answerReceiverObject
    End Sub
    Public ReadOnly DK As clsDataKonfig
    Public ReadOnly VonDatum As Date
    Public ReadOnly BisDatum As Date
    Public ReadOnly WasRouter As Boolean
    Public ReadOnly AnswerPacket As JObject
    ''' <summary>
    ''' Typed Object because it holds either a clsWSClientHostRouter or a WebSocketBase; check
    ''' WasRouter before casting it.
    ''' </summary>
    Public ReadOnly AnswerReceiverObject As Object
    Public Values As String

End Class
