/*
 * Maps an IDevOpsChangeable object to a short English label for its concrete class, so change
 * listings can name the kind of item. Any class without an arm, and a null item, yields an empty
 * string, because type patterns never match null and the discard arm catches both.
 */
using SiMon_Classes;
using SiMon_Common;
using SiMon_Common.Models;

namespace RenreNo.WPF.Business
{
    public static class StringHelper
    {
        public static string GetReadableType(IDevOpsChangeable item)
        {
            // Arms are tested top to bottom and the first matching type wins. If one listed class
            // derives from another listed class, the derived arm must come before its base, or
            // items of the derived type would get the base label.
            return item switch
            {
                clsApiKey => "Api keys",
                clsBACnetProperty => "BACnet Property",
                clsBACnetTransport => "BACnet Transport",
                clsBasicUDP => "Basic UDP",
                clsBilder => "Image",
                clsConfigApiClass => "Rest API class",
                clsConfigApiMethod => "Rest API method",
                clsConfigCMICGIDATA => "CMI CGI data",
                clsConfigCMICGINET => "CMI CGI net",
                clsConfigKNXData => "KNX data",
                clsConfigKNXNet => "KNX net",
                clsConfigNModBusMaster => "Modbus master",
                clsConfigNModBusReadAddr => "Modbus read address",
                clsConfigNModbusSlave => "Modbus slave",
                clsConfigNModBusWriteAddr => "Modbus write address",
                clsConfigNModbusItem => "Modbus item",
                clsConfigUDPCMI => "UDP CMI",
                clsDataKonfig => "DataKonfig",
                clsExport => "Export",
                clsFilterIN => "Filter IN",
                clsFormel => "Formula",
                clsMacro => "Macro",
                clsMacroVorlage => "Macro template",
                clsMail => "Mail",
                clsMeldung => "Message",
                clsRegel => "Rule",
                clsRegelDetail => "Rule detail",
                clsRegelErg => "Rule result",
                clsSchemaXAML => "XAML",
                clsUser => "User",
                clsXNSystem => "System",
                clsXNSystemHistory => "System history",
                _ => ""
            };
        }
    }
}
