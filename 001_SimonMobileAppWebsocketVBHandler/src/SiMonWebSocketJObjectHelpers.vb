Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' Builds the JObject of a message for a SiMon websocket: "m" (method), "c_id" (callback id), the
''' value under its name, "clientID" (the connection the message is meant for) and the additional
''' parameters as keys of their own.
''' </summary>
Public Module SiMonWebSocketJObjectHelpers

    ''' <summary>
    ''' targetId empty: the service id of wsBase's active client is used. isDkPost: the value
    ''' ("name|value[|time]") goes under "d", where the DK handlers read it. checkSwapper: the
    ''' decimal point of the value field becomes the websocket culture's separator.
    ''' </summary>
    Public Function GenerateJObjectForSiMonWebsocket(targetId As String,
                                                     method As String,
                                                     Optional value As String = "",
                                                     Optional callbackId As String = "",
                                                     Optional nameForValue As String = "d",
                                                     Optional additionalParameters As Dictionary(Of String, String) = Nothing,
                                                     Optional wsBase As clsWSBase = Nothing,
                                                     Optional checkSwapper As Boolean = False,
                                                     Optional isDkPost As Boolean = False) As JObject
        If isDkPost OrElse String.IsNullOrEmpty(nameForValue) Then nameForValue = ID_DATA
        If checkSwapper Then value = SwapDecimalSeparator(value)

        Dim result As New JObject From {
            {ID_METHOD, method},
            {ID_CALLBACKID, If(callbackId, "")},
            {nameForValue, If(value, "")}
        }
        If additionalParameters IsNot Nothing Then
            For Each parameter In additionalParameters
                result(parameter.Key) = parameter.Value
            Next
        End If
        Return AddOrSwapJObjectInfoForSiMonWebsocket(result, targetId, wsBase)
    End Function

    ''' <summary>
    ''' Returns a copy of data addressed to targetId (or, when it is empty, to wsBase's active
    ''' client), so one prepared message can go to several connections.
    ''' </summary>
    Public Function AddOrSwapJObjectInfoForSiMonWebsocket(data As JObject, targetId As String, Optional wsBase As clsWSBase = Nothing) As JObject
        Dim result As JObject = CType(data.DeepClone(), JObject)
        If String.IsNullOrEmpty(targetId) AndAlso wsBase?.activeClient IsNot Nothing Then targetId = wsBase.activeClient.WebSocketServiceID
        result(ID_CLIENTID) = If(targetId, "")
        Return result
    End Function

    Public Function FromBase64(value As String) As String
        Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
    End Function

    Private Function SwapDecimalSeparator(value As String) As String
        Dim parts As String() = If(value, "").Split("|"c)
        If parts.Length < 2 Then Return value
        parts(1) = parts(1).Replace(".", _WebsocketCulture.NumberFormat.NumberDecimalSeparator)
        Return String.Join("|", parts)
    End Function

End Module
