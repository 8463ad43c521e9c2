/*
 * Merges imported clsDataKonfig items into the shared DevOpsCache, matched by sName. An item whose
 * name is missing from NewDKCacheDictionary, or maps to null there, is queued in
 * DataKonfigsToCreate and added to that dictionary. An item already cached has its settings copied
 * onto the cached object.
 */
using SiMon_Classes;
using RenreNo.WPF.Models;

namespace RenreNo.WPF.Services;

public class DevOpsCacheImporter : CacheImporter
{
  private readonly DevOpsCache _Cache;

  public DevOpsCacheImporter(DevOpsCache cache, CryptWithSalt aes, System.Security.SecureString salt) : base(cache, aes, salt)
  {
    _Cache = cache;
  }

  protected override bool AddToCache(IEnumerable<clsDataKonfig> items)
  {
    try
    {
      foreach (var item in items)
      {
        // Dates at or below MinimumImportDate are raised to it, so no imported item keeps an
        // earlier date; an item exactly at the minimum is rewritten with the same value.
        if (item.GetDezLoLaÄnderung(true) <= MinimumImportDate)
          item.SetDezLoLaÄnderung(true, MinimumImportDate);

        if (!_Cache.NewDKCacheDictionary.TryGetValue(item.sName, out var value) || value == null)
        {
          item.ID = 0; // Important so that it gets added via function "AddItemsToCacheThatContainsProperty"
          // When an import repeats an sName, the first queued item stays in DataKonfigsToCreate.
          if (!_Cache.DataKonfigsToCreate.ContainsKey(item.sName))
            _Cache.DataKonfigsToCreate.Add(item.sName, item);
          
          _Cache.NewDKCacheDictionary.TryAdd(item.sName, item);
        }

        else
        {
          // Fields are copied onto the cached instance instead of replacing it, so code already
          // holding value sees the imported settings; ID is not among the copied fields.
          value.bez = item.bez;
          value.backup = item.backup;
          value.Dezimalen = item.Dezimalen;
          value.Einheit = item.Einheit;
          value.FilterOUT = item.FilterOUT;
          value.history = item.history;
          // IgnoreValuesString is only overwritten when the imported value is not null.
          if (item.IgnoreValuesString != null!)
            value.IgnoreValuesString = item.IgnoreValuesString;
          value.maxValue = item.maxValue;
          value.minValue = item.minValue;
          value.onlyOnChange = item.onlyOnChange;
          value.onlyOnChangeLevel = item.onlyOnChangeLevel;
          value.time2change = item.time2change;
          value.timePeriod = item.timePeriod;
          value.valueChangeRange = item.valueChangeRange;
          value.valueChangeTimeRange = item.valueChangeTimeRange;
          value.valuetyp = item.valuetyp;
          value.SetDezLoLaÄnderung(true, item.GetDezLoLaÄnderung(true));
          if (item.valuetyp == clsDataKonfig.DataKonfigTyp._Numeric)
          {
            var decLastValue = item.LastValue;
            // Convert from websocket to double -> remove culture -> ex. "12.015" - probably only ',' and '.'
            var decLastValueFormatedAsDouble = decLastValue.FromWebsocketToDouble();
            // Convert back to websocket-String. Than the string is normalized.
            value.LastValue = decLastValueFormatedAsDouble.ToWebsocketString();
          }
          else
          {
            value.LastValue = item.LastValue;
          }
        }
      }

    }
    catch (Exception)
    {
      // Any exception ends the whole import with false, and items processed before it keep their
      // changes, since nothing is rolled back.
      return false;
    }
    
    return true;
  }

}
