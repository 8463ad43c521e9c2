' Gives macros and formulas access to the shared cache by data point name: reading the last and
' previous values, running compiled formula functions, dispatching macros, queuing weather
' requests, logging, and creating or updating data point configurations in the database. The
' MacroWert property ties these together by first ensuring a configuration through MacroDataKonfig
' and then handing it to the MacroWert overload that takes a clsDataKonfig. Creation runs under
' DKAnlegenLockObject, and a placeholder entry with ID -1337 holds the name in
' NewDKCacheDictionary until the database write finishes.
Option Explicit On


Imports FirebirdSql.Data.FirebirdClient
Imports Knx.Bus.Common
Imports Knx.Falcon
Imports Knx.Falcon.Configuration
Imports Knx.Falcon.Sdk
Imports Microsoft.Win32
Imports MQTTnet
Imports MQTTnet.Client
Imports MQTTnet.Server
Imports NModbus
Imports Opc.Ua
Imports Opc.Ua.Client
Imports SharpSnmpLib
Imports SharpSnmpLib.Messaging
Imports SIMON
Imports SiMon_BACnet.BACnet
Imports SiMon_Classes
Imports SiMon_Classes.My.Resources
Imports GarroDor.Library.Constants
Imports SiMon_Logging
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.ServiceProcess
Imports TwinCAT.Ads
Imports DataKonfigTyp = SiMon_Classes.clsDataKonfig.DataKonfigTyp

