' Declares storage and loading of DataKonfig values and settings. Values are written by Integer
' reference, by String reference or through a clsDataKonfig, with one optional parameter per value
' kind next to the _wertTyp code. DKChange and DKSetProperty change properties keyed by
' enumDKProperties. LoadDataKonfig and LoadBlobValues yield string-keyed ConcurrentDictionary
' caches. WriteDataKonfigs handles a list of DataKonfigs, and DbDkWrite handles a single write
' over config and history connections.
Imports System.Collections.Concurrent
Imports SiMon_Classes.Interfaces
Imports WebSockets.Common
Imports Simon_MobileAppWebsocketVBHandler

Public Interface IDBHandlerDataKonfigs

    ''' <summary>
    ''' Value parameters default to 0, 0.0 or an empty string, and websocketsToIgnore defaults to
    ''' Nothing, so callers pass only the values they need.
    ''' </summary>
    Function schreibeDataWert2DB(_refTDataConfig As Integer, _wertTyp As Integer, _Datum As Date, Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "", Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing) As Integer
    ''' <summary>
    ''' Adds an optional _WertDate to the String-reference form; its Nothing default is
    ''' Date.MinValue.
    ''' </summary>
    Function schreibeDataWert2DB(_refTDataConfig As String, _wertTyp As Integer, _Datum As Date, Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "", Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing, Optional _WertDate As Date = Nothing) As Integer
    Function SchreibeDataWert2DB_ByDataKonfig(ByRef tempCon As SiMon_Classes.clsDataKonfig, _wertTyp As Integer, _Datum As Date, Optional _WertInt As Integer = 0, Optional _WertBool As Integer = 0, Optional _WertNumeric As Double = 0.0, Optional _WertText As String = "", Optional isUDPReceive As Boolean = False, Optional dontTriggerNotify As Boolean = False, Optional websocketsToIgnore As List(Of WebSocketBase) = Nothing, Optional _WertDate As Date = Nothing) As Integer
    ''' <summary>
    ''' Runs against an IDbConnection supplied by the caller. GenerateExOutput is ByRef, so the call
    ''' may change the caller's flag.
    ''' </summary>
    Function schreibeDataKonfigLastValueBySName(sName As String, wert As Object, datum As Date, conn As IDbConnection, ByRef GenerateExOutput As Boolean) As Integer
    Function schreibeDataKonfigBlobLastValueBySName(sName As String, wert As String, datum As Date) As Integer

    ''' <summary>
    ''' Loads values for BLOB type DataKonfigs from already cached DataKonfigs
    ''' </summary>
    Function LoadBlobValues(ByRef CachedDKs As ConcurrentDictionary(Of String, SiMon_Classes.clsDataKonfig)) As ConcurrentDictionary(Of String, SiMon_Classes.clsDataKonfig)

    ''' <summary>
    ''' PushChange and RefreshWriteActions both default to True, so a caller must pass False
    ''' explicitly to turn either off.
    ''' </summary>
    Function DKChange(ByRef dkobj As SiMon_Classes.clsDataKonfig,
     ChangeName As SiMon_Classes.clsDataKonfig.enumDKProperties,
     ChangeValue As Object,
     Optional PushChange As Boolean = True,
     Optional RefreshWriteActions As Boolean = True) As Boolean

    Function DKSetProperty(ByRef dkobj As SiMon_Classes.clsDataKonfig,
                       ByRef ChangeDict As Dictionary(Of SiMon_Classes.clsDataKonfig.enumDKProperties, Object)) As Integer

    Function LoadDataKonfig(Optional input As clsDKLoadInput = Nothing) As ConcurrentDictionary(Of String, SiMon_Classes.clsDataKonfig)

    ''' <summary>
    ''' writes multiple DataKonfigs to DB and their histories
    ''' </summary>
    Function WriteDataKonfigs(input As clsDKWriteInput, dks As List(Of SiMon_Classes.clsDataKonfig)) As clsDKWriteOutput

    ''' <summary>
    ''' Takes separate config and history connections, plus the same ByRef GenerateExOutput flag as
    ''' schreibeDataKonfigLastValueBySName.
    ''' </summary>
    Function DbDkWrite(myItem As DbDkWriteArgs,
                       connConfig As System.Data.Common.DbConnection,
                       connHistory As System.Data.Common.DbConnection,
                       ByRef GenerateExOutput As Boolean) As Integer


End Interface
