/*
 * Keeps data configurations in the shared in-memory cache and writes parsed values into them.
 * CreateDataKonfig registers an object by its name. UpdateDatakonfigValue converts incoming text
 * by the object's value type, stores it, then stamps the time given by the caller or else the time
 * service.
 */
using SiMon_Classes;
using SiMon_Common.Interfaces.Services;
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.Services;

/// <summary>
/// A share memory implementation of the datakonfig update service
/// </summary>
public class MemoryDatakonfigUpdateService : IDatakonfigUpdateService
{
	private readonly clsCacheBase _Cache;
	private readonly ITimeService _Time;

	public MemoryDatakonfigUpdateService(clsCacheBase cache, ITimeService timeService)
	{
		_Cache = cache;
		_Time = timeService;
	}

	/// <inheritdoc />
	public async Task CreateDataKonfig(clsDataKonfig datakonfig)
	{
		var collection = _Cache.NewDKCacheDictionary;
		var key = datakonfig.sName;
		// An existing entry with the same sName is kept, so a second create under that name leaves
		// the cache unchanged.
		if (!collection.TryGetValue(key, out _))
		{
			collection[key] = datakonfig;
		}

		await Task.CompletedTask;
	}

	/// <inheritdoc />
	/// <remarks>Noting here to do</remarks>
	public async Task UpdateDataKonfigProperties(clsDataKonfig datakonfig) => await Task.CompletedTask;

	/// <inheritdoc />
	public async Task UpdateDatakonfigValue(clsDataKonfig datakonfig, string updatedValue, DateTime? timestamp = null)
	{
		var updateWasSuccessfully = true;

		// Each branch returns early when the text doesn't parse for the value type, so neither the
		// value nor the update timestamp changes.
		switch (datakonfig.valuetyp)
		{
			case clsDataKonfig.DataKonfigTyp._Integer:
				if (long.TryParse(updatedValue, out var valueInt64))
				{
					datakonfig.set_lastvalueint(updateWasSuccessfully, 1, valueInt64);
				}
				else
				{
					return;
				}

				break;
			case clsDataKonfig.DataKonfigTyp._Bool:
				if (int.TryParse(updatedValue, out var valueBool))
				{
					// Any non-zero integer is stored as 1, e.g. "5" gives 1 and "0" gives 0; text
					// such as "true" fails int parsing and aborts the update.
					datakonfig.set_lastvaluebool(updateWasSuccessfully, 1, (valueBool == 0) ? 0 : 1);
				}
				else
				{
					return;
				}

				break;
			case clsDataKonfig.DataKonfigTyp._Numeric:
				if (double.TryParse(updatedValue, out var valueNumeric))
				{
					datakonfig.set_lastvaluenumeric(updateWasSuccessfully, 1, valueNumeric);
				}
				else
				{
					return;
				}

				break;
			case clsDataKonfig.DataKonfigTyp._String:
				datakonfig.set_lastvaluetext(updateWasSuccessfully, 1, updatedValue);
				break;
			case clsDataKonfig.DataKonfigTyp._DateTime:
				// Invariant culture keeps the accepted date format independent of the machine's
				// locale.
				if (DateTime.TryParse(updatedValue, System.Globalization.CultureInfo.InvariantCulture, out var valueDatetime))
				{
					datakonfig.set_lastvaluedatetime(updateWasSuccessfully, 1, valueDatetime);
				}
				else
				{
					return;
				}

				break;
			default:
				return;
		}

		var time = timestamp ?? _Time.GetCurrentTime();
		datakonfig.set_lastvalueupdate(false, 1, time);

		await Task.CompletedTask;
	}
}
