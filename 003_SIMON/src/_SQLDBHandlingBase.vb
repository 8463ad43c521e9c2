' Base class for the SQL database handlers. It gathers the shared services from a service manager,
' then can run a start-up sequence: a connection test, stepwise schema updates, and setting the
' system variables. Derived classes add work through hooks that run before and after this
' sequence. One write decision tree per value type maps each write case to the matching action. A
' separate check opens one connection to each of the config and history databases.
Imports CryptoLib.Common
Imports Newtonsoft.Json
Imports SiMon.Database.clsDBStack
Imports SiMon.Database.SQLServer.clsDBstackSQL
Imports SiMon_Classes
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Linq
Imports System.Net.WebSockets
Imports WebSockets.Common
Imports WebSockets.Server
Imports WebSockets.Server.HighLevel
Imports WebSockets.Server.HighLevel.Abstracts
Imports clsDBStackSQL = SiMon.Database.SQLServer.clsDBstackSQL

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler, IDBHandlerDataVis, IDBHandlerConnections, IDBTableCreator, IDBUpdater, IDBCommonQueries, IDBEvents, IDBHandlerHistory, IDBHandlerAPI, IDBHandlerApiKeys, IDBHandlerBACNet, IDBHandlerBasicUDP, IDBHandlerBeckhoff, IDBHandlerBilder, IDBHandlerCMI, IDBHandlerDataKonfigs, IDBHandlerExport, IDBHandlerFilterIN, IDBHandlerFormel, IDBHandlerKNX, IDBHandlerLastgang, IDBHandlerMacro, IDBHandlerMailing, IDBHandlerMeldung, IDBHandlerModBus, IDBHandlerMQTT, IDBHandlerNeuralNet, IDBHandlerOPC, IDBHandlerRegel, IDBHandlerS7, IDBHandlerXAMLSchema, IDBHandlerSNMP, IDBHandlerUser, IDBHandlerWebsocketConnector, IDBHandlerWWWSchema, IDBHandlerXNSystem

    Public Property NoHistory As Boolean = False
    Public Property DBVersion As String Implements IDBHandlerXNSystem.DBVersion
    ''' <summary>
    ''' Set to True only by BaseInitFunction after a successful test. It stays False when the test
    ''' is skipped or CallBaseInit is False, even if the rest of the initialisation succeeds.
    ''' </summary>
    Public Property ConnectionTestSuccessful As Boolean = False
    Public Property StartUpTime As DateTime
    ''' <summary>
    ''' A read-only auto-property, so the constructor assigns it through its backing field
    ''' _FullInitInfo.
    ''' </summary>
    Public ReadOnly Property FullInitInfo As clsIniOutput


    ''' <summary>
    ''' Each entry pairs a source version and a target version with the method that migrates between
    ''' them. As listed, each entry's target version is the next entry's source version, forming an
    ''' unbroken chain from 10.3 to 10.27. A new step should therefore start at the last target
    ''' version.
    ''' </summary>
    Private _DatabaseUpdates As New List(Of clsDBUpdate) From {
        New clsDBUpdate("10.3", "10.4", AddressOf DBUpdate103_104),
        New clsDBUpdate("10.4", "10.5", AddressOf DBUpdate104_105),
        New clsDBUpdate("10.5", "10.6", AddressOf DBUpdate105_106),
        New clsDBUpdate("10.6", "10.7", AddressOf DBUpdate106_107),
        New clsDBUpdate("10.7", "10.8", AddressOf DBUpdate107_108),
        New clsDBUpdate("10.8", "10.9", AddressOf DBUpdate108_109),
        New clsDBUpdate("10.9", "10.10", AddressOf DBUpdate109_1010),
        New clsDBUpdate("10.10", "10.11", AddressOf DBUpdate1010_1011),
        New clsDBUpdate("10.11", "10.12", AddressOf DBUpdate1011_1012),
        New clsDBUpdate("10.12", "10.13", AddressOf DBUpdate1012_1013),
        New clsDBUpdate("10.13", "10.14", AddressOf DBUpdate1013_1014),
        New clsDBUpdate("10.14", "10.15", AddressOf DBUpdate1014_1015),
        New clsDBUpdate("10.15", "10.16", AddressOf DBUpdate1015_1016),
        New clsDBUpdate("10.16", "10.17", AddressOf DBUpdate1016_1017),
        New clsDBUpdate("10.17", "10.18", AddressOf DBUpdate1017_1018),
        New clsDBUpdate("10.18", "10.19", AddressOf DBUpdate1018_1019),
        New clsDBUpdate("10.19", "10.20", AddressOf DBUpdate1019_1020),
        New clsDBUpdate("10.20", "10.21", AddressOf DBUpdate1020_1021),
        New clsDBUpdate("10.21", "10.22", AddressOf DBUpdate1021_1022),
        New clsDBUpdate("10.22", "10.23", AddressOf DBUpdate1022_1023),
        New clsDBUpdate("10.23", "10.24", AddressOf DBUpdate1023_1024),
        New clsDBUpdate("10.24", "10.25", AddressOf DBUpdate1024_1025),
        New clsDBUpdate("10.25", "10.26", AddressOf DBUpdate1025_1026),
        New clsDBUpdate("10.26", "10.27", AddressOf DBUpdate1026_1027)
    }

    ''' <summary>
    ''' All six trees take the same eleven delegates in the same order, and each starts with the
    ''' shared WriteAction_NoAction. Keep the position of every action aligned across the trees so a
    ''' given write case selects the equivalent action for every type.
    ''' </summary>
    Private WriteDecisionTreeBool As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_Bool_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_Bool_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_Bool_WOLDBStackAdd, AddressOf WriteAction_Bool_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_Bool_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_Bool_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_Bool_NormalDBStackAdd, AddressOf WriteAction_Bool_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_Bool_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_Bool_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)
    Private WriteDecisionTreeNumeric As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_Numeric_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_Numeric_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_Numeric_WOLDBStackAdd, AddressOf WriteAction_Numeric_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_Numeric_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_Numeric_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_Numeric_NormalDBStackAdd, AddressOf WriteAction_Numeric_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_Numeric_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_Numeric_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)
    Private WriteDecisionTreeDateTime As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_DateTime_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_DateTime_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_DateTime_WOLDBStackAdd, AddressOf WriteAction_DateTime_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_DateTime_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_DateTime_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_DateTime_NormalDBStackAdd, AddressOf WriteAction_DateTime_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_DateTime_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_DateTime_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)
    Private WriteDecisionTreeInteger As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_Integer_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_Integer_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_Integer_WOLDBStackAdd, AddressOf WriteAction_Integer_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_Integer_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_Integer_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_Integer_NormalDBStackAdd, AddressOf WriteAction_Integer_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)
    Private WriteDecisionTreeString As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_String_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_String_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_String_WOLDBStackAdd, AddressOf WriteAction_String_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_String_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_String_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_String_NormalDBStackAdd, AddressOf WriteAction_String_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_String_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_String_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)
    Private WriteDecisionTreeBlob As New WriteDecisionTree(AddressOf WriteAction_NoAction, AddressOf WriteAction_Blob_TryToAddNoHistoryDKToDBStack, AddressOf WriteAction_Blob_TryToAddNoHistoryOnlyOnChangeToDBStack, AddressOf WriteAction_Blob_WOLDBStackAdd, AddressOf WriteAction_Blob_NormalDBStackAddRevisionssicherWOL, AddressOf WriteAction_Blob_NormalDBStackAddOnlyOnChangeWOL, AddressOf WriteAction_Blob_DBStackAddRevisionsaveOnlyOnChangeWOL, AddressOf WriteAction_Blob_NormalDBStackAdd, AddressOf WriteAction_Blob_DBStackAddLastValueHistoryRevisionssicher, AddressOf WriteAction_Blob_DBStackAddLastValueAndHistoryOnlyIfValueChange, AddressOf WriteAction_Blob_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher)

    Private CollectionOfDKWriteOperationOrderings As New Dictionary(Of String, List(Of DBOperationsWriting))

    ''' <summary>
    ''' Because this constructor is private, derived classes cannot call it and must chain to the
    ''' public constructor, which wires up the services.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The hook CustomInitBeforeBaseInit runs before any service reference or FullInitInfo is
    ''' assigned, so it must not rely on them.
    ''' </summary>
    Public Sub New(iniOutput As clsIniOutput, serviceManager As IDBHandlerServiceManager, CallBaseInit As Boolean, Optional SkipConnectionTest As Boolean = False)
        Try
            CustomInitBeforeBaseInit()
            _ServiceManager = serviceManager
            WebsocketSender = serviceManager.WebsocketSender
            WebsocketCache = serviceManager.WebsocketCache
            HostCultureService = serviceManager.HostCultureService
            Me.DBStackCache = serviceManager.DBStackCache
            Me.DBCache = serviceManager.DBCache
            Me.DKWritePipelineFactory = serviceManager.DKWritePipelineFactory
            _FullInitInfo = iniOutput
            ' When CallBaseInit is False, the connection test, schema updates and system variables
            ' are skipped and control goes straight to CustomInitAfterBaseInit.
            If CallBaseInit Then
                ' If the base initialisation fails, CustomInitAfterBaseInit is skipped, but the
                ' object is still constructed in a partly initialised state.
                If Not BaseInitFunction(SkipConnectionTest) Then Return
            End If
            CustomInitAfterBaseInit()
        Catch ex As Exception
            ' Exceptions from the constructor body are logged and swallowed, so the caller gets an
            ' instance even when setup failed.
            modLogWrapperDB.LogError(ex, True, True)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when three things succeed without an exception: the connection test
    ''' (unless skipped), an update result of 0, and SetXNSystemVariables.
    ''' </summary>
    Private Function BaseInitFunction(SkipConnectionTest As Boolean) As Boolean
        Try
            If Not SkipConnectionTest Then
                If Not CheckForDataBaseConnectionWithTimeout(Integer.MaxValue, 300000, 2.0, 250) Then Return False
                ConnectionTestSuccessful = True
            End If
            ' Any non-zero result counts as a version mismatch or a failed update. The system
            ' variables are written only once the schema matches.
            Dim updateResult As Integer = AutoUpdateDatabases()
            If updateResult <> 0 Then
                modLogWrapperDB.LogInfo("[Startup] DB mismatch either different version or failed update", True, True)
                Return False
            End If
            SetXNSystemVariables()
        Catch ex As Exception
            modLogWrapperDB.LogError(ex, True, True)
            ' A failure here makes the constructor return early without running
            ' CustomInitAfterBaseInit.
            Return False
        End Try
        Return True
    End Function

