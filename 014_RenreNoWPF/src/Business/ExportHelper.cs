/*
 * Builds a catalogue of export categories with display names and descriptions, and dispatches one
 * chosen category to the matching export routines on a DevOpsCache. Export runs a category against
 * a target path and reports progress. ExportSelectedSchemas covers a caller-supplied schema
 * subset, and CheckIfDirectoryExists creates the target folder when it is missing. A single
 * CryptWithSalt instance is passed by reference into each cache call that takes one.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Business
{
    internal static class ExportHelper
    {
        /// <summary>
        /// Builds a fresh list and fresh items on each call, so changes a caller makes do not
        /// affect later calls. It has 29 entries, and the last constructor argument is true only
        /// for BaseInformation.
        /// </summary>
        internal static List<ExportTypeHelperItem> GetExportHelperItems()
        {
            // Each category listed here has a case in Export's switch, so a new category needs
            // both an entry here and a case there.
            return new List<ExportTypeHelperItem>()
            {
                new ExportTypeHelperItem(DevOpsExportType.BaseInformation,  "Export information","Contains basic export information",true),
                new ExportTypeHelperItem(DevOpsExportType.XNSystem,  "System configuration","Exports the system configuration",false),
                new ExportTypeHelperItem(DevOpsExportType.Meldung,  "Meldungen","Exports Meldungen",false),
                new ExportTypeHelperItem(DevOpsExportType.XNSystemHistory,  "System history configuration", "Exports the system history configuration",false),
                new ExportTypeHelperItem(DevOpsExportType.XAMLSchemas, "XAML schemas","Exports xaml schemas",false),
                new ExportTypeHelperItem(DevOpsExportType.Images, "Images","Exports all images",false),
                new ExportTypeHelperItem(DevOpsExportType.Users,"Users","Exports all users",false),
                new ExportTypeHelperItem(DevOpsExportType.FilterIn, "FilterIN","Exports all filter in",false),
                new ExportTypeHelperItem(DevOpsExportType.DataKonfigs,"DataKonfigs","Exports all datakonfigs",false),
                new ExportTypeHelperItem(DevOpsExportType.MailClients,"Mail clients","Exports all mail clients",false),
                new ExportTypeHelperItem(DevOpsExportType.CMICGIData,"CMI CGI Data","Exports CMI CGI Data",false),
                new ExportTypeHelperItem(DevOpsExportType.CMICGINet,"CMI CGI Net","Exports CMI CGI Net",false),
                new ExportTypeHelperItem(DevOpsExportType.Macros,"Macros","Exports all macros",false),
                new ExportTypeHelperItem(DevOpsExportType.MacroTemplates,"Macro templates","Exports all macro templates",false),
                new ExportTypeHelperItem(DevOpsExportType.Exports,"Export","Exports all exports",false),
                new ExportTypeHelperItem(DevOpsExportType.UDPCMIRead,"UDP CMI Read","Exports UDP CMI Read",false),
                new ExportTypeHelperItem(DevOpsExportType.UDPCMIWrite,"UDP CMI Write","Exports UDP CMI Write",false),
                new ExportTypeHelperItem(DevOpsExportType.BasicUDP,"Basic UDP","Exports all basic UDP",false),
                new ExportTypeHelperItem(DevOpsExportType.ModBusIO,"ModBus IO","Exports ModBus IO",false),
                new ExportTypeHelperItem(DevOpsExportType.KNX,"KNX","Exports KNX",false),
                new ExportTypeHelperItem(DevOpsExportType.BACNet,"BACNet","Exports BACNet",false),
                new ExportTypeHelperItem(DevOpsExportType.Beckhoff,"Beckhoff","Exports Beckhoff Instances",false),
                new ExportTypeHelperItem(DevOpsExportType.OPC,"OPC","Exports OPC Clients",false),
                new ExportTypeHelperItem(DevOpsExportType.API,"API","Exports API",false),
                new ExportTypeHelperItem(DevOpsExportType.SNMP,"SNMP","Exports SNMP",false),
                new ExportTypeHelperItem(DevOpsExportType.HostWebSocketConnectors,"HostWebSocketConnectors","Exports HostWebSocketConnectors",false),
                new ExportTypeHelperItem(DevOpsExportType.Formel,"Formeln","Exports Formeln",false),
                new ExportTypeHelperItem(DevOpsExportType.NeuralNet,"NeuralNet","Exports all NeuralNet's",false),
                new ExportTypeHelperItem(DevOpsExportType.S7,"S7","Export all S7 Instances",false),
            };
        }

        /// <summary>
        /// Thin wrapper so the base-information export, which takes no crypter, can be called
        /// directly as well as through Export.
        /// </summary>
        internal static void ExportBaseInformation(DevOpsCache cache, string exportPath)
        {
            cache.ExportBaseInformation(exportPath);
        }
        /// <summary>
        /// Runs the export routine or routines for one category. The crypter parameter is handed on
        /// by ref, so if a cache method replaces it, later calls in the same case see the
        /// replacement but the caller's own variable does not. An exception from the cache
        /// propagates and skips the progress report.
        /// </summary>
        internal static void Export(DevOpsCache cache, string exportPath, DevOpsExportType itemType, CryptWithSalt crypter, IProgress<clsDateString>? progress = null)
        {
            switch (itemType)
            {
                case DevOpsExportType.BaseInformation:
                    ExportBaseInformation(cache, exportPath);
                    break;
                case DevOpsExportType.XNSystem:
                    // The false flag is also passed by ExportSchemas and ExportMacroVorlagen
                    // below, whereas ExportSelectedSchemas passes true together with an explicit
                    // schema list.
                    cache.ExportXNSYSTEM(exportPath, false, ref crypter);
                    break;
                case DevOpsExportType.XNSystemHistory:
                    cache.ExportXNSYSTEMHistory(exportPath, ref crypter);
                    break;
                case DevOpsExportType.XAMLSchemas:
                    cache.ExportSchemas(exportPath, false, ref crypter);
                    break;
                case DevOpsExportType.Images:
                    cache.ExportBilder(exportPath, ref crypter);
                    break;
                case DevOpsExportType.Users:
                    cache.ExportUsers(exportPath, ref crypter);
                    break;
                case DevOpsExportType.FilterIn:
                    cache.ExportFilterIN(exportPath, ref crypter);
                    break;
                case DevOpsExportType.DataKonfigs:
                    cache.ExportDataKonfigs(exportPath, ref crypter);
                    break;
                case DevOpsExportType.MailClients:
                    cache.ExportMailClients(exportPath, ref crypter);
                    break;
                case DevOpsExportType.Macros:
                    cache.ExportMacros(exportPath, ref crypter);
                    break;
                case DevOpsExportType.MacroTemplates:
                    cache.ExportMacroVorlagen(exportPath, false, ref crypter);
                    break;
                case DevOpsExportType.Exports:
                    cache.ExportExport(exportPath, ref crypter);
                    break;
                case DevOpsExportType.UDPCMIWrite:
                    cache.ExportConfigUDPCMIWrite(exportPath, ref crypter);
                    break;
                case DevOpsExportType.UDPCMIRead:
                    cache.ExportConfigUDPCMIRead(exportPath, ref crypter);
                    break;
                case DevOpsExportType.CMICGIData:
                    cache.ExportConfigCMICGIDATA(exportPath, ref crypter);
                    break;
                case DevOpsExportType.CMICGINet:
                    cache.ExportConfigCMICGINET(exportPath, ref crypter);
                    break;
                case DevOpsExportType.ModBusIO:
                    // The ModBus IO category spans three cache exports, run in this order. KNX,
                    // BACNet and API likewise run several routines for one category.
                    cache.ExportModBus(exportPath, ref crypter);
                    cache.ExportModBusMaster(exportPath, ref crypter);
                    cache.ExportModBusSlave(exportPath, ref crypter);
                    break;
                case DevOpsExportType.BasicUDP:
                    cache.ExportBasicUDP(exportPath, ref crypter);
                    break;
                case DevOpsExportType.KNX:
                    cache.ExportConfigKNXNet(exportPath, ref crypter);
                    cache.ExportConfigKNXr(exportPath, ref crypter);
                    cache.ExportConfigKNXw(exportPath, ref crypter);
                    break;
                case DevOpsExportType.BACNet:
                    cache.ExportConfigBACnetP(exportPath, ref crypter);
                    cache.ExportConfigBacNetServer(exportPath, ref crypter);
                    cache.ExportConfigBACnetT(exportPath, ref crypter);
                    break;
                case DevOpsExportType.Beckhoff:
                    cache.ExportConfigBeckhoff(exportPath, ref crypter);
                    break;
                case DevOpsExportType.OPC:
                    cache.ExportOPCClients(exportPath, ref crypter);
                    break;
                case DevOpsExportType.SNMP:
                    cache.ExportConfigSNMP(exportPath, ref crypter);
                    break;
                case DevOpsExportType.API:
                    cache.ExportConfigAPIClasses(exportPath, ref crypter);
                    cache.ExportConfigAPIMethods(exportPath, ref crypter);
                    break;
                case DevOpsExportType.HostWebSocketConnectors:
                    cache.ExportHostWebsocketConnector(exportPath, ref crypter);
                    break;
                case DevOpsExportType.Meldung:
                    cache.ExportMeldungen(exportPath, ref crypter);
                    break;
                case DevOpsExportType.NeuralNet:
                    cache.ExportNeuralNets(exportPath, ref crypter);
                    break;
                case DevOpsExportType.Formel:
                    cache.ExportFormeln(exportPath, ref crypter);
                    break;
                case DevOpsExportType.S7:
                    cache.ExportS7(exportPath, ref crypter);
                    break;
                // An enum value without a case exports nothing, yet still reaches the progress
                // report.
                default:
                    break;
            }

            // One report per call, sent after the work, with text built from the enum member name,
            // for example "Exported KNX" once all three KNX routines have finished.
            progress?.Report(new clsDateString($"Exported {itemType}"));
        }
        /// <summary>
        /// Exports only the given schemas, passing true where the full XAML-schema export in Export
        /// passes false. No progress is reported here.
        /// </summary>
        internal static void ExportSelectedSchemas(DevOpsCache cache, string exportPath, CryptWithSalt crypter, IEnumerable<clsSchemaXAML> schemas)
        {
            cache.ExportSchemas(exportPath, true, ref crypter, schemas);
        }

        /// <summary>
        /// Returns true at once when the path already exists, completing synchronously with no
        /// delay. Otherwise it creates the folder as a side effect before confirming it.
        /// </summary>
        internal static async Task<bool> CheckIfDirectoryExists(string path)
        {
            // create path if it doenst exist
            if (!Directory.Exists(path))
            {
                // CreateDirectory also creates missing parent folders and throws on an invalid
                // path or missing permissions, so such failures surface as exceptions rather than
                // a false result.
                Directory.CreateDirectory(path);

                // ensure directory exists
                await Task.Delay(200);

                // After the 200 ms pause the folder is checked once more. False is returned only
                // if it is still absent, so the missing-folder path always costs at least 200 ms.
                if (!Directory.Exists(path))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
