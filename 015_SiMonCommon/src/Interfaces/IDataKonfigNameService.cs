/*
 * Offers each grouping twice: a getter that returns the whole list, and a predicate that tests one
 * data point, accepting null.
 */
using SiMon_Classes;

namespace SiMon_Common.Interfaces;

/// <summary>
/// Sorts data points into safe/unsafe, user/system created, trigger and page-config groups by name.
/// </summary>
public interface IDataKonfigNameService
{
    List<clsDataKonfig> GetUnsafeDataKonfigs();
    List<clsDataKonfig> GetSafeDataKonfigs();
    List<clsDataKonfig> GetUserCreatedDataKonfigs();
    List<clsDataKonfig> GetSystemCreatedDataKonfigs();
    List<clsDataKonfig> GetTriggerDKs();
    List<clsDataKonfig> GetPageConfigDKs();
    bool IsDataKonfigUnsafe(clsDataKonfig? dk);
    bool IsDataKonfigSafe(clsDataKonfig? dk);
    bool IsDataKonfigUserCreated(clsDataKonfig? dk);
    bool IsDataKonfigSystemCreated(clsDataKonfig? dk);
    bool IsDataKonfigTriggerDK(clsDataKonfig? dk);
    /// <summary>
    /// The push decision also depends on a debug level, and can be asked either for a data point or
    /// for its name.
    /// </summary>
    bool ShouldDataKonfigBePushed(clsDataKonfig dk, int debugLevel);
    bool ShouldDataKonfigBePushed(string dksname, int debugLevel);
}