#Region "Subs"
    ''' <summary>
    ''' Prüft, ob eine Datenbank-Verbindung zur Verfuegung steht
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckForDataBaseConnectionOnce(ByRef connexMsgConfig As String, ByRef connexMsgHistory As String) As Boolean

        ' The lambda captures this local and the two message locals. The lambda writes them inside
        ' the task, and the method reads them after Wait returns.
        Dim ConnectionOK As Boolean = False
        Dim msgConfig As String = ""
        Dim msgHistory As String = ""

        Dim taskConfig As Task = Task.Run(
                Sub()
                    ' One connection to each database must open; the retry loop logs the messages.
                    Dim connConfig As IDbConnection = GetNewConnection(DBConnectionType.Config, False, msgConfig)
                    ' The history connection is attempted even when the config connection failed,
                    ' so both messages get filled.
                    Dim connHistory As IDbConnection = GetNewConnection(DBConnectionType.History, False, msgHistory)
                    ' Success needs both connections: one open database alone gives False.
                    ConnectionOK = connConfig IsNot Nothing AndAlso connHistory IsNot Nothing
                    ' Both connections are handed back right away, because this method only tests
                    ' whether they can be opened.
                    ReleaseDBObjects(connConfig, Nothing, Nothing)
                    ReleaseDBObjects(connHistory, Nothing, Nothing)
                End Sub)

        ' Waiting makes the method synchronous. An exception thrown inside the task comes out of
        ' Wait wrapped in an AggregateException and is not caught here.
        taskConfig.Wait()

        ' The messages are copied to the ByRef parameters only after the task has finished, so
        ' they hold whatever the connection attempts wrote.
        connexMsgConfig = msgConfig
        connexMsgHistory = msgHistory

        Return ConnectionOK

    End Function
#End Region

End Class

''' <summary>
''' Identifies a database backend. No member has an explicit value, so they number from 0 in
''' declaration order, from SQLite = 0 to Maxscale = 5. Inserting a member shifts every later value.
''' </summary>
Public Enum DBHandlerType
    SQLite
    SQLServer
    MariaDB
    Postgres
    MongoDB
    Maxscale
End Enum
