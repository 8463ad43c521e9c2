Imports SiMon_Classes

''' <summary>
''' What one database engine offers on its own: connections, the connection test, setting data-point
''' properties and the write actions of the value-write decision trees.
''' </summary>
Public Interface ISingleDBHandler
    ''' <summary>
    ''' GetNewConnection hands back a new connection each time; IDBObjectReleaser is the counterpart
    ''' that closes it and clears the caller's variable.
    ''' </summary>
    Function GetNewConnection(ConnType As DBConnectionType, Optional GenerateLogOnException As Boolean = True, Optional ByRef ExMessage As String = "") As IDbConnection
    Function GetNewConnectionString(ConnType As DBConnectionType) As String
    Function CheckForDataBaseConnectionWithTimeout(numberOfTries As Integer, maximumWaitInMS As Integer, mult As Double, Optional parMinWaittime As Integer = 250) As Boolean
    Function DKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
    ''' <summary>
    ''' Every WriteAction member has the same shape as the Blob and Bool steps in SQLDBHandlingBase,
    ''' so it can be put in a data point's ordered check list; in those steps False means a rejected
    ''' value or a logged exception.
    ''' </summary>
    Function WriteAction_DateTime_CheckForIsNothing(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ''' <summary>
    ''' The check steps share state only through the ByRef Input: this one clears
    ''' IsLastValueDifferentFromNewValue, which the write and cache steps read later, so it must
    ''' come before them.
    ''' </summary>
    Function WriteAction_DateTime_CheckForOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_IgnoreValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_MinMaxValues(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ''' <summary>
    ''' Where the shown write steps compare dates, an old input date (DateIsOld) picks the WOL write
    ''' type instead of the normal one.
    ''' </summary>
    Function WriteAction_DateTime_NormalDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_NormalDBStackAddRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_NormalDBStackAddRevisionssicherWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_OnlyOnChangeDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_OnlyOnChangeDBStackAddWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_PushToWebsocket(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ''' <summary>
    ''' In the Blob and Bool versions, the cache steps set DontTrigger for old dates or unchanged
    ''' values, and TriggerIfNeeded reads it, so the cache step must run before the trigger step.
    ''' </summary>
    Function WriteAction_DateTime_SetInCacheWithoutTrigger(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_SetInCacheWithoutTriggerOnlyOnChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_TriggerIfNeeded(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    ''' <summary>
    ''' In the Bool version this step writes only the last value and drops values with an old date.
    ''' </summary>
    Function WriteAction_DateTime_TryToAddNoHistoryDKToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_ValueChangeRange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_DateTime_WOLDBStackAdd(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChange(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_DBStackAddLastValueAndHistoryOnlyIfValueChangeAndHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_DBStackAddLastValueHistoryRevisionssicher(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_DBStackAddRevisionsaveOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_NormalDBStackAddOnlyOnChangeWOL(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
    Function WriteAction_Integer_TryToAddNoHistoryOnlyOnChangeToDBStack(ByRef myDK As clsDataKonfig, ByRef Input As clsWriteAction_Input) As Boolean
End Interface

''' <summary>
''' Closes a connection, command or reader and sets the caller's variable to Nothing.
''' </summary>
Public Interface IDBObjectReleaser
    ''' <summary>
    ''' The parameters are ByRef so the release can set the caller's own variable to Nothing, not
    ''' just a copy of the reference.
    ''' </summary>
    Sub ReleaseDBObject(ByRef someConnection As IDbConnection)
    Sub ReleaseDBObject(ByRef someCommand As IDbCommand)
    Sub ReleaseDBObject(ByRef someReader As IDataReader)
End Interface
