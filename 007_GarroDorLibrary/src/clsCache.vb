' Builds and serves the host's in-memory cache of data configurations (DKs), messages, rules, mail
' clients, exports and other settings, and offers helper routines that rules and messages call
' into. LoadCache is the entry point: it fills the collections from the default database,
' subscribes fallback handlers, adds system, mailing and SMS DKs, applies the history cap, and
' finally hands the finished DK dictionary to the database handler. The text helpers
' MeldungTextReplace and MailZielReplace resolve {name} placeholders against NewDKCacheDictionary.
' The SMS and push helpers reach other modules through GetModule, so DefaultModuleFactory must be
' set before those are used.
Imports System.Collections.Concurrent
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Http
Imports SiMon_Classes
Imports Simon_MobileAppWebsocketVBHandler
Imports SIMON
Imports WebSockets.Common


Partial Public Class clsCache
    Inherits clsCacheBase

    Public Property WebsocketCache As IHostWebsocketCache
    ''' <summary>
    ''' Thread-safe producer/consumer queue exposed read-only, so callers share this one instance
    ''' and can only add or take items, never replace the collection.
    ''' </summary>
    Public ReadOnly Property LastgangCollection As New BlockingCollection(Of clsLastgang)
    Public AllowEventRegistrationFormel As Boolean = False
    Public AllowEventRegistrationMacro As Boolean = False
    Public AllowEventRegistrationRegel As Boolean = False
    ''' <summary>
    ''' Cap on how many DKs may keep history = 1 when LoadCache runs; -1 turns the cap off and 0
    ''' clears history on every DK.
    ''' </summary>
    Public DKMaxHistoryCount As Long = -1
    ''' <summary>
    ''' Passed back unchanged as a single string by TryGetBindingIP; it is not split or validated
    ''' here.
    ''' </summary>
    Public BindingIPs As String = ""
    Public Property DefaultModuleFactory As IHostModuleFactory
    Public Property CreatedModules As New ObservableCollection(Of SiMonModuleBase)
    Private DKAnlegenLockObject As New Object
    Private m_MigTyp As String
    Private m_xNetDB As SQLDBHandlingBase = Nothing
    Public AliasDB As String = ""
    Public UserID As Long = 0
    Private m_allgmacrocode As String
    Public SiMonCompilerFlags As New List(Of String)
    Public TempMinName As String = "xTempCont_TemperaturMin"
    Public TempMaxName As String = "xTempCont_TemperaturMax"
    Public HumidityName As String = "xTempCont_Luftfeuchtigkeit"
    Public WetterName As String = "xTempCont_Wetter"
    Public WindDirName As String = "xTempCont_Windrichtung"
    Public WindSpName As String = "xTempCont_Windgeschwindigkeit"
    Public PressName As String = "xTempCont_LuftDruck"
    Public TempMin As String = "1"
    Public TempMax As String = "1"
    Public Humidity As String = "1"
    Public Wetter As String = "1"
    Public WindDir As String = "1"
    Public WindSp As String = "1"
    Public Press As String = "1"
    Private m_targetRouter As String
    Private m_routerPort As String
    Private m_routerIstAktiv As String
    Private m_DBCleanerIstAktiv As String
    Public CryptClient As CryptSingleton = CryptSingleton.Instance
    Public ConfigUser As Long = 0
    Private Const MaxMessCount As Long = 500
    Private myHTTPClient As New HttpClient

    Public Sub LoadCache(ByVal iniOutput As clsIniOutput)
        Try
            modLogWrapperHost.LogInfoForHostStartUpAndPush("[Startup] initialize Cache")

            ' The FILE database type loads nothing, so the later steps work only on collections
            ' that already exist; every other type reads from the default database.
            Select Case iniOutput.GLOBAL.DBType

                Case enumDBType.FILE
                    FillCollectionsForFileHost()

                Case Else 'alle anderen DBN's werden über die Default-DB geholt.

                    FillCollectionsForDefaultDBHost()
            End Select

            ' Only DKs that are in the dictionary at this point and allow fallback get the
            ' handler; entries added by the system, mailing and SMS steps below are not
            ' subscribed.
            For Each Datakonfig As clsDataKonfig In NewDKCacheDictionary.Values.Where(Function(x) x._fallbackallowed)
                AddHandler Datakonfig.FallBackHit, AddressOf Datakonfig_FallBackHit
            Next

            modLogWrapperHost.LogInfoForHostStartUpAndPush("[Startup] initialize Cache add system dks")
            LoadCacheAddSystemDKs()

            ' These lookups run after the system DKs are added so entries created by
            ' LoadCacheAddSystemDKs can also be found.
            NewDKCacheDictionary.TryGetValue("wetter_latitude", Me.xNetDKWetterLat)
            NewDKCacheDictionary.TryGetValue("wetter_longitude", Me.xNetDKWetterLong)

            'und für alle anderen Systemdatenkonfigs immer noch einen Satz anlegen, damit die auch immer da sind!
            AddDKsForMailing()

            'Nun für jede SMS einen Eintrag in der DK anlegen, es sei denn, es gibt ihn schon
            AddDKsForSMS()

            ' The schema checks run only when schemas were loaded, which does not happen on the
            ' FILE path.
            If CachedSchemaXAML IsNot Nothing Then
                CheckForXamlMainSchema()
                CheckForXamarinMobileMainSchema()
                CheckForXamarinUWPMainSchema()
            End If

            If Not PortingFromFramework.IsNothing(CachedUser) Then
                'Keine Aktion, nur für die Abfrage
            End If

            AddDebugFlagHandler()

            ' Walks the dictionary in enumeration order and lets the first N DKs with history
            ' enabled keep it. Example: cap 2 and five such DKs, so the first two keep history = 1
            ' and the other three are set to 0.
            If DKMaxHistoryCount >= 0 Then
                Dim RemainingValues = DKMaxHistoryCount
                For Each dk In NewDKCacheDictionary.Values
                    If dk.history = 1 Then
                        If RemainingValues > 0 Then
                            RemainingValues -= 1
                        Else
                            dk.history = 0
                        End If
                    End If
                Next
            End If

            Me.OrderCache()

            ' Done last so the database handler sees the same dictionary instance, including every
            ' DK added above. An exception at any earlier step is only logged, which can leave the
            ' cache partly filled and this assignment skipped.
            xNetDB._newDataConfigCache = NewDKCacheDictionary

            modLogWrapperHost.LogInfoForHostStartUpAndPush("[Startup] initialize Cache done")
        Catch ex As Exception
            modLogWrapperHost.LogErrorForHostStartUpAndPush(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Replaces every cached collection with a fresh load from the default database; the caller
    ''' attaches event handlers only afterwards.
    ''' </summary>
    Private Sub FillCollectionsForDefaultDBHost()

        ' The system record is loaded first because FillXNSystemVariables derives its settings
        ' from it before the remaining loads.
        CachedXNSystem = xNetDB.LoadXNSystem(DBConnectionType.Config)

        FillXNSystemVariables()

        ' A new dictionary instance replaces any earlier one, so handlers attached to the old
        ' instance's DKs do not carry over.
        NewDKCacheDictionary = New clsObservableConcurrentDictionary(Of String, clsDataKonfig)(xNetDB.LoadDataKonfig(Nothing))
        CachedMeldungen = xNetDB.LoadMeldungen(False)
        CachedRegeln = xNetDB.LoadRegeln(True)
        CachedFormeln = xNetDB.LoadFormeln(False)
        CachedMailClients = xNetDB.LoadAllMailing()
        CachedMacros = xNetDB.LoadMacros(False)
        CachedMacroVorlagen = xNetDB.LoadMacroVorlagen()
        CachedFilterIN = xNetDB.LoadFilterIN
        CachedSchemaXAML = xNetDB.LoadSchemataXAML(False, False)
        CachedUser = xNetDB.LoadUser(False)
        CachedExports = xNetDB.LoadExports()
        CachedNeuralNetConfig = xNetDB.LoadNeuralNetConfig()
        CachedBasicUDP = xNetDB.LoadBasicUDP
        CachedS7Config = xNetDB.LoadS7

        Dim WebsocketConnectors = xNetDB.LoadWebsocketConnector()
        ' Cleared before refilling so repeated loads do not duplicate connectors; each loaded
        ' connector is wrapped in a clsWebsocketConnectorMatch.
        Me.CachedHostWebsocketConnectors.Clear()

        For Each coll In WebsocketConnectors
            CachedHostWebsocketConnectors.Add(New clsWebsocketConnectorMatch(coll))
        Next

    End Sub

    Private Sub FillCollectionsForFileHost()
        'Absichtlich keine Aktionen!

    End Sub

    ''' <summary>
    ''' Makes sure each mail client has three string DKs named after it. For example, a client named
    ''' Alarm gets AlarmSender, AlarmBetreff and AlarmText; existing entries are left untouched.
    ''' </summary>
    Private Sub AddDKsForMailing()
        For Each _mail As clsMail In Me.CachedMailClients

            If NewDKCacheDictionary.ContainsKey(_mail.sName & "Sender") = False Then
                AddTempDataKonfig(_mail.sName & "Sender", _mail.sName & "Sender", "", 0.0, 0.0, 0, 0,
                                  SiMon_Classes.clsDataKonfig.DataKonfigTyp._String, "", 0, False, False, 0)
            End If

            If NewDKCacheDictionary.ContainsKey(_mail.sName & "Betreff") = False Then
                AddTempDataKonfig(_mail.sName & "Betreff", _mail.sName & "Betreff", "", 0.0, 0.0, 0, 0,
                                  SiMon_Classes.clsDataKonfig.DataKonfigTyp._String, "", 0, False, False, 0)
            End If

            If NewDKCacheDictionary.ContainsKey(_mail.sName & "Text") = False Then
                AddTempDataKonfig(_mail.sName & "Text", _mail.sName & "Text", "", 0.0, 0.0, 0, 0,
                                  SiMon_Classes.clsDataKonfig.DataKonfigTyp._String, "", 0, False, False, 0)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles only messages of type SMS and gives each one a string DK named sName followed by
    ''' ErrorLog, unless that key already exists.
    ''' </summary>
    Private Sub AddDKsForSMS()
        For Each _meld As clsMeldung In Me.CachedMeldungen.Where(Function(x) x.Typ = clsMeldung.MeldungTyp.SMS)

            If NewDKCacheDictionary.ContainsKey(_meld.sName & "ErrorLog") = False Then
                ' fehlerprot decides between addRealDataKonfig and a temporary DK created with
                ' AddTempDataKonfig.
                If fehlerprot Then
                    'zuerst Benutzereinstellungen überprüfen
                    addRealDataKonfig(_meld.sName & "ErrorLog", "", 0, 1, SiMon_Classes.clsDataKonfig.DataKonfigTyp._String, "", 0)

                Else
                    'ansonsten Datenkonfig nur Temporär anlegen.
                    AddTempDataKonfig(_meld.sName & "ErrorLog", _meld.sName & "ErrorLog", "", 0.0, 0.0, 0, 0,
                                  SiMon_Classes.clsDataKonfig.DataKonfigTyp._String, "", 0, False, False, 0)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Raised by a DK with fallback allowed. It writes the DK's FallBackWert through the database
    ''' handler, using the current value of the date/time system DK as the timestamp and putting the
    ''' value into the argument slot that matches valuetyp.
    ''' </summary>
    Private Sub Datakonfig_FallBackHit(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        Dim DK As clsDataKonfig = DirectCast(sender, clsDataKonfig)

        Try
            Select Case DK.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, 0, CInt(DK.FallBackWert), 0.0, "", False, False, Nothing, DateTime.MinValue)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, CInt(DK.FallBackWert), 0, 0.0, "", False, False, Nothing, DateTime.MinValue)
                Case clsDataKonfig.DataKonfigTyp._Integer
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, 0, 0, DK.FallBackWert, "", False, False, Nothing, DateTime.MinValue)
                Case clsDataKonfig.DataKonfigTyp._String
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, 0, 0, 0.0, CStr(DK.FallBackWert), False, False, Nothing, DateTime.MinValue)
                Case clsDataKonfig.DataKonfigTyp._XAML
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, 0, 0, 0.0, CStr(DK.FallBackWert), False, False, Nothing, DateTime.MinValue)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    ' For DateTime DKs, FallBackWert is read as a tick count; for example, 0
                    ' becomes DateTime.MinValue.
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, xNetDKDateTime.LastValue, 0, 0, 0.0, "", False, False, Nothing, New DateTime(CLng(DK.FallBackWert)))
                ' Nothing is written for DKs without a value type.
                Case clsDataKonfig.DataKonfigTyp._nix

            End Select
        Catch ex As Exception
            ' Write failures are logged and not passed to the raiser of the event.
            Me.LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' Looks the module up through DefaultModuleFactory, which must be assigned before any
    ''' module-based helper is called.
    ''' </summary>
    Public Function GetModule(input As SiMonModuleID) As SiMonModuleBase
        Return Me.DefaultModuleFactory.Modules_TryGetSingle(input)
    End Function

    ''' <summary>
    ''' CommonApplicationData is the machine-wide folder shared by all users, so the result is
    ''' something like the ProgramData folder on Windows with SiMon appended. The folder is not
    ''' created here.
    ''' </summary>
    Public Function GetSiMonAppDataPath() As String
        ' Holt den Pfad für Anwendungsdaten für alle Benutzer
        Dim appDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)

        ' Fügt den Anwendungsnamen oder den Firmenordner hinzu
        Dim siMonAppDataPath As String = Path.Combine(appDataPath, "SiMon")

        Return siMonAppDataPath
    End Function

    ''' <summary>
    ''' Wraps the text in an exception prefixed with MemLog: so it goes through the normal error
    ''' log.
    ''' </summary>
    Public Sub MyMemLeakLog(message As String)
        Try
            Me.LogError(New Exception("MemLog: " & message))
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Gets the binding ip adress if configured, otherwhise null
    ''' </summary>
    ''' <param name="bindingIP"></param>
    ''' <returns></returns>
    Public Function TryGetBindingIP(ByRef bindingIP As String) As Boolean
        ' On success it returns the whole configured string; on an empty or whitespace-only value
        ' it sets the output to Nothing and returns False.
        Try
            If String.IsNullOrWhiteSpace(BindingIPs) = False Then
                bindingIP = BindingIPs
                Return True
            End If
        Catch ex As Exception
            Me.LogError(ex)
        End Try

        bindingIP = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Single throws if no message or more than one message has this name, so a duplicate or
    ''' missing name surfaces to the calling rule as an exception.
    ''' </summary>
    Public Function ReturnMeldungSingleForRegeln(sName As String) As clsMeldung
        Return CachedMeldungen.Single(Function(x) x.sName = sName)
    End Function

    Public Overrides Function ReturnExportFirstOrDefault(sName As String) As clsExport
        ' Returns Nothing when no export has this name.
        Return CachedExports.FirstOrDefault(Function(x) x.sName = sName)
    End Function

    Public Sub SendSMSForRegeln(empfaenger As String, msg As String, sender As String, sName As String)
        ' DirectCast throws if the module is not a CommunicationModule, and no exception handling
        ' is done here, so any failure reaches the calling rule.
        DirectCast(GetModule(SiMonModuleID.Communication), CommunicationModule).SendSMS(empfaenger, msg, sender, sName)
    End Sub

    ''' <summary>
    ''' If logging itself throws, a second attempt logs that new exception.
    ''' </summary>
    Public Overrides Sub LogErrorForRegeln(myex As Exception)
        Try
            Me.LogError(myex)
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub

    Public Sub SendPUSHForRegeln(Header As String, Content As String, Subtitle As String)
        Try
            Dim headings As New Dictionary(Of String, String) From {{"en", Header}}
            Dim contents As New Dictionary(Of String, String) From {{"en", Content}}
            ' Reads the stored push IDs as one semicolon-separated text and drops empty parts. For
            ' example, a;;b; yields the two IDs a and b.
            Dim pushIds As List(Of String) = xNetDKPushIds.lastvaluetext(True, 1).Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries).ToList()

            ' The notification text is first stored in the push DK, with the subtitle as a middle
            ' line only when it is given. If that write throws, no notification is sent.
            If Not String.IsNullOrEmpty(Subtitle) Then
                xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKPush, xNetDKPush.valuetyp, DateTime.Now, 0, 0, 0.0,
                                                        Header & Environment.NewLine & Subtitle & Environment.NewLine & Content, False, False, Nothing, DateTime.MinValue)
            Else
                xNetDB.SchreibeDataWert2DB_ByDataKonfig(xNetDKPush, xNetDKPush.valuetyp, DateTime.Now, 0, 0, 0.0,
                                                        Header & Environment.NewLine & Content, False, False, Nothing, DateTime.MinValue)
            End If

            ' Header and content are sent under the single language key en, and the subtitle is
            ' not part of the notification itself.
            DirectCast(GetModule(SiMonModuleID.OneSignal), OneSignalModule).SendNotification(headings, contents, Nothing, pushIds, Nothing)
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Each non-empty text gets its placeholders resolved and is followed by a comma. Texts A,
    ''' empty and C append A,C, to the file named by Ziel, with no line break and with the trailing
    ''' comma kept. Nothing is written when all five are empty.
    ''' </summary>
    Public Sub MeldungToFile(M As clsMeldung)
        Try
            Dim fileText As String = ""
            If Not String.IsNullOrEmpty(M.Text1) Then fileText = fileText & MeldungTextReplace(M.Text1) & ","
            If Not String.IsNullOrEmpty(M.Text2) Then fileText = fileText & MeldungTextReplace(M.Text2) & ","
            If Not String.IsNullOrEmpty(M.Text3) Then fileText = fileText & MeldungTextReplace(M.Text3) & ","
            If Not String.IsNullOrEmpty(M.Text4) Then fileText = fileText & MeldungTextReplace(M.Text4) & ","
            If Not String.IsNullOrEmpty(M.Text5) Then fileText = fileText & MeldungTextReplace(M.Text5) & ","
            If Not String.IsNullOrEmpty(fileText) Then File.AppendAllText(M.Ziel, fileText)
        Catch ex As Exception
            Me.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces each {name} with the DK's LastValue, {name,D} with its Datum, and {name,N} with the
    ''' values loaded for that DK and count, joined by line breaks. An unknown DK, an unknown option
    ''' or more than one comma gives $DataKonfig:name$, and an unknown DK with D gives
    ''' $DataKonfigDATE:name$. Example: Temp {Kessel} becomes Temp 42 when Kessel's LastValue is 42.
    ''' </summary>
    Public Overrides Function MeldungTextReplace(meldungsText As String) As String
        Try
            If meldungsText.Contains("{") AndAlso meldungsText.Contains("}") Then
                Dim startPos As Long = 0
                Dim endPos As Long = 0
                startPos = meldungsText.IndexOf("{")
                endPos = meldungsText.IndexOf("}")

                ' Positions are searched again from the start after each replacement because the
                ' text length changes; the loop ends once no { or no } remains.
                While startPos >= 0 AndAlso endPos >= 0
                    If endPos > startPos Then
                        Dim dkName As String = meldungsText.Substring(CInt(startPos + 1), CInt(endPos - startPos - 1))

                        If dkName.Contains(",") Then
                            ' Only the first part is used as the DK name; the second part selects
                            ' the option.
                            Dim parts As String() = dkName.Split(",", StringSplitOptions.None)
                            dkName = parts(0)

                            If parts.Count = 2 Then
                                If parts(1) = "D" Then
                                    Dim dateDK As clsDataKonfig = Nothing
                                    If NewDKCacheDictionary.TryGetValue(dkName, dateDK) Then
                                        meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                        meldungsText = meldungsText.Insert(CInt(startPos), CStr(dateDK.Datum))
                                    Else
                                        meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                        meldungsText = meldungsText.Insert(CInt(startPos), "$DataKonfigDATE:" & dkName & "$")
                                    End If
                                ElseIf PortingFromFramework.IsNumeric(parts(1)) Then
                                    Dim werte As New ObservableCollection(Of clsWertMig)
                                    Dim topDK As clsDataKonfig = Nothing
                                    If NewDKCacheDictionary.TryGetValue(dkName, topDK) Then
                                        ' The number after the comma is passed as the count to
                                        ' LoadWerteByDataKonfigAndTop. For example, {Kessel,3}
                                        ' asks for three values of Kessel.
                                        werte = xNetDB.LoadWerteByDataKonfigAndTop(topDK.ID, Convert.ToInt64(parts(1)))
                                        If Not PortingFromFramework.IsNothing(werte) Then
                                            meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                            Dim werteText As String = ""
                                            For Each wert As clsWertMig In werte
                                                If werteText = "" Then
                                                    werteText = CStr(wert.Wert)
                                                Else
                                                    werteText = werteText & Environment.NewLine & wert.Wert
                                                End If
                                            Next
                                            ' An empty result still removes the braces and leaves
                                            ' the marker in their place.
                                            If werteText = "" Then werteText = "$DataKonfig:" & dkName & "$"
                                            meldungsText = meldungsText.Insert(CInt(startPos), werteText)
                                        End If
                                    Else
                                        meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                        meldungsText = meldungsText.Insert(CInt(startPos), "$DataKonfig:" & dkName & "$")
                                    End If
                                Else
                                    meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                    meldungsText = meldungsText.Insert(CInt(startPos), "$DataKonfig:" & dkName & "$")
                                End If
                            Else
                                meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                meldungsText = meldungsText.Insert(CInt(startPos), "$DataKonfig:" & dkName & "$")
                            End If
                        Else
                            Dim valueDK As clsDataKonfig = Nothing
                            If NewDKCacheDictionary.TryGetValue(dkName, valueDK) Then
                                meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                meldungsText = meldungsText.Insert(CInt(startPos), valueDK.LastValue)
                            Else
                                meldungsText = meldungsText.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                                meldungsText = meldungsText.Insert(CInt(startPos), "$DataKonfig:" & dkName & "$")
                            End If
                        End If

                        startPos = meldungsText.IndexOf("{")
                        endPos = meldungsText.IndexOf("}")
                    Else
                        ' When a } comes before the first {, the search moves to the first } after
                        ' that {. In a}b{c}, { is at position 3 and the first } is at 1, so the
                        ' search restarts from 3 and finds 5.
                        endPos = meldungsText.IndexOf("}", CInt(startPos))
                    End If
                End While
            End If
        Catch ex As Exception
            Me.LogError(ex)
        End Try

        Return meldungsText
    End Function

    ''' <summary>
    ''' Works like the simple form of MeldungTextReplace for recipient strings. An unknown DK name
    ''' is logged and the placeholder is removed without a marker, so {Empfaenger1};{Unbekannt}
    ''' becomes the first DK's LastValue followed by a semicolon.
    ''' </summary>
    Public Function MailZielReplace(zielString As String) As String
        Try
            If zielString.Contains("{") AndAlso zielString.Contains("}") Then
                Dim startPos As Long = 0
                Dim endPos As Long = 0
                startPos = zielString.IndexOf("{")
                endPos = zielString.IndexOf("}")

                While startPos >= 0 AndAlso endPos >= 0
                    If endPos > startPos Then
                        Dim dkName As String = zielString.Substring(CInt(startPos + 1), CInt(endPos - startPos - 1))
                        Dim foundDK As clsDataKonfig = Nothing
                        If NewDKCacheDictionary.TryGetValue(dkName, foundDK) Then
                            zielString = zielString.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                            zielString = zielString.Insert(CInt(startPos), foundDK.LastValue)
                        Else
                            LogInfo("DataKonfig " & dkName & " ist nicht bekannt.")
                            zielString = zielString.Remove(CInt(startPos), CInt(endPos - startPos + 1))
                            zielString = zielString.Insert(CInt(startPos), "")
                        End If

                        startPos = zielString.IndexOf("{")
                        endPos = zielString.IndexOf("}")
                    Else
                        ' Same recovery as in MeldungTextReplace: a } that comes before the { is
                        ' skipped by searching again from the { position.
                        endPos = zielString.IndexOf("}", CInt(startPos))
                    End If
                End While
            End If
        Catch ex As Exception
            ' On an exception the string is returned as far as it was replaced at that point.
            Me.LogError(ex)
        End Try

        Return zielString
    End Function

End Class
