' Covers three parts of the shared SQL handler: a retrying startup connection check, table
' creation and version upgrades for the config and history databases, and the per-configuration
' chain of blob write steps. AutoUpdateDatabases creates missing tables and then hands over to
' CheckDatabaseVersion. CheckDatabaseVersion walks DatabaseUpdates in list order and re-reads each
' database's stored version before every step, so updates chain from one target version to the
' next. GenerateWriteActionsForBlob puts an ordered delegate list on a clsDataKonfig. The
' WriteAction_Blob_* functions differ only in when they call StackOrDirectWrite and with which
' DbDkWriteType, and each returns True, or logs and returns False on an exception.
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Runtime.InteropServices
Imports CryptoLib
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Polly
Imports SiMon_Classes

Partial Public MustInherit Class SQLDBHandlingBase
    Implements ISingleDBHandler
    Implements IDBHandlerDataVis
    Implements IDBHandlerConnections
    Implements IDBTableCreator
    Implements IDBUpdater
    Implements IDBCommonQueries
    Implements IDBEvents
    Implements IDBHandlerHistory
    Implements IDBHandlerAPI
    Implements IDBHandlerApiKeys
    Implements IDBHandlerBACNet
    Implements IDBHandlerBasicUDP
    Implements IDBHandlerBeckhoff
    Implements IDBHandlerBilder
    Implements IDBHandlerCMI
    Implements IDBHandlerDataKonfigs
    Implements IDBHandlerExport
    Implements IDBHandlerFilterIN
    Implements IDBHandlerFormel
    Implements IDBHandlerKNX
    Implements IDBHandlerLastgang
    Implements IDBHandlerMacro
    Implements IDBHandlerMailing
    Implements IDBHandlerMeldung
    Implements IDBHandlerModBus
    Implements IDBHandlerMQTT
    Implements IDBHandlerNeuralNet
    Implements IDBHandlerOPC
    Implements IDBHandlerRegel
    Implements IDBHandlerS7
    Implements IDBHandlerXAMLSchema
    Implements IDBHandlerSNMP
    Implements IDBHandlerUser
    Implements IDBHandlerWebsocketConnector
    Implements IDBHandlerWWWSchema
    Implements IDBHandlerXNSystem

#Region "Declarations"



#Region "Delegates"
#End Region



#End Region

