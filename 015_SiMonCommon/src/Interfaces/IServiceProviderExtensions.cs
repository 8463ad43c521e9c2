using System.Diagnostics;

using Microsoft.Extensions.DependencyInjection;

namespace SiMon_Common.Interfaces;

public static class IServiceProviderExtensions
{
    // List of DIed services that need to be activated and kept alive for IMessenger
    public static IServiceProvider ActivateMessageHandler(this IServiceProvider serviceProvider)
    {
        var messageHandlers = serviceProvider.GetServices<IMessageHandler>();

        foreach (var messageHandler in messageHandlers)
        {
            if (messageHandler is null) continue;

            var name = messageHandler.GetType().Name;
            
            // Logging is the only use; enumerating is what triggers the creation.
            Trace.TraceInformation("Instantiated message-handler of type: " + name);
            
        }

        return serviceProvider;

    }
}
