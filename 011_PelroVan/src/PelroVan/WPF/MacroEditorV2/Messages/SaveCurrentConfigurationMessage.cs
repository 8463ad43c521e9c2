using CommunityToolkit.Mvvm.Messaging.Messages;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    /// <summary>
    /// This message should be send, when the configuration should be saved.
    /// </summary>
    public record class SaveCurrentConfigurationMessage();
}
