' Loads saved configuration lists back into a shared clsCacheBase. Each import type is registered
' in ImportData with a default file name, a reader and a merge method. The reader deserializes an
' XML List(Of T) from a file or an embedded resource, optionally decrypting it first. The merge
' method, an AddToCache-style overload, folds the items into the matching cache collection.
' StartImportFromFile runs every registered container against one directory, while ImportSingle
' and the ImportX wrappers run one container in file or resource mode. Merging follows three
' patterns: update-by-key-else-add, plain append for history, and clear-and-replace through
' ClearAndAddToCache.
Imports System.Collections.ObjectModel
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Xml.Serialization
Imports CryptoLib

''' <summary>
''' Subclasses can change a merge rule by overriding an AddToCache overload, or re-register
''' containers by overriding BuildImportContainerCollection; the two readers,
''' ConvertAndDecryptForImport and TrySync are overridable as well.
''' </summary>
Public Class CacheImporter

	''' <summary>
	''' Target of every merge; all AddToCache, AddReadDataToCache and AddWriteDataToCache overloads
	''' write into its collections or into NewDKCacheDictionary.
	''' </summary>
	Protected ReadOnly _Cache As clsCacheBase
	''' <summary>
	''' Default decrypter, used only by StartImportFromFile when no password is passed; ImportSingle
	''' and ImportSingleReturnItems take their decrypter from the clsImportSettings they receive
	''' instead.
	''' </summary>
	Protected ReadOnly _AES As CryptWithSalt
	''' <summary>
	''' Combined with a caller-supplied password to build a replacement decrypter in
	''' StartImportFromFile.
	''' </summary>
	Protected ReadOnly _Salt As Security.SecureString
	''' <summary>
	''' Lower bound for imported DataKonfig last-update times, applied in the clsDataKonfig overload
	''' of AddToCache.
	''' </summary>
	Protected Shared ReadOnly Property MinimumImportDate As DateTime = New DateTime(1999, 1, 1, 1, 0, 0)
	''' <summary>
	''' Registry keyed by import type that every import entry point looks up; an unregistered key
	''' makes ImportSingle return False and ImportSingleReturnItems return an empty sequence.
	''' </summary>
	Friend ReadOnly Property ImportData As New Dictionary(Of SimonImportType, CacheImportContainer)

	''' <summary>
	''' Stores the shared cache and crypto pieces, then fills the registry so the instance can
	''' import right after construction.
	''' </summary>
	Public Sub New(cache As clsCacheBase, aes As CryptWithSalt, salt As Security.SecureString)

		_Cache = cache
		_AES = aes
		_Salt = salt

		' BuildImportContainerCollection is overridable and called from this constructor, so an
		' override runs before a derived class's field initializers and constructor body and must
		' not depend on state they set.
		BuildImportContainerCollection()
	End Sub

	''' <summary>
	''' Fills ImportData with one container per import type. Each AddressOf AddToCache resolves to
	''' the overload whose parameter is IEnumerable of the registered type, so a new import type
	''' needs both a registration here and a matching overload further down.
	''' </summary>
	Protected Overridable Sub BuildImportContainerCollection()
		Dim cache = ImportData
		' Clearing first lets an override call this base method and then add or replace entries
		' without leftovers from an earlier build.
		cache.Clear()

		' The file name is combined as-is with the import directory in file mode; resource mode
		' ignores it and uses clsImportSettings.ResourceName instead.
		cache.Add(Of clsXNSystem)(SimonImportType.XNSystem, "System.txt",
														AddressOf AddToCache,
														AddressOf ImportFromFile(Of clsXNSystem),
														AddressOf ImportFromResource(Of clsXNSystem))
		cache.Add(Of clsXNSystemHistory)(SimonImportType.XNSystemHistory, "SystemHistory.txt",
																		 AddressOf AddToCache,
																		 AddressOf ImportFromFile(Of clsXNSystemHistory),
																		 AddressOf ImportFromResource(Of clsXNSystemHistory))

		cache.Add(Of clsDataKonfig)(SimonImportType.DataKonfigs, "DataKonfigs.txt",
															AddressOf AddToCache,
															AddressOf ImportFromFile(Of clsDataKonfig),
															AddressOf ImportFromResource(Of clsDataKonfig))

		cache.Add(Of clsSchemaXAML)(SimonImportType.Schemas, "Schemas.txt",
																			 AddressOf AddToCache,
																			 AddressOf ImportFromFile(Of clsSchemaXAML),
																			 AddressOf ImportFromResource(Of clsSchemaXAML))

		cache.Add(Of clsUser)(SimonImportType.Users, "Benutzer.txt",
															AddressOf AddToCache,
															AddressOf ImportFromFile(Of clsUser),
															AddressOf ImportFromResource(Of clsUser))

		cache.Add(Of clsRegel)(SimonImportType.Regeln, "Regeln.txt",
															AddressOf AddToCache,
															AddressOf ImportFromFile(Of clsRegel),
															AddressOf ImportFromResource(Of clsRegel))

		cache.Add(Of clsFormel)(SimonImportType.Formeln, "Formeln.txt",
															AddressOf AddToCache,
															AddressOf ImportFromFile(Of clsFormel),
															AddressOf ImportFromResource(Of clsFormel))

		cache.Add(Of clsMeldung)(SimonImportType.Meldungen, "Meldungen.txt",
																		AddressOf AddToCache,
																		AddressOf ImportFromFile(Of clsMeldung),
																		AddressOf ImportFromResource(Of clsMeldung))

		cache.Add(Of clsFilterIN)(SimonImportType.FilterIN, "FilterIN.txt",
																		AddressOf AddToCache,
																		AddressOf ImportFromFile(Of clsFilterIN),
																		AddressOf ImportFromResource(Of clsFilterIN))
		cache.Add(Of clsBilder)(SimonImportType.Bilder, "Bilder.txt",
																	AddressOf AddToCache,
																	AddressOf ImportFromFile(Of clsBilder),
																	AddressOf ImportFromResource(Of clsBilder))

		cache.Add(Of clsMacro)(SimonImportType.Macros, "Macros.txt",
																	AddressOf AddToCache,
																	AddressOf ImportFromFile(Of clsMacro),
																	AddressOf ImportFromResource(Of clsMacro))

		cache.Add(Of clsMacroVorlage)(SimonImportType.MacroVorlagen, "MacrosVorlagen.txt",
																	AddressOf AddToCache,
																	AddressOf ImportFromFile(Of clsMacroVorlage),
																	AddressOf ImportFromResource(Of clsMacroVorlage))

		cache.Add(Of clsBasicUDP)(SimonImportType.BasicUDP, "BasicUDP.txt",
																			AddressOf AddToCache,
																			AddressOf ImportFromFile(Of clsBasicUDP),
																			AddressOf ImportFromResource(Of clsBasicUDP))

		cache.Add(Of clsExport)(SimonImportType.Exports, "Exports.txt",
																			 AddressOf AddToCache,
																			 AddressOf ImportFromFile(Of clsExport),
																			 AddressOf ImportFromResource(Of clsExport))

		cache.Add(Of clsMail)(SimonImportType.MailClients, "Mailing.txt",
																	  AddressOf AddToCache,
																	  AddressOf ImportFromFile(Of clsMail),
																	  AddressOf ImportFromResource(Of clsMail))

		cache.Add(Of clsApiKey)(SimonImportType.ApiKeys, "ApiKeys.txt",
																	  AddressOf AddToCache,
																	  AddressOf ImportFromFile(Of clsApiKey),
																	  AddressOf ImportFromResource(Of clsApiKey))

		cache.Add(Of clsConfigCMICGINET)(SimonImportType.CMICGINET, "ConfigCMICGINET.txt",
			AddressOf AddToCache, AddressOf ImportFromFile(Of clsConfigCMICGINET), AddressOf ImportFromResource(Of clsConfigCMICGINET))

		cache.Add(Of clsConfigKNXNet)(SimonImportType.KNXNet, "ConfigKNXNet.txt",
			AddressOf AddToCache, AddressOf ImportFromFile(Of clsConfigKNXNet), AddressOf ImportFromResource(Of clsConfigKNXNet))
		' KNXr and KNXw share clsConfigKNXData, so they are routed to AddReadDataToCache and
		' AddWriteDataToCache; one overload set cannot hold two methods with the same parameter
		' type, and the method name is what separates the two target collections.
		cache.Add(Of clsConfigKNXData)(SimonImportType.KNXr, "ConfigKNXr.txt",
			AddressOf AddReadDataToCache, AddressOf ImportFromFile(Of clsConfigKNXData), AddressOf ImportFromResource(Of clsConfigKNXData))
		cache.Add(Of clsConfigKNXData)(SimonImportType.KNXw, "ConfigKNXw.txt",
			AddressOf AddWriteDataToCache, AddressOf ImportFromFile(Of clsConfigKNXData), AddressOf ImportFromResource(Of clsConfigKNXData))

		cache.Add(Of clsConfigCMICGIDATA)(SimonImportType.UDPCGIDATA, "ConfigCMICGIDATA.txt",
																															AddressOf AddToCache,
																														  AddressOf ImportFromFile(Of clsConfigCMICGIDATA),
																														  AddressOf ImportFromResource(Of clsConfigCMICGIDATA))
		' Same read/write split as for KNX, here for clsConfigUDPCMI.
		cache.Add(Of clsConfigUDPCMI)(SimonImportType.UDPCMIRead, "ConfigUDPCMIRead.txt",
																						 AddressOf AddReadDataToCache,
																						 AddressOf ImportFromFile(Of clsConfigUDPCMI),
																						 AddressOf ImportFromResource(Of clsConfigUDPCMI))
		cache.Add(Of clsConfigUDPCMI)(SimonImportType.UDPCMIWrite, "ConfigUDPCMIWrite.txt",
																									AddressOf AddWriteDataToCache,
																									AddressOf ImportFromFile(Of clsConfigUDPCMI),
																									AddressOf ImportFromResource(Of clsConfigUDPCMI))
		cache.Add(Of clsConfigApiClass)(SimonImportType.APIClasses, "ConfigAPIClasses.txt",
																									AddressOf AddToCache,
																									AddressOf ImportFromFile(Of clsConfigApiClass),
																									AddressOf ImportFromResource(Of clsConfigApiClass))
		cache.Add(Of clsConfigApiMethod)(SimonImportType.APIMethods, "ConfigAPIMethods.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigApiMethod),
																									 AddressOf ImportFromResource(Of clsConfigApiMethod))
		cache.Add(Of clsBACnetProperty)(SimonImportType.BacNetProperty, "ConfigBACnetP.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsBACnetProperty),
																									 AddressOf ImportFromResource(Of clsBACnetProperty))
		cache.Add(Of clsBACnetServerProperty)(SimonImportType.BacNetServerProperty, "ConfigBACnetSP.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsBACnetServerProperty),
																									 AddressOf ImportFromResource(Of clsBACnetServerProperty))
		cache.Add(Of clsBACnetTransport)(SimonImportType.BacNetTransport, "ConfigBACnetT.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsBACnetTransport),
																									 AddressOf ImportFromResource(Of clsBACnetTransport))
		cache.Add(Of clsConfigBeckhoffNet)(SimonImportType.Beckhoff, "ConfigBeckhoff.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigBeckhoffNet),
																									 AddressOf ImportFromResource(Of clsConfigBeckhoffNet))
		cache.Add(Of clsConfigNModBusMaster)(SimonImportType.ModBusMaster, "ModBusMaster.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigNModBusMaster),
																									 AddressOf ImportFromResource(Of clsConfigNModBusMaster))
		cache.Add(Of clsConfigNModbusSlave)(SimonImportType.ModBusSlave, "ModBusSlave.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigNModbusSlave),
																									 AddressOf ImportFromResource(Of clsConfigNModbusSlave))
		cache.Add(Of clsConfigSNMPManager)(SimonImportType.SNMP, "ConfigSNMP.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigSNMPManager),
																									 AddressOf ImportFromResource(Of clsConfigSNMPManager))
		cache.Add(Of clsConfigOPCClient)(SimonImportType.OPCClients, "ConfigOPC.txt",
																									 AddressOf AddToCache,
																									 AddressOf ImportFromFile(Of clsConfigOPCClient),
																									 AddressOf ImportFromResource(Of clsConfigOPCClient))
		cache.Add(Of clsConfigS7Base)(SimonImportType.s7, "s7.txt",
																		AddressOf AddToCache,
																		AddressOf ImportFromFile(Of clsConfigS7Base),
																		AddressOf ImportFromResource(Of clsConfigS7Base))

		cache.Add(Of clsConfigNeuralNet)(SimonImportType.NeuralNets, "NeuralNet.txt",
																		AddressOf AddToCache,
																		AddressOf ImportFromFile(Of clsConfigNeuralNet),
																		AddressOf ImportFromResource(Of clsConfigNeuralNet))
		cache.Add(Of clsHostWebsocketConnector)(SimonImportType.HostWebsocketConnectors, "HostWebsocketConnectors.txt",
																					AddressOf AddToCache,
																					AddressOf ImportFromFile(Of clsHostWebsocketConnector),
																					AddressOf ImportFromResource(Of clsHostWebsocketConnector))
	End Sub

	''' <summary>
	''' Imports every registered type from one directory with a single settings object and reports
	''' each outcome through progress. It does not stop at the first failure, so later types are
	''' still imported. It returns False if any type whose file existed failed; moduleWithError is
	''' then the last failing type's name and is left untouched when everything succeeds.
	''' </summary>
	Public Function StartImportFromFile(directoryPath As String,
																			Optional skipEncryption As Boolean = False,
																			Optional cryptPass As String = "",
																			Optional threadContext As SynchronizationContext = Nothing,
																			Optional ByRef moduleWithError As String = "",
																			Optional progress As IProgress(Of clsDateString) = Nothing) As Boolean
		'Wenn mein Passwort falsch ist dann bring eine Fehlermeldung...
		Dim tempAes As CryptWithSalt = Nothing
		' With skipEncryption, tempAes stays Nothing, so the readers treat every file as plain
		' XML.
		If Not skipEncryption Then
			Dim tempPassword = cryptPass
			' A cryptPass of Nothing or empty reuses the instance passed to the constructor. Any
			' other value builds a new decrypter from that password and the stored _Salt, so files
			' encrypted with another password can be read.
			If String.IsNullOrEmpty(tempPassword) Then
				tempAes = _AES
			Else
				tempAes = New CryptWithSalt(SecureStrings.ConvertToSecureString(tempPassword), _Salt)
			End If
		End If

		'Forwarding all parameters, in doing so is only able to decrypt working data...
		Dim importSettings As New clsImportSettings(directoryPath, tempAes, threadContext)
		Dim hasError As Boolean = False
		Dim moduleWithErrorName As String = ""
		' Each container runs with the same directory, decrypter and thread context.
		For Each importContainerPair In ImportData
			Dim importContainer = importContainerPair.Value
			Dim importType As SimonImportType = importContainer.ImportIdentifier
			Dim fileName = importContainer.DefaultImportFileName
			' Always the registered default file name here; a custom file name is only possible
			' through ImportSingleReturnItems.
			Dim result = importContainer.ImportFromFile(importSettings, fileName)
			If result.Successful Then
				progress?.Report(New clsDateString($"Importing {importType} has finished"))
			ElseIf result.ImportFileExisted Then
				progress?.Report(New clsDateString($"Importing {importType} had following issues: {result.Message}"))
				moduleWithErrorName = importType.ToString()
				hasError = True
			End If
			' Runs on every later pass once an error occurred, but moduleWithErrorName only
			' changes on a failure, so the final value is the last failing type.
			If hasError Then
				moduleWithError = moduleWithErrorName
			End If
		Next


		Return Not hasError
	End Function

	''' <summary>
	''' Reads fileName under importSettings.Path and deserializes it as an XML List(Of T), returning
	''' the items with an ImportResult. A missing file returns both flags False, while every other
	''' failure path sets the second flag True and carries a message; that is what lets
	''' StartImportFromFile tell a skipped type from a broken one.
	''' </summary>
	Protected Overridable Function ImportFromFile(Of T)(importSettings As clsImportSettings, fileName As String) As (Result As IEnumerable(Of T), Feedback As ImportResult)
		Dim reader As TextReader = Nothing
		Try
			Dim filePath = importSettings.Path
			Dim crypt = importSettings.Encrypter

			Dim file2Convert = IO.Path.Combine(filePath, fileName)
			If Not IO.File.Exists(file2Convert) Then Return (Enumerable.Empty(Of T), New ImportResult(False, False, ""))

			' Opened outside a Using because ownership moves: either this reader becomes the one
			' closed in Finally, or its text is copied into a new reader and it is disposed right
			' away.
			Dim fileReader = New StreamReader(file2Convert)

			If crypt Is Nothing Then
				reader = fileReader
			Else
				' The whole file is read and decrypted into memory, so the file handle can be
				' released before parsing starts.
				reader = ConvertAndDecryptForImport(fileReader, crypt)
				fileReader.Dispose()
			End If

			' The content must be a serialized List(Of T), with the root element XmlSerializer
			' produces for that list type, not a single T.
			Dim serializer = New XmlSerializer(GetType(List(Of T)))
			Dim listOfItems As List(Of T) = serializer.Deserialize(reader)
			If listOfItems Is Nothing Then Return (Enumerable.Empty(Of T), New ImportResult(False, True, "Xml could not be deserialized correctly"))

			Return (listOfItems, New ImportResult(True, True, ""))
		Catch ex As Exception
			' Any exception, including XML parse errors, is logged and turned into a failed result
			' instead of propagating to the container.
			LogError(ex, True)
			Return (Enumerable.Empty(Of T), New ImportResult(False, True, ex.Message))
		Finally
			' Runs on every exit path, including the early Return for a missing file, where reader
			' is still Nothing.
			If reader Is Nothing Then
			Else
				reader.Close()
			End If
			reader?.Dispose()
		End Try
	End Function
	''' <summary>
	''' Same contract as ImportFromFile, but reads an embedded manifest resource from
	''' importSettings.ResourceAssembly. Unlike the file case, a missing assembly or resource name
	''' is reported with the second flag True and a message, so it counts as an existing but failed
	''' import.
	''' </summary>
	Protected Overridable Function ImportFromResource(Of T)(importSettings As clsImportSettings, resourceName As String) As (Result As IEnumerable(Of T), Feedback As ImportResult)
		Dim reader As TextReader = Nothing
		Try

			Dim crypter = importSettings.Encrypter
			Dim executingAssembly As Assembly = importSettings.ResourceAssembly
			If executingAssembly Is Nothing Then Return (Enumerable.Empty(Of T), New ImportResult(False, True, "Resource assembly was nothing"))

			Dim resources = executingAssembly.GetManifestResourceNames
			' Contains is an exact, case-sensitive match on the full manifest name; the message
			' includes how many names the assembly does hold, to help diagnose a wrong name.
			If Not resources.Contains(resourceName) Then Return (Enumerable.Empty(Of T), New ImportResult(False, True, $"Resource {resourceName} was not found in assembly. Found Resource names count: {resources.Length}"))

			' The Using blocks dispose the stream and its reader even though the Return sits
			' inside them; when decrypting, reader is a separate in-memory reader closed in
			' Finally.
			Using stream = executingAssembly.GetManifestResourceStream(resourceName)
				Using streamReader = New StreamReader(stream)

					If crypter Is Nothing Then
						reader = streamReader
					Else
						reader = ConvertAndDecryptForImport(streamReader, crypter)
					End If

					Dim serializer = New XmlSerializer(GetType(List(Of T)))
					Dim listOfItems As List(Of T) = serializer.Deserialize(reader)
					If listOfItems Is Nothing Then Return (Enumerable.Empty(Of T), New ImportResult(False, True, "Xml could not be deserialized correctly"))

					Return (listOfItems, New ImportResult(True, True, ""))
				End Using
			End Using
		Catch ex As Exception
			LogError(ex, True)
			Return (Enumerable.Empty(Of T), New ImportResult(False, True, ex.Message))
		Finally
			If reader Is Nothing Then
			Else
				reader.Close()
			End If
			reader?.Dispose()
		End Try
	End Function

	''' <summary>
	''' Runs one registered type in the mode given by importSettings.ImportMode and returns only the
	''' success flag, dropping the message. File mode uses the container's default file name;
	''' resource mode uses importSettings.ResourceName, so the caller must set it for the type being
	''' imported.
	''' </summary>
	Public Function ImportSingle(importType As SimonImportType, importSettings As clsImportSettings) As Boolean
		Dim importContainer As CacheImportContainer = Nothing
		If ImportData.TryGetValue(importType, importContainer) = False Then Return False

		Try
			Select Case importSettings.ImportMode
				Case ImportMode.File
					Return importContainer.ImportFromFile(importSettings, importContainer.DefaultImportFileName).Successful
				Case ImportMode.Resource
					Return importContainer.ImportFromResource(importSettings, importSettings.ResourceName).Successful
			End Select
		Catch ex As Exception
			LogError(ex, True)
		End Try
		Return False
	End Function

	''' <summary>
	''' Like ImportSingle, but on success returns what the container reports as imported, as a
	''' non-generic IEnumerable, and allows a custom file name in file mode. Every failure,
	''' including an unknown type, returns an empty sequence, so callers cannot tell a failure from
	''' an import with no items.
	''' </summary>
	Public Function ImportSingleReturnItems(importType As SimonImportType, importSettings As clsImportSettings, Optional customFileName As String = Nothing) As System.Collections.IEnumerable
		Dim importContainer As CacheImportContainer = Nothing
		If ImportData.TryGetValue(importType, importContainer) = False Then Return Enumerable.Empty(Of Object)

		Try
			Dim success As Boolean = False
			Select Case importSettings.ImportMode
				Case ImportMode.File
					' If() falls back only on Nothing; an empty customFileName is used as-is and
					' combines to the directory path itself, which File.Exists reports as missing.
					Dim importFileName = If(customFileName, importContainer.DefaultImportFileName)
					success = importContainer.ImportFromFile(importSettings, importFileName).Successful
				Case ImportMode.Resource
					success = importContainer.ImportFromResource(importSettings, importSettings.ResourceName).Successful
			End Select

			If success Then Return importContainer.GetImportedItems

		Catch ex As Exception
			LogError(ex, True)
		End Try
		Return Enumerable.Empty(Of Object)
	End Function

	''' <summary>
	''' The ImportX functions in this class each forward one fixed import type to ImportSingle and
	''' add no logic of their own.
	''' </summary>
	Public Function ImportUsers(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Users, importSettings)
	End Function

	Public Function ImportFilterIN(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.FilterIN, importSettings)
	End Function

	Public Function ImportRegeln(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Regeln, importSettings)
	End Function

	Public Function ImportMeldungen(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Meldungen, importSettings)
	End Function

	Public Function ImportFormeln(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Formeln, importSettings)
	End Function

	Public Function ImportXNSystem(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.XNSystem, importSettings)
	End Function

	''' <summary>
	''' Upserts one system entry keyed by BEZ. An existing entry has its number and text overwritten
	''' in place. A new entry gets an ID one above the current maximum, e.g. IDs 3 and 7 give 8, or
	''' 1 when the collection is empty. IsCrypted is not touched here;
	''' XNSystemSwitchSetEncryptedFlag handles it.
	''' </summary>
	Private Sub AddOrUpdateXnSystem(description As String, Optional value As String = "", Optional number As Long = 0, Optional threadContext As SynchronizationContext = Nothing)

		Try
			'Übernehmen aller XNSystems (soweit nicht vorhanden, oder ohne Passwörter -> Nur bei Update)
			With _Cache.CachedXNSystem

				If .Select(Function(x) x.BEZ).Contains(description) Then
					'Update
					Dim xnsystemToUpdate = .FirstOrDefault(Function(x) x.BEZ = description)
					If Not xnsystemToUpdate Is Nothing Then
						' Updates are applied directly on the calling thread, unlike the insert
						' below, which goes through TrySync.
						xnsystemToUpdate.WERTNR = number
						xnsystemToUpdate.WERTTEXT = value
					End If
				Else
					'Add new
					Dim newID As Long = 1
					If .Count > 0 Then
						newID = .Select(Function(x) x.ID).Max() + 1
					End If

					' Only the Add is wrapped for TrySync; newID is computed beforehand and
					' captured by the lambda. With no context, as in the AddToCache call for
					' clsXNSystem, it runs inline.
					Dim addNewSystem = Sub() .Add(New clsXNSystem() With {.ID = newID, .BEZ = description, .WERTNR = number, .WERTTEXT = value})
					TrySync(addNewSystem, threadContext)

				End If
			End With
		Catch ex As Exception
			LogError(ex, True)
		End Try

	End Sub

	''' <summary>
	''' Sets IsCrypted on the first entry whose BEZ matches and does nothing when none matches;
	''' exceptions are logged, not thrown.
	''' </summary>
	Public Sub XNSystemSwitchSetEncryptedFlag(_bez As String, isEncrypted As Boolean)
		Try
			Dim xnSystemToSetFlag = _Cache.CachedXNSystem.FirstOrDefault(Function(x) x.BEZ = _bez)
			If Not xnSystemToSetFlag Is Nothing Then
				xnSystemToSetFlag.IsCrypted = isEncrypted
			End If
		Catch ex As Exception
			LogError(ex, True)
		End Try
	End Sub

	Public Function ImportXNSystemHistory(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.XNSystemHistory, importSettings)
	End Function

	Public Function ImportSchemas(importSettings As clsImportSettings) As Boolean

		Return ImportSingle(SimonImportType.Schemas, importSettings)
	End Function

	Public Function ImportBasicUDP(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.BasicUDP, importSettings)
	End Function

	Public Function ImportMacros(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Macros, importSettings)
	End Function
	Public Function ImportMacrovorlagen(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.MacroVorlagen, importSettings)
	End Function

	Public Function ImportExport(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Exports, importSettings)
	End Function

	Public Function ImportS7(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.s7, importSettings)
	End Function

	Public Function ImportBilder(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Bilder, importSettings)
	End Function

	Public Function ImportConfigCMICGINET(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.CMICGINET, importSettings)
	End Function

	Public Function ImportNeuralNets(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.NeuralNets, importSettings)
	End Function
	''' <summary>
	''' The only ImportX wrapper marked Overridable, so a subclass can replace DataKonfig import on
	''' its own.
	''' </summary>
	Public Overridable Function ImportDataKonfigs(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.DataKonfigs, importSettings)
	End Function
	Public Function ImportMailClients(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.MailClients, importSettings)
	End Function
	Public Function ImportConfigAPIClasses(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.APIClasses, importSettings)
	End Function

	Public Function ImportConfigAPIMethods(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.APIMethods, importSettings)
	End Function
	Public Function ImportConfigBacNetProperty(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.BacNetProperty, importSettings)
	End Function
	Public Function ImportConfigBacNetServerProperty(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.BacNetServerProperty, importSettings)
	End Function
	Public Function ImportConfigBacNetTransportProperty(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.BacNetTransport, importSettings)
	End Function
	Public Function ImportConfigBeckhoff(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.Beckhoff, importSettings)
	End Function

	Public Function ImportModBusMaster(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.ModBusMaster, importSettings)
	End Function
	Public Function ImportModBusSlave(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.ModBusSlave, importSettings)
	End Function

	Public Function ImportConfigSNMP(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.SNMP, importSettings)
	End Function
	Public Function ImportOPCClients(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.OPCClients, importSettings)
	End Function
	Public Function ImportConfigKNXNet(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.KNXNet, importSettings)
	End Function

	Public Function ImportConfigKNXr(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.KNXr, importSettings)
	End Function
	Public Function ImportConfigKNXw(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.KNXw, importSettings)
	End Function
	Public Function ImportConfigCMICGIDATA(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.UDPCGIDATA, importSettings)
	End Function
	Public Function ImportConfigUDPCMIRead(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.UDPCMIRead, importSettings)
	End Function
	Public Function ImportConfigUDPCMIWrite(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.UDPCMIWrite, importSettings)
	End Function
	Public Function ImportHostWebsocketConnector(importSettings As clsImportSettings) As Boolean
		Return ImportSingle(SimonImportType.HostWebsocketConnectors, importSettings)
	End Function

	''' <summary>
	''' Merges users by Benutzername. A known name has its hash settings, password, rights and
	''' startup schema overwritten, and an unknown one is appended. The match is searched in the
	''' live collection for every item, so if the input holds the same name twice, the first is
	''' added and the second then updates it.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsUser)) As Boolean
		Try
			For Each item In items
				Dim tmpItem = item
				If _Cache.CachedUser.Select(Function(x) x.Benutzername).Contains(tmpItem.Benutzername) Then
					Dim user2Update = _Cache.CachedUser.FirstOrDefault(Function(x) x.Benutzername = tmpItem.Benutzername)
					user2Update.HashIterations = tmpItem.HashIterations
					user2Update.HashSalt = tmpItem.HashSalt
					' PasswortHash takes precedence; only when it is Nothing is the plain Passwort
					' passed to SetPassword.
					If IsNothing(tmpItem.PasswortHash) Then
						user2Update.SetPassword(tmpItem.Passwort)
					Else
						user2Update.SetPassword(tmpItem.PasswortHash)
					End If
					user2Update.rightCalcView = tmpItem.rightCalcView
					user2Update.rightConfigView = tmpItem.rightConfigView
					user2Update.rightDKView = tmpItem.rightDKView
					user2Update.rightRegelView = tmpItem.rightRegelView
					user2Update.rightUserView = tmpItem.rightUserView
					user2Update.rightXAMLView = tmpItem.rightXAMLView
					user2Update.startupSchema = tmpItem.startupSchema
				Else
					'Add new
					_Cache.CachedUser.Add(tmpItem)
				End If

			Next
		Catch ex As Exception
			' The loop stops at the first exception; users merged before it stay in the cache, and
			' False is returned.
			LogError(ex, True)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Upserts rules by sName with the same live-collection lookup as the user merge, so a
	''' duplicate name in the input updates the rule added for its first occurrence.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsRegel)) As Boolean
		Try
			With _Cache.CachedRegeln
				For Each item In items
					Dim tmpItem = item
					If .Select(Function(x) x.sName).Contains(tmpItem.sName) Then
						Dim regel2Update = _Cache.CachedRegeln.FirstOrDefault(Function(x) x.sName = tmpItem.sName)
						regel2Update.BOperator = tmpItem.BOperator
						regel2Update.FTargetDataKonfig = tmpItem.FTargetDataKonfig
						regel2Update.FTyp = tmpItem.FTyp
						regel2Update.FValue = tmpItem.FValue
						regel2Update.IstAktiv = tmpItem.IstAktiv
						regel2Update.TriggerAlways = tmpItem.TriggerAlways
						regel2Update.TTargetDataKonfig = tmpItem.TTargetDataKonfig
						regel2Update.TTyp = tmpItem.TTyp
						regel2Update.TValue = tmpItem.TValue
						regel2Update.RegelDetails = tmpItem.RegelDetails
						regel2Update.RegelErg = tmpItem.RegelErg
					Else
						'Add new
						.Add(tmpItem)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Upserts messages by sName; only the five texts, Typ and Ziel are copied, and every other
	''' property of an existing message is kept.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsMeldung)) As Boolean

		Try
			With _Cache.CachedMeldungen
				For Each item In items
					Dim tmpItem = item
					If .Select(Function(x) x.sName).Contains(tmpItem.sName) Then
						Dim meldung2Update = _Cache.CachedMeldungen.FirstOrDefault(Function(x) x.sName = tmpItem.sName)
						meldung2Update.Text1 = tmpItem.Text1
						meldung2Update.Text2 = tmpItem.Text2
						meldung2Update.Text3 = tmpItem.Text3
						meldung2Update.Text4 = tmpItem.Text4
						meldung2Update.Text5 = tmpItem.Text5
						meldung2Update.Typ = tmpItem.Typ
						meldung2Update.Ziel = tmpItem.Ziel
					Else
						'Add new
						.Add(tmpItem)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Upserts formulas by sName; because sName is the match key, its assignment below writes back
	''' the same value.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsFormel)) As Boolean

		Try
			With _Cache.CachedFormeln
				For Each item In items
					Dim tmpItem = item
					If .Select(Function(x) x.sName).Contains(tmpItem.sName) Then
						Dim formel2Update = _Cache.CachedFormeln.FirstOrDefault(Function(x) x.sName = tmpItem.sName)
						formel2Update.bez = tmpItem.bez
						formel2Update.sName = tmpItem.sName
						formel2Update.formel = tmpItem.formel
						formel2Update.IstAktiv = tmpItem.IstAktiv
					Else
						'Add new
						.Add(tmpItem)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Appends every history entry without any duplicate check, so importing the same file twice
	''' doubles the entries.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsXNSystemHistory)) As Boolean

		Try
			With _Cache.CachedXNSystemHistory
				For Each item In items
					.Add(item)
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Upserts schemas by sName, replacing only bXAML and bez on a match.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsSchemaXAML)) As Boolean
		Try
			With _Cache.CachedSchemaXAML

				For Each item In items
					Dim tmpItem = item
					If .Select(Function(x) x.sName).Contains(tmpItem.sName) Then
						Dim schema2Update = _Cache.CachedSchemaXAML.FirstOrDefault(Function(x) x.sName = tmpItem.sName)
						schema2Update.bXAML = tmpItem.bXAML
						schema2Update.bez = tmpItem.bez
					Else
						'Add new
						.Add(tmpItem)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Upserts UDP entries by sName, copying activation, crypt flag, IP, port and refsName onto a
	''' match.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsBasicUDP)) As Boolean
		Try
			With _Cache.CachedBasicUDP
				For Each item In items
					Dim tmpItem = item
					If .Select(Function(x) x.sName).Contains(tmpItem.sName) Then
						Dim UDP2Update = _Cache.CachedBasicUDP.FirstOrDefault(Function(x) x.sName = tmpItem.sName)
						UDP2Update.Aktiv = tmpItem.Aktiv
						UDP2Update.Crypt = tmpItem.Crypt
						UDP2Update.IP = tmpItem.IP
						UDP2Update.Port = tmpItem.Port
						UDP2Update.refsName = tmpItem.refsName
					Else
						'Add new
						.Add(tmpItem)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Upserts macros by sName using a lookup built once before the loop. Because the lookup is a
	''' snapshot, items added during this call are not found again: input with two macros named A
	''' and no A in the cache adds both. When the cache already holds several macros with one name,
	''' only the first is updated.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsMacro)) As Boolean
		Try
			With _Cache.CachedMacros
				Dim foundMacros = .ToLookup(Function(x) x.sName)
				For Each item In items
					Dim tmpFoundMacros = foundMacros(item.sName)

					If Not tmpFoundMacros.Any Then
						'Add new
						.Add(item)
					Else
						' Index 0 is the first cached macro with this name in collection order.
						Dim macro2Update = tmpFoundMacros(0)
						macro2Update.IntParam01 = item.IntParam01
						macro2Update.IntParam02 = item.IntParam02
						macro2Update.IntParam03 = item.IntParam03
						macro2Update.IntParam04 = item.IntParam04
						macro2Update.IntParam05 = item.IntParam05
						macro2Update.IntParam06 = item.IntParam06
						macro2Update.IntParam07 = item.IntParam07
						macro2Update.IntParam08 = item.IntParam08
						macro2Update.IntParam09 = item.IntParam09
						macro2Update.IntParam10 = item.IntParam10
						macro2Update.NumericParam01 = item.NumericParam01
						macro2Update.NumericParam02 = item.NumericParam02
						macro2Update.NumericParam03 = item.NumericParam03
						macro2Update.NumericParam04 = item.NumericParam04
						macro2Update.NumericParam05 = item.NumericParam05
						macro2Update.NumericParam06 = item.NumericParam06
						macro2Update.NumericParam07 = item.NumericParam07
						macro2Update.NumericParam08 = item.NumericParam08
						macro2Update.NumericParam09 = item.NumericParam09
						macro2Update.NumericParam10 = item.NumericParam10
						macro2Update.paramName01 = item.paramName01
						macro2Update.paramName02 = item.paramName02
						macro2Update.paramName03 = item.paramName03
						macro2Update.paramName04 = item.paramName04
						macro2Update.paramName05 = item.paramName05
						macro2Update.paramName06 = item.paramName06
						macro2Update.paramName07 = item.paramName07
						macro2Update.paramName08 = item.paramName08
						macro2Update.paramName09 = item.paramName09
						macro2Update.paramName10 = item.paramName10
						macro2Update.StringParam01 = item.StringParam01
						macro2Update.StringParam02 = item.StringParam02
						macro2Update.StringParam03 = item.StringParam03
						macro2Update.StringParam04 = item.StringParam04
						macro2Update.StringParam05 = item.StringParam05
						macro2Update.StringParam06 = item.StringParam06
						macro2Update.StringParam07 = item.StringParam07
						macro2Update.StringParam08 = item.StringParam08
						macro2Update.StringParam09 = item.StringParam09
						macro2Update.StringParam10 = item.StringParam10
						macro2Update.StringParam11 = item.StringParam11
						macro2Update.StringParam12 = item.StringParam12
						macro2Update.StringParam13 = item.StringParam13
						macro2Update.StringParam14 = item.StringParam14
						macro2Update.StringParam15 = item.StringParam15
						macro2Update.StringParam16 = item.StringParam16
						macro2Update.StringParam17 = item.StringParam17
						macro2Update.StringParam18 = item.StringParam18
						macro2Update.StringParam19 = item.StringParam19
						macro2Update.StringParam20 = item.StringParam20
						macro2Update.StringParam21 = item.StringParam21
						macro2Update.StringParam22 = item.StringParam22
						macro2Update.StringParam23 = item.StringParam23
						macro2Update.StringParam24 = item.StringParam24
						macro2Update.StringParam25 = item.StringParam25
						macro2Update.MacroText = item.MacroText
						macro2Update.refMacroVorlage = item.refMacroVorlage
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Same snapshot-lookup upsert as for macros, so input duplicates are all added; a match gets
	''' its text, XAML and ten parameter names replaced.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsMacroVorlage)) As Boolean
		Try
			With _Cache.CachedMacroVorlagen
				Dim foundMacroTemplates = .ToLookup(Function(x) x.sName)
				For Each item In items
					Dim tmpFoundMacroTemplates = foundMacroTemplates(item.sName)

					If Not tmpFoundMacroTemplates.Any Then
						'Add new
						.Add(item)
					Else
						Dim macro2Update = tmpFoundMacroTemplates(0)
						macro2Update.MacroText = item.MacroText
						macro2Update.MacroXAML = item.MacroXAML
						macro2Update.paramName01 = item.paramName01
						macro2Update.paramName02 = item.paramName02
						macro2Update.paramName03 = item.paramName03
						macro2Update.paramName04 = item.paramName04
						macro2Update.paramName05 = item.paramName05
						macro2Update.paramName06 = item.paramName06
						macro2Update.paramName07 = item.paramName07
						macro2Update.paramName08 = item.paramName08
						macro2Update.paramName09 = item.paramName09
						macro2Update.paramName10 = item.paramName10
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Routes each system entry through AddOrUpdateXnSystem and then copies its IsCrypted flag. No
	''' thread context is passed, so inserts run on the calling thread. Both helpers catch their own
	''' exceptions, so errors raised inside them neither stop the loop nor reach this Catch.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsXNSystem)) As Boolean
		Try
			For Each itemToAdd In items
				AddOrUpdateXnSystem(itemToAdd.BEZ, itemToAdd.WERTTEXT, itemToAdd.WERTNR)
				' Runs after the upsert, so a newly added entry already exists to receive the
				' flag.
				XNSystemSwitchSetEncryptedFlag(itemToAdd.BEZ, itemToAdd.IsCrypted)
			Next
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function
	''' <summary>
	''' Snapshot-lookup upsert by sName; a match gets its date range, file name, path, single-file
	''' flag and target DataKonfigs replaced.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsExport)) As Boolean
		Try
			With _Cache.CachedExports
				Dim foundExports = .ToLookup(Function(x) x.sName)
				For Each item In items
					Dim tmpFoundExports = foundExports(item.sName)

					If Not tmpFoundExports.Any Then
						'Add new
						.Add(item)
					Else
						Dim export2Update = tmpFoundExports(0)
						export2Update.bis = item.bis
						export2Update.filename = item.filename
						export2Update.pfad = item.pfad
						export2Update.singleFile = item.singleFile
						export2Update.von = item.von
						export2Update.TargetDataKonfigs = item.TargetDataKonfigs
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Matches images by identical Binary bytes rather than by name: an image with the same bytes
	''' gets Orgname and pfad replaced, and any other is appended. The cache is copied with ToArray
	''' once per input item, so an image added earlier in this call is found by later items with the
	''' same bytes; each item is compared against every cached image.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsBilder)) As Boolean
		Try
			With _Cache.CachedImages
				Dim foundInSource As Boolean = False
				Dim foundIndex As Integer = -1
				For Each item In items
					foundInSource = False
					foundIndex = -1
					For Each img In .ToArray
						If Enumerable.SequenceEqual(Of Byte)(item.Binary, img.Binary) Then
							foundInSource = True
							' IndexOf looks up the same object in the live collection, so the Item
							' access below addresses it.
							foundIndex = .IndexOf(img)
							Exit For
						End If
					Next

					If foundInSource Then
						Dim img2Update = .Item(foundIndex)
						img2Update.Orgname = item.Orgname
						img2Update.pfad = item.pfad
					Else
						.Add(item)
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Merges DataKonfigs into NewDKCacheDictionary keyed by sName. The dictionary is checked per
	''' item, so a repeated name in the input is added once and then updated by its later
	''' occurrences.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsDataKonfig)) As Boolean
		Try
			For Each item In items

				' Clamps the imported last-update time: any value on or before MinimumImportDate,
				' e.g. DateTime.MinValue, is raised to exactly MinimumImportDate before the item
				' is added or copied.
				If item.lastvalueupdate(True, 1) <= MinimumImportDate Then
					item.lastvalueupdate(True, 1) = MinimumImportDate
				End If

				Dim foundDataKonfig As clsDataKonfig = Nothing
				If _Cache.NewDKCacheDictionary.TryGetValue(item.sName, foundDataKonfig) = False Then
					'Add new
					item.ID = 0
					' The TryAdd result is not checked; the failed TryGetValue above already
					' showed the key was absent. New entries get ID 0 instead of the imported ID.
					_Cache.NewDKCacheDictionary.TryAdd(item.sName, item)
				Else
					'Update
					foundDataKonfig.bez = item.bez
					foundDataKonfig.backup = item.backup
					foundDataKonfig.Dezimalen = item.Dezimalen
					foundDataKonfig.Einheit = item.Einheit
					foundDataKonfig.FilterOUT = item.FilterOUT
					foundDataKonfig.history = item.history
					' The only field guarded against Nothing: an existing IgnoreValuesString
					' survives an import that leaves it empty, while the other fields are
					' overwritten unconditionally.
					If item.IgnoreValuesString IsNot Nothing Then foundDataKonfig.IgnoreValuesString = item.IgnoreValuesString
					' Copies the already clamped value, so an update from this import never sets a
					' time earlier than MinimumImportDate.
					foundDataKonfig.lastvalueupdate(True, 1) = item.lastvalueupdate(True, 1)
					foundDataKonfig.maxValue = item.maxValue
					foundDataKonfig.minValue = item.minValue
					foundDataKonfig.onlyOnChange = item.onlyOnChange
					foundDataKonfig.onlyOnChangeLevel = item.onlyOnChangeLevel
					foundDataKonfig.time2change = item.time2change
					foundDataKonfig.timePeriod = item.timePeriod
					foundDataKonfig.valueChangeRange = item.valueChangeRange
					foundDataKonfig.valueChangeTimeRange = item.valueChangeTimeRange
					foundDataKonfig.valuetyp = item.valuetyp
					foundDataKonfig.LastValue = item.LastValue

				End If


			Next
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try
		Return True
	End Function

	''' <summary>
	''' Snapshot-lookup upsert by sName. Passwort is copied together with PwIsCrypted, so the flag
	''' always describes the password value that came with it.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsMail)) As Boolean
		Try
			With _Cache.CachedMailClients
				Dim foundMails = .ToLookup(Function(x) x.sName)
				For Each item In items
					Dim tmpFoundMails = foundMails(item.sName)

					If Not tmpFoundMails.Any Then
						'Add new
						.Add(item)
					Else
						Dim mailClient2Update = tmpFoundMails(0)
						mailClient2Update.Passwort = item.Passwort
						mailClient2Update.Port = item.Port
						mailClient2Update.Server = item.Server
						mailClient2Update.SSL = item.SSL
						mailClient2Update.Username = item.Username
						mailClient2Update.PwIsCrypted = item.PwIsCrypted

					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' Snapshot-lookup upsert keyed by SName, spelled with a capital S on this type; a match gets
	''' key, access, description, validity window and active state replaced.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsApiKey)) As Boolean
		Try
			With _Cache.CachedApiKeys
				Dim foundApiKey = .ToLookup(Function(x) x.SName)
				For Each item In items
					Dim tmpFoundApiKey = foundApiKey(item.SName)

					If Not tmpFoundApiKey.Any Then
						'Add new
						.Add(item)
					Else
						Dim apiKey2Update = tmpFoundApiKey(0)
						apiKey2Update.Access = item.Access
						apiKey2Update.Description = item.Description
						apiKey2Update.IsActive = item.IsActive
						apiKey2Update.Key = item.Key
						apiKey2Update.ValidFrom = item.ValidFrom
						apiKey2Update.ValidTo = item.ValidTo
					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' From here on, most configuration types are not merged: ClearAndAddToCache discards the
	''' current collection and fills it with the imported items only.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsFilterIN)) As Boolean
		Return ClearAndAddToCache(items, _Cache.CachedFilterIN)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsHostWebsocketConnector)) As Boolean
		Return ClearAndAddToCache(items, _Cache.CachedHostWebsocketConnectors)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigNeuralNet)) As Boolean
		Return ClearAndAddToCache(items, _Cache.CachedNeuralNetConfig)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigCMICGINET)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigCGIRead_Collect_Net)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigApiClass)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigApiClass_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigApiMethod)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigApiMethod_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsBACnetProperty)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigBACnetProperty_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsBACnetServerProperty)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigBACnetServerProperty_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsBACnetTransport)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigBACnetTransport_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigBeckhoffNet)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigBeckhoff_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigNModBusMaster)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigNModBusMaster_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigNModbusSlave)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigNModBusSlave_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigSNMPManager)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigSNMPManager_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigOPCClient)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigOPCClient_Collect)
	End Function

	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigKNXNet)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigKNXNet_Collect)
	End Function
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigCMICGIDATA)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigCGIRead_Collect_Data)
	End Function

	''' <summary>
	''' Snapshot-lookup upsert by sName that also overwrites ID and MyGuid from the imported item,
	''' so a matched S7 config takes over the imported identity along with its address, rack, slot,
	''' interval, active flag and read/write configs.
	''' </summary>
	Protected Overridable Function AddToCache(items As IEnumerable(Of clsConfigS7Base)) As Boolean

		Try
			With _Cache.CachedS7Config
				Dim foundS7Configs = .ToLookup(Function(x) x.sName)
				For Each item In items
					Dim tmpFounds7Configs = foundS7Configs(item.sName)

					If Not tmpFounds7Configs.Any Then
						'Add new
						.Add(item)
					Else
						Dim s7Config2Update = tmpFounds7Configs(0)
						s7Config2Update.MyGuid = item.MyGuid
						s7Config2Update.IP = item.IP
						s7Config2Update.Rack = item.Rack
						s7Config2Update.Slot = item.Slot
						s7Config2Update.ReadInterval = item.ReadInterval
						s7Config2Update.istAktiv = item.istAktiv
						s7Config2Update.ID = item.ID
						s7Config2Update.sName = item.sName
						s7Config2Update.ReadConfigs = item.ReadConfigs
						s7Config2Update.WriteConfigs = item.WriteConfigs

					End If
				Next
			End With
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try

		Return True
	End Function

	''' <summary>
	''' The read and write variants target different collections for the same item type; the
	''' delegate chosen at registration decides which one an import fills.
	''' </summary>
	Protected Overridable Function AddReadDataToCache(items As IEnumerable(Of clsConfigUDPCMI)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigUDPCMIRead_Collect)
	End Function

	Protected Overridable Function AddReadDataToCache(items As IEnumerable(Of clsConfigKNXData)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigKNXDataR_Collect)
	End Function

	Protected Overridable Function AddWriteDataToCache(items As IEnumerable(Of clsConfigUDPCMI)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigUDPCMIWrite_Collect)
	End Function

	Protected Overridable Function AddWriteDataToCache(items As IEnumerable(Of clsConfigKNXData)) As Boolean
		Return ClearAndAddToCache(items, _Cache.ConfigKNXDataW_Collect)
	End Function

	''' <summary>
	''' Reads the whole input, decrypts it as text and returns a new in-memory reader over the UTF-8
	''' bytes of the plaintext. The input reader is not closed here; the callers dispose it. If
	''' ReadToEnd throws, Nothing is returned.
	''' </summary>
	Protected Overridable Function ConvertAndDecryptForImport(textReader As TextReader, decrypter As ICrypt) As TextReader
		Dim reader As TextReader = Nothing
		Try
			Dim tmpJson = textReader.ReadToEnd()

			' Built before Decrypt, so a Decrypt exception leaves reader pointing at the raw text
			' rather than Nothing, and the caller goes on to parse the undecrypted text.
			reader = New StreamReader(New MemoryStream(New UTF8Encoding().GetBytes(tmpJson)))
			tmpJson = decrypter.Decrypt(tmpJson)
			reader = New StreamReader(New MemoryStream(New UTF8Encoding().GetBytes(tmpJson)))

		Catch ex As Exception
			'Sollte das Passwort falsch sein, dann kann dieses Verschlüsselte File nicht ausgelesen werde. 
			'0x80131537 = Die Verschlüsselung war falsch.. Die Codierung konnte nicht weiter ausgewertet werden
			If ex.HResult = &H80131537 Then
			Else
				' Only exceptions with other HResults are logged; the one named in the comment
				' above is swallowed silently, and in both cases the method still returns whatever
				' reader was built.
				LogError(ex, True)
			End If

		End Try
		Return reader
	End Function

	''' <summary>
	''' Runs the action inline when no context is given, otherwise through
	''' SynchronizationContext.Send, which blocks until the context has executed it, so code after
	''' TrySync can rely on the action having completed.
	''' </summary>
	Protected Overridable Sub TrySync(callAction As Action, Optional context As SynchronizationContext = Nothing)
		If context Is Nothing Then
			callAction.Invoke()
		Else
			context.Send(New SendOrPostCallback(Sub() callAction.Invoke()), Nothing)
		End If
	End Sub

	''' <summary>
	''' Replaces a collection's contents with the imported items on the calling thread. The Clear
	''' happens first and is not undone: if enumerating or adding throws partway, the collection
	''' keeps only the items added so far and False is returned. An empty input therefore leaves the
	''' collection empty.
	''' </summary>
	Protected Overridable Function ClearAndAddToCache(Of T)(items As IEnumerable(Of T), collection As ObservableCollection(Of T)) As Boolean
		Try
			collection.Clear()

			For Each item In items
				collection.Add(item)
			Next
		Catch ex As Exception
			LogError(ex, True)
			Return False
		End Try
		Return True
	End Function
End Class
