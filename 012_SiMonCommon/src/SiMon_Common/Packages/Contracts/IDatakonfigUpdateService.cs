/*
 * Creates data configuration entries, updates their value or properties, and takes an optional
 * timestamp for value changes.
 */
using SiMon_Classes;

namespace SiMon_Common.Packages.Contracts;

public interface IDatakonfigUpdateService
{
    Task CreateDataKonfig(clsDataKonfig datakonfig);
    Task UpdateDatakonfigValue(clsDataKonfig datakonfig, string? updatedValue, DateTime? timestamp = null);
    Task UpdateDataKonfigProperties(clsDataKonfig datakonfig);
}
