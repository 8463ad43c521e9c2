' Declares the abstract base that concrete cache classes derive from. It holds shared
' configuration values as private fields and defines, as MustOverride members, the contract those
' classes must fill: data point values, macro and rule values, logging, UDP sending, database
' helpers, HTTP and FTP transfer, macro trigger registration, sun position and Lastgang
' calculations. DKCourse is the only member with a body here, and it reads from
' NewDKCacheDictionary, a member of this partial class. Inheriting ObservableObject gives the
' class property-change notification from CommunityToolkit.Mvvm. Many members carry a DBWFunction
' attribute that pairs the member with a name, a sample call and a description.
Option Strict On
Option Explicit On
Option Infer Off

Imports CryptoLib
Imports SiMon_Classes.ModConstantsEnumsEtc
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Text.Json.Serialization
Imports System.Text.Json
Imports System.Drawing
Imports Newtonsoft.Json
Imports SiMon_Classes.InterfaceModConstantsEnumsEtc
Imports Newtonsoft.Json.Converters
Imports System.Runtime.Caching
Imports Microsoft.Extensions.Configuration
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports OneOf
Imports CommunityToolkit.Mvvm.ComponentModel
Imports SiMon_Classes.CSharp
Imports System.Data.Common

''' <summary> 
'''Interface for all shared properties and functions of DataKonfigurator and xnBase classes
'''</summary>
Public MustInherit Partial Class clsCacheBase
    Inherits ObservableObject


    'Inhalt modul_classes_globals.vb
#Region "Inhalt modul_classes_globals.vb"

#Region "Auflistung von Userconfig Classes"


Private _LastCompiledMacroCode As String

''' <summary>
''' Public field, so any holder of the instance can read or replace it directly; it is Nothing until
''' something assigns it.
''' </summary>
Public xNetAES As CryptWithSalt


'Beinhaltet die Definitionen für FolderImport


#End Region


Private _udplisten As String

''' <summary>
''' Wird verwendet um Überschriften in SiMonLabels farblich abzusetzen
''' </summary>
''' <remarks></remarks>
Private m_LabelColor As String

''' <summary>
''' Enthält das Wetterlogging-Intervall in min
''' </summary>
Private m_WetterInterval As String

''' <summary>
''' Enthält das globale Logging-Setting für den ersten Start
''' </summary>
''' <remarks></remarks>
Private m_fehlerprot As Boolean

''' <summary>
''' Enthält Path der Datei mit VisualisierungsFunktionen
''' </summary>
''' <remarks></remarks>
Private m_vpl_visualisation As String

''' <summary>
''' Enthält den SQL-Select für Leistungs/WärmeerzeugerProzess,
''' immer aktuell
''' </summary>
''' <remarks></remarks>
Private m_WetterSammeln As String

''' <summary>
''' A Long field that starts at 0 until configuration assigns it.
''' </summary>
Private m_SystemUsageCPUUsageInterval As Long

''' <summary>
''' sms-benutzer Config
''' </summary>
''' <remarks></remarks>
Private m_SMSUser As String

''' <summary>
''' sms-pwd Config
''' </summary>
''' <remarks></remarks>
Private m_SMSPwd As String

''' <summary>
''' sms-customerID Config
''' </summary>
''' <remarks></remarks>
Private m_SMSCustID As String

''' <summary>
''' email-pop3Server Config
''' </summary>
''' <remarks></remarks>
Private m_email_host As String

''' <summary>
''' email-pop3UserName Config
''' </summary>
''' <remarks></remarks>
Private m_email_user As String

''' <summary>
''' email-Passwort Config
''' </summary>
''' <remarks></remarks>
Private m_email_pass As String

''' <summary>
''' email-pop3 inbox Config
''' </summary>
''' <remarks></remarks>
Private m_email_box As String

''' <summary>
''' email-pop3 port Config
''' </summary>
''' <remarks></remarks>
Private m_email_port As String

''' <summary>
''' email-pop3 ssl Config
''' </summary>
''' <remarks></remarks>
Private m_email_ssl As String

''' <summary>
''' Liste der Targets
''' </summary>
''' <remarks></remarks>
Private m_TDB As String

''' <summary>
''' Liste der aktuellen IPforUDP addressen des Hosts
''' </summary>
''' <remarks></remarks>
Private m_CachedIPs As String

''' <summary>
''' The m_ and _ fields below are plain backing storage with language defaults until assigned:
''' Nothing for the strings, False for the Booleans and 0 for the two Integer delay fields.
''' </summary>
Private m_InstName As String
Private m_AllgMacro As String