#Region "Database Versions"

    '''<inheritdoc/>
    Public Function CheckForDataBaseConnectionWithTimeout(numberOfTries As Integer, maximumWaitInMS As Integer, mult As Double, Optional parMinWaittime As Integer = 250) As Boolean _
        Implements ISingleDBHandler.CheckForDataBaseConnectionWithTimeout

        ' Only a False result counts as a failed attempt; exceptions thrown inside the check are
        ' not handled by this policy and propagate to the caller.
        Dim myPolicy = Policy.HandleResult(Of Boolean)(False)

        ' Retry i (Polly counts from 1) waits mult^i milliseconds, raised to at least
        ' parMinWaittime and capped at maximumWaitInMS. With mult=2, minimum 250 and maximum 5000:
        ' i=1 gives 2, so 250 ms; i=8 gives 256 ms; i=13 gives 8192, so 5000 ms.
        Dim mysleepDuration As Func(Of Integer, Context, TimeSpan) = Function(i As Integer, cnt As Context)
                                                                        Dim mysecondsWaited = mult ^ i

                                                                        Dim myNextWaitTime = Math.Min(Math.Max(mysecondsWaited, parMinWaittime), maximumWaitInMS)

                                                                        Return TimeSpan.FromMilliseconds(myNextWaitTime)

                                                                    End Function

        Dim mysleepDurationProvider As Func(Of Integer, Context, TimeSpan) = mysleepDuration


        ' Runs after each False result and before the wait. It logs the attempt number and delay,
        ' then logs each database's connection message only when it differs from the one stored
        ' last, so an identical error repeated over many retries is reported once.
        Dim mylogAction As Action(Of DelegateResult(Of Boolean), Integer, TimeSpan, Context) =
            Sub(result As DelegateResult(Of Boolean), number As Integer, waitedTime As TimeSpan, Mycontext As Context)
                Dim myMsg = $"[DB] Initial Database Connection Failed #{number}: Retry in {waitedTime.TotalMilliseconds}ms"
                LogEventLog(myMsg)
                LogInfo(myMsg, True, False)

                ' The New* keys were filled by myDbCheck during the attempt that just failed; the
                ' Prev* keys hold the message that was last stored.
                Dim prevConfigExceptionMsg = CStr(Mycontext(ConnectionTestContextIdPrevMsgConfig))
                Dim prevHistoryExceptionMsg = CStr(Mycontext(ConnectionTestContextIdPrevMsgHistory))

                Dim newConfigExceptionMsg = CStr(Mycontext(ConnectionTestContextIdNewMsgConfig))
                Dim newHistoryException = CStr(Mycontext(ConnectionTestContextIdNewMsgHistory))

                If prevConfigExceptionMsg = newConfigExceptionMsg Then
                    '--> same error for config db
                Else
                    ' An empty new message still replaces the stored one, so if an error comes
                    ' back after an attempt with no message, it is logged again.
                    If Not String.IsNullOrEmpty(newConfigExceptionMsg) Then
                        Dim myInnerMsg = $"[DB] Config connect exceptionmessage: {newConfigExceptionMsg}"
                        LogInfo(myInnerMsg, True, False)
                    End If
                    Mycontext(ConnectionTestContextIdPrevMsgConfig) = newConfigExceptionMsg
                End If

                If prevHistoryExceptionMsg = newHistoryException Then
                    '--> same error for history db
                Else
                    If Not String.IsNullOrEmpty(newHistoryException) Then
                        Dim myInnerMsg = $"[DB] History connect exceptionmessage: {newHistoryException}"
                        LogInfo(myInnerMsg, True, False)
                    End If

                    Mycontext(ConnectionTestContextIdPrevMsgHistory) = newHistoryException
                End If

            End Sub

        ' Retries without an attempt limit, so Execute returns only when the check reports True or
        ' an exception escapes.
        Dim myRetryForLongTime = myPolicy.WaitAndRetryForever(mysleepDurationProvider, mylogAction)


        ' Lets CheckForDataBaseConnectionOnce fill the two message strings, then copies them into
        ' the context so the log action can compare them with the previous ones.
        Dim myDbCheck As Func(Of Context, Boolean) = Function(Mycontext As Context)
                                                         Dim message_config As String = ""
                                                         Dim message_history As String = ""

                                                         Dim success = CheckForDataBaseConnectionOnce(message_config, message_history)

                                                         Mycontext(ConnectionTestContextIdNewMsgConfig) = message_config
                                                         Mycontext(ConnectionTestContextIdNewMsgHistory) = message_history
                                                         Return success
                                                     End Function

        Dim myPollyContext As Polly.Context = New Polly.Context("CheckForDataBaseConnectionWithTimeout")


        ' All four keys are seeded with empty strings so the log action's lookups find them on the
        ' first retry, and any first non-empty message differs from the stored one and gets
        ' logged.
        myPollyContext.Add(ConnectionTestContextIdPrevMsgHistory, "")
        myPollyContext.Add(ConnectionTestContextIdNewMsgHistory, "")

        myPollyContext.Add(ConnectionTestContextIdPrevMsgConfig, "")
        myPollyContext.Add(ConnectionTestContextIdNewMsgConfig, "")

        ' Blocks the calling thread through every wait; the value returned is the first True the
        ' check produced.
        Dim myResult As Boolean = myRetryForLongTime.Execute(myDbCheck, myPollyContext)

        Return myResult
    End Function


#End Region

#Region "custom Inits"
    ''' <summary>
    ''' Overridable hook whose base version has an empty body and does nothing; derived classes
    ''' supply the work.
    ''' </summary>
    Public Overridable Sub CustomInitBeforeBaseInit()
        Try

        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub
    ''' <summary>
    ''' Overridable hook with an empty base body, like the one above.
    ''' </summary>
    Public Overridable Sub CustomInitAfterBaseInit()
        Try

        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub
#End Region

#Region "Objects in cache"

    ''' <summary>
    ''' Created together with the instance, so it starts as an empty dictionary from string keys to
    ''' data configurations rather than Nothing.
    ''' </summary>
    Public Property _newDataConfigCache As New clsObservableConcurrentDictionary(Of String, clsDataKonfig)

