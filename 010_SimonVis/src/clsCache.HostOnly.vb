Imports System.Data.Common
Imports System.IO
Imports SiMon_Classes

''' <summary>
''' Members of clsCacheBase that only the host's cache carries out (database, macros, rules,
''' exports, UDP, mail, sun and load-profile functions): the viewer has no database or macro
''' engine, so they throw NotSupportedException. Wert reads the cached value.
''' </summary>
Partial Public Class clsCache

    ''' <summary>
    ''' Shared by every NotSupportedException thrown in this part of the class, so a caller that
    ''' logs or shows the message gets the same text whichever host-only member it reached.
    ''' </summary>
    Private Const HostOnlyMessage As String = "This function runs on the host only, not in the viewer's cache."

    ''' <summary>
    ''' Throws at once, so no export is looked up and the caller gets no clsExport, not even
    ''' Nothing.
    ''' </summary>
    Public Overrides Function ReturnExportFirstOrDefault(sName As String) As clsExport
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' The export passed in is neither run nor changed.
    ''' </summary>
    Public Overrides Sub DoExport(export As clsExport)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' Throws rather than handing back the text unchanged, so message text with placeholders cannot
    ''' be passed through this cache.
    ''' </summary>
    Public Overrides Function MeldungTextReplace(meldungsText As String) As String
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' The only member here that does not throw: it looks the data point up by name and returns its
    ''' stored LastValue, or Nothing when the lookup returns Nothing, so an unknown name and an
    ''' empty value look the same to the caller.
    ''' </summary>
    Public Overrides Function Wert(sName As String) As Object
        Return GetDKFromCacheBySname(sName)?.LastValue
    End Function

    ''' <summary>
    ''' No weather data is fetched or written to any data point.
    ''' </summary>
    Public Overrides Sub MacroWetter(sName As String, longitude As String, latitude As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' Throws even while reporting an error, so a catch block that calls this replaces the first
    ''' exception with a NotSupportedException.
    ''' </summary>
    Public Overrides Sub ErrorLogForMacros(myEx As Exception)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub LogMacro(myS As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' As with ErrorLogForMacros, the exception being logged is lost to a NotSupportedException.
    ''' </summary>
    Public Overrides Sub LogErrorForRegeln(myex As Exception)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' Being the Default property, indexing the cache by name, as in cache("x"), comes here and
    ''' throws; Wert is the member that returns a cached value.
    ''' </summary>
    Default Public Overrides ReadOnly Property DKBeforeLastValue(_sName As String) As Object
        Get
            Throw New NotSupportedException(HostOnlyMessage)
        End Get
    End Property

    ''' <summary>
    ''' Getter and setter both throw before any argument is used, so a read returns nothing and an
    ''' assignment creates or changes no data point, whatever CreateDK, asTemp or the other options
    ''' say.
    ''' </summary>
    Public Overrides Property MacroWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0, Optional ViewerDK As Boolean = False, Optional [ReadOnly] As Boolean = False, Optional WriteLastValue As Boolean = True, Optional Revisionssicher As Integer = 0, Optional IsConfigDK As Boolean = False) As Object
        Get
            Throw New NotSupportedException(HostOnlyMessage)
        End Get
        Set(value As Object)
            Throw New NotSupportedException(HostOnlyMessage)
        End Set
    End Property

    ''' <summary>
    ''' Same as the name-based overload: the clsDataKonfig given is neither read nor written.
    ''' </summary>
    Public Overrides Property MacroWert(_inputDK As clsDataKonfig) As Object
        Get
            Throw New NotSupportedException(HostOnlyMessage)
        End Get
        Set(value As Object)
            Throw New NotSupportedException(HostOnlyMessage)
        End Set
    End Property

    ''' <summary>
    ''' Both accessors throw, whatever the options, so a value set here never reaches the cache.
    ''' </summary>
    Public Overrides Property RegelWert(_sName As String, Optional CreateDK As Boolean = True, Optional asTemp As Boolean = True, Optional history As Boolean = True, Optional timePeriod As Integer = 0, Optional valuetyp As Integer = 3, Optional einheit As String = "", Optional basicValue As String = "", Optional maxValue As Double = 0, Optional minValue As Double = 0, Optional valueChangeRange As Double = 0, Optional valueChangeTimeRange As Long = 0, Optional onlyOnChange As Boolean = True, Optional MaxHistoryCount As Long = 0, Optional bez As String = "", Optional dezimalen As Integer = 0) As Object
        Get
            Throw New NotSupportedException(HostOnlyMessage)
        End Get
        Set(value As Object)
            Throw New NotSupportedException(HostOnlyMessage)
        End Set
    End Property

    ''' <summary>
    ''' The body throws at once, so nothing is sent, on the broadcast default LocalIP or any other
    ''' address.
    ''' </summary>
    Public Overrides Sub UDPSend(stringToSend As String, targetport As Integer, targetIP As String, Optional LocalIP As String = "255.255.255.255", Optional Crypt As Integer = 0, Optional SourcePort As Integer = 0)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub UDPSend(stringToSend As String, targetip As String, sname As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' No receiver entry is made, so a later UDPSend by name has nothing to find.
    ''' </summary>
    Public Overrides Sub UPDEmfaengerAnlegen(sname As String, ip As String, port As Integer, Optional refnames As String = "", Optional aktiv As Integer = 1, Optional crypt As Integer = 0)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Function DBWUpdateOrCreateSiMonUser(UserObj As clsUser, Optional UserPass As String = "") As strctDBWResult
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' Throws rather than returning False, so a caller that treats False as a rejected login sees
    ''' an exception instead.
    ''' </summary>
    Public Overrides Function DBWVerifyUser(username As String, userpass As String) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWGetXNSystemValue(input As XNSystemValue) As String
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No macro is stopped; the same holds for DBWCancelSingleMacro below.
    ''' </summary>
    Public Overrides Sub DBWCancelMacros()
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub DBWCancelSingleMacro(sName As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' Throws instead of returning False, so callers that test the Boolean for a failed send must
    ''' also catch the exception; the same holds for DBWSendPushNotification.
    ''' </summary>
    Public Overrides Function DBWSendOneSignalNotification(Headers As Dictionary(Of String, String), Contents As Dictionary(Of String, String), Optional Tags As List(Of String) = Nothing, Optional Users As List(Of String) = Nothing, Optional Segments As List(Of String) = Nothing) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWSendPushNotification(header As String, content As String, targets As PushTarget) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' The ByRef argument is left as it was passed, since the exception comes before any
    ''' assignment; the same holds for the command and reader overloads below.
    ''' </summary>
    Public Overrides Sub DBWReleaseDBObject(ByRef someConnection As DbConnection)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someCommand As DbCommand)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub DBWReleaseDBObject(ByRef someReader As DbDataReader)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' No command object is created, so code that goes on to add parameters or execute has nothing
    ''' to work with.
    ''' </summary>
    Public Overrides Function DBWGetDBCommand() As DbCommand
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWGetDBParameter(paramName As String, paramValue As Object) As DbParameter
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No table is emptied, whichever ConnType is given.
    ''' </summary>
    Public Overrides Sub DBWSQLDeleteAllFromTable(tablename As String, Optional ConnType As DBConnectionType = DBConnectionType.Config)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' commandobj stays as passed and no reader is opened, so there is nothing to release
    ''' afterwards.
    ''' </summary>
    Public Overrides Function DBWSQLExecuteReader(_statement As String, ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As DbDataReader
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No statement runs, so no affected-row count is returned, and SQLParameters is not read.
    ''' </summary>
    Public Overrides Function DBWSQLExecuteNonQuery(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWSQLExecuteNonQuery(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' Throws before any statement runs, for either overload.
    ''' </summary>
    Public Overrides Function DBWSQLExecuteScalar(_statement As String, Optional ConnType As DBConnectionType = DBConnectionType.Config, Optional SQLParameters As List(Of DbParameter) = Nothing) As Integer
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWSQLExecuteScalar(ByRef commandobj As DbCommand, Optional ConnType As DBConnectionType = DBConnectionType.Config) As Integer
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' Neither the data point nor ChangeDict is touched; both stay as passed ByRef.
    ''' </summary>
    Public Overrides Function DBWDKSetProperty(ByRef dkobj As clsDataKonfig, ByRef ChangeDict As Dictionary(Of clsDataKonfig.enumDKProperties, Object)) As Integer
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No HTTP request is made, whatever the method, header list or body.
    ''' </summary>
    Public Overrides Function DBWHTTPRequest(_uri As String, Optional _method As String = "GET", Optional _header As List(Of (String, String)) = Nothing, Optional _stream As Byte() = Nothing, Optional _contentType As String = "application/x-www-form-urlencoded") As String
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No stream is opened, so there is nothing for the caller to dispose.
    ''' </summary>
    Public Overrides Function DBWFTPStream(_uri As String, _user As String, _pass As String) As Stream
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' Nothing is uploaded, from a byte array here or a local file in the next overload.
    ''' </summary>
    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _data As Byte()) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWFTPUpload(_uri As String, _user As String, _pass As String, _remotepath As String, _localfile As String) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWgetFullInitInfo() As clsIniOutput
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' All eight register and deregister overloads throw whatever skipIfRegistered says, so no
    ''' trigger list changes in the viewer.
    ''' </summary>
    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As clsDataKonfig, macro As String, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWregisterMacroTrigger(dk As String, macro As clsMacro, Optional skipIfRegistered As Boolean = True) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As clsMacro) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As clsMacro) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As clsDataKonfig, macro As String) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function DBWderegisterMacroTrigger(dk As String, macro As String) As Boolean
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No mail is sent; the default subject is never used.
    ''' </summary>
    Public Overrides Sub SendMacroMail(bodyText As String, [to] As String, Optional subject As String = "Kein Betreff")
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' The sun functions come in German and English pairs with the same parameters; every one here
    ''' throws, and the timezone default is never applied.
    ''' </summary>
    Public Overrides Function Sonnenaufgang(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Sunrise(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Sonnenuntergang(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Sunset(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Mittagszeit(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Noon(day As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As DateTime
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Sonnenhoehe(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function SunHeight(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function Sonnenrichtung(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    Public Overrides Function SunDirection(time As DateTime, longitude As Double, latitude As Double, Optional timezone As TimeZoneInfo = Nothing) As Double
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No load profile is created, so LastgangWert and BerechneLastgang have nothing to work on in
    ''' the viewer either.
    ''' </summary>
    Public Overrides Sub ErzeugeLastgang(lastgangSName As String, refSName As String, Optional bez As String = "", Optional mode As clsLastgang.CalculationMode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, Optional von As DateTime = Nothing, Optional bis As DateTime = Nothing, Optional autocalc As Integer = 0)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    Public Overrides Sub BerechneLastgang(lastgangSName As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' Throws rather than returning a Double such as 0, so no made-up value reaches the caller.
    ''' </summary>
    Public Overrides Function LastgangWert(lastgangSName As String, abfrageDatum As DateTime) As Double
        Throw New NotSupportedException(HostOnlyMessage)
    End Function

    ''' <summary>
    ''' No diagram data point is filled from a load profile.
    ''' </summary>
    Public Overrides Sub ErstelleDiagramm(lastgangSName As String, diagrammDKSName As String)
        Throw New NotSupportedException(HostOnlyMessage)
    End Sub

    ''' <summary>
    ''' No formula is evaluated for the named data point.
    ''' </summary>
    Public Overrides Function GetFormelErg(_sname As String) As Object
        Throw New NotSupportedException(HostOnlyMessage)
    End Function
End Class