Private m_TargetDB As String
Private m_dbstack_GroupData As Boolean
Private m_dbstack_WaitingForCancelDelayMS As Integer
Private m_dbstack_ConsumeLoopDelayMS As Integer
Private _dbstack_UseExecuteBlocks As Boolean


#End Region

''' <summary>
''' Implementations supply lookup of an export by name; the clsExport it returns is the kind of
''' object DoExport accepts.
''' </summary>
Public MustOverride Function ReturnExportFirstOrDefault(sName As String) As clsExport
Public MustOverride Sub DoExport(export As clsExport)
Public MustOverride Sub TryDKLog(LogMessage As String)
''' <summary>
''' The port is exposed as a String, so a caller must convert it before passing it to the Integer
''' targetport of UDPSend.
''' </summary>
Public MustOverride ReadOnly Property SiMon_UDP_Sender_Port As String
''' <summary>
''' DontEncrypt defaults to False, so callers that pass only DirPath get the implementation's
''' non-default-off branch and must opt out explicitly.
''' </summary>
Public MustOverride Sub InitDatenImport(DirPath As String, Optional DontEncrypt As Boolean = False)
Public MustOverride Sub StartupFunction()
''' <summary>
''' Both activity log members take an optional _CustomDate string; a caller that omits it leaves the
''' choice of timestamp to the implementation.
''' </summary>
Public MustOverride Sub DoActivityLogDKChange(_DKName As String, _fromValue As String, _toValue As String, Optional _CustomDate As String = "")
Public MustOverride Sub DoActivityLog(_Wert As String, Optional _CustomDate As String = "")
Public MustOverride Sub CheckImageCreation()
Public MustOverride Function MeldungTextReplace(meldungsText As String) As String
''' <summary>
''' Returns Object; with Option Strict On, callers must convert the result explicitly, for example
''' CDbl(Wert("x")), before arithmetic.
''' </summary>
Public MustOverride Function Wert(sName As String) As Object
''' <summary>
''' Unlike the sun calculation members below, longitude and latitude arrive here as Strings rather
''' than Doubles.
''' </summary>
Public MustOverride Sub MacroWetter(sName As String, longitude As String, latitude As String)
Public MustOverride Sub ErrorLogForMacros(myEx As Exception)
Public MustOverride Sub LogMacro(myS As String)
Public MustOverride Sub LogErrorForRegeln(myex As Exception)

''' <summary>
''' Because this property is Default, an instance can be indexed directly: for an instance named SI,
''' SI("Temp1") reads DKBeforeLastValue("Temp1").
''' </summary>
Default Public MustOverride ReadOnly Property DKBeforeLastValue(_sName As String) As Object

''' <summary>Course of the data point ([[name]] in macros): "+" rising, "-" falling, "=" unchanged.</summary>
Public Function DKCourse(_sName As String) As String
    ' Indexes NewDKCacheDictionary by the name and returns its course field unchanged; if that
    ' entry's course is "-", the result is "-". There is no guard here, so an unknown name behaves
    ' as that dictionary's indexer does.
    Return NewDKCacheDictionary(_sName).course
End Function

''' <summary>
''' A parameterised property: SI.MacroWert("x") = 5 reads or writes with every default in force,
''' such as CreateDK True, asTemp True, history True and onlyOnChange True. Callers override only
''' the settings they need by naming them, for example MacroWert("x", valuetyp:=1).
''' </summary>
Public MustOverride Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional WriteLastValue As Boolean = True, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As Object

''' <summary>
''' Overload that identifies the data point by a clsDataKonfig object instead of a name plus
''' creation settings.
''' </summary>
Public MustOverride Property MacroWert(_inputDK As clsDataKonfig) As Object

''' <summary>
''' Takes the same leading parameters and defaults as MacroWert but stops at dezimalen, so rule code
''' cannot pass ViewerDK, ReadOnly, WriteLastValue, Revisionssicher or IsConfigDK.
''' </summary>
Public MustOverride Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object

''' <summary>
''' LocalIP defaults to the limited broadcast address string, and Crypt and SourcePort default to 0;
''' overload resolution picks this form whenever an Integer port is passed.
''' </summary>
Public MustOverride Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
''' <summary>
''' Second overload addresses the target by IP and sname instead of a port number, so callers can
''' send without supplying port details.
''' </summary>
Public MustOverride Sub UDPSend(stringToSend As String, targetip As String, sname As String)
''' <summary>
''' crypt defaults to 0, the same default as the Crypt parameter of UDPSend, and aktiv defaults to
''' 1.
''' </summary>
Public MustOverride Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
''' <summary>
''' The timestamp is a nullable DateTime defaulting to Nothing, so callers may omit it and the
''' implementation decides what time to record.
''' </summary>
Public MustOverride Sub AddHostLogMessage(message As String, Optional timestamp As DateTime? = Nothing)
Public MustOverride Sub ClearHostLogMessages()