#End Region

#Region "objects get released after usage"
    ''' <summary>
    ''' releases DB Object, Setze to Nothing
    ''' </summary>
    Public Sub ReleaseDBObjects(ByRef someConnection As IDbConnection, ByRef someCommand As IDbCommand, ByRef someReader As IDataReader) Implements IDBHandlerConnections.ReleaseDBObjects
        ' Each object is passed on only when it is not Nothing, and the ByRef parameters let
        ' ReleaseDBObject work on the caller's own variables. Exceptions are logged and not
        ' rethrown, and one raised while releasing an earlier object skips the later ones.
        Try
            If someConnection IsNot Nothing Then
                ReleaseDBObject(someConnection)
            End If
            If someCommand IsNot Nothing Then
                ReleaseDBObject(someCommand)
            End If
            If someReader IsNot Nothing Then
                ReleaseDBObject(someReader)
            End If
        Catch ex As Exception
            LogError(ex, True, False)
        End Try
    End Sub

    ''' <summary>
    ''' Single-object wrappers over ReleaseDBObject with no Nothing check of their own.
    ''' </summary>
    Public Sub ReleaseDbConnection(ByRef connection As IDbConnection)
        ReleaseDBObject(connection)
    End Sub

    Public Sub ReleaseDbCommand(ByRef command As IDbCommand)
        ReleaseDBObject(command)
    End Sub

    Public Sub ReleaseDbReader(ByRef dataReader As IDataReader)
        ReleaseDBObject(dataReader)
    End Sub
#End Region

#Region "Create Tables"

    Public Sub CreateAllTables() Implements IDBTableCreator.CreateAllTables
        ' Discards the status code from AutoUpdateDatabases, so callers cannot tell success from
        ' the -999 or -1 results.
        Try
            AutoUpdateDatabases()
        Catch ex As Exception
            LogError(ex, True, True)
        End Try
    End Sub

    Public Sub LogExOutputFromDBStackExecute(ex As Exception, sName As String, wert As Object, datum As DateTime, writeType As DbDkWriteType)
        ' Logs a new exception built only from the write type, name, value and date; wert must not
        ' be Nothing because ToString is called on it.
        LogError(New Exception($"[DBStack] Execute {writeType.ToString} Failed for: DK -> {sName} Value -> {wert.ToString} Date -> {datum.ToString}"), True, False)
    End Sub

#End Region

