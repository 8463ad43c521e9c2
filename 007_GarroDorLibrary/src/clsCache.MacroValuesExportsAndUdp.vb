' Maps script-level value access, exports and UDP traffic onto the cached data points and the
' database layer held in xNetDB. MacroWert and RegelWert read a data point's last value according
' to its valuetyp, and write new values through SchreibeDataWert2DB_ByDataKonfig stamped with the
' last value of xNetDKDateTime. RegelWert first resolves the point by name through
' MacroDataKonfig, which may create it. DoExport writes csv history for an export's targets, and
' MacroExport runs it by export name. The UDP members send strings from configured endpoints and
' register new receivers. AddToDataKCollIfNotExists finds a point in the cache or the database, or
' creates a temporary one.
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Diagnostics.Debug
Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports CryptoLib
Imports FirebirdSql.Data.FirebirdClient
Imports Knx.Bus.Common
Imports Knx.Falcon.Sdk
Imports MailKit
Imports MailKit.Security
Imports Microsoft.Extensions.DependencyInjection
Imports MimeKit
Imports Newtonsoft.Json
Imports OneOf.Types
Imports Opc.Ua
Imports Opc.Ua.Client
Imports SiMon_Chat_Layout
Imports SiMon_Classes
Imports SiMon_Classes.clsDataKonfig
Imports SiMon_Classes.PortingFromFramework.Concurrent
Imports SiMon_Common
Imports SiMon_Compilation
Imports GarroDor.DB
Imports SiMon_Logging
Imports SiMon_NeuralNetwork
Imports SiMon_Structures
Imports TwinCAT.Ads
Imports WebSockets

