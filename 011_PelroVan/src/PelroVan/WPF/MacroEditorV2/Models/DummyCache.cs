/*
 * Derives from clsCacheBase and overrides its members with bodies that each throw
 * NotImplementedException, including the SiMon_UDP_Sender_Port getter and the string indexer's
 * getter. An instance can be created and passed wherever a clsCacheBase is expected. However,
 * every call or property read on the members declared here fails at run time. The class holds no
 * state, and no member writes anything before it throws.
 */
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Models;

public class DummyCache : clsCacheBase
{
    /// <summary>
    /// Reading this property throws. Code that only stores or passes the cache object is
    /// unaffected, but code that reads the port is not.
    /// </summary>
    public override string SiMon_UDP_Sender_Port
        => throw new NotImplementedException();

    public override void AddHostLogMessage(string message, DateTime? timestamp = null)
    {
        throw new NotImplementedException();
    }

    public override void BerechneLastgang(string lastgangSName)
    {
        throw new NotImplementedException();
    }

    public override void CheckImageCreation()
    {
        throw new NotImplementedException();
    }

    public override void ClearHostLogMessages()
    {
        throw new NotImplementedException();
    }

    public override void DBWCancelMacros()
    {
        throw new NotImplementedException();
    }

    public override void DBWCancelSingleMacro(string sName)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// All four DBWderegisterMacroTrigger overloads throw the same exception, whether each argument
    /// is a clsDataKonfig, a clsMacro or a string. The overload that is chosen makes no difference
    /// here.
    /// </summary>
    public override bool DBWderegisterMacroTrigger(clsDataKonfig dk, clsMacro macro)
    {
        throw new NotImplementedException();
    }

    public override bool DBWderegisterMacroTrigger(string dk, clsMacro macro)
    {
        throw new NotImplementedException();
    }

    public override bool DBWderegisterMacroTrigger(clsDataKonfig dk, string macro)
    {
        throw new NotImplementedException();
    }

    public override bool DBWderegisterMacroTrigger(string dk, string macro)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Both arguments are passed by ref, but the exception is raised before any assignment. The
    /// caller's dkobj and ChangeDict variables are left as they were.
    /// </summary>
    public override int DBWDKSetProperty(ref clsDataKonfig dkobj, ref Dictionary<clsDataKonfig.enumDKProperties, object> ChangeDict)
    {
        throw new NotImplementedException();
    }

    public override Stream DBWFTPStream(string _uri, string _user, string _pass)
    {
        throw new NotImplementedException();
    }

    public override bool DBWFTPUpload(string _uri, string _user, string _pass, string _remotepath, byte[] _data)
    {
        throw new NotImplementedException();
    }

    public override bool DBWFTPUpload(string _uri, string _user, string _pass, string _remotepath, string _localfile)
    {
        throw new NotImplementedException();
    }

    public override System.Data.Common.DbCommand DBWGetDBCommand()
    {
        throw new NotImplementedException();
    }

    public override System.Data.Common.DbParameter DBWGetDBParameter(string paramName, object paramValue)
    {
        throw new NotImplementedException();
    }

    public override clsIniOutput DBWgetFullInitInfo()
    {
        throw new NotImplementedException();
    }

    public override string DBWGetXNSystemValue(XNSystemValue input)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// C# takes optional values from the static type at the call site. A caller holding a
    /// clsCacheBase reference therefore gets the base class defaults, not the ones repeated here.
    /// </summary>
    public override string DBWHTTPRequest(string _uri, string _method = "GET", List<(string, string)> _header = null, byte[] _stream = null, string _contentType = "application/x-www-form-urlencoded")
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// The four DBWregisterMacroTrigger overloads behave identically here. skipIfRegistered is
    /// never read.
    /// </summary>
    public override bool DBWregisterMacroTrigger(string dk, string macro, bool skipIfRegistered = true)
    {
        throw new NotImplementedException();
    }

    public override bool DBWregisterMacroTrigger(clsDataKonfig dk, clsMacro macro, bool skipIfRegistered = true)
    {
        throw new NotImplementedException();
    }

    public override bool DBWregisterMacroTrigger(clsDataKonfig dk, string macro, bool skipIfRegistered = true)
    {
        throw new NotImplementedException();
    }

    public override bool DBWregisterMacroTrigger(string dk, clsMacro macro, bool skipIfRegistered = true)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// The three DBWReleaseDBObject overloads never touch the referenced connection, command or
    /// reader. The caller's variable is not reassigned either.
    /// </summary>
    public override void DBWReleaseDBObject(ref System.Data.Common.DbConnection someConnection)
    {
        throw new NotImplementedException();
    }