#Region "Updates..."

    ''' <summary>
    ''' Returns the backing list itself, not a copy, so changes made through it alter the sequence
    ''' CheckDatabaseVersion walks.
    ''' </summary>
    Public ReadOnly Property DatabaseUpdates As List(Of clsDBUpdate) Implements IDBUpdater.DatabaseUpdates
        Get
            Return _DatabaseUpdates
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 when no step fails, including when no update applies; -999 on a version mismatch
    ''' or a failed update or version write; -1 on an exception.
    ''' </summary>
    Public Function CheckDatabaseVersion(Optional ignoreVersionMismatch As Boolean = False) As Integer Implements IDBUpdater.CheckDatabaseVersion
        'when versions are different, try to update to the correct version
        Dim myReturn As Integer = 0

        Try


            Dim databaseVersionHistory, databaseVersionConfig As String

            ' Each version is read as text with "0" as the default, so two databases that hold no
            ' version entry compare equal.
            databaseVersionHistory = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.History)
            databaseVersionConfig = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config)

            System.Diagnostics.Trace.TraceInformation($"Current config db version: {databaseVersionConfig}")
            System.Diagnostics.Trace.TraceInformation($"Current history db version: {databaseVersionHistory}")

            ' The comparison is on strings, so "5" and "05" count as different.
            ' ignoreVersionMismatch skips only this check; every update below still decides per
            ' database.
            If Not ignoreVersionMismatch AndAlso databaseVersionConfig <> databaseVersionHistory Then
                'database tables have different structure versions - exit!!!
                myReturn = -999
                Return myReturn
            End If


            Dim myDBUpdates = DatabaseUpdates

            Dim databaseConfigUpdatedone = String.Empty
            Dim databaseHistoryUpdatedone = String.Empty
            Dim lastReturn = 0

            ' Versions are re-read on every pass, so a step that moved a database to its
            ' targetVersion lets the next entry with that currentVersion match. For example, with
            ' both at "5" and entries 5→6 and 6→7, both steps run in turn and both databases end
            ' at "7".
            For Each myDBUpdate In myDBUpdates
                databaseVersionHistory = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.History)
                databaseVersionConfig = ReadTableXNSystemVarTXT("version", "0", DBConnectionType.Config)
                ' The flags mark which databases are at this update's starting version; with
                ' mismatches ignored, history at "6" and config at "5" give only Config for a 5→6
                ' update. A value of 0 means neither matches, yet the update function is still
                ' called and no version is written.
                Dim updateConnType As DBConnectionType = 0
                If databaseVersionHistory = myDBUpdate.currentVersion Then
                    updateConnType = updateConnType Or DBConnectionType.History
                End If
                If databaseVersionConfig = myDBUpdate.currentVersion Then
                    updateConnType = updateConnType Or DBConnectionType.Config
                End If

                System.Diagnostics.Trace.TraceInformation($"Trying to apply update to version {myDBUpdate.targetVersion} for: {updateConnType}")

                lastReturn = 0
                ' The update reports through lastReturn; any nonzero value stops the loop before a
                ' version is recorded for this step.
                myDBUpdate.targetFunction(lastReturn, updateConnType)

                If lastReturn <> 0 Then
                    Exit For
                End If

                Dim lastReturn1 = 0
                Dim lastReturn2 = 0
                ' The version and update date are written only for the flagged databases. The two
                ' setDBVersion results are added, and any nonzero sum is treated as a failure.
                If updateConnType.HasFlag(DBConnectionType.Config) Then
                    lastReturn1 = setDBVersion(myDBUpdate.targetVersion, DBConnectionType.Config)
                    UpdateLastDatabaseUpdateDate(DBConnectionType.Config)
                End If

                If updateConnType.HasFlag(DBConnectionType.History) Then
                    lastReturn2 = setDBVersion(myDBUpdate.targetVersion, DBConnectionType.History)
                    UpdateLastDatabaseUpdateDate(DBConnectionType.History)
                End If

                lastReturn = lastReturn1 + lastReturn2
                If lastReturn <> 0 Then
                    System.Diagnostics.Trace.TraceWarning($"Failed to apply update {myDBUpdate.targetVersion}!")
                    Exit For
                End If

                ' DBVersion follows the last step that got through, even one where neither
                ' database was flagged.
                DBVersion = myDBUpdate.targetVersion
                System.Diagnostics.Trace.TraceInformation("Update succeeded!")

            Next

            ' A failed step makes the overall result -999; steps applied before it stay applied.
            If lastReturn <> 0 Then
                Return -999
            End If


        Catch ex As Exception
            LogError(ex, True, True)
            myReturn = -1
        End Try

        Return myReturn
    End Function

    Public Function AutoUpdateDatabases() As Integer Implements IDBUpdater.AutoUpdateDatabases
        Dim myReturn As Integer = 0


        'create all tables, if they do not already exist
        Try
            Dim myHistoryDBUpdateReturn = 0
            ' DoesTableExist on the history database's system table: -1 means it is missing, so
            ' every history table is created; 0 means it exists; -99 and any other code refuse the
            ' database.
            Select Case DoesTableExist(TableNames.getXNSystemNameByConnType(DBConnectionType.History), DBConnectionType.History)
                Case -99
                    'database too old - exit
                    myHistoryDBUpdateReturn = -99
                Case -1
                    CreateAllTablesInHistoryDatabase()
                Case 0
                    'database is newest -> nothing todo!
                Case Else
                    'tabellenstruktur nicht aktuell
                    myHistoryDBUpdateReturn = -99
            End Select


            Dim myConfigUpdateReturn = 0
            ' Same mapping for config. History is handled first, and config is still checked and
            ' possibly created even when history was refused.
            Select Case DoesTableExist(TableNames.getXNSystemNameByConnType(DBConnectionType.Config), DBConnectionType.Config)
                Case -99
                    'database too old - exit
                    myConfigUpdateReturn = -99
                Case -1
                    CreateAllTablesInConfigDatabase()
                Case 0
                    'database is newest -> nothing todo!
                Case Else
                    'tabellenstruktur nicht aktuell
                    myConfigUpdateReturn = -99
            End Select

            ' The upgrade runs only when neither database was refused. Freshly created tables also
            ' arrive here with 0, so CheckDatabaseVersion then reads and upgrades them, using the
            ' mismatch setting from FullInitInfo.
            If myHistoryDBUpdateReturn + myConfigUpdateReturn = 0 Then

                'check if a database could be initiated properly
                Return CheckDatabaseVersion(FullInitInfo.IgnoreVersionMismatch)

            Else
                Return -999
            End If

        Catch ex As Exception
            LogError(ex, True, True)
            ' Reached only through an exception; every other path leaves through one of the Return
            ' statements above.
            myReturn = -1
        End Try

        Return myReturn
    End Function

