' Extends the cache with name-sorted collections, a lock-guarded xNet value store, and
' registration of DataKonfig objects in name-keyed dictionaries. OrderCache replaces each cached
' collection with a newly built, sorted collection. Every xNet value-store method takes
' xNetValueStorageLock before touching the dictionary, so writes never interleave with the
' snapshot taken by GetCopyOfXNetValueStorage. AddTempDataKonfig builds a DataKonfig, parses its
' start value by type and hands it to DKCacheAdd, which may swap it for an instance already cached
' under the same name. OverrideDKProperties and the update path of DKCacheAdd both copy writable
' public properties by reflection, while GetHostAssemblyVersion turns a DataKonfig value into a
' Version with a fallback.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports CommunityToolkit.Mvvm.ComponentModel
Imports CryptWithSalt

Partial Public MustInherit Class clsCacheBase
    Inherits ObservableObject

    ''' <summary>
    ''' Each collection is sorted in its own Try, so one failing collection (for example an item
    ''' whose sort key is Nothing, which makes ToLower throw) is logged under its own name while the
    ''' rest are still sorted. A new ObservableCollection is assigned each time, so any reference to
    ''' the old instance keeps the unsorted order.
    ''' </summary>
    Public Sub OrderCache()
        Try
            Try
                If Not IsNothing(CachedMeldungen) Then
                    ' OrderBy is stable and compares lower-cased names in the current culture, so
                    ' "beta", "Alpha", "alpha" becomes "Alpha", "alpha", "beta", and the two names
                    ' that differ only in case keep their original relative order.
                    CachedMeldungen = New ObservableCollection(Of clsMeldung)(CachedMeldungen.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                ' The collection name is logged first so the following exception entry can be tied
                ' to the collection that failed.
                LogInfo("CachedMeldungen", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedRegeln) Then
                    CachedRegeln = New ObservableCollection(Of clsRegel)(CachedRegeln.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedRegeln", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedFormeln) Then
                    CachedFormeln = New ObservableCollection(Of clsFormel)(CachedFormeln.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedFormeln", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedMailClients) Then
                    CachedMailClients = New ObservableCollection(Of clsMail)(CachedMailClients.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedMailClients", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedMacros) Then
                    CachedMacros = New ObservableCollection(Of clsMacro)(CachedMacros.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedMacros", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedMacroVorlagen) Then
                    CachedMacroVorlagen = New ObservableCollection(Of clsMacroVorlage)(CachedMacroVorlagen.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedMacroVorlagen", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedFilterIN) Then
                    ' Filters are ordered by sourceSimon instead of sName.
                    CachedFilterIN = New ObservableCollection(Of clsFilterIN)(CachedFilterIN.OrderBy(Function(x) x.sourceSimon.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedFilterIN", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedSchemaXAML) Then
                    For Each schema As clsSchemaXAML In CachedSchemaXAML
                        ' A missing bez gets a default label before sorting; the sort itself still
                        ' uses sName, so a null sName still throws and is logged below.
                        If IsNothing(schema.bez) Then
                            schema.bez = "Neues Schema"
                        End If
                    Next
                    CachedSchemaXAML = New ObservableCollection(Of clsSchemaXAML)(CachedSchemaXAML.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedSchemaXAML", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedUser) Then
                    ' Users are ordered by Benutzername, not sName.
                    CachedUser = New ObservableCollection(Of clsUser)(CachedUser.OrderBy(Function(x) x.Benutzername.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedUser", True)
                LogError(ex, True)
            End Try
            Try
                If Not IsNothing(CachedExports) Then
                    CachedExports = New ObservableCollection(Of clsExport)(CachedExports.OrderBy(Function(x) x.sName.ToLower.ToString()))
                End If
            Catch ex As Exception
                LogInfo("CachedExports", True)
                LogError(ex, True)
            End Try
        Catch ex As Exception
            ' Each inner block already catches everything, so this handler is reached only if one
            ' of the logging calls inside those handlers throws.
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Both SendUDP overloads have empty bodies, so calling them has no effect.
    ''' </summary>
    <Obsolete("Sending udp using the cache is obsolete.")>
    Public Sub SendUDP(_feld1 As String, _feld2 As String, _feld3 As String, _feld4 As String, _feld5 As String, _feld6 As String, Optional OnlyIP As String = "", Optional OptionalIName As String = "", Optional OptionalITyp As clsSiMonInstanz.InstanzTyp = clsSiMonInstanz.InstanzTyp._Unknown)
    End Sub

    <Obsolete("Sending udp using the cache is obsolete.")>
    Public Shared Sub SendUDP(ByVal senderName As String, ByVal ip As String, ByVal port As Integer, ByVal data As List(Of String), ByVal encryption As CryptWithSalt)
    End Sub

    'prüft die Existens eines XNSystem-Eintrag
    Public Function GetXNSystemEntry(_bez As String) As clsXNSystem
        Dim xNetSys As clsXNSystem
        ' A missing or empty list returns Nothing. The match ignores case and the first hit wins.
        ' A null _bez or BEZ throws.
        If CachedXNSystem Is Nothing Then
            Return Nothing
        ElseIf CachedXNSystem.Count = 0 Then
            Return Nothing
        Else
            ' ToLower on both sides uses the current culture; when no entry matches,
            ' FirstOrDefault also yields Nothing.
            xNetSys = CachedXNSystem.FirstOrDefault(Function(x) x.BEZ.ToLower() = _bez.ToLower())
            Return xNetSys
        End If
    End Function

    ''' <summary>
    ''' Empty base implementation; a derived cache can override it and receives "*" when the caller
    ''' passes no argument.
    ''' </summary>
    Public Overridable Sub ReloadIO(Optional IO As String = "*")
        'Do Nothing
    End Sub

    ''' <summary>
    ''' Löscht alle Einträge im xNet Wertespeicher
    ''' </summary>
    Public Sub ClearXNetValueStorage()
        Try
            ' Every value-store method locks this same object, so Clear cannot run while
            ' GetCopyOfXNetValueStorage is enumerating.
            SyncLock xNetValueStorageLock
                xNetValueStorage.Clear()
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Fügt einen Eintrag dem xNet Wertespeicher hinzu oder überschreibt ihn
    ''' </summary>
    ''' <param name="key">Der Key</param>
    ''' <param name="value">Der zugehörige Wert</param>
    Public Sub AddValueOrChangeToXNetValueStorage(ByVal key As String, ByVal value As Object)
        Try
            SyncLock xNetValueStorageLock
                ' The ContainsKey check and the write happen under one lock, so the
                ' insert-or-overwrite is atomic with respect to the other value-store methods.
                If Not xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Add(key, value)
                Else
                    xNetValueStorage(key) = value
                End If
            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Entfernt den Eintrag mit dem angegebenen Key aus dem xNet Wertespeicher
    ''' </summary>
    ''' <param name="key">Der Key des Eintrags, der entfernt werden soll</param>
    Public Sub RemoveValueFromXNetValueStorage(ByVal key As String)
        Try
            SyncLock xNetValueStorageLock
                ' A key that is not present is a silent no-op.
                If xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Remove(key)
                End If
            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub
    ''' <summary>
    ''' Fügt einen Eintrag dem xNet Wertespeicher hinzu
    ''' </summary>
    ''' <param name="key">Der Key</param>
    ''' <param name="value">Der zugehörige Wert</param>
    Public Sub AddValueToXNetValueStorage(ByVal key As String, ByVal value As Object)
        Try
            SyncLock xNetValueStorageLock
                ' Unlike AddValueOrChangeToXNetValueStorage, an existing entry wins: storing "A"=1
                ' and then calling this with "A"=2 leaves 1 in place and drops the new value
                ' without notice.
                If Not xNetValueStorage.ContainsKey(key) Then
                    xNetValueStorage.Add(key, value)
                End If
            End SyncLock

        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Function GetCopyOfXNetValueStorage() As Dictionary(Of String, Object)
        ' The copy holds the same value object references, so callers can enumerate it without the
        ' lock, but changes to mutable values are shared. If an exception interrupts the loop, the
        ' entries copied so far are still returned.
        Dim copy As New Dictionary(Of String, Object)
        Try
            SyncLock xNetValueStorageLock
                For Each kvp As KeyValuePair(Of String, Object) In xNetValueStorage
                    copy.Add(kvp.Key, kvp.Value)
                Next
            End SyncLock
        Catch ex As Exception
            LogError(ex, True)
        End Try

        Return copy
    End Function

    ''' <summary>
    ''' Add DataKonfig to cache.
    ''' In case DatakonfigByName already contains such a DK, the given DK object will be implicitly replaced with the cached DK object.
    ''' </summary>
    ''' <param name="DK">Passed DataKonfig. May be replaced by the cached object if an DK with the same name is already registered.</param>
    ''' <param name="addToSecondDictionary">"Escaped" DK names may be required in some cases and will be added to the second dictionary.</param>
    Public Sub DKCacheAdd(ByRef DK As clsDataKonfig, Optional addToSecondDictionary As Boolean = False)
        Try

            ' DK is ByRef, so on this early return and on every other path the caller's variable
            ' may end up pointing at a different object than the one passed in.
            If DK Is Nothing Then Return

            'Attempt to retrieve an existing cached DK
            Dim existingDK As clsDataKonfig = Nothing

            ' The lookup is by sName only; the incoming object's other properties play no part in
            ' deciding whether it counts as already cached.
            If NewDKCacheDictionary.TryGetValue(DK.sName, existingDK) Then
                'An DK with the same name is already registered in the cache, we want to update the settings of it
                If existingDK.ID <> -1337 Then 'Otherwise, we will overwrite previously loaded Values regularly
                    ' Only a cached entry with ID -1337 is refreshed from the incoming object. For
                    ' any other ID the caller just receives the cached instance and the values it
                    ' passed in are discarded.
                    DK = existingDK
                    Return
                End If
                ' The flag stays off while the properties are copied one by one and is switched
                ' back on after the loop.
                existingDK.LastValueTriggerEnabled = False

                'Update the instance directly
                Dim myProperty() As PropertyInfo = existingDK.GetType.GetProperties
                For Each itemProperty As PropertyInfo In myProperty
                    Try
                        'Do not attempt to change any readonly properties or properties requiring Arguments
                        Dim indexParameters() As ParameterInfo = itemProperty.GetIndexParameters()
                        If indexParameters.Any Then
                            Continue For
                        End If
                        If Not itemProperty.CanWrite Then Continue For

                        ' Indexed and read-only properties are skipped, but write-only ones are
                        ' not, so GetValue on such a property throws; that failure is logged for
                        ' that property alone and the loop goes on.
                        itemProperty.SetValue(existingDK, itemProperty.GetValue(DK))
                    Catch e As Exception
                        LogError(e, True)
                    End Try
                Next

                existingDK.LastValueTriggerEnabled = True

                'Returning the original object and thus replacing the newDK instance with the one "saved" in the cache
                DK = existingDK
            Else
                'Otherwise, just add it
                Dim DK_Name As String = DK.sName
                ' On this path only, a new name can also be entered in the escaped dictionary. An
                ' update of an existing entry never touches it.
                NewDKCacheDictionary.TryAdd(DK_Name, DK)

                If addToSecondDictionary Then
                    ' Dots become percent signs, e.g. "Anlage.Temp.Ist" is stored as
                    ' "Anlage%Temp%Ist", the same mapping GetDKCacheDictionaries declares for this
                    ' dictionary.
                    Dim DK_EscapedName As String = DK_Name.Replace("."c, "%"c)
                    NewDKCacheDictionaryX.TryAdd(DK_EscapedName, DK)
                End If
            End If
        Catch e As Exception
            LogError(e, True)
        End Try
    End Sub

    ''' <summary>
    ''' The returned object is whatever DKCacheAdd leaves in DK, so it can be an existing cached
    ''' instance rather than the one built here, and it is Nothing if anything throws.
    ''' </summary>
    Public Function AddTempDataKonfig(Bez As String, sName As String, Value As String, maxValue As Double, minValue As Double, valueChangeRange As Long, valueChangeTimeRange As Long, Optional valtyp As clsDataKonfig.DataKonfigTyp = clsDataKonfig.DataKonfigTyp._nix, Optional einheit As String = "", Optional dezimalen As Integer = 0, Optional viewerDK As Boolean = False, Optional [readonly] As Boolean = False, Optional Revisionssicher As Integer = 0) As clsDataKonfig
        Dim DK As New clsDataKonfig
        Try


            DK.bez = Bez
            ' ID -1 means a cached DK of the same name is only updated from this object if that
            ' cached DK has ID -1337. Otherwise the cached DK is returned unchanged.
            DK.ID = -1
            DK.sName = sName
            DK.ToRefresh = 0
            DK.history = 0
            DK.FilterOUT = 1
            DK.maxValue = maxValue
            DK.minValue = minValue
            DK.valueChangeRange = valueChangeRange
            DK.valueChangeTimeRange = valueChangeTimeRange
            DK.Einheit = einheit
            DK.Dezimalen = dezimalen
            DK.ViewerVariable = viewerDK
            DK.ReadOnly = [readonly]
            DK.Revisionssicher = Revisionssicher
            Select Case valtyp
                Case clsDataKonfig.DataKonfigTyp._Bool
                    ' In VB, Value = "" is also true for Nothing, so both become "0" and parse to
                    ' 0. A non-integer text such as "true" fails TryParse and leaves lastvaluebool
                    ' unset, while the type is still set.
                    If Value = "" Then Value = 0.ToString()
                    Dim lValue As Integer = 0
                    If Integer.TryParse(Value, lValue) Then
                        DK.lastvaluebool = lValue
                    End If
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._Bool
                Case clsDataKonfig.DataKonfigTyp._Integer
                    If Value = "" Then Value = 0.ToString()
                    Dim lValue As Long = 0
                    ' A value outside the Long range or with decimals, such as "3.5", fails to
                    ' parse and leaves lastvalueint at its default.
                    If Long.TryParse(Value, lValue) Then
                        DK.lastvalueint = lValue
                    End If
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._Integer
                Case clsDataKonfig.DataKonfigTyp._nix
                    ' The _nix type is stored as _String, and an empty value becomes the text "0",
                    ' whereas the _String case keeps "" as given.
                    If Value = "" Then Value = 0.ToString()
                    DK.lastvaluetext = Value
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._Numeric
                    If Value = "" Then Value = 0.ToString()
                    Dim lValue As Double = 0
                    ' Double.TryParse uses the current culture, so whether "3,5" or "3.5" is read
                    ' as three and a half depends on the machine's culture.
                    If Double.TryParse(Value, lValue) Then
                        DK.lastvalue = lValue
                    End If
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._Numeric
                Case clsDataKonfig.DataKonfigTyp._String
                    DK.lastvaluetext = Value
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._String
                Case clsDataKonfig.DataKonfigTyp._XAML
                    DK.lastvaluetext = Value
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._XAML
                Case clsDataKonfig.DataKonfigTyp._DateTime
                    ' An unparsable date leaves lastvaluedatetime unset. Types not listed in this
                    ' Select get no start value and no valuetyp.
                    Dim lValue As DateTime = Nothing
                    If DateTime.TryParse(Value, lValue) Then
                        DK.lastvaluedatetime = lValue
                    End If
                    DK.valuetyp = clsDataKonfig.DataKonfigTyp._DateTime
            End Select

            ' DK is passed ByRef, which is how a cached instance can replace the local object
            ' before it is returned.
            DKCacheAdd(DK)
        Catch ex As Exception
            DK = Nothing
        End Try
        Return DK
    End Function

    ''' <summary>
    ''' Copies values from newDKInfo onto inputDK, using the property list of inputDK's runtime
    ''' type. It also skips XmlIgnore-marked, write-only and ShouldSkipDuringReflection properties,
    ''' none of which DKCacheAdd excludes, and it leaves LastValueTriggerEnabled untouched. If
    ''' either argument is Nothing, it does nothing.
    ''' </summary>
    Public Sub OverrideDKProperties(inputDK As clsDataKonfig, newDKInfo As clsDataKonfig)
        Try
            If inputDK IsNot Nothing AndAlso newDKInfo IsNot Nothing Then
                Dim myProperty() As PropertyInfo = inputDK.GetType.GetProperties
                For Each itemProperty As PropertyInfo In myProperty
                    Try
                        'Do not attempt to change any readonly properties or properties requiring Arguments
                        Dim indexParameters() As ParameterInfo = itemProperty.GetIndexParameters()
                        Dim xmlIgnore As XmlIgnoreAttribute = itemProperty.GetCustomAttribute(Of XmlIgnoreAttribute)()

                        If xmlIgnore IsNot Nothing Then Continue For

                        If indexParameters.Length > 0 Then Continue For
                        If Not itemProperty.CanWrite Then Continue For
                        If Not itemProperty.CanRead Then Continue For
                        If itemProperty.ShouldSkipDuringReflection() Then Continue For

                        ' If newDKInfo is of a type that lacks this property, GetValue throws;
                        ' only that property is logged and skipped.
                        itemProperty.SetValue(inputDK, itemProperty.GetValue(newDKInfo))
                    Catch e As Exception
                        LogError(e, True)
                    End Try
                Next
            End If
        Catch ex As Exception
            LogError(ex, True)
        End Try
    End Sub

    Public Function GetDKCacheDictionaries() As List(Of DatakonfigCollection)
        Dim DKCacheDictionaries As New List(Of DatakonfigCollection)
        ' Each entry pairs a dictionary with the function that turns an sName into its key in that
        ' dictionary; the second function repeats the dot escaping done in DKCacheAdd.
        DKCacheDictionaries.Add(New DatakonfigCollection(NewDKCacheDictionary, Function(sname) sname, "dks"))
        DKCacheDictionaries.Add(New DatakonfigCollection(NewDKCacheDictionaryX, Function(sname) sname.Replace("."c, "%"c), "dks-escaped-dots"))
        Return DKCacheDictionaries
    End Function

    Public Sub AddBackgroundLogMessage(ByVal message As String, Optional ByVal timestamp As Date? = Nothing)
        ' Wraps the text in a clsDateString with default priority; a missing timestamp is passed
        ' on as Nothing rather than replaced here.
        AddBackgroundLogMessage(New clsDateString(message, timestamp, MessagePriority.Default))
    End Sub

    ' Retrieves the current host version from the DataKonfig object
    Public Overridable Function GetHostAssemblyVersion() As Version
        ' DefaultHostVersion is returned when the DataKonfig is Nothing, its value is blank, or
        ' its value does not parse. For example, "1.2.3" yields 1.2.3, while "5" (one component)
        ' or "v1.2" falls back.
        Dim dk As clsDataKonfig = Me.xNetDKHostAssemblyVersion

        If dk Is Nothing Then Return DefaultHostVersion
        Dim value As String = dk.LastValue
        If String.IsNullOrWhiteSpace(value) Then Return DefaultHostVersion
        Dim resultVersion As Version = Nothing
        If Version.TryParse(value, resultVersion) AndAlso resultVersion IsNot Nothing Then
            Return resultVersion
        Else
            Return DefaultHostVersion 'Fallback, we shouldn't NOT return a version. Pass the latest version known to us instead.
        End If
    End Function

    ''' <summary>
    ''' Plain auto-properties; each holds one DataKonfig reference and stays Nothing until assigned.
    ''' </summary>
    Public Property xNetDKDateTime As clsDataKonfig
    Public Property xNetDKToggleWebsocketPush As clsDataKonfig
    Public Property xNetDKJahr As clsDataKonfig
    Public Property xNetDKMonat As clsDataKonfig
    Public Property xNetDKTag As clsDataKonfig
    Public Property xNetDKStunde As clsDataKonfig
    Public Property xNetDKMinute As clsDataKonfig
    Public Property xNetDKSekunde As clsDataKonfig
    Public Property xNetDK100Ms As clsDataKonfig
    Public Property xNetDKPushIds As clsDataKonfig
    Public Property xNetDKDatum As clsDataKonfig
    Public Property xNetDKUhrzeitSekunde As clsDataKonfig
    Public Property xNetDKUhrzeitMinute As clsDataKonfig
    Public Property xNetDKTicks As clsDataKonfig
    Public Property xNetDKTicksMinuten As clsDataKonfig
    Public Property xNetDKBWCountFormeln As clsDataKonfig
    Public Property xNetDKBWCountMacros As clsDataKonfig
    Public Property xNetDKBWCountRegeln As clsDataKonfig
End Class
