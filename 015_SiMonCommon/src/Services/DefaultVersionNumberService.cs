using System;
using System.Diagnostics;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Threading.Tasks;

using SiMon_Classes;

using SiMon_Common;
using SiMon_Common.Models;
using SiMon_Common.Interfaces.Services;

namespace SiMon_Common.Services
{
    public class DefaultVersionNumberService : IVersionNumberService
    {
        /// <summary>
        /// {0} takes one of the product ID constants below and {1} the network name passed to the
        /// Check method.
        /// </summary>
        private const string _VersionUriFormat = @"https://versions.example/VersionSimon{0}.php?n={1}";

        private const string _ViewerVersionID = @"Viewer";

        private const string _DevOpsVersionID = @"DevOps";

        private readonly ILogger _Logger;

        public DefaultVersionNumberService(ILogger logger)
        {
            _Logger = logger ?? throw new ArgumentNullException(nameof(logger));
        }

        public async Task<VersionUpdate?> CheckViewerUpdateAvailable(string networkName)
        {
            try
            {
                var httpUri = string.Format(_VersionUriFormat, _ViewerVersionID, networkName);
                // GetOnlineVersion already catches HTTP and parse errors; this catch also covers
                // string.Format and an invalid Uri.
                return await GetUpdateData(new Uri(httpUri));
            }
            catch (Exception ex)
            {
                _Logger.LogInfo($"Failed to evaluate version number.");
                _Logger.LogError(ex);
            }

            return null;
        }

        public async Task<VersionUpdate?> CheckDevOpsUpdateAvailable(string networkName)
        {
            try
            {
                var httpUri = string.Format(_VersionUriFormat, _DevOpsVersionID, networkName);
                return await GetUpdateData(new Uri(httpUri));
            }
            catch (Exception ex)
            {
                _Logger.LogInfo($"Failed to evaluate version number.");
                _Logger.LogError(ex);
            }

            return null;
        }

        /// <summary>
        /// Requests the file from the version-info server, and compares the format "Major.Minor.Patch" with the version number
        /// of this application
        /// </summary>
        /// <param name="uri">URL of the information-file to read</param>
        /// <returns>The local and the online version, or null if either could not be determined</returns>
        private async Task<VersionUpdate?> GetUpdateData(Uri uri)
        {
            var onlineVersion = await GetOnlineVersion(uri);
            var localVersion = GetLocalAssemblyVersion();

            // A null from either side ends the check with null, not with a result saying no
            // update.
            if (onlineVersion == null || localVersion == null)
            {
                _Logger.LogDebug("Local or online version was null");
                return null;
            }

            // System.Version compares component by component as numbers; e.g. 1.4.0 < 1.10.0 is
            // true because 4 < 10.
            var updateNeeded = localVersion < onlineVersion;

            Trace.TraceInformation($"Version check: local: {localVersion} < online: {onlineVersion} = {updateNeeded}");

            // updateNeeded is used only in the trace; the caller gets both versions in the
            // VersionUpdate.
            var update = new VersionUpdate(localVersion, onlineVersion);
            return update;
        }

        public async Task<Version?> GetOnlineVersion(Uri uri)
        {
            try
            {
                // A new HttpClient is created and disposed for each request.
                using (HttpClient client = new HttpClient())
                {
                    client.DefaultRequestHeaders.Add("user-agent", "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.2; .NET CLR 1.0.3705;)");

                    string versionString = await client.GetStringAsync(uri);

                    // The response body must be two to four dot-separated numbers such as 2.3.1;
                    // anything else, such as an HTML page, makes Parse throw, which is caught
                    // below and yields null.
                    var version = Version.Parse(versionString);
                    return version;
                }
            }
            catch (Exception ex)
            {
                _Logger.LogInfo($"Failed to evaluate version number.");
                _Logger.LogError(ex);
            }

            return null;
        }

        public Version? GetLocalAssemblyVersion()
        {
            // GetExecutingAssembly is the assembly containing this class, so the local version is
            // this library's version, not necessarily the application's.
            var assembly = Assembly.GetExecutingAssembly();

            var assemblyName = assembly.GetName();
            return assemblyName.Version;
        }

        public string? GetLocalAssemblyCompanyInfo()
        {
            var assembly = Assembly.GetExecutingAssembly();

            var attributes = assembly?.GetCustomAttributes(typeof(AssemblyCompanyAttribute), true);

            // Takes the first AssemblyCompanyAttribute; null is returned when there is none or its
            // text is blank.
            if (attributes?.Length > 0)
            {
                var companyAttribute = ((AssemblyCompanyAttribute)attributes[0]);

                var info = companyAttribute.Company;

                if(string.IsNullOrWhiteSpace(info) == false)
                {
                    return info;
                }
            }

            return null;
        }

        public string? GetLocalAssemblyCopyrightInfo()
        {
            var assembly = Assembly.GetExecutingAssembly();

            // Same lookup as the company info, for AssemblyCopyrightAttribute.
            var attributes = assembly?.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), true);

            if (attributes?.Length > 0)
            {
                var companyAttribute = ((AssemblyCopyrightAttribute)attributes[0]);

                var info = companyAttribute.Copyright;

                if (string.IsNullOrWhiteSpace(info) == false)
                {
                    return info;
                }
            }

            return null;
        }
    }
}
