using CommunityToolkit.Mvvm.Messaging;
using Newtonsoft.Json;
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Models;
using SiMon_Common.ReturnValues;
using SiMon_Common.Utility;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace SiMon_Common.MacroEditor.Utility
{
    /// <summary>
    /// Exports editor pages, together with the datakonfigs and macro template package infos they require,
    /// into page export files.
    /// </summary>
    public class EditorPageExporter
    {
        private readonly clsCacheBase _Cache;
        private readonly IPackageManagerService _PackageManagerService;
        private readonly ILogger _Logger;
        private readonly IMessenger _Messenger;

        #region Constructors

        public EditorPageExporter(
            clsCacheBase cache,
            IPackageManagerService packageManagerService,
            ILogger logger,
            IMessenger messenger)
        {
            _Cache = cache;
            _PackageManagerService = packageManagerService;
            _Logger = logger;
            _Messenger = messenger;
        }

        #endregion

        #region Public API

        /// <summary>
        /// Creates a page export configuration from the content of an EditorPage model.
        /// </summary>
        /// <param name="item"></param>
        /// <param name="directoryPath"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        public async Task<bool> ExportPageConfiguration(EditorPage item, string directoryPath, string filename, bool overwriteExistingFiles = false)
        {
            // A null argument returns false without logging or sending a message.
            if (item == null) return false;
            if (directoryPath == null) return false;
            if (filename == null) return false;


            // Earlier return, if file already exists and overwriting is not wanted
            if (File.Exists(Path.Combine(directoryPath, filename + ".pageexport")))
            {
                if (!overwriteExistingFiles) return false;
            }

            // Fetch requirements
            var requiredMacroDataItems = CollectRequiredMacrosForExport(item);
            // Both collections come from page.LoadedCache. A page with no cache yields empty
            // lists, and its export then holds no requirements.
            List<DataKonfigItemData> requiredDKsDataItems =  CollectRequiredDatakonfigsForExport(item);

            // Creates list of full macro and dk package infos
            var requiredMacros = await FindMacrosPackagesForMacroData(requiredMacroDataItems);
            List<clsDataKonfig> requiredDKs = FindDKsForDKData(requiredDKsDataItems);


            // Extract name data for export information
            List<string> requiredMacroNames = requiredMacroDataItems.Select(x => x.MacroTemplateSName).Distinct().ToList();
            // The name lists come from the item data, while requiredDKs holds only those found in
            // NewDKCacheDictionary. A name can therefore appear in info.json without a matching
            // entry in datakonfigs.json.
            List<string> requiredDKNames = requiredDKsDataItems
                .Where(x => x.DataKonfigSName != null)
                .Select(x => x.DataKonfigSName)
                .Distinct()
                .ToList();

            string pageDKsName = item.ConfigDatakonfigSName;
            // The page's own config data configuration must be in the cache, or nothing is
            // written. A null ConfigDatakonfigSName makes TryGetValue throw ArgumentNullException
            // outside the try.
            if(!_Cache.NewDKCacheDictionary.TryGetValue(pageDKsName, out clsDataKonfig datakonfig))
            {
                _Logger.LogDebug($"Config dk {pageDKsName} for page {item.PageHeader} does not exist");
                return false;
            }

            // Serialize the cache of the editor page
            TryGetExportPageContent(item, out string itemCacheContent);

            // Fill the export informations
            EditorPageInformation pageInformationItem = new EditorPageInformation
            {
                ExportCreationDate = DateTime.Now,
                Name = item.PageHeader,
                Description = item.PageDescription,
                RequiredDatakonfigs = requiredDKNames,
                RequiredMacroTemplates = requiredMacroNames,
            };

            // Create temporary location
            var tempDirectory = FileHelper.GetTemporaryDirectory();

            string infoFileTempPath = Path.Combine(tempDirectory, "info.json");
            string dataFileTempPath = Path.Combine(tempDirectory, "data.json");
            string macroFileTempPath = Path.Combine(tempDirectory, "macrotemplates.json");
            string dksFileTempPath = Path.Combine(tempDirectory, "datakonfigs.json");
            string resultFilePath = Path.Combine(directoryPath, filename + ".pageexport");
            resultFilePath = Path.ChangeExtension(resultFilePath, ".pageexport");

            try
            {
                // Delete old path
                if (File.Exists(resultFilePath))
                    File.Delete(resultFilePath);

                var infoContent = JsonConvert.SerializeObject(pageInformationItem);
                var dkContent = JsonConvert.SerializeObject(requiredDKs);
                var macroContent = JsonConvert.SerializeObject(requiredMacros);

                await File.WriteAllTextAsync(infoFileTempPath, infoContent);
                await File.WriteAllTextAsync(dataFileTempPath, itemCacheContent);
                await File.WriteAllTextAsync(dksFileTempPath, dkContent);
                await File.WriteAllTextAsync(macroFileTempPath, macroContent);


                // CreateFromDirectory throws IOException if the target exists, which is why the
                // old package is deleted first.
                System.IO.Compression.ZipFile.CreateFromDirectory(tempDirectory, resultFilePath, System.IO.Compression.CompressionLevel.Optimal, false);

                // On an exception the temporary directory is left behind, because this delete only
                // runs on the success path.
                Directory.Delete(tempDirectory, true);

                return true;
            }
            catch (Exception ex)
            {
                SendActivity(ex.Message, MessagePriority.Warning);
                _Logger.LogError(ex);
                return false;
            }
        }

        /// <summary>
        /// Creates a page export configuration from the content of multiple EditorPages.
        /// </summary>
        /// <param name="items"></param>
        /// <param name="directoryPath"></param>
        /// <returns></returns>
        public async Task<bool> ExportPageConfiguration(List<EditorPage> items, string directoryPath, bool overwriteExistingFiles = false)
        {
            if (items == null) return false;
            if (directoryPath == null) return false;

            bool success = true;

            foreach (var page in items)
            {
                // An empty or whitespace header gives an empty name, which produces the file
                // ".pageexport".
                string fileName = GeneratePageHeaderFileNameSuggestion(page);
                // One failed page does not stop the others. The result is false if any single page
                // failed.
                if (!await ExportPageConfiguration(page, directoryPath, fileName, overwriteExistingFiles))
                    success = false;
            }

            return success;
        }

        /// <summary>
        /// Does a pageexport with the given file name already exist?
        /// </summary>
        /// <param name="pages"></param>
        /// <param name="directoryPath"></param>
        /// <param name="fileName"></param>
        /// <returns></returns>
        public bool DoesPageExportAlreadyExist(EditorPage pages, string directoryPath, string fileName)
        {
            // The pages parameter is not read; only the path built from fileName decides.
            var existingFilePath = Path.Combine(directoryPath, fileName + ".pageexport");

            if (File.Exists(existingFilePath)) return true;

            return false;
        }
        /// <summary>
        /// Returns true as soon as any page's suggested file name already exists. A null list
        /// throws NullReferenceException.
        /// </summary>
        public bool DoesPageExportAlreadyExist(List<EditorPage> pages, string directoryPath)
        {
            foreach (var page in pages!)
            {
                var fileName = GeneratePageHeaderFileNameSuggestion(page);
                var existingFilePath = Path.Combine(directoryPath, fileName + ".pageexport");
                if (File.Exists(existingFilePath)) return true;
            }
            return false;
        }

        #endregion

        #region Private Helpers
        private bool TryGetExportPageContent(EditorPage page, out string content)
        {
            content = "";
            var itemCache = page.LoadedCache;

            // A page with no loaded cache is exported as an empty EditorItemCache rather than
            // null.
            itemCache ??= new EditorItemCache();

            

            try
            {
                content = JsonConvert.SerializeObject(itemCache);
                // Failures are reported through the messenger only, not the logger.
                return true;
            }
            catch (Exception ex)
            {
                SendActivity(ex.Message, MessagePriority.Warning);
                return false;
            }
        }

        /// <summary>
        /// Collects all datakonfigs that are referenced in the page.
        /// </summary>
        /// <param name="page"></param>
        /// <returns></returns>
        private List<DataKonfigItemData> CollectRequiredDatakonfigsForExport(EditorPage page)
        {
            var datakonfigs = new List<DataKonfigItemData>();
            var itemCache = page.LoadedCache;

            if (itemCache == null) return [];

            // Accumulate all datakonfigs in a list
            foreach (var item in itemCache.DataKonfigData)
            {
                var dkData = item.Value;
                // Null entries are dropped so later lookups can read DataKonfigSName without a
                // null check.
                if (dkData == null) 
                    continue;
                datakonfigs.Add(dkData);

               
            }
            
            return datakonfigs;
        }

        /// <summary>
        /// Finds the clsDataKonfigs that match to the itemdatas.
        /// </summary>
        /// <param name="dataItems"></param>
        /// <returns></returns>
        private List<clsDataKonfig> FindDKsForDKData(List<DataKonfigItemData> dataItems)
        {
            var resultDict = new Dictionary<string, clsDataKonfig>();
            // Only the first item per DataKonfigSName is kept. Blank names and names missing from
            // the cache are skipped without a message.
            foreach (var item in dataItems!)
            {
                string itemKey;
                if (string.IsNullOrWhiteSpace(item.DataKonfigSName))
                {
                    continue;
                }
                else
                {
                    itemKey = item.DataKonfigSName;
                }

                // Check, whether this sname was already processed and exists
                if (resultDict.ContainsKey(itemKey))
                {
                    continue;
                }

                // Find
                if(!TryFindDKForDKData(item, out clsDataKonfig dk) || dk == null)
                {
                    continue;
                }

                 
                resultDict.Add(itemKey, dk);
            }

            return resultDict.Values.ToList();
        }

        /// <summary>
        /// Tries to find the clsdatakonfig that matches the item data.
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="dk"></param>
        /// <returns></returns>
        private bool TryFindDKForDKData(DataKonfigItemData itemData, out clsDataKonfig dk)
        {
            // The lookup is by short name only. A null DataKonfigSName would throw, but the caller
            // skips blank names first.
            return _Cache.NewDKCacheDictionary.TryGetValue(itemData.DataKonfigSName, out dk);
        }

        private async Task<List<clsMacroVorlage>> FindMacrosForMacroData(List<MacroItemData> dataItems)
        {
            // Fetch all templates from packages
            MacroTemplatePackageResult packagesForTemplates = await _PackageManagerService.GetPackagesForMacroTemplates();
                

            var resultDict = new Dictionary<string, clsMacroVorlage>();

            foreach (var item in dataItems!)
            {
                
                // Extract information
                string itemKey;
                if (string.IsNullOrWhiteSpace(item.MacroTemplateSName))
                {
                    continue;
                }
                else
                {
                    itemKey = item.MacroTemplateSName;
                }

                // Check, whether this sname was already processed and exists
                if (resultDict.ContainsKey(itemKey))
                {
                    continue;
                }

                // Find template
                if(!TryFindMacroTemplateForMacroData(item, out clsMacroVorlage macro) || macro == null)
                {
                    continue;
                }

                resultDict.Add(itemKey, macro);
                macro = null;
            }

            return resultDict.Values.ToList();
        }

        /// <summary>
        /// Tries to find a template that matches the item data.
        /// </summary>
        /// <param name="itemData"></param>
        /// <param name="template"></param>
        /// <returns></returns>
        private bool TryFindMacroTemplateForMacroData(MacroItemData itemData, out clsMacroVorlage template)
        {
            // The first cached template with the same short name wins, compared ordinally and
            // case-sensitively.
            template = _Cache.CachedMacroVorlagen.FirstOrDefault(x => string.Equals(itemData.MacroTemplateSName, x.sName));

            return template != null;
        }

        private void SendActivity(string text, MessagePriority priority = MessagePriority.Default)
        {
            AddMessageToEditorActivityMessage message = new AddMessageToEditorActivityMessage(text, priority);
            _Messenger.Send(message);
        }

        private async Task<List<EditorPageExportTemplateData>> FindMacrosPackagesForMacroData(List<MacroItemData> dataItems)
        {
            // Fetch all templates from packages
            var packagesForTemplatesResult = await _PackageManagerService.GetPackagesForMacroTemplates();


            // T0 is the package dictionary. Any other case is reported to the editor activity
            // feed, and the export continues with no template data.
            if (!packagesForTemplatesResult.TryPickT0(out var packagesForTemplates, out var error))
            {
                SendActivity($"Failed to get packages for templates, error: {error.ToDialogString()}", MessagePriority.Error);
                return [];
            }

            // Required macro templates
            var resultDict = new Dictionary<string, EditorPageExportTemplateData>();

            foreach (var item in dataItems!)
            {

                // Extract the template name
                string itemKey;
                // Blank template names are skipped. The first item per template name decides its
                // entry.
                if (string.IsNullOrWhiteSpace(item.MacroTemplateSName))
                {
                    continue;
                }
                else
                {
                    itemKey = item.MacroTemplateSName;
                }

                // Check, whether this sname was already processed and exists
                if (resultDict.ContainsKey(itemKey))
                {
                    continue;
                }

                // Tries to generate a full item source
                var templateData = FindMacroTemplateSourceForMacroData(packagesForTemplates, item);

                resultDict.Add(itemKey, templateData);
            }

            return resultDict.Values.ToList();
        }

        /// <summary>
        /// Generates a full item source for a macro item.
        /// </summary>
        /// <param name="packagesForTemplates"></param>
        /// <param name="itemData"></param>
        /// <returns></returns>
        private EditorPageExportTemplateData FindMacroTemplateSourceForMacroData(
        Dictionary<string, List<InstalledPackage>> packagesForTemplates,
        MacroItemData itemData)
        {
            var templateName = itemData.MacroTemplateSName;

            // Initialize result
            var result = new EditorPageExportTemplateData
            {
                TemplateName = templateName
            };

            // A template with no installed package still yields an entry with its name and an
            // empty Packages list.
            if (packagesForTemplates.TryGetValue(templateName, out var packages))
            {
                // Fill source with package infos
                foreach (var pkg in packages)
                {
                    // A missing package name or version is written as the literal text "Unknown".
                    string pkgName = pkg.PackageName ?? "Unknown";
                    string pkgVersion = pkg.Version?.ToString() ?? "Unknown";

                    // Create from package
                    EditorPageExportPackageData pageInformationItem = new EditorPageExportPackageData
                    {
                        Name = pkgName,
                        Version = pkgVersion,
                    };

                    result.Packages.Add(pageInformationItem);
                }
            }

            return result;
        }

        /// <summary>
        /// Collects all macrodata that are referenced in the page.
        /// </summary>
        /// <param name="page"></param>
        /// <returns></returns>
        private List<MacroItemData> CollectRequiredMacrosForExport(EditorPage page)
        {
            var macros = new List<MacroItemData>();
            var itemCache = page.LoadedCache;

            if (itemCache == null) return [];

            // Accumulate all macros in a list
            foreach (var item in itemCache.MacroData)
            {
                var macroData = item.Value;
                // Null macro entries are left out, so later steps can read MacroTemplateSName
                // directly.
                if (macroData == null) 
                    continue;
                macros.Add(macroData);

               
            }
            

            return macros;
        }
        #endregion

        #region Helpers
        /// <summary>
        /// Suggests a filename without illegal characters, based on the page header.
        /// </summary>
        public static string GeneratePageHeaderFileNameSuggestion(EditorPage item)
        {
            string source = item.PageHeader;

            if (string.IsNullOrWhiteSpace(source))
                return "";

            // If there are no spaces, just clean the string directly
            string result = source;
            // For headers with spaces, the words are capitalized and joined without separators.
            // For example, "pump status page" becomes "PumpStatusPage". Headers without spaces
            // keep their case.
            if (source.Contains(' '))
            {
                // Split, process, and rejoin
                var parts = source.Split(' ', StringSplitOptions.TrimEntries);
                // Join directly without outer separator if the loop adds spaces AND hyphens
                result = string.Join("", parts.Select(x => Capitalize(x)));
            }

            // Remove invalid characters
            char[] illegalChars = Path.GetInvalidFileNameChars();
            foreach (char c in illegalChars)
            {
                // Each invalid file name character becomes "_", so "A/B" gives "A_B". The result
                // can still be a reserved device name, because only characters are replaced.
                result = result.Replace(c.ToString(), "_");
            }

            return result;
        }

        /// <summary>
        /// Generates a headerbased filename for each of multiple pages.
        /// </summary>
        /// <param name="pages"></param>
        /// <returns></returns>
        public List<string> GeneratePageHeaderFileNameSuggestion(List<EditorPage> pages)
        {
            var filenames = new List<string>();
            foreach (var page in pages)
            {
                filenames.Add(GeneratePageHeaderFileNameSuggestion(page));
            }
            return filenames;
        }

        internal static string Capitalize(string entry)
        {
            // Check for null or empty strings
            if (string.IsNullOrEmpty(entry))
            {
                // A null input comes back as an empty string, so callers joining the results never
                // get null.
                return entry ?? "";
            }

            // Handle single-character strings
            if (entry.Length == 1)
            {
                return entry.ToUpper(); // Directly convert the single character to uppercase
            }

            // General case: capitalize the first character and append the rest of the string
            return char.ToUpper(entry[0]) + entry.Substring(1);

        }
        #endregion
    }
}