Partial Public Class clsCache


    Inherits SiMon_Classes.clsCacheBase


    ''' <summary>
    ''' Reads or writes the value of an already resolved data point, so unlike RegelWert it never
    ''' looks up or creates a point by name.
    ''' </summary>
    Public Overrides Property MacroWert(_inputDK As clsDataKonfig) As Object
        Get
            Dim myWert As Object = Nothing

            If Not IsNothing(_inputDK) Then

                ' The point's own valuetyp picks the field, so a _Integer point returns
                ' lastvalueint boxed as Object. A Nothing input or an unlisted type gives Nothing.
                Select Case _inputDK.valuetyp
                    Case DataKonfigTyp._Bool
                        myWert = _inputDK.lastvaluebool
                    Case DataKonfigTyp._Integer
                        myWert = _inputDK.lastvalueint
                    Case DataKonfigTyp._Numeric
                        myWert = _inputDK.lastvaluenumeric
                    Case DataKonfigTyp._String
                        myWert = _inputDK.lastvaluetext
                    Case DataKonfigTyp._String
                        myWert = _inputDK.lastvaluetext
                    Case DataKonfigTyp._DateTime
                        myWert = _inputDK.lastvaluedatetime
                    Case Else
                        myWert = Nothing
                End Select
            End If
            Return myWert
        End Get

        Set(value As Object)


            ' A Nothing data point or a Nothing value makes the assignment a silent no-op.
            If Not _inputDK Is Nothing Then


                If Not value Is Nothing Then

                    ' The write time is taken from the last value held by xNetDKDateTime, not from
                    ' the clock. There is no Try in this setter, so a value that
                    ' Convert.ToDateTime cannot handle raises to the caller.
                    Dim pk_time As Date = Convert.ToDateTime(xNetDKDateTime.LastValue)
                    Select Case _inputDK.valuetyp
                        Case DataKonfigTyp._Bool
                            ' Each branch writes only when the new value differs from the current
                            ' last value, so repeated equal assignments cause no database write.
                            ' The value lands in a different argument slot per type: bool in the
                            ' fifth, integer in the fourth, numeric in the sixth, text in the
                            ' seventh, date in the eleventh. For example, assigning 4 to a numeric
                            ' point holding 3.5 writes CDbl(4) in the sixth slot, while assigning
                            ' 3.5 writes nothing.
                            If _inputDK.lastvaluebool(True, 1) <> value Then
                                ' CInt turns a Boolean True into -1, while an assigned integer 1
                                ' stays 1.
                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, 0, CInt(value))
                            End If

                        Case DataKonfigTyp._Integer
                            If _inputDK.lastvalueint(True, 1) <> value Then
                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, CInt(value), 0, 0)
                            End If

                        Case DataKonfigTyp._Numeric

                            If _inputDK.lastvaluenumeric(True, 1) <> value Then

                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, 0, 0, CDbl(value))
                            End If

                        Case DataKonfigTyp._Numeric

                            If _inputDK.lastvaluetext(True, 1) <> value.ToString() Then

                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, 0, 0, 0, CStr(value))
                            End If

                        Case DataKonfigTyp._String
                            If _inputDK.lastvaluetext(True, 1) <> value.ToString() Then


                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, 0, 0, 0, CStr(value))
                            End If


                        Case DataKonfigTyp._DateTime

                            If _inputDK.lastvaluedatetime(True, 1) <> value Then

                                ' For dates the text slot gets an empty string and the two flags
                                ' and the object slot get False, False and Nothing, so the date
                                ' reaches the eleventh argument.
                                xNetDB.SchreibeDataWert2DB_ByDataKonfig(_inputDK, _inputDK.valuetyp, pk_time, 0, 0, 0, "", False, False, Nothing, CDate(value))
                            End If

                        ' Any other type is ignored without a write.
                        Case Else

                    End Select

                End If
            End If

        End Set


    End Property
    ''' <summary>
    ''' Reading can create the data point when CreateDK is True, because both accessors resolve it
    ''' through MacroDataKonfig with every creation option. MacroDataKonfig always receives True and
    ''' 0 in the places after valueChangeTimeRange and bez, whatever onlyOnChange and dezimalen
    ''' hold.
    ''' </summary>
    Public Overrides Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = DataKonfigTyp._Numeric, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object
        Get
            Dim history_int = 0
            ' The Boolean history flag is passed on as 1 or 0.
            If history = True Then history_int = 1

            Dim DK As clsDataKonfig = MacroDataKonfig(_sName, CreateDK, asTemp, history_int, timePeriod, valuetyp, einheit, basicValue, maxValue, minValue, valueChangeRange, valueChangeTimeRange, True, MaxHistoryCount, bez, 0)

            Dim Rc As Object


            ' The resolved point's stored valuetyp decides, not the valuetyp argument, so an
            ' existing point keeps its type.
            Select Case DK.valuetyp
                Case DataKonfigTyp._Bool

                    Rc = DK.lastvaluebool(True, 1)

                Case DataKonfigTyp._Integer

                    Rc = DK.lastvalueint(True, 1)

                Case DataKonfigTyp._Numeric

                    Rc = DK.lastvaluenumeric(True, 1)

                Case DataKonfigTyp._Numeric

                    Rc = DK.lastvaluetext(True, 1)

                Case DataKonfigTyp._String
                    Rc = DK.lastvaluetext(True, 1)

                Case DataKonfigTyp._DateTime

                    Rc = DK.lastvaluedatetime(True, 1)

                ' An unlisted type reads as 0, whereas MacroWert returns Nothing in that case.
                Case Else

                    Rc = 0

            End Select

            ' This only clears the local reference; the point stays in whatever cache
            ' MacroDataKonfig uses.
            DK = Nothing
            Return Rc

        End Get
        Set(value As Object)

            ' Unlike MacroWert, this setter writes on every assignment, without comparing against
            ' the last value.
            Dim history_int = 0
            If history = True Then history_int = 1
            Dim DK As clsDataKonfig
            DK = MacroDataKonfig(_sName, CreateDK, asTemp, history_int, timePeriod, valuetyp, einheit, basicValue, maxValue, minValue, valueChangeRange, valueChangeTimeRange, True, MaxHistoryCount, bez, 0)
            If Not PortingFromFramework.IsNothing(DK) Then
                Select Case DK.valuetyp
                    Case DataKonfigTyp._Bool
                        ' The argument slots match MacroWert: bool in the fifth, integer in the
                        ' fourth, numeric in the sixth, text in the seventh, date in the eleventh.
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), 0, CInt(value))

                    Case DataKonfigTyp._Integer
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), CInt(value), 0, 0)

                    Case DataKonfigTyp._Numeric
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), 0, 0, CDbl(value))

                    Case DataKonfigTyp._Numeric
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), 0, 0, 0, CStr(value))


                    Case DataKonfigTyp._String
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), 0, 0, 0, CStr(value))

                    Case DataKonfigTyp._DateTime
                        xNetDB.SchreibeDataWert2DB_ByDataKonfig(DK, DK.valuetyp, Convert.ToDateTime(xNetDKDateTime.LastValue), 0, 0, 0, "", False, False, Nothing, CDate(value))


                    Case Else

                End Select

            End If
            DK = Nothing
        End Set
    End Property


    ''' <summary>
    ''' Writes the history of the export's data points between von and bis to pfad: one file per
    ''' data point (filename_0, filename_1, ...), or one file for all when singleFile is set or a
    ''' Vorlage is given. The host has no spreadsheet writer, so only csv exports are written.
    ''' </summary>
    Public Overrides Sub DoExport(export As clsExport)
        Try
            If export Is Nothing Then Exit Sub
            If export.DateiTyp <> "csv" Then
                LogInfo($"Export {export.sName}: file type {export.DateiTyp} is not written by the host")
                Exit Sub
            End If
            Dim von, bis As Date
            ' An unreadable start date exports from Date.MinValue, and an unreadable end date
            ' exports up to the current time.
            If Not Date.TryParse(export.von, von) Then von = Date.MinValue
            If Not Date.TryParse(export.bis, bis) Then bis = Date.Now
            ' CreateDirectory does nothing when the folder already exists, so reruns do not fail
            ' here.
            System.IO.Directory.CreateDirectory(export.pfad)
            Dim allText As New System.Text.StringBuilder()
            For Each target As clsExportDataKonfigs In export.TargetDataKonfigs
                Dim dk As clsDataKonfig = Nothing
                Dim text As String = ""
                ' A target whose name is not in NewDKCacheDictionary still produces an empty file,
                ' or an empty line in the combined file.
                If NewDKCacheDictionary.TryGetValue(target.sName, dk) Then text = xNetDB.GetHistoryValuesSingleString(dk.ID, von, bis)
                If export.singleFile = 0 AndAlso export.Vorlage = "" Then
                    ' The index of the target in the list forms the name, so filename "log" with
                    ' the third target gives pfad\log_2.csv. IndexOf returns the first match, so a
                    ' target listed twice writes the same file twice. ChangeExtension replaces
                    ' anything after a dot in the name.
                    System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(System.IO.Path.Combine(export.pfad, export.filename & "_" & export.TargetDataKonfigs.IndexOf(target)), "csv"), text)
                Else
                    ' Each target's history is followed by a line break, in target order.
                    allText.AppendLine(text)
                End If
            Next
            ' The combined file uses the bare filename with a csv extension and is written once,
            ' after all targets are read.
            If export.singleFile <> 0 OrElse export.Vorlage <> "" Then System.IO.File.WriteAllText(System.IO.Path.ChangeExtension(System.IO.Path.Combine(export.pfad, export.filename), "csv"), allText.ToString())
        Catch ex As Exception
            ' Any failure stops the remaining targets and is only logged.
            LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Every cached export whose sName matches is run, so duplicate names export more than once. A
    ''' null or empty name does nothing.
    ''' </summary>
    Public Sub MacroExport(sName As String)

        Try

            If String.IsNullOrEmpty(sName) Then
                Exit Sub
            End If

            For Each Exp In CachedExports
                If Exp.sName = sName Then
                    DoExport(Exp)
                End If
            Next

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub


    ''' <summary>
    ''' When Crypt is nonzero, the string is encrypted through CryptClient before being
    ''' ASCII-encoded, so the receiver must decrypt with a matching key.
    ''' </summary>
    Public Overrides Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)

        Try

            Dim ascii As New ASCIIEncoding


            If Crypt <> 0 Then stringToSend = CryptClient.EncryptString(stringToSend)

            ' The default LocalIP serves as a marker meaning "send once from every local IPv4
            ' address in BindingIPs" instead of binding a single address.
            If LocalIP = "255.255.255.255" Then
                For Each bip In modNetwork.GetLocalIPv4Addresses(BindingIPs)

                    Try
                        ' Each sender binds one local address with SourcePort; 0 lets the system
                        ' pick a free port, so repeated sends may leave from different ports.
                        Using udpSender As New UdpClient(New IPEndPoint(bip, SourcePort))
                            udpSender.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                            udpSender.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1) ' 1 -> True / 0 -> False
                            udpSender.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)

                            udpSender.EnableBroadcast = True

                            ' The byte count comes from the string length, which matches because
                            ' ASCIIEncoding yields one byte per character and turns non-ASCII
                            ' characters into '?'.
                            udpSender.Send(ascii.GetBytes(stringToSend), stringToSend.Length, New System.Net.IPEndPoint(IPAddress.Parse(targetIP), targetport))
                        End Using
                    Catch ex As Exception
                        ' Failures are caught per address, so one down interface does not stop the
                        ' others. Errors whose message contains the localized unavailable-network
                        ' text are skipped without logging; this check depends on the system
                        ' language of the message.
                        If Not ex.Message.Contains("Ein Socketvorgang bezog sich auf ein nicht verfügbares Netzwerk") Then
                            LogError(ex)
                        End If

                    End Try
                Next

            Else
                ' A single send is made from the given address. An unparsable LocalIP or targetIP
                ' throws and ends in the outer handler.
                Using udpSender As New UdpClient(New IPEndPoint(IPAddress.Parse(LocalIP), SourcePort))
                    udpSender.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.Broadcast, 1)
                    udpSender.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.DontRoute, 1) ' 1 -> True / 0 -> False
                    udpSender.Client.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.IpTimeToLive, True)

                    udpSender.EnableBroadcast = True

                    udpSender.Send(ascii.GetBytes(stringToSend), stringToSend.Length, New System.Net.IPEndPoint(IPAddress.Parse(targetIP), targetport))
                End Using

            End If
        Catch ex As Exception
            ' The outer handler uses the same unavailable-network filter as the per-address one.
            If Not ex.Message.Contains("Ein Socketvorgang bezog sich auf ein nicht verfügbares Netzwerk") Then

                LogError(ex)
            End If

        End Try
    End Sub
    ''' <summary>
    ''' Sends through the receiver configured under sname, using its Port, its IP as the local bind
    ''' address and its Crypt flag, with SourcePort left at 0. An unknown name sends nothing.
    ''' </summary>
    Public Overrides Sub UDPSend(stringToSend As String, targetip As String, sname As String)
        Try
            Dim bUDP As clsBasicUDP
            bUDP = CachedBasicUDP. _
                        FirstOrDefault(Function(item As clsBasicUDP) item.sName = sname)

            If Not PortingFromFramework.IsNothing(bUDP) Then
                UDPSend(stringToSend:=stringToSend, targetport:=bUDP.Port, targetIP:=targetip, LocalIP:=bUDP.IP, Crypt:=bUDP.Crypt)
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' An existing name makes this a no-op, so a receiver is never replaced or updated here.
    ''' </summary>
    Public Overrides Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
        Try
            With Me
                If Not .CachedBasicUDP.Select(Function(x) x.sName).Contains(sname) Then
                    Dim nBasicUDP As New clsBasicUDP
                    Dim nBasicUDP1 As clsBasicUDP
                    nBasicUDP.Aktiv = aktiv
                    nBasicUDP.Crypt = crypt
                    nBasicUDP.IP = ip
                    nBasicUDP.Port = port
                    nBasicUDP.refsName = refnames
                    nBasicUDP.sName = sname
                    nBasicUDP1 = nBasicUDP

                    ' The receiver is stored in the database before it enters CachedBasicUDP, so a
                    ' failing database write leaves the cache unchanged.
                    xNetDB.schreibeBasicUDP(nBasicUDP1)
                    CachedBasicUDP.Add(nBasicUDP1)
                    ' Because the name was absent before the Add, this lookup finds the receiver
                    ' just added.
                    Dim bbasicUDP As clsBasicUDP = CachedBasicUDP.FirstOrDefault(Function(item As clsBasicUDP) item.sName = sname)
                    If Not PortingFromFramework.IsNothing(bbasicUDP) Then
                        If bbasicUDP.Aktiv = 1 Then
                            ' Only active receivers (Aktiv = 1) are started in the BasicUDP
                            ' module; inactive ones are only stored.
                            Dim _Module = CType(GetModule(SiMonModuleID.BasicUDP), BasicUDPModule)
                            _Module.InitBasicUDP(bbasicUDP)

                        End If
                    End If

                End If
            End With

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' A missing file is created and gets value plus a line break. An existing file is truncated
    ''' first when override is True, and appended to when it is False.
    ''' </summary>
    Sub WriteToFile(mypath As String, value As String, Optional override As Boolean = True)
        Try


            If Not File.Exists(mypath) Then
                File.Create(mypath).Dispose()

                Dim textfile As TextWriter = New StreamWriter(mypath)
                textfile.WriteLine(value)
                textfile.Close()
            Else
                Dim tf As TextWriter = New StreamWriter(mypath, Not override)

                If override Then
                    tf.Write("")
                    tf.WriteLine(value)
                Else
                    tf.WriteLine(value)
                End If
                tf.Close()
            End If

        Catch ex As Exception
            LogError(ex)
        End Try

    End Sub