''' <summary>
''' The first DBWFunction argument repeats the member name; overloaded members below share one name
''' string, such as the three DBWReleaseDBObject entries.
''' </summary>
<DBWFunction("DBWUpdateOrCreateSiMonUser", CodeSample:="Dim result as strctDBWResult = SI.DBWUpdateOrCreateSiMonUser(userObj, ""Pass123!"")", Description:="Creates/Updates SiMon-User. Password can be optional")>
Public MustOverride Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult

<DBWFunction("DBWVerifyUser", CodeSample:="Dim result as Boolean = SI.DBWVerifyUser(""testuser"", ""testpass"")", Description:="Verifies User-Login")>
Public MustOverride Function DBWVerifyUser(username As String, userpass As String) As Boolean

<DBWFunction("DBWGetXNSystemValue", CodeSample:="Dim result as String = SI.DBWGetXNSystemValue(xnsysteminput)", Description:="Returns the Value of the given XNSystem-Table")>
Public MustOverride Function DBWGetXNSystemValue(input As XNSystemValue) As String

''' <summary>
''' DBWCancelMacros acts on every running macro, while DBWCancelSingleMacro selects one macro by
''' name.
''' </summary>
<DBWFunction("DBWCancelMacros", CodeSample:="SI.DBWCancelMacros()", Description:="sends CancelAsync to all running macros")>
Public MustOverride Sub DBWCancelMacros()

<DBWFunction("DBWCancelSingleMacro", CodeSample:="SI.DBWCancelSingleMacro(""Testname"")", Description:="sends CancelAsync to specific macro")>
Public MustOverride Sub DBWCancelSingleMacro(sName As String)

''' <summary>
''' Tags, Users and Segments are optional lists that default to Nothing, so only the header and
''' content dictionaries are required.
''' </summary>
<DBWFunction("DBWSendOneSignalNotification", CodeSample:="Dim result as Boolean = SI.DBWSendOneSignalNotification(HeadersDict, ContentsDict, TagsList, UsersList, SegmentsList)", Description:="Sending Notification to the OneSignal-Service")>
Public MustOverride Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean

<DBWFunction("DBWSendPushNotification", CodeSample:="Dim result as Boolean = SI.DBWSendPushNotification(header, content, targets)", Description:="Send Push-Notification")>
Public MustOverride Function DBWSendPushNotification(header As String, content As String, targets As PushTarget) As Boolean

''' <summary>
''' The three DBWReleaseDBObject overloads take their argument ByRef, so an implementation may
''' replace the caller's variable itself, for example setting it to Nothing after release.
''' </summary>
<DBWFunction("DBWReleaseDBObject", CodeSample:="SI.DBWReleaseDBObject(dbconnection)", Description:="Releases the given DB-Object")>
Public MustOverride Sub DBWReleaseDBObject(ByRef someConnection As DbConnection)

<DBWFunction("DBWReleaseDBObject", CodeSample:="SI.DBWReleaseDBObject(dbcommand)", Description:="Releases the given DB-Object")>
Public MustOverride Sub DBWReleaseDBObject(ByRef someCommand As DbCommand)

<DBWFunction("DBWReleaseDBObject", CodeSample:="SI.DBWReleaseDBObject(dbreader)", Description:="Releases the given DB-Object")>
Public MustOverride Sub DBWReleaseDBObject(ByRef someReader As DbDataReader)

''' <summary>
''' Returns the provider-neutral DbCommand type from System.Data.Common, so macro code can build
''' commands without referring to a specific database provider.
''' </summary>
<DBWFunction("DBWGetDBCommand", CodeSample:="Dim result as DbCommand = SI.DBWGetDBCommand()", Description:="Returns an empty DBCommand")>
Public MustOverride Function DBWGetDBCommand() As DbCommand

''' <summary>
''' Pairs with DBWGetDBCommand: parameters built here can be collected into the List(Of DbParameter)
''' accepted by DBWSQLExecuteNonQuery and DBWSQLExecuteScalar.
''' </summary>
<DBWFunction("DBWGetDBParameter", CodeSample:="Dim result as DbParameter = SI.DBWGetDBParameter(paramname, paramvalue)", Description:="Returns an DBParameter to be used in DBCommands")>
Public MustOverride Function DBWGetDBParameter(paramName As String, paramValue As Object) As DbParameter