#End Region

#Region "Write ETC"


    ''' <summary>
    ''' Builds the ordered check-and-write chain for one configuration and stores it in
    ''' WriteCheckList_Blob, replacing any earlier list. Some steps are added for every
    ''' configuration: the old-date check, the Nothing check, the websocket push, the only-on-change
    ''' check, one cache setter and the trigger. The rest depend on the configuration.
    ''' </summary>
    Private Sub GenerateWriteActionsForBlob(ByRef input As clsDataKonfig)
        Dim myList As New List(Of clsDataKonfig.DelegateCheckNoType)

        ' The ignore-values step is added only when the list exists and is not empty.
        If PortingFromFramework.IsNothing(input.m_IgnoreValuesList) = False Then
            If input.m_IgnoreValuesList.Count > 0 Then
                myList.Add(AddressOf WriteAction_Blob_IgnoreValues)
            End If
        End If

        ' Any nonzero timePeriod adds both date-cutting steps, placed before the old-date check.
        If input.timePeriod <> 0 Then
            myList.Add(AddressOf WriteActions_CutWriteDate)
            myList.Add(AddressOf WriteActions_CutDKDate)
        End If

        myList.Add(AddressOf WriteActions_CheckDateForOldDate)

        myList.Add(AddressOf WriteAction_Blob_CheckForIsNothing)
        myList.Add(AddressOf WriteAction_Blob_PushToWebsocket)

        myList.Add(AddressOf WriteAction_Blob_CheckForOnlyOnChange)

        ' Only configurations with a positive ID get a database writer, chosen by
        ' WriteDecisionTreeBlob from four flags. NoHistory forces the history flag off, and
        ' onlyOnChange and Revisionssicher count as set only when they equal exactly 1.
        If input.ID > 0 Then
            Dim myWriteHistory = input.IsWriteHistory()
            If NoHistory Then
                '--> override the correct write history with no!
                myWriteHistory = False
            End If
            myList.Add(WriteDecisionTreeBlob.GetCorrectDelegate(myWriteHistory, input.IsWriteLastValue, input.onlyOnChange = 1, input.Revisionssicher = 1))
        End If


        ' onlyOnChange is read as a Boolean here, so any nonzero value picks the OnlyOnChange
        ' cache setter. The decision tree above got True only for 1, so a value of 2 takes this
        ' branch while its writer was chosen without only-on-change.
        If input.onlyOnChange Then
            '--> only necessary on high throughput sources (sources with high speed measurement, could provoke a deadlock)
            myList.Add(AddressOf WriteAction_Blob_SetInCacheWithoutTriggerOnlyOnChange)
        Else
            myList.Add(AddressOf WriteAction_Blob_SetInCacheWithoutTrigger)
        End If

        ' The trigger step is appended last, after the cache setter.
        myList.Add(AddressOf WriteAction_Blob_TriggerIfNeeded)


        input.WriteCheckList_Blob = myList

    End Sub
    ''' <summary>
    ''' checks if some data should be written to the DBStack or not...
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input">De Daten die in die Datenbank sollen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Blob_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Writes doLastValue only for a changed value with a current date; an unchanged value, or
        ' a changed one with an old date, writes nothing. The name goes into the change list
        ' before that test. A Nothing myDK fails at myDK.sName, which is caught, logged and
        ' returned as False, as in the other actions below.
        Try
            addToChangeList(myDK.sName)

            If Input.IsLastValueDifferentFromNewValue AndAlso Not Input.DateIsOld Then
                'aktuelle werte aktuallisieren..........
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            LogError(ex, True, False)

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' adds the delegate defined in the datakonfig for a source/Data Konfig with onlyOnChange parameter set to an correct write function (Datum,Wert)
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Public Function WriteAction_Blob_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Queues pwritewerteWOL when the value changed or the date is old; only an unchanged value
        ' with a current date is skipped. For example, the same value with an old date is still
        ' written.
        Try
            addToChangeList(myDK.sName)

            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then

                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})

            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' adds the delegate defined in the datakonfig for a source/Data Konfig with onlyOnChange parameter set to an correct write function (Datum,Wert)
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Public Function WriteAction_Blob_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Same conditions as the pwritewerteWOL variant above, but writes revisionsaveWOL.
        Try
            addToChangeList(myDK.sName)

            If Input.IsLastValueDifferentFromNewValue OrElse Input.DateIsOld Then

                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})

            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True

    End Function


    ''' <summary>
    ''' adds the delegate defined in the datakonfig for a source/Data Konfig with onlyOnChange parameter set to an correct write function (Datum,Wert)
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Public Function WriteAction_Blob_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Writes on every call with no value comparison: an old date goes out as revisionsaveWOL
        ' and a current date as revisionsave.
        Try
            addToChangeList(myDK.sName)

            If Input.DateIsOld Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsave})
            End If

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' adds the delegate defined in the datakonfig for a source/Data Konfig with onlyOnChange parameter set to an correct write function (Datum,Wert)
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Public Function WriteAction_Blob_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' An old date is written whatever the value; a current date is written only when the value
        ' changed.
        Try
            addToChangeList(myDK.sName)

            If Input.DateIsOld Then
                '--> if the write date is older than the last value date, pwritewerteWOL should be used.... -->
                '   the LastValue and writewert is correct and no new entry should be added
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
            Else

                ' With a current date, an unchanged value writes nothing, so repeated equal
                ' readings leave no history entries.
                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerte})
                End If

            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' adds the delegate defined in the datakonfig for a source/Data Konfig with onlyOnChange parameter set to an correct write function (Datum,Wert)
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input"></param>
    ''' <returns></returns>
    Public Function WriteAction_Blob_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Same branching as the previous function, with revisionsaveWOL and revisionsave in place
        ' of the pwritewerte types.
        Try
            addToChangeList(myDK.sName)

            If Input.DateIsOld Then
                '--> if the write date is older than the last value date, revisionsaveWOL should be used.... -->
                '   the LastValue and writewert is correct and no new entry should be added
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            Else

                If Input.IsLastValueDifferentFromNewValue Then
                    StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsave})
                End If

            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function
    Public Function WriteAction_Blob_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' No value or date test is made: the write type follows the configuration, pwritewerteWOL
        ' when Revisionssicher is 0 and revisionsaveWOL for any other value.
        Try
            addToChangeList(myDK.sName)

            If myDK.Revisionssicher = 0 Then
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})
            Else
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' muss gleich gemacht werden wie in Klasse clsDBHandling!!!!!!
    ''' </summary>
    ''' <param name="myDK"></param>
    ''' <param name="Input">De Daten die in die Datenbank sollen</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteAction_Blob_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Unconditional revisionsaveWOL write once the change has been recorded.
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.revisionsaveWOL})
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True

    End Function

    Public Function WriteAction_Blob_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Unconditional pwritewerteWOL write once the change has been recorded.
        Try
            addToChangeList(myDK.sName)

            StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.pwritewerteWOL})

        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True

    End Function


    Public Function WriteAction_Blob_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
        ' Unlike the other write actions, this one does not call addToChangeList, and a Nothing
        ' configuration raises an exception that is logged and returned as False. A current date
        ' writes doLastValue whether or not the value changed; an old date writes nothing.
        Try

            If myDK Is Nothing Then Throw New Exception("myDK is nothing")

            If Input.DateIsOld = False Then
                'aktuelle werte aktuallisieren..........
                StackOrDirectWrite(myDK, Input, New DbDkWriteArgs(myDK) With {.Datum = Input.InputDate, .Wert = Input.InputValueString, .myType = DbDkWriteType.doLastValue})
            End If
        Catch ex As Exception
            LogError(ex, True, False)
            Return False
        End Try
        Return True
    End Function

#End Region

End Class
