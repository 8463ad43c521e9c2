Imports System.Data.OleDb
Imports System.Net.Sockets
Imports System.Reflection.Metadata.Ecma335
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports SiMon_Classes
Imports WebSockets.Common
Imports WebSockets.Server

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler

    'Start Systemvariablen 

    ''' <summary>
    ''' AnswerSocket is ByRef, so a handler may replace the socket the requester sees.
    ''' </summary>
    Public Delegate Sub ExportRequestedByNameEventHandler(myExport As String, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
    Public Delegate Sub ExportRequestedEventHandler(myExport As clsExport, ByRef AnswerSocket As SimonWebSocketService, CallbackID As String)
    Public Delegate Sub WriteDKValueAction(ByRef input As Object)

    Public Sub SetXNSystemVariables() Implements IDBHandlerXNSystem.SetXNSystemVariables

        ' One Try covers every read. If one read throws, all the reads after it are skipped and
        ' only logged, so those settings are never loaded in this call. Keep settings that others
        ' depend on near the top.
        Try
            ' Every setting is read as text from the primary Jet connection. The second argument
            ' is the default value. On/off flags use "0" or "1", and numbers are kept as strings,
            ' so callers convert them themselves.
            ReadTableXNSystemVarTXT("tdb", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("iname", "SiMon", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("tudp", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("sms_user", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("sms_custid", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("sms_pwd", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("wetter_istaktiv", "0", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("wetter_interval", "3600", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("wetter_longitude", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("wetter_latitude", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("cancmiread_aktiv", "0", ConnType:=DBConnectionType.Config)
            ' The read and write interfaces both default to port 5441. Change both if one of them
            ' must move.
            ReadTableXNSystemVarTXT("cancmiread_port", "5441", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("cancmiwrite_aktiv", "0", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("cancmiwrite_port", "5441", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("fehlerprotokoll", "0", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("udplisten", "0.0.0.0", ConnType:=DBConnectionType.Config)
            ' Together with routerport 443 and router_connection_is_secure "1", this default means
            ' the router is used over a secure connection on 443 unless the table says otherwise.
            ReadTableXNSystemVarTXT("targetrouter", "hub.example", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("routerport", "443", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("router_connection_is_secure", "1", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("router_istaktiv", "1", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("DBCleaner_istaktiv", "0", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_host", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_user", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_pass", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_port", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_box", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("email_ssl", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("router_allowednetworks", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("redundanz_ip", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("macrocode", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("CPUUsageInterval", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("LastDataBaseUpdate", "", ConnType:=DBConnectionType.Config)
            ' The default "*" is kept as text here; how it is matched is left to the code that
            ' reads the setting.
            ReadTableXNSystemVarTXT("AllowedCrossNetworks", "*", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("dbstack_GroupData", "0", ConnType:=DBConnectionType.Config)
            ' Delay in milliseconds: "1000" is one second, and the consume loop default "10" is 10
            ' ms.
            ReadTableXNSystemVarTXT("dbstack_WaitingForCancelDelayMS", "1000", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("dbstack_ConsumeLoopDelayMS", "10", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("dbstack_UseExecuteBlocks", "0", ConnType:=DBConnectionType.Config)

            'User / User Authentication
            '#####################################################################################################################
            '--------------------------------------------------------------------------------------------------------------------
            ReadTableXNSystemVarTXT("userauthtype", "1", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("ldaphost", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("ldapport", "", ConnType:=DBConnectionType.Config)

            'AZURE AD / EntraClient
            'https://learn.microsoft.com/de-de/entra/msal/dotnet/initialization/initialization-client-applications
            ReadTableXNSystemVarTXT("azure_ad_configjson", "", ConnType:=DBConnectionType.Config)
            ReadTableXNSystemVarTXT("azure_ad_scopes", "", ConnType:=DBConnectionType.Config)

        Catch ex As Exception
            ' The error is only logged and not rethrown, so the caller cannot tell that loading
            ' stopped part way.
            LogError(ex, True, False)

        End Try
    End Sub
    'Systemparameter

    'Ende Systemvariablen

    'start InterfaceDBhandler
#Region "Senden von Daten"

    ''' <summary>
    ''' Führt ein komplettes Update aller Datakonfwerte auf allen verbundenen Clienten durch.
    ''' </summary>
    Public Sub PushAllDKToClients()
        ' WebsocketSender must be assigned before any send method here runs. If it is still
        ' Nothing, every method in this region throws a NullReferenceException.
        WebsocketSender.PushAllDKToClients()
    End Sub

    ''' <summary>
    ''' Führt ein Update eines bestimmten Datakonfigs auf allen verbundenen Clienten durch
    ''' </summary>
    ''' <param name="input">Das zu aktualisierende DK</param>
    Public Sub PushSingleDKToClients(input As clsDataKonfig)
        WebsocketSender.PushSingleDKToClients(input)
    End Sub

    ''' <summary>
    ''' Führt ein Update einiger Datakonfigs auf allen verbundenen Clienten durch
    ''' </summary>
    ''' <param name="input">Liste aller zu aktualisierenden DK</param>
    Public Sub PushSomeDKToClients(input As List(Of clsDataKonfig))
        WebsocketSender.PushSomeDKToClients(input)
    End Sub

    ''' <summary>
    ''' Provides a keyword which will be present in all datasets 'refID' or 'refFeld1' Sends the complete Datasets to all CU Clients
    ''' </summary>
    ''' <param name="_feld1">can be either the refID or refFeld1</param>
    ''' <param name="_refDK">Is used to send a complete DK instance (not the updated one from database) to the users which is a little bit faster as the historyDK is mostly already in RAM and should be faster than reading from DB which is completely on the hard drive / SSD if configured like this <br/>But also the value of the given echoID of the CU client must not be present on the given refDK and will be lost on not updated CU clients</param>
    ''' <param name="wasReceived">Set to true if the update was received from a CU, not a host. prevents mirrored sending back to originating device</param>
    ''' <param name="websocketsToIgnore">Only needed by the websocket receiving method </param>
    Public Sub SendDK2Websocket(_feld1 As String, _feld2 As String, _feld3 As String, Optional ByRef _refDK As clsDataKonfig = Nothing, Optional wasReceived As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)

        ' _refDK is passed ByRef and handed straight on, so the sender gets the caller's instance
        ' itself. Changes made to it during the send are seen by the caller.
        WebsocketSender.SendDKToWebsocket(_feld1, _feld2, _feld3, _refDK, wasReceived, websocketsToIgnore)
    End Sub

    Private Sub SendDK2WebsocketAsync(_feld1 As String, _feld2 As String, _feld3 As String, Optional _refDK As clsDataKonfig = Nothing, Optional wasReceived As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing)
        WebsocketSender.SendDKToWebsocket(_feld1, _feld2, _feld3, _refDK, wasReceived, websocketsToIgnore)
    End Sub

    Public Sub SendMessageToRouter(input As Newtonsoft.Json.Linq.JObject, Optional isCrossNetworkMessage As Boolean = False)
        WebsocketSender.SendMessageToRouter(input, isCrossNetworkMessage)
    End Sub

    Public Sub SendToRedundanzHosts(stringToSend As Newtonsoft.Json.Linq.JObject)
        ' Redundant hosts are reached through the same router send as SendMessageToRouter, always
        ' with isCrossNetworkMessage set to False.
        WebsocketSender.SendMessageToRouter(stringToSend, False)
    End Sub

    ''' <summary>
    ''' Generische Methode zum Senden über das Websocket an alle verbundenen Clienten
    ''' </summary>
    ''' <param name="_meth">Passende Websocketmethode welche der API bekannt ist</param>
    ''' <param name="_value">Der zu sendende Wert</param>
    ''' <param name="_valuename">Optionale Aufbereitung des zu sendenden Wert für die API</param>
    ''' <param name="_callbackid">Nur nötig wenn relevant</param>
    Public Sub SendWebsocketToAll(_meth As String, _value As String, Optional _valuename As String = "d", Optional _callbackid As String = "")
        ' The default callback id here is the empty string. SendWebsocketToSingle uses "0", so a
        ' client that checks for one of these will not match messages sent with the other default.
        WebsocketSender.SendMessageToAllClients(_meth, _value, _valuename, _callbackid, False)
    End Sub

    ''' <summary>
    ''' Generische Methode zum Senden über das Websocket an einen Client
    ''' </summary>
    ''' <param name="_meth">Passende Websocketmethode welche der API bekannt ist</param>
    ''' <param name="_value">Der zu sendende Wert</param>
    ''' <param name="_socket">Socket des anzuschreibenden Client</param>
    ''' <param name="_valuename">Optionale Aufbereitung des zu sendenden Wert für die API</param>
    ''' <param name="_callbackid">Nur nötig wenn relevant um zuordnung seitens des Clients sicherzustellen</param>
    Public Sub SendWebsocketToSingle(_meth As String, _value As String, ByRef _socket As WebSocketBase, Optional _valuename As String = "d", Optional _callbackid As String = "0")
        ' The socket is passed first here, unlike the order of this method's own parameters.
        WebsocketSender.SendMessageToSingleClient(_socket, _meth, _value, _valuename, _callbackid)
    End Sub

#End Region


End Class