''' <summary>
''' The database members default ConnType to Config, so any other target has to be passed
''' explicitly.
''' </summary>
<DBWFunction("DBWSQLDeleteAllFromTable", CodeSample:="SI.DBWSQLDeleteAllFromTable(tablename, OptionalConnType)", Description:="Deletes content of given table")>
Public MustOverride Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)

''' <summary>
''' commandobj is ByRef, so the command behind the returned reader can come back to the caller, who
''' can then pass both the reader and the command to DBWReleaseDBObject.
''' </summary>
<DBWFunction("DBWSQLExecuteReader", CodeSample:="Dim result as DbDataReader = SI.DBWSQLExecuteReader(statment, commandobj, conntype)", Description:="Returns Reader to given statement")>
Public MustOverride Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As DbDataReader

''' <summary>
''' Statement-based overload: SQL text plus an optional parameter list, with SQLParameters
''' defaulting to Nothing when none are needed.
''' </summary>
<DBWFunction("DBWSQLExecuteNonQuery", CodeSample:="Dim result as Integer = SI.DBWSQLExecuteNonQuery(statement, Cconntype, sqlparameterslist)", Description:="Calls ExecuteNonQuery for the statement and returns the result")>
Public MustOverride Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer

''' <summary>
''' Command-based overload for a DbCommand the caller has already prepared; it takes no separate
''' parameter list.
''' </summary>
<DBWFunction("DBWSQLExecuteNonQuery", CodeSample:="Dim result as Integer = SI.DBWSQLExecuteNonQuery(commandobj, conntype)", Description:="Calls ExecuteNonQuery for the commandobj and returns the result")>
Public MustOverride Function DBWSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

''' <summary>
''' Both ExecuteScalar overloads are declared to return Integer, so a scalar that is not an integer
''' cannot be returned as it is.
''' </summary>
<DBWFunction("DBWSQLExecuteScalar", CodeSample:="Dim result as Integer = SI.DBWSQLExecuteScalar(commandobj, conntype)", Description:="Calls ExecuteScalar for the statement and returns the result")>
Public MustOverride Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer

<DBWFunction("DBWSQLExecuteScalar", CodeSample:="Dim result as Integer = SI.DBWSQLExecuteScalar(commandobj, conntype)", Description:="Calls ExecuteScalar for the commandobj and returns the result")>
Public MustOverride Function DBWSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer

''' <summary>
''' ChangeDict maps each clsDataKonfig.enumDKProperties key to its new value, so one call can change
''' several properties; duplicate keys are impossible in a Dictionary. Both arguments are ByRef.
''' </summary>
<DBWFunction("DBWDKSetProperty", CodeSample:="Dim result as Integer = SI.DBWDKSetProperty(dkobj, ChangeDict)", Description:="Changes the DKObject based on the ChangeDictionary")>
Public MustOverride Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer

''' <summary>
''' Defaults give a GET with no headers, no body and a form-urlencoded content type. Headers are a
''' List of tuples rather than a Dictionary, so the same header name may appear more than once.
''' </summary>
<DBWFunction("DBWHTTPRequest", CodeSample:="Dim result as String = SI.DBWHTTPRequest(uristring, methodstring, headerslist, streamBytes, contenttype)", Description:="Makes a HTTP-Request and returns the result")>
Public MustOverride Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (String, String)) = Nothing, Optional _stream As Byte() = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String

''' <summary>
''' Returns an open Stream to the caller, who then owns its lifetime and must dispose it.
''' </summary>
<DBWFunction("DBWFTPStream", CodeSample:="Dim result as Stream = SI.DBWFTPStream(uristring, username, userpass)", Description:="Opens a FTP-Stream and returns it")>
Public MustOverride Function DBWFTPStream(_uri As String, _user As String, _pass As String) As Stream

''' <summary>
''' Byte-array upload; the overload below has the same leading parameters, and the compiler chooses
''' between them by whether the last argument is Byte() or String.
''' </summary>
<DBWFunction("DBWFTPUpload", CodeSample:="Dim result as Boolean = SI.DBWFTPUpload(uristring, username, userpass, remotepath, databytes)", Description:="Uploads given Data to FTP-Server")>
Public MustOverride Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _data As Byte()) As Boolean

''' <summary>
''' String overload: the last argument is a local file path rather than the data itself.
''' </summary>
<DBWFunction("DBWFTPUpload", CodeSample:="Dim result as Boolean = SI.DBWFTPUpload(uristring, username, userpass, remotepath, localfilepath)", Description:="Uploads given File to FTP-Server")>
Public MustOverride Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _localfile As String) As Boolean

