/*
 * Sends a configuration's value to clients through the websocket sender, given either the
 * configuration itself or its name to look up in the cache. A numeric configuration whose value
 * text parses as a double is sent as a double, and everything else is sent as text. Both methods
 * catch every exception and pass it to the logger, so callers never see a push failure.
 */
using Simon_MobileAppWebsocketVBHandler;
using SiMon_Classes;

namespace SiMon_Common.Services;

using SiMon_Common.Interfaces.Services;

public class DataKonfigPushService : IDataKonfigPushService
{
    private readonly IWebsocketSender _WebsocketSender;
    private readonly clsCacheBase _Cache;
    private readonly ILogger _Logger;
    
    public DataKonfigPushService(
        clsCacheBase cache,
        IWebsocketSender websocketSender,
        ILogger logger
        )
    {
        _WebsocketSender = websocketSender;
        _Cache = cache;
        _Logger = logger;
    }

    public void PushDataKonfigValue(clsDataKonfig dataKonfig, object value)
    {
        try
        {
            string valueString = value.ToString()!;
            
            // double.TryParse follows the current culture, so "3,5" becomes 3.5 only where the
            // comma is the decimal separator. If the parse fails, the value is sent as text.
            if (dataKonfig.valuetyp == clsDataKonfig.DataKonfigTyp._Numeric && double.TryParse(valueString, out double doubleValue))
            {
                _WebsocketSender.PostDKToWebsocket(dataKonfig, doubleValue, "");
            }
            else
            {
                _WebsocketSender.PostDKToWebsocket(dataKonfig, value.ToString(), "");
            }
            
            System.Diagnostics.Trace.TraceInformation("Pushed value '" + value.ToString().Truncate(50, "") + "' for datakonfig " + dataKonfig.sName);
        }
        catch (Exception ex)
        {
            _Logger.LogError(ex);
        }
    }

    public void PushDataKonfigValue(string dkSName, object value)
    {
        try
        {
            // A name missing from the cache only writes a trace warning, and nothing is sent.
            if (!_Cache.NewDKCacheDictionary.TryGetValue(dkSName, out clsDataKonfig? dk))
            {
                System.Diagnostics.Trace.TraceWarning("Dk " + dkSName + " not found");
                
                return;
            }
            
            PushDataKonfigValue(dk, value);
        }
        catch (Exception ex)
        {
            _Logger.LogError(ex);
        }
    }
}
