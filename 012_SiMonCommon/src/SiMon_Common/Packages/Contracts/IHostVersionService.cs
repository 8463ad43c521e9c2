/*
 * Reports the version of the running host as a System.Version.
 */
namespace SiMon_Common.Packages.Contracts;

public interface IHostVersionService
{
    Version GetHostVersion();
}
