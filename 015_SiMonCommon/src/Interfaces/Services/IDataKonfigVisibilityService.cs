/*
 * Lists or tests data points that are safe or user created; only the safety test accepts null.
 */
using SiMon_Classes;

namespace SiMon_Common.Interfaces.Services;

public interface IDataKonfigVisibilityService
{
    List<clsDataKonfig> GetSafeToUseDataKonfigs();

    bool IsDataKonfigSafe(clsDataKonfig? dk);

    List<clsDataKonfig> GetUserCreatedDataKonfigs();

    bool IsDataKonfigUserCreated(clsDataKonfig dk);
}
