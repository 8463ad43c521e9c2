/*
 * Supplies the no-op callback applied to received datapoint configurations before they are
 * compared.
 */
using System.Collections.ObjectModel;
using SiMon_Classes;

namespace RenreNo.WPF.Services;

public partial class ConfigChangesTrackerService
{
    private static void ConsumeDatenpunktCacheDataBytes(ObservableCollection<clsDataKonfig> datakonfigs)
    {
    }
}
