' Answers the initial websocket requests of viewer and configuration clients. Each handler loads
' data fresh from the _DB repositories, plus a snapshot of the in-memory DKs values, serializes
' every part and adds it to messageArgs.MyAnswer under fixed keys, with "m" echoing the request
' method. Methods ending in Comp pass each serialized string through modWebsocket.CompressString,
' while their plain counterparts send it uncompressed. The version dispatchers read an optional
' "version" from MyData, pick a variant and report the chosen version back. The reconnect handlers
' resend only images and data points.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports Newtonsoft.Json.Linq
Imports SIMON
Imports SiMon_Classes

Partial Public MustInherit Class WebsocketMessageHandler
	Implements IWebsocketEventHandler

#Region "Initial Requests"
	''' <summary>
	''' Sends the data point configuration together with the S7 settings, both compressed. The S7
	''' settings are loaded from the database on every call.
	''' </summary>
	Private Sub S7ServiceInitialRequest(messageArgs As WebsocketMessageArgs)
		Dim s7 = _DB.S7.LoadS7()

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(Serialize(New ObservableCollection(Of clsDataKonfig)(DKs.Values))))
		messageArgs.MyAnswer.Add("s7", modWebsocket.CompressString(Serialize(s7)))
	End Sub
	Private Sub RequestViewerIniComp(messageArgs As WebsocketMessageArgs)
		Dim token As JToken = Nothing
		' When the client sends no "version", the default layout is used and the answer carries no
		' "version" key.
		Dim exists = messageArgs.MyData.TryGetValue("version", token)
		If Not exists Then
			RequestViewerIniComp_Default(messageArgs)
			Exit Sub
		End If

		' CInt converts the token, so it must hold an integer value. Values above 1 are clamped: a
		' client sending 5 gets the V1 layout and "version" = 1. A value of 0 or below goes to the
		' default layout, but that value is still echoed, e.g. "version" = 0.
		Dim version As Long = CInt(token)
		If version > 1 Then version = 1

		Select Case version
			Case 1
				RequestViewerIniComp_V1(messageArgs)
			Case Else
				RequestViewerIniComp_Default(messageArgs)
		End Select

		' Added after the variant has filled the answer, so the client learns which layout it
		' received.
		messageArgs.MyAnswer.Add("version", version)
	End Sub
	''' <summary>
	''' Builds the same keys as V1. The only difference is the second LoadBilder argument, True here
	''' and False in V1.
	''' </summary>
	Private Sub RequestViewerIniComp_Default(messageArgs As WebsocketMessageArgs)

		Dim ini = _InitInfo
		Dim schemaxaml = _DB.XAMLSchemas.LoadSchemataXAML()
		Dim benutzer = _DB.Users.LoadUser()
		Dim macros = _DB.Macros.LoadMacros(False)
		Dim macrovorlagen = _DB.Macros.LoadMacroVorlagen()
		Dim bilder = _DB.Bilder.LoadBilder(False, True)
		' Copies DKs.Values into a new collection, so the serialized data points are fixed at the
		' moment of the call.
		Dim datenpunkte = New ObservableCollection(Of clsDataKonfig)(DKs.Values)
		Dim e = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config)
		' The system entries are read through the Config connection on each request. Those listed
		' in modHostCrypt.XNSystemToDecryptBeforeSendToClient are decrypted with _InitInfo before
		' they are sent as "ini".
		Dim xnsystem = e _
			.ToDecryptedClientList(modHostCrypt.XNSystemToDecryptBeforeSendToClient, ini) 'Jedes Mal frisch von der Datenbank holen und somit Vorgabewerte anzeigen, löst Probleme bei Testsystem

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("schemaxaml", modWebsocket.CompressString(Serialize(schemaxaml)))
		messageArgs.MyAnswer.Add("benutzer", modWebsocket.CompressString(Serialize(benutzer)))
		messageArgs.MyAnswer.Add("macros", modWebsocket.CompressString(Serialize(macros)))
		messageArgs.MyAnswer.Add("macrovorlagen", modWebsocket.CompressString(Serialize(macrovorlagen)))
		messageArgs.MyAnswer.Add("bilder", modWebsocket.CompressString(Serialize(bilder)))
		messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(Serialize(datenpunkte)))
		messageArgs.MyAnswer.Add("ini", modWebsocket.CompressString(Serialize(xnsystem)))

	End Sub
	''' <summary>
	''' Version 1 layout. Images are loaded with False as the second LoadBilder argument; otherwise
	''' it matches the default variant key for key.
	''' </summary>
	Private Sub RequestViewerIniComp_V1(messageArgs As WebsocketMessageArgs)

		Dim ini = _InitInfo
		Dim schemaxaml = _DB.XAMLSchemas.LoadSchemataXAML()
		Dim benutzer = _DB.Users.LoadUser()
		Dim macros = _DB.Macros.LoadMacros(False)
		Dim macrovorlagen = _DB.Macros.LoadMacroVorlagen()
		Dim bilder = _DB.Bilder.LoadBilder(False, False) 'Bildverlinkungen nicht serialisieren, da Paket zu groß wird und es beim Client angekommen zu Problemen gibt
		Dim datenpunkte = New ObservableCollection(Of clsDataKonfig)(DKs.Values)
		Dim e = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config)
		Dim xnsystem = e _
			.ToDecryptedClientList(modHostCrypt.XNSystemToDecryptBeforeSendToClient, ini) 'Jedes Mal frisch von der Datenbank holen und somit Vorgabewerte anzeigen, löst Probleme bei Testsystem

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("schemaxaml", modWebsocket.CompressString(Serialize(schemaxaml)))
		messageArgs.MyAnswer.Add("benutzer", modWebsocket.CompressString(Serialize(benutzer)))
		messageArgs.MyAnswer.Add("macros", modWebsocket.CompressString(Serialize(macros)))
		messageArgs.MyAnswer.Add("macrovorlagen", modWebsocket.CompressString(Serialize(macrovorlagen)))
		messageArgs.MyAnswer.Add("bilder", modWebsocket.CompressString(Serialize(bilder)))
		messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(Serialize(datenpunkte)))
		messageArgs.MyAnswer.Add("ini", modWebsocket.CompressString(Serialize(xnsystem)))

	End Sub
	''' <summary>
	''' Uncompressed form of the default variant. It sends the same keys, each as a plain serialized
	''' string, for clients that do not decompress.
	''' </summary>
	Private Sub RequestViewerIni(messageArgs As WebsocketMessageArgs)

		Dim ini = _InitInfo
		Dim schemaxaml = _DB.XAMLSchemas.LoadSchemataXAML()
		Dim benutzer = _DB.Users.LoadUser()
		Dim macros = _DB.Macros.LoadMacros(False)
		Dim macrovorlagen = _DB.Macros.LoadMacroVorlagen()
		Dim bilder = _DB.Bilder.LoadBilder(False, True) 'Bildverlinkungen nicht serialisieren, da Paket zu groß wird und es beim Client angekommen zu Problemen gibt
		Dim datenpunkte = New ObservableCollection(Of clsDataKonfig)(DKs.Values)
		Dim e = _DB.XNSystem.LoadXNSystem(DBConnectionType.Config)
		Dim xnsystem = e.ToDecryptedClientList(modHostCrypt.XNSystemToDecryptBeforeSendToClient, ini) 'Jedes Mal frisch von der Datenbank holen und somit Vorgabewerte anzeigen, löst Probleme bei Testsystem

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("schemaxaml", Serialize(schemaxaml))
		messageArgs.MyAnswer.Add("benutzer", Serialize(benutzer))
		messageArgs.MyAnswer.Add("macros", Serialize(macros))
		messageArgs.MyAnswer.Add("macrovorlagen", Serialize(macrovorlagen))
		messageArgs.MyAnswer.Add("bilder", Serialize(bilder))
		messageArgs.MyAnswer.Add("datenpunkte", Serialize(datenpunkte))
		messageArgs.MyAnswer.Add("ini", Serialize(xnsystem))

	End Sub
	''' <summary>
	''' Reconnect reply carrying only "bilder" and "datenpunkte", compressed. Schemas, users, macros
	''' and system entries are not resent.
	''' </summary>
	Private Sub RequestReconnectViewerIniComp(messageArgs As WebsocketMessageArgs)
		Dim bilder = _DB.Bilder.LoadBilder(False, True)
		Dim datenpunkte = New ObservableCollection(Of clsDataKonfig)(DKs.Values)

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("bilder", modWebsocket.CompressString(Serialize(bilder)))
		messageArgs.MyAnswer.Add("datenpunkte", modWebsocket.CompressString(Serialize(datenpunkte)))
	End Sub
	''' <summary>
	''' Uncompressed counterpart of RequestReconnectViewerIniComp, with the same two keys.
	''' </summary>
	Private Sub RequestReconnectViewerIni(messageArgs As WebsocketMessageArgs)
		Dim bilder = _DB.Bilder.LoadBilder(False, True)
		Dim datenpunkte = New ObservableCollection(Of clsDataKonfig)(DKs.Values)

		messageArgs.MyAnswer.Add("m", messageArgs.MyMethod)
		messageArgs.MyAnswer.Add("bilder", Serialize(bilder))
		messageArgs.MyAnswer.Add("datenpunkte", Serialize(datenpunkte))
	End Sub
	''' <summary>
	''' Uses the same version dispatch as RequestViewerIniComp for the configuration client: a
	''' missing version selects the default. Versions above 1 are clamped to 1, and only version 1
	''' selects the V1 variant.
	''' </summary>
	Private Sub RequestInitConfigComp(messageArgs As WebsocketMessageArgs)
		Dim token As JToken = Nothing
		Dim exists = messageArgs.MyData.TryGetValue("version", token)
		If Not exists Then
			RequestInitConfigComp_Default(messageArgs)
			Exit Sub
		End If

		Dim version As Long = CInt(token)
		If version > 1 Then version = 1

		Select Case version
			Case 1
				RequestInitConfigComp_V1(messageArgs)
			Case Else
				RequestInitConfigComp_Default(messageArgs)
		End Select

		' Echoes the clamped version, as on the viewer path; a request without a version gets no
		' "version" key.
		messageArgs.MyAnswer.Add("version", version)
	End Sub
#End Region


End Class
