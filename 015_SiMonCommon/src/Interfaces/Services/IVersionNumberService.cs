using SiMon_Common.Models;

namespace SiMon_Common.Interfaces.Services
{
    /// <summary>
    /// Interface for a service related to version updates.
    /// </summary>
    public interface IVersionNumberService
    {
        /// <summary>
        /// Checks if an update are available for the viewer.
        /// </summary>
        /// <param name="networkName"></param>
        /// <returns></returns>
        Task<VersionUpdate> CheckViewerUpdateAvailable(string networkName);

        /// <summary>
        /// Checks if an update are available for SiMon DevOps.
        /// </summary>
        /// <param name="networkName"></param>
        /// <returns></returns>
        Task<VersionUpdate> CheckDevOpsUpdateAvailable(string networkName);

        /// <summary>
        /// Gets the local assembly version.
        /// </summary>
        /// <returns></returns>
        Version GetLocalAssemblyVersion();

        /// <summary>
        /// Gets the local assembly company information.
        /// </summary>
        /// <returns></returns>
        string GetLocalAssemblyCompanyInfo();

        /// <summary>
        /// Gets the local assembly copyright information.
        /// </summary>
        /// <returns></returns>
        string GetLocalAssemblyCopyrightInfo();
    }
}
