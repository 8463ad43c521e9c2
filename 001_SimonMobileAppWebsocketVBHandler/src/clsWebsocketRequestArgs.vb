Imports WebSockets
Imports WebSockets.Common

''' <summary>
''' Wraps one incoming request. Every part is fixed at construction except AnswerItem, which can be
''' set later.
''' </summary>
Public Class clsWebsocketRequestArgs
    ''' <summary>
    ''' gets the cache element for this requests
    ''' </summary>
    Public ReadOnly Property Cache As SiMon_Classes.clsCacheBase

    ''' <summary>
    ''' gets the socket
    ''' </summary>
    Public ReadOnly Property Socket As IWebsocket

    ''' <summary>
    ''' gets the original text of the request
    ''' </summary>
    Public ReadOnly Property OriginalRequestText As String

    ''' <summary>
    ''' gets the dataItem itself
    ''' </summary>
    Public ReadOnly Property DataItem As Newtonsoft.Json.Linq.JObject

    ''' <summary>
    ''' gets the method for this request
    ''' </summary>
    Public ReadOnly Property Method As Newtonsoft.Json.Linq.JToken

    ''' <summary>
    ''' gets the callback id; Use ToString() to change to string
    ''' </summary>
    Public ReadOnly Property CallBackID As Newtonsoft.Json.Linq.JToken

    ''' <summary>
    ''' gets or sets the answer for this request
    ''' </summary>
    ''' <returns></returns>
    Property AnswerItem As Newtonsoft.Json.Linq.JObject


    ''' <summary>
    ''' creates a new object
    ''' </summary>
    ''' <param name="cache"></param>
    ''' <param name="socket"></param>
    ''' <param name="dataItem"></param>
    ''' <param name="originalRequestText"></param>
    ''' <param name="method"></param>
    ''' <param name="callBackID"></param>
    ''' <param name="answerItem"></param>
    Sub New(cache As SiMon_Classes.clsCacheBase, socket As IWebsocket, dataItem As Newtonsoft.Json.Linq.JObject, originalRequestText As String, method As Newtonsoft.Json.Linq.JToken, callBackID As Newtonsoft.Json.Linq.JToken, answerItem As Newtonsoft.Json.Linq.JObject)
        Me.Cache = cache
        Me.Socket = socket
        Me.OriginalRequestText = originalRequestText
        Me.DataItem = dataItem
        Me.Method = method
        ' Kept as a JToken; e.g. a numeric c_id of 5 gives "5" through ToString.
        Me.CallBackID = callBackID
        Me.AnswerItem = answerItem
    End Sub

    ''' <summary>
    ''' generates the requestargs for a request
    ''' </summary>
    ''' <param name="cache"></param>
    ''' <param name="socket"></param>
    ''' <param name="dataItem"></param>
    ''' <param name="originalRequestText"></param>
    ''' <returns></returns>
    Public Shared Function GenerateRequestArgs(cache As SiMon_Classes.clsCacheBase,
                                               socket As IWebsocket,
                                               dataItem As Newtonsoft.Json.Linq.JObject,
                                               Optional originalRequestText As String = "",
                                               Optional answerItem As Newtonsoft.Json.Linq.JObject = Nothing) As clsWebsocketRequestArgs

        ' With a Nothing dataItem both tokens are Nothing instead of throwing. Keys must match
        ' exactly, including case, and a missing key also gives Nothing.
        Dim callbackId As Newtonsoft.Json.Linq.JToken = dataItem?.GetValue("c_id")
        Dim tmethod As Newtonsoft.Json.Linq.JToken = dataItem?.GetValue("m")

        ' The constructor takes originalRequestText before the method and callback tokens, which
        ' is not the order of this method's parameters.
        Dim reqeustArgs As New clsWebsocketRequestArgs(cache, socket, dataItem, originalRequestText, tmethod, callbackId, answerItem)
        Return reqeustArgs
    End Function
End Class
