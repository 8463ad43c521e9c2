/*
 * Loads a page export archive by extracting the zip into a temporary directory. info.json and
 * data.json are deserialized as the page information and item cache, and the optional
 * datakonfigs.json and macrotemplates.json supply DKs and macro templates. The four parts are
 * wrapped in an EditorPageExport. The finally block deletes the temporary directory on every exit
 * path.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;
using Newtonsoft.Json;
using SiMon_Common.Utility;

namespace SiMon_Common.MacroEditor.Utility;

public static class EditorPageExportLoader
{
    public static bool TryLoadingPageExportFile(string exportFilePath, ILogger logger, out EditorPageExport? pageExport)
    {
        // Stays null if any step before the export is built throws, for example when info.json or
        // data.json is missing and ReadAllText raises an exception that is then logged.
        pageExport = null;
        string tempDirectory = "";
        try
        {
            tempDirectory = FileHelper.GetTemporaryDirectory();
            ZipFile.ExtractToDirectory(exportFilePath, tempDirectory);

            string pageInfoFile = Path.Combine(tempDirectory, "info.json");
            string dataFilePath = Path.Combine(tempDirectory, "data.json");
            string datKonfigsFile = Path.Combine(tempDirectory, "datakonfigs.json");

            var pageInfoFileData = File.ReadAllText(pageInfoFile);
            var dataFile = File.ReadAllText(dataFilePath);

            var pageInfo = JsonConvert.DeserializeObject<EditorPageInformation>(pageInfoFileData);
            var data = JsonConvert.DeserializeObject<EditorItemCache>(dataFile);
            // The success flags of the two optional imports are not used, so a missing or
            // unreadable DK or macro file just yields an empty list.
            bool isDkImportSuccessful = TryImportingDKs(tempDirectory, logger, out var dks);
            bool isMacroImportSuccessful = TryImportingMacros(tempDirectory, logger, out var macros);
            pageExport = new EditorPageExport(pageInfo, data, dks, macros);
            // Success depends only on the page information and item cache. If either deserializes
            // to null, the export object is still handed out, but the result is false.
            return pageInfo != null && data != null;
        }
        catch (Exception exception)
        {
            logger.LogError(exception);
            return false;
        }
        finally
        {
            Directory.Delete(tempDirectory, recursive:true);
        }
    }

    private static bool TryImportingMacros(string tempDirectory, ILogger logger, out List<EditorPageExportTemplateData> macros)
    {
        // Assigned first so the out list is never null, even when the file is missing, unreadable
        // or deserializes to null.
        macros = new List<EditorPageExportTemplateData>();
        try
        {
            string macrosFilePath = Path.Combine(tempDirectory, "macrotemplates.json");
            bool doesMacrosFileExists = File.Exists(macrosFilePath);
            if (!doesMacrosFileExists)
                return false;

            string macrosFile = File.ReadAllText(macrosFilePath);
            var loadedMacros =
                JsonConvert.DeserializeObject<List<EditorPageExportTemplateData>>(
                    macrosFile);
            if (loadedMacros == null)
                return false;

            macros.AddRange(loadedMacros);

            return true;
        }
        catch (Exception exception)
        {
            // The error is logged and reported as false instead of being rethrown, so a bad
            // optional file does not stop the page import.
            logger.LogError(exception);
        }

        return false;
    }

    private static bool TryImportingDKs(string tempDirectory, ILogger logger, out List<clsDataKonfig> dks)
    {
        dks = new List<clsDataKonfig>();
        try
        {
            string datKonfigsFilePath = Path.Combine(tempDirectory, "datakonfigs.json");
            bool doesDKFileExists = File.Exists(datKonfigsFilePath);
            if (!doesDKFileExists)
                return false;

            string datKonfigsFile = File.ReadAllText(datKonfigsFilePath);
            var loadedDatKonfigs =
                JsonConvert.DeserializeObject<List<clsDataKonfig>>(
                    datKonfigsFile);
            if (loadedDatKonfigs == null)
                return false;

            dks.AddRange(loadedDatKonfigs);

            return true;
        }
        catch (Exception exception)
        {
            logger.LogError(exception);
        }

        return false;
    }
}