    public override void DBWReleaseDBObject(ref System.Data.Common.DbCommand someCommand)
    {
        throw new NotImplementedException();
    }

    public override void DBWReleaseDBObject(ref System.Data.Common.DbDataReader someReader)
    {
        throw new NotImplementedException();
    }

    public override bool DBWSendOneSignalNotification(Dictionary<string, string> Headers, Dictionary<string, string> Contents, List<string>? Tags = null, List<string>? Users = null, List<string>? Segments = null)
    {
        throw new NotImplementedException();
    }

    public override bool DBWSendPushNotification(string header, string content, PushTarget targets)
    {
        throw new NotImplementedException();
    }

    public override void DBWSQLDeleteAllFromTable(string tablename, DBConnectionType ConnType = DBConnectionType.undefined)
    {
        throw new NotImplementedException();
    }

    public override int DBWSQLExecuteNonQuery(string _statement, DBConnectionType ConnType = DBConnectionType.undefined, List<System.Data.Common.DbParameter>? SQLParameters = null)
    {
        throw new NotImplementedException();
    }

    public override int DBWSQLExecuteNonQuery(ref System.Data.Common.DbCommand commandobj, DBConnectionType ConnType = DBConnectionType.undefined)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// commandobj is passed by ref and no reader is returned. The throw leaves commandobj exactly
    /// as the caller set it.
    /// </summary>
    public override System.Data.Common.DbDataReader DBWSQLExecuteReader(string _statement, ref System.Data.Common.DbCommand commandobj, DBConnectionType ConnType = DBConnectionType.undefined)
    {
        throw new NotImplementedException();
    }

    public override int DBWSQLExecuteScalar(string _statement, DBConnectionType ConnType = DBConnectionType.undefined, List<System.Data.Common.DbParameter>? SQLParameters = null)
    {
        throw new NotImplementedException();
    }

    public override int DBWSQLExecuteScalar(ref System.Data.Common.DbCommand commandobj, DBConnectionType ConnType = DBConnectionType.undefined)
    {
        throw new NotImplementedException();
    }

    public override strctDBWResult DBWUpdateOrCreateSiMonUser(clsUser UserObj, string UserPass = "")
    {
        throw new NotImplementedException();
    }

    public override bool DBWVerifyUser(string username, string userpass)
    {
        throw new NotImplementedException();
    }

    public override void DoActivityLog(string _Wert, string _CustomDate = "")
    {
        throw new NotImplementedException();
    }

    public override void DoActivityLogDKChange(string _DKName, string _fromValue, string _toValue, string _CustomDate = "")
    {
        throw new NotImplementedException();
    }

    public override void DoExport(clsExport export)
    {
        throw new NotImplementedException();
    }

    public override void ErrorLogForMacros(Exception myEx)
    {
        throw new NotImplementedException();
    }

    public override void ErstelleDiagramm(string lastgangSName, string diagrammDKSName)
    {
        throw new NotImplementedException();
    }

    public override void ErzeugeLastgang(string lastgangSName, string refSName, string bez = "", clsLastgang.CalculationMode mode = clsLastgang.CalculationMode.SevenDays24HoursPerWeek, DateTime von = new DateTime(), DateTime bis = new DateTime(), int autocalc = 0)
    {
        throw new NotImplementedException();
    }

    public override clsDataKonfig GetDKFromCacheBySname(string _sname)
    {
        throw new NotImplementedException();
    }

    public override object GetFormelErg(string _sname)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Only a getter is declared, and it throws. Indexing a DummyCache by sName therefore fails
    /// like the named lookups do.
    /// </summary>
    public override object? this[string _sName]
    {
        get { throw new NotImplementedException(); }
    }

    /// <summary>
    /// The long optional parameter lists here and in the get_RegelWert, set_MacroWert and
    /// set_RegelWert overrides repeat the base signatures, and none of their values are read.
    /// </summary>
    public override object get_MacroWert(string _sName, bool CreateDK = true, bool asTemp = true, bool history = true, int timePeriod = 0, int valuetyp = 3, string einheit = "", string basicValue = "", double maxValue = 0, double minValue = 0, double valueChangeRange = 0, long valueChangeTimeRange = 0, bool onlyOnChange = true, long MaxHistoryCount = 0, string bez = "", int dezimalen = 0, bool ViewerDK = false, bool @readonly = false, bool WriteLastValue = true, int Revisionssicher = 0, bool IsConfigDK = false)
    {
        throw new NotImplementedException();
    }