''' <summary>
'''  Hier sämtliche Listen ablegen damit die laufende Bearbeitung immer
''' mit der selben Instanz arbeitet.
''' </summary>
Partial Public Class clsCache
    Inherits clsCacheBase

    ''' <summary>
    ''' Returns the last value of the named data point, taken from the field that matches its
    ''' valuetyp. For example, a point of type _Numeric yields lastvaluenumeric. An unknown name, or
    ''' any exception, yields the integer 0 instead.
    ''' </summary>
    Public Overrides Function Wert(sName As String) As Object
        Try
            Dim myDK As clsDataKonfig, myWert As Object


            ' TryGetValue tests for the name and fetches the configuration in one dictionary call.
            If NewDKCacheDictionary.TryGetValue(sName, myDK) Then
                Select Case myDK.valuetyp
                    Case DataKonfigTyp._Bool
                        myWert = myDK.lastvaluebool
                    Case DataKonfigTyp._Integer
                        myWert = myDK.lastvalueint
                    Case DataKonfigTyp._Numeric
                        myWert = myDK.lastvaluenumeric
                    Case DataKonfigTyp._String
                        myWert = myDK.lastvaluetext
                    Case DataKonfigTyp._String
                        myWert = myDK.lastvaluetext
                    Case DataKonfigTyp._DateTime
                        myWert = myDK.lastvaluedatetime
                    Case Else

                End Select

            Else
                ' A missing name returns 0 rather than Nothing, so a caller cannot tell a missing
                ' point from a stored zero.
                myWert = 0
            End If

            Return myWert

        Catch ex As Exception
            ' Uses the same 0 fallback as an unknown name, so macros get a value and not an
            ' exception.
            Dim myWert As Object = 0
            LogError(ex)
            Return myWert
        End Try
    End Function
    ''' <summary>
    ''' Returns baseRetval when sName is not among CachedFormeln or when the call fails. Otherwise
    ''' it returns the result of the static method "Func" &amp; sName on the formula module's
    ''' compiled type. For example, sName "Heizung" invokes FuncHeizung(Me).
    ''' </summary>
    Public Function FormelAuswerten(sName As String, Optional baseRetval As Double = 0) As Object
        Dim retval As Object = baseRetval

        Try

            ' This check uses ordinary case-sensitive string equality, while the reflective call
            ' below ignores case. Only names listed exactly in CachedFormeln get past it.
            If Not CachedFormeln.Select(Function(x) x.sName).Contains(sName) Then
                Return retval
            End If

            Dim myArgs() As Object
            ' The formula function receives this cache instance as its only argument.
            myArgs = {Me}

            Dim invokeFlags As Reflection.BindingFlags
            ' Static, together with a Nothing target, means only public Shared methods are found.
            ' IgnoreCase makes "funcx" and "FuncX" equivalent.
            invokeFlags = Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Static
            ' If the module is not a FormelModule, DirectCast throws and the catch below handles
            ' it. If the invocation itself throws, retval keeps baseRetval because the assignment
            ' never completes.
            retval = DirectCast(GetModule(SiMonModuleID.Formel), FormelModule).FormelAssembly.InvokeMember("Func" & sName, invokeFlags, Nothing, Nothing, myArgs, Nothing)

        Catch ex As Exception
            LogError(ex)
        End Try

        Return retval

    End Function


    ''' <summary>
    ''' Führt ein fertiges Macro mit der Funktion MacroAusfuehren aus und übergibt dieser Methode Referenz auf den zugehörigen Worker
    ''' </summary>
    ''' <param name="_MacroSName"></param>
    ''' <param name="_Worker"></param>
    ''' <param name="_Trigger"></param>
    Public Sub MacroAusfuehren(_MacroSName As String, _Worker As clsSiMonMFRBackgroundWorker, Optional _Trigger As String = "")

        Try

            ' FirstOrDefault takes the first macro with an exactly matching sName. Further
            ' duplicates are ignored, and an unknown name leaves myMacro as Nothing.
            Dim myMacro As clsMacro = Me.CachedMacros.FirstOrDefault(Function(x) x.sName = _MacroSName)

            If Not IsNothing(myMacro) Then
                ' The trigger string, empty by default, and the worker are passed unchanged to the
                ' macro module.
                DirectCast(GetModule(SiMonModuleID.Macros), MacroModule).MacroAuswerten(myMacro, _Trigger, _Worker)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Führt ein fertiges Macro für eine Regel aus und übergibt als Auslöser den Namen der Regel
    ''' </summary>
    ''' <param name="_MacroSName"></param>
    ''' <param name="_RegelSName"></param>
    ''' <param name="_Worker"></param>
    Public Sub MacroAusfuehrenForRegel(_MacroSName As String, _RegelSName As String, Optional _Worker As clsSiMonMFRBackgroundWorker = Nothing)

        Try

            ' The lookup rule matches MacroAusfuehren, so an unknown macro name is silently
            ' skipped.
            Dim myMacro As clsMacro = Me.CachedMacros.FirstOrDefault(Function(x) x.sName = _MacroSName)

            If Not IsNothing(myMacro) Then
                ' The trigger is the rule name prefixed with "Regel". For example, rule "Frost"
                ' gives "RegelFrost". _Worker may be Nothing here.
                DirectCast(GetModule(SiMonModuleID.Macros), MacroModule).MacroAuswerten(myMacro, "Regel" & _RegelSName, _Worker)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    '''  Speichert ggf. nicht vorhandene Möglichkeit Daten in die DB abzulegen.
    ''' </summary>
    ''' <param name="_sName"></param>
    ''' <param name="_bez"></param>
    ''' <param name="_timePeriod"></param>
    ''' <param name="_history"></param>
    ''' <remarks></remarks>
    Public Sub addRealDataKonfig(_sName As String, Optional _bez As String = "",
                            Optional _timePeriod As Integer = 0,
                            Optional _history As Integer = 1,
                            Optional _valuetyp As clsDataKonfig.DataKonfigTyp = DataKonfigTyp._String,
                            Optional _einheit As String = "",
                            Optional _MaxHistoryCount As Long = 0)


        ' The method does nothing when the name is already in NewDKCacheDictionary. The check is
        ' not under DKAnlegenLockObject, unlike MacroDataKonfig.
        Try


            'Die Live-Daten werden in der DB gespeichert, wenn sich die Werte wirklich 
            'ändern.

            If NewDKCacheDictionary.ContainsKey(_sName) Then
                'Nur neue Realdaten DataKonfigs anegen.
                Return
            End If


            Dim myDK As New clsDataKonfig
            With myDK
                .sName = _sName
                ' An empty description falls back to the technical name, so "Temp1" with no bez
                ' gets bez "Temp1".
                If _bez = "" Then _bez = _sName
                .bez = _bez
                .timePeriod = _timePeriod
                .history = _history
                .valuetyp = _valuetyp
                .Einheit = _einheit
                .MaxHistoryCount = _MaxHistoryCount


                If xNetDB IsNot Nothing Then
                    ' The configuration is upserted by sName, and the first returning value of the
                    ' first result becomes the database ID.
                    Dim myRet As clsDKWriteOutput = xNetDB.WriteDataKonfigs(enumDKWriteType.upsertFullBySNameReturningID.GetDKWriteInput(), .ToList)
                    .ID = CLng(myRet.Results(0).ReturningValues(0).ReturningValue)
                Else
                    ' Without a database connection the ID is -1. MacroDataKonfig treats any ID <=
                    ' 0 other than -999 as not yet created and retries the database write there.
                    .ID = -1
                End If

            End With


            ' The cache entry is then requested by name with type _nix and the given unit.
            AddToDataKCollIfNotExists(_sName, DataKonfigTyp._nix, _einheit)

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    Public Overrides Sub MacroWetter(sName As String, longitude As String, latitude As String)
        Try

            ' Queues a weather request on the weather collector module's WetterStack. Its target
            ' time is one minute after the system date-time data point's value, so a LastValue of
            ' 10:00 gives 10:01. Date.Parse uses the current culture.
            DirectCast(GetModule(SiMonModuleID.WetterSammler), WetterSammlerModule).WetterStack.Add(New WetterStackStruct With {
                                                                                                         .Name = sName,
                                                                                                         .latitude = latitude,
                                                                                                         .longitude = longitude,
                                                                                                         .zielausfuehrung = Date.Parse(xNetDKDateTime.LastValue).AddMinutes(1)
                                                                                                         })
        Catch ex As Exception
            LogError(ex)

        End Try
    End Sub

#Region "Scripting values"
    ''' <summary>
    ''' Gibt ein clsDatakonfig für das Macro zurück.
    ''' </summary>
    ''' <param name="_sName"></param>
    ''' <param name="CreateDK"></param>
    ''' <param name="asTemp"></param>
    ''' <returns></returns>
    Public Function MacroDataKonfig(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Integer = 1,
                              Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "",
                              Optional maxValue As Double = 0.0, Optional minValue As Double = 0.0, Optional valueChangeRange As Long = 0, Optional valueChangeTimeRange As Long = 0,
                              Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As clsDataKonfig
        ' Returns the named configuration and creates it if needed when CreateDK is set. It
        ' returns Nothing when CreateDK is False and the name is unknown. An existing point with
        ' ID > 0 is returned unchanged, and all other parameters are ignored. A point with ID <= 0
        ' (except -999) is rewritten and stored only when CreateDK is True and asTemp is False.
        Dim myDK As clsDataKonfig = Nothing

        ' Every exception is logged in the outer catch, so callers receive whatever myDK holds at
        ' that moment instead of an exception.
        Try
            '1. Den DataKonfig bei Bedarf anlegen / bzw. anpassen
            '2. Den DataKonfig als temporär setzen.

            If NewDKCacheDictionary.TryGetValue(_sName, myDK) Then
                'Vorhanden, ggf. anpassen
                If myDK.ID <= 0 AndAlso myDK.ID <> -999 Then
                    'Prüfen, ob evtl. jetzt angelegt werden kann:

                    If CreateDK AndAlso Not asTemp Then
                        ' The lock serializes creation across threads. A thread that finds the
                        ' -1337 placeholder with CreateDK and not asTemp also ends up here,
                        ' because -1337 is <= 0 and not -999.
                        SyncLock DKAnlegenLockObject
                            ' After waiting on the lock, another thread may already have stored
                            ' the point. An ID > 0 then means it is returned without a second
                            ' write.
                            If NewDKCacheDictionary.TryGetValue(_sName, myDK) AndAlso myDK.ID > 0 Then Return myDK
                            ' Nur Daten fortschreiben, wenn neu gesetzt - ansonsten idR. zu viele Änderungen (sendenBetweenSensoren, etc)

                            If bez = "" Then bez = _sName

                            myDK.bez = bez
                            myDK.history = history
                            ' MaxHistoryCount is only adopted when history writing is active and a
                            ' positive count is given. Otherwise the existing limit stays.
                            If myDK.IsWriteHistory() AndAlso MaxHistoryCount > 0 Then myDK.MaxHistoryCount = MaxHistoryCount



                            ' The update time comes from the system date-time data point rather
                            ' than the machine clock.
                            myDK.lastvalueupdate = Convert.ToDateTime(xNetDKDateTime.LastValue)

                            myDK.timePeriod = timePeriod
                            myDK.sName = _sName
                            myDK.Einheit = einheit
                            myDK.maxValue = maxValue
                            myDK.minValue = minValue
                            myDK.valueChangeRange = valueChangeRange
                            myDK.valueChangeTimeRange = valueChangeTimeRange
                            ' The boolean is stored as an integer: True becomes 1, False becomes
                            ' 0.
                            myDK.onlyOnChange = Convert.ToInt32(onlyOnChange)
                            ' The integer valuetyp parameter is cast directly to the enum without
                            ' range checking.
                            myDK.valuetyp = CType(valuetyp, clsDataKonfig.DataKonfigTyp)
                            myDK.Dezimalen = dezimalen
                            myDK.ViewerVariable = ViewerDK
                            myDK.ReadOnly = [ReadOnly]
                            myDK.Revisionssicher = Revisionssicher
                            myDK.IsConfig = IsConfigDK
                            ' The returned ID replaces the non-positive one, so later calls see ID
                            ' > 0 and skip this branch.
                            Dim myret As clsDKWriteOutput = xNetDB.WriteDataKonfigs(enumDKWriteType.upsertFullBySNameReturningID.GetDKWriteInput(), myDK.ToList)
                            myDK.ID = myret.Results(0).ReturningValues(0).ReturningValue
                            ' Connected websocket clients receive the updated configuration while
                            ' the lock is still held.
                            Call DirectCast(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(myDK)
                        End SyncLock
                    End If


                End If


            Else
                ' With CreateDK False and an unknown name, nothing is created and myDK stays
                ' Nothing.
                If CreateDK Then
                    SyncLock DKAnlegenLockObject
                        'Anlegen
                        If NewDKCacheDictionary.TryGetValue(_sName, myDK) Then
                            'Mittlerweile angelegt, keine Aktion.
                            Return myDK
                        End If

                        ' The placeholder holds the name while the lock is held. Callers reading
                        ' the dictionary outside the lock see it, and with asTemp True they get
                        ' this placeholder back from the first lookup.
                        NewDKCacheDictionary.TryAdd(_sName, New clsDataKonfig With {
                                                        .sName = _sName,
                                                        .ID = -1337
                                                    })
                        ' The inner Try exists only to remove the placeholder again if any
                        ' creation step fails.
                        Try

                        If bez = "" Then bez = _sName

                        If asTemp Then
                            ' The temporary path hands creation to AddTempDataKonfig. history,
                            ' timePeriod, onlyOnChange, MaxHistoryCount and IsConfigDK are not
                            ' passed to it.
                            myDK = AddTempDataKonfig(bez, _sName, basicValue, maxValue, minValue, valueChangeRange, valueChangeTimeRange, valuetyp, einheit, dezimalen, ViewerDK, [ReadOnly], Revisionssicher)

                        Else
                            myDK = New clsDataKonfig With {
                                .bez = bez,
                                .history = history,
                                .Einheit = einheit,
                                .valuetyp = valuetyp,
                                .LastValue = "",
                                .lastvalueupdate = Convert.ToDateTime(xNetDKDateTime.LastValue),
                                .timePeriod = timePeriod,
                                .maxValue = maxValue,
                                .minValue = minValue,
                                .valueChangeRange = valueChangeRange,
                                .valueChangeTimeRange = valueChangeTimeRange,
                                .sName = _sName,
                                .onlyOnChange = Convert.ToInt32(onlyOnChange),
                                .Dezimalen = dezimalen,
                                .ViewerVariable = ViewerDK,
                                .ReadOnly = [ReadOnly],
                                .Revisionssicher = Revisionssicher
                            }

                            myDK.LastValue = basicValue

                            ' MaxHistoryCount follows the same rule as in the update branch: it
                            ' applies only with history writing and a positive count.
                            If myDK.IsWriteHistory() AndAlso MaxHistoryCount > 0 Then myDK.MaxHistoryCount = MaxHistoryCount


                            Dim myRet As clsDKWriteOutput = xNetDB.WriteDataKonfigs(enumDKWriteType.upsertFullBySNameReturningID.GetDKWriteInput(), myDK.ToList)

                            ' The returned value is converted with CLng before being stored as the
                            ' ID.
                            myDK.ID = CLng(myRet.Results(0).ReturningValues(0).ReturningValue)

                            DKCacheAdd(myDK, False)
                        End If


                        ' Both the temporary and the persistent path push the new configuration to
                        ' websocket clients.
                        Call DirectCast(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(myDK)
                        Catch
                            Dim myPlaceholder As clsDataKonfig = Nothing
                            ' The entry is only removed while it still carries -1337, so a
                            ' configuration that has already replaced the placeholder stays in the
                            ' cache.
                            If NewDKCacheDictionary.TryGetValue(_sName, myPlaceholder) AndAlso myPlaceholder.ID = -1337 Then NewDKCacheDictionary.TryRemove(_sName, myPlaceholder)
                            ' Rethrowing hands the error to the outer catch, which logs it and
                            ' returns myDK as it stands.
                            Throw
                        End Try

                    End SyncLock
                End If
            End If

        Catch ex As Exception
            LogError(ex)
        End Try


        Return myDK
    End Function


    ''' <summary>
    ''' The value goes into the argument slot matching the data point's type and the other slots get
    ''' zeros. notnull and unknown types write nothing. Errors are logged and not rethrown.
    ''' </summary>
    Public Sub SchreibeFunctionFrMacroDK(ByRef mydk As clsDataKonfig, myWert As Object)
        ' The timestamp is the machine clock Date.Now, not the system date-time data point. For a
        ' _Numeric point and 21.5, the integer and bool slots get 0, the numeric slot 21.5, the
        ' text slot "", and the date slot Date.MinValue.
        Try


            Select Case mydk.valuetyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, 0, myWert, 0.0, "", False, False, Nothing, Date.MinValue)

                Case clsDataKonfig.DataKonfigTyp._Integer
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, myWert, 0, 0.0, "", False, False, Nothing, Date.MinValue)

                Case clsDataKonfig.DataKonfigTyp._Numeric
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, 0, 0, myWert, "", False, False, Nothing, Date.MinValue)

                Case clsDataKonfig.DataKonfigTyp._String
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, 0, 0, 0.0, myWert, False, False, Nothing, Date.MinValue)

                Case clsDataKonfig.DataKonfigTyp._String
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, 0, 0, 0.0, myWert, False, False, Nothing, Date.MinValue)
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    ' The date value goes into the last argument, which the other cases fill with
                    ' Date.MinValue.
                    xNetDB.SchreibeDataWert2DB_ByDataKonfig(mydk, mydk.valuetyp, Date.Now, 0, 0, 0.0, "", False, False, Nothing, myWert)

                Case clsDataKonfig.DataKonfigTyp._nix
                    'nichts
                Case Else
            End Select


        Catch ex As Exception
            LogError(ex)

        End Try


    End Sub
    ''' <summary>
    '''  Gibt die Möglichkeit per Macro Neue Daten in die DB zu schreiben.
    '''  Statt dem normalen Error.LogIt wird hier ein Macro kommend gemarkt.
    ''' </summary>
    ''' <param name="myEx"></param>
    ''' <remarks></remarks>
    Public Overrides Sub ErrorLogForMacros(myEx As Exception)
        Try
            ' Errors raised while logging are swallowed, so a macro never fails because of its own
            ' error report.
            LogError(myEx)
        Catch
            'Keine Aktion
        End Try
    End Sub

    ''' <summary>
    '''  Gibt die Möglichkeit per Macro Neue Infos auszugeben.
    '''  Statt dem normalen Log.Info wird hier ein Macro kommend gemarkt.
    ''' </summary>
    ''' <param name="myS"></param>
    ''' <remarks>Macro: wird als [MAC] in das Meldungslerweiterungsfeld geschrieben</remarks>
    Public Overrides Sub LogMacro(myS As String)
        Try
            ' The message is written to the host log first and then pushed with the "[MAC]"
            ' marker.
            modLogWrapperHost.LogInfo(myS, False, False)
            PushLogCustom(myS, True, False, "[MAC]")
        Catch
            'Keine Aktion
        End Try
    End Sub

    ''' <summary>
    '''  Gibt die Möglichkeit per Macro Neue Zeitkritische Info in Log zu schreiben.
    ''' </summary>
    ''' <param name="myMessage"></param>
    ''' <remarks></remarks>

    Public Sub MyFastLog(myMessage As String)
        Try
            ' The message goes through the error channel, prefixed with "REALTIME:" and the local
            ' time, formatted by ToLongTimeString in the current culture.
            LogError(New Exception("REALTIME: " & Date.Now.ToLongTimeString & " " & myMessage))
        Catch
            'Keine Aktion
        End Try
    End Sub


    ''' <summary>
    ''' Obsolete with error set to True makes every compiled call to this member a compile-time
    ''' error. The body only returns callbackid.
    ''' </summary>
    <Obsolete("Should not be used", True)> Public Function SendWebSocket(method As String, Optional value As String = "", Optional callbackid As String = "", Optional nameforvalue As String = "value") As String

        Try


        Catch ex As Exception
            LogError(ex)
            Return callbackid
        End Try
        Return callbackid

    End Function


    ''' <summary>
    ''' Wert des beforelastvalue zurück geben
    ''' </summary>
    ''' <param name="_sName"></param>
    ''' <value></value> 
    Default Public Overrides ReadOnly Property DKBeforeLastValue(_sName As String) As Object
        Get
            ' This is the default property, so cache("name") reads the previous value. A missing
            ' name or type _nix returns a bare New Object, unlike Wert, which returns 0.
            Dim myWert As New Object
            Dim myDK As Object = Nothing

            If NewDKCacheDictionary.TryGetValue(_sName, myDK) Then
                ' myDK is typed Object, so the member accesses below are resolved at run time.
                Select Case myDK.valuetyp
                    Case DataKonfigTyp._Bool
                        myWert = myDK.beforelastvaluebool
                    Case DataKonfigTyp._Integer
                        myWert = myDK.beforelastvalueint
                    Case DataKonfigTyp._Numeric
                        myWert = myDK.beforelastvaluenumeric
                    Case DataKonfigTyp._String
                        myWert = myDK.beforelastvaluetext
                    Case DataKonfigTyp._String
                        myWert = myDK.beforelastvaluetext
                    Case DataKonfigTyp._DateTime
                        myWert = myDK.beforelastvaluedatetime
                    Case DataKonfigTyp._nix
                        'Keine Aktion
                    Case Else
                        'Keine Aktion
                End Select
            End If

            Return myWert

        End Get
    End Property
    ''' <summary>
    ''' Hier kann an ein Macro ein Wert geschrieben werden, der außerhalb eventuell bereits existiert. FKT dient zur Vereinfachung
    ''' Ist der Wert bereits als DataKonfig vorhanden, kann mit einer anderen Funktion direkt darein geschrieben werden.
    ''' </summary>
    ''' <param name="_sName"></param>
    ''' <param name="CreateDK"></param>
    ''' <param name="asTemp"></param>
    ''' <param name="history"></param>
    ''' <param name="timePeriod"></param>
    ''' <param name="valuetyp"></param>
    ''' <param name="einheit"></param>
    ''' <param name="basicValue"></param>
    ''' <param name="maxValue"></param>
    ''' <param name="minValue"></param>
    ''' <param name="valueChangeRange"></param>
    ''' <param name="valueChangeTimeRange"></param>
    ''' <param name="onlyOnChange"></param>
    ''' <param name="MaxHistoryCount"></param>
    ''' <param name="bez"></param>
    ''' <param name="dezimalen"></param>
    ''' <param name="ViewerDK"></param>
    ''' <param name="ReadOnly"></param>
    ''' <param name="WriteLastValue"></param>
    ''' <value></value>
    Public Overrides Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0.0, Optional minValue As Double = 0.0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional WriteLastValue As Boolean = True, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As Object
        Get
            ' The history flag and WriteLastValue are combined into a single integer, which
            ' MacroDataKonfig receives as its history argument.
            Dim _historyWriteType As Integer = clsDataKonfig.GenerateHistoryIntFromInfo(history, WriteLastValue)
            ' This ensures, and if needed creates, the configuration before its value is read.
            Dim myDK As clsDataKonfig = MacroDataKonfig(_sName, CreateDK, asTemp, _historyWriteType, timePeriod, valuetyp, einheit, basicValue, maxValue, minValue, valueChangeRange, valueChangeTimeRange, onlyOnChange, MaxHistoryCount, bez, dezimalen, ViewerDK, [ReadOnly], Revisionssicher, IsConfigDK)
            ' Reading the value is delegated to the MacroWert overload that takes a clsDataKonfig.
            Dim myWert As Object = MacroWert(myDK)
            myDK = Nothing
            Return myWert
        End Get
        Set(value As Object)

            ' The setter prepares the history value the same way as the getter, so reading and
            ' writing create identical configurations.
            Dim _historyWriteType As Integer = clsDataKonfig.GenerateHistoryIntFromInfo(history, WriteLastValue)
            Dim myDK As clsDataKonfig = MacroDataKonfig(_sName, CreateDK, asTemp, _historyWriteType, timePeriod, valuetyp, einheit, basicValue, maxValue, minValue, valueChangeRange, valueChangeTimeRange, onlyOnChange, MaxHistoryCount, bez, dezimalen, ViewerDK, [ReadOnly], Revisionssicher, IsConfigDK)

            ' Writing the value is delegated to the MacroWert overload that takes the
            ' configuration.
            MacroWert(myDK) = value
            myDK = Nothing
        End Set
    End Property
#End Region

End Class
