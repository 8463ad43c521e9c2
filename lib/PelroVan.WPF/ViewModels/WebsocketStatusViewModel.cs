/*
 * Turns an IWebsocket's connection state into bindable properties that read the socket live on
 * each access. The constructor subscribes to the socket's enum-change event and the handler
 * re-announces all three properties; CleanUp removes that subscription, and until then the socket
 * holds a reference to this view model.
 */
using System.ComponentModel;
using System.Reflection;
using CommunityToolkit.Mvvm.ComponentModel;
using Simon_MobileAppWebsocketVBHandler;

namespace PelroVan.WPF.ViewModels;

/// <summary>Connection state of a websocket for display: the enum value, its description and whether the link is usable.</summary>
public class WebsocketStatusViewModel : ObservableObject
{
    private readonly IWebsocket _Socket;

    public WebsocketStatusViewModel(IWebsocket socket)
    {
        _Socket = socket;
        _Socket.ConnectionInformationAsEnumChanged += Socket_ConnectionInformationAsEnumChanged;
    }

    public enumConnectionInformation ConnectionInformation => _Socket.ConnectionInformationEnumValue;

    public string ConnectionText => Describe(_Socket.ConnectionInformationEnumValue);

    public bool IsConnected => _Socket.ConnectionUsable;

    public void CleanUp() => _Socket.ConnectionInformationAsEnumChanged -= Socket_ConnectionInformationAsEnumChanged;

    /// <summary>
    /// One state change can alter the value, its text and usability together, so all three are
    /// raised.
    /// </summary>
    private void Socket_ConnectionInformationAsEnumChanged(object sender, enumConnectionInformation e)
    {
        OnPropertyChanged(nameof(ConnectionInformation));
        OnPropertyChanged(nameof(ConnectionText));
        OnPropertyChanged(nameof(IsConnected));
    }

    private static string Describe(enumConnectionInformation value)
    {
        // Finds the enum member by name and shows its Description text, falling back to the member
        // name. A value with no matching member name gives a null field, so the raw ToString text
        // is shown.
        var field = typeof(enumConnectionInformation).GetField(value.ToString());
        return field?.GetCustomAttribute<DescriptionAttribute>()?.Description ?? value.ToString();
    }
}