    public override object get_MacroWert(clsDataKonfig _inputDK)
    {
        throw new NotImplementedException();
    }

    public override object get_RegelWert(string _sName, bool CreateDK = true, bool asTemp = true, bool history = true, int timePeriod = 0, int valuetyp = 3, string einheit = "", string basicValue = "", double maxValue = 0, double minValue = 0, double valueChangeRange = 0, long valueChangeTimeRange = 0, bool onlyOnChange = true, long MaxHistoryCount = 0, string bez = "", int dezimalen = 0)
    {
        throw new NotImplementedException();
    }

    public override void InitDatenImport(string DirPath, bool DontEncrypt = false)
    {
        throw new NotImplementedException();
    }

    public override double LastgangWert(string lastgangSName, DateTime abfrageDatum)
    {
        throw new NotImplementedException();
    }

    public override void LogErrorForRegeln(Exception myex)
    {
        throw new NotImplementedException();
    }

    public override void LogMacro(string myS)
    {
        throw new NotImplementedException();
    }

    public override void MacroWetter(string sName, string longitude, string latitude)
    {
        throw new NotImplementedException();
    }

    public override string MeldungTextReplace(string meldungsText)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Mittagszeit and Noon take the same arguments and both throw. So do the
    /// Sonnenaufgang/Sunrise, Sonnenuntergang/Sunset, Sonnenhoehe/SunHeight and
    /// Sonnenrichtung/SunDirection pairs below.
    /// </summary>
    public override DateTime Mittagszeit(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override DateTime Noon(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override clsExport ReturnExportFirstOrDefault(string sName)
    {
        throw new NotImplementedException();
    }

    public override void SendMacroMail(string bodyText, string to, string subject = "Kein Betreff")
    {
        throw new NotImplementedException();
    }

    public override void set_MacroWert(string _sName, bool CreateDK = true, bool asTemp = true, bool history = true, int timePeriod = 0, int valuetyp = 3, string einheit = "", string basicValue = "", double maxValue = 0, double minValue = 0, double valueChangeRange = 0, long valueChangeTimeRange = 0, bool onlyOnChange = true, long MaxHistoryCount = 0, string bez = "", int dezimalen = 0, bool ViewerDK = false, bool @readonly = false, bool WriteLastValue = true, int Revisionssicher = 0, bool IsConfigDK = false, object Value = null)
    {
        throw new NotImplementedException();
    }

    public override void set_MacroWert(clsDataKonfig _inputDK, object Value)
    {
        throw new NotImplementedException();
    }

    public override void set_RegelWert(string _sName, bool CreateDK = true, bool asTemp = true, bool history = true, int timePeriod = 0, int valuetyp = 3, string einheit = "", string basicValue = "", double maxValue = 0, double minValue = 0, double valueChangeRange = 0, long valueChangeTimeRange = 0, bool onlyOnChange = true, long MaxHistoryCount = 0, string bez = "", int dezimalen = 0, object Value = null)
    {
        throw new NotImplementedException();
    }

    public override DateTime Sonnenaufgang(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override double Sonnenhoehe(DateTime time, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override double Sonnenrichtung(DateTime time, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override DateTime Sonnenuntergang(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override void StartupFunction()
    {
        throw new NotImplementedException();
    }

    public override double SunDirection(DateTime time, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override double SunHeight(DateTime time, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override DateTime Sunrise(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override DateTime Sunset(DateTime day, double longitude, double latitude, TimeZoneInfo timezone = null)
    {
        throw new NotImplementedException();
    }

    public override void TryDKLog(string LogMessage)
    {
        throw new NotImplementedException();
    }

    /// <summary>
    /// Neither UDPSend overload sends anything. The LocalIP, Crypt and SourcePort defaults are
    /// never used.
    /// </summary>
    public override void UDPSend(string stringToSend, int targetport, string targetIP, string LocalIP = "255.255.255.255", int Crypt = 0, int SourcePort = 0)
    {
        throw new NotImplementedException();
    }

    public override void UDPSend(string stringToSend, string targetip, string sname)
    {
        throw new NotImplementedException();
    }

    public override void UPDEmfaengerAnlegen(string sname, string ip, int port, string refnames = "", int aktiv = 1, int crypt = 0)
    {
        throw new NotImplementedException();
    }

    public override object Wert(string sName)
    {
        throw new NotImplementedException();
    }
}