<DBWFunction("DBWgetFullInitInfo", CodeSample:="Dim result as clsIniOutput = SI.DBWgetFullInitInfo()", Description:="Gets the Init-Info used for host")>
Public MustOverride Function DBWgetFullInitInfo() As clsIniOutput

''' <summary>
''' The four register overloads cover every pairing of a name or an object for the data point and
''' the macro; skipIfRegistered defaults to True in each of them.
''' </summary>
<DBWFunction("DBWregisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWregisterMacroTrigger(dkname, macroname, true)", Description:="Registers a trigger for the given dk on the given macro")>
Public MustOverride Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean

<DBWFunction("DBWregisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWregisterMacroTrigger(dkobj, macroobj, true)", Description:="Registers a trigger for the given dk on the given macro")>
Public MustOverride Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean

<DBWFunction("DBWregisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWregisterMacroTrigger(dkobj, macroname, true)", Description:="Registers a trigger for the given dk on the given macro")>
Public MustOverride Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean

<DBWFunction("DBWregisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWregisterMacroTrigger(dkname, macroobj, true)", Description:="Registers a trigger for the given dk on the given macro")>
Public MustOverride Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean

''' <summary>
''' The four deregister overloads mirror the register pairings but have no skip flag.
''' </summary>
<DBWFunction("DBWderegisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWderegisterMacroTrigger(dkobj, macroobj)", Description:="Removes a trigger for the given dk from the given macro")>
Public MustOverride Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean

<DBWFunction("DBWderegisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWderegisterMacroTrigger(dkname, macroobj)", Description:="Removes a trigger for the given dk from the given macro")>
Public MustOverride Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean

<DBWFunction("DBWderegisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWderegisterMacroTrigger(dkobj, macroname)", Description:="Removes a trigger for the given dk from the given macro")>
Public MustOverride Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean

<DBWFunction("DBWderegisterMacroTrigger", CodeSample:="Dim result as Boolean = SI.DBWderegisterMacroTrigger(dkname, macroname)", Description:="Removes a trigger for the given dk from the given macro")>
Public MustOverride Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean

''' <summary>
''' [to] is bracketed because To is a Visual Basic keyword; subject defaults to "Kein Betreff" when
''' omitted.
''' </summary>
Public MustOverride Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")
''' <summary>
''' The sun members come in German and English pairs with identical signatures, and each takes an
''' optional TimeZoneInfo that defaults to Nothing. Sonnenaufgang and Sunrise form the first pair.
''' </summary>
Public MustOverride Function Sonnenaufgang(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
Public MustOverride Function Sunrise(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
Public MustOverride Function Sonnenuntergang(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
Public MustOverride Function Sunset(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
Public MustOverride Function Mittagszeit(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
Public MustOverride Function Noon(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
''' <summary>
''' Height and direction take a point in time and return a Double, whereas sunrise, sunset and noon
''' take a day and return a DateTime.
''' </summary>
Public MustOverride Function Sonnenhoehe(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
Public MustOverride Function SunHeight(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
Public MustOverride Function Sonnenrichtung(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
Public MustOverride Function SunDirection(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
''' <summary>
''' von and bis default to Nothing, which for a DateTime is DateTime.MinValue, so an implementation
''' cannot tell an omitted date from an explicit MinValue. mode defaults to SevenDays24HoursPerWeek
''' and autocalc defaults to 0.
''' </summary>
Public MustOverride Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, Optional von As DateTime = Nothing, Optional bis As DateTime = Nothing, Optional autocalc As Integer = 0)
''' <summary>
''' BerechneLastgang, LastgangWert and ErstelleDiagramm all refer to a Lastgang by the same
''' lastgangSName string that ErzeugeLastgang receives.
''' </summary>
Public MustOverride Sub BerechneLastgang(lastgangSName As String)
Public MustOverride Function LastgangWert(lastgangSName As String, abfrageDatum As DateTime) As Double
Public MustOverride Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
''' <summary>
''' Returns the cached clsDataKonfig for a name, the object form that the clsDataKonfig overloads of
''' MacroWert and DBWregisterMacroTrigger accept.
''' </summary>
Public MustOverride Function GetDKFromCacheBySname(_sname As String) As clsDataKonfig
''' <summary>
''' Returns Object, so, as with Wert, callers need an explicit conversion under Option Strict On.
''' </summary>
Public MustOverride Function GetFormelErg(_sname As String) As Object

End Class