#Region "Wertzugriff auf Datentypen"


    ''' <summary>
    ''' Every property in this region raises OnPropertyChanged with its own name as a literal
    ''' string, so a rename must update that string too, or listeners stop seeing the change.
    ''' </summary>
    Public Property MigTyp As Integer
        Get
            Return m_MigTyp
        End Get
        Set(value As Integer)
            m_MigTyp = value
            OnPropertyChanged("MigTyp")
        End Set
    End Property

    ''' <summary>
    ''' Every database read and write in this class goes through this handle, so a replaced instance
    ''' takes effect on the next call.
    ''' </summary>
    Public Property xNetDB As SIMON.SQLDBHandlingBase
        Get
            Return Me.m_xNetDB
        End Get

        Set(value As SIMON.SQLDBHandlingBase)
            Me.m_xNetDB = value
            OnPropertyChanged("xNetDB")
        End Set
    End Property

    Public Property allgmacrocode As String
        Get
            Return Me.m_allgmacrocode
        End Get

        Set(value As String)
            Me.m_allgmacrocode = value
            OnPropertyChanged("allgmacrocode")
        End Set
    End Property

    Public Property targetRouter As String
        Get
            Return m_targetRouter
        End Get
        Set(value As String)
            m_targetRouter = value
            OnPropertyChanged("targetRouter")
        End Set
    End Property


    Public Property routerPort As String
        Get
            Return m_routerPort
        End Get
        Set(value As String)
            m_routerPort = value
            OnPropertyChanged("routerPort")
        End Set
    End Property


    Public Property routerIstAktiv As Integer
        Get
            Return m_routerIstAktiv
        End Get
        Set(value As Integer)
            m_routerIstAktiv = value
            OnPropertyChanged("routerIstAktiv")
        End Set
    End Property


    Public Property DBCleanerIstAktiv As Integer
        Get
            Return m_DBCleanerIstAktiv
        End Get
        Set(value As Integer)
            m_DBCleanerIstAktiv = value
            OnPropertyChanged("DBCleanerIstAktiv")
        End Set
    End Property

    Public Overrides ReadOnly Property SiMon_UDP_Sender_Port As String
        Get
            ' Reports the viewer listen port of SiMonUDPModule as text.
            Return SiMonUDPModule.UDP_Viewer_ListenPort.ToString
        End Get
    End Property

    ''' <summary>
    ''' On a cache hit, the cached point is returned with ToRefresh set to 1. On a miss, the
    ''' database is asked by name unless there is no xNetDB or it runs in memory mode. When that
    ''' fails too, a temporary point is created.
    ''' </summary>
    Public Function AddToDataKCollIfNotExists(sName As String, Optional DKType As clsDataKonfig.DataKonfigTyp = Nothing, Optional _Einheit As String = "") As clsDataKonfig
        Dim _DK As clsDataKonfig = Nothing
        Try
            If Not NewDKCacheDictionary.TryGetValue(sName, _DK) Then
                If xNetDB Is Nothing OrElse xNetDB.FullInitInfo.GLOBAL.DBType = enumDBType.memory Then
                    'do nothing
                Else
                    Dim DKDictionary As ConcurrentDictionary(Of String, clsDataKonfig)
                    DKDictionary = xNetDB.LoadDataKonfig(SIMON.Extensions.GetDKLoadInput(SIMON.enumDKLoadType.LoadBySName, sName))
                    ' A Nothing result from the database ends the call with Nothing, without
                    ' creating a temporary point.
                    If DKDictionary Is Nothing Then Return Nothing
                    Dim tryDKFill As Boolean = Not DKDictionary.IsEmpty
                    ' When several rows match the name, only the first entry of the dictionary is
                    ' used.
                    If tryDKFill Then _DK = DKDictionary.FirstOrDefault.Value
                End If

                If _DK Is Nothing Then
                    _DK = New clsDataKonfig()
                End If

                ' A positive ID marks a point that exists in the database. It is cached and pushed
                ' to web socket clients, and then flagged with ToRefresh.
                If _DK.ID > 0 Then
                    DKCacheAdd(_DK, False)
                    CType(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(_DK)
                Else
                    ' A missing type or DataKonfigTyp._nix falls back to numeric.
                    If PortingFromFramework.IsNothing(DKType) Then
                        ' A temporary point starts with the value "0" and the name as both its
                        ' name and its label. It returns at once, so ToRefresh is not set on it.
                        _DK = AddTempDataKonfig(sName, sName, "0", 0, 0, 0, 0, DataKonfigTyp._Numeric, _Einheit)
                        CType(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(_DK)
                        Return _DK
                    Else
                        If DKType = clsDataKonfig.DataKonfigTyp._nix Then
                            _DK = AddTempDataKonfig(sName, sName, "0", 0, 0, 0, 0, DataKonfigTyp._Numeric, _Einheit)
                            CType(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(_DK)
                            Return _DK
                        Else
                            _DK = AddTempDataKonfig(sName, sName, "0", 0, 0, 0, 0, DKType, _Einheit)
                            CType(GetModule(SiMonModuleID.HostWebSocket), WebSocketModule).PushSingleDKToClients(_DK)
                            Return _DK
                        End If
                    End If
                End If

            End If


            If Not _DK Is Nothing Then
                _DK.ToRefresh = 1
            End If
        Catch ex As Exception
            ' After an error the method still returns what _DK held at that moment, which can be
            ' Nothing, a cached point or a fresh empty clsDataKonfig.
            LogError(ex)
        End Try

        Return _DK


    End Function


#End Region


End Class
