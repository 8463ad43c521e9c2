using CommunityToolkit.Mvvm.Messaging;

using PelroVan.WPF.MacroEditorV2.Messages;

namespace PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts
{
    /// <summary>
    /// Hosts the settings panels (page properties, item limits, search) and follows the margin, open and close messages.
    /// </summary>
    public interface ISettingsFlyoutMenuViewModel : IFlyoutMenuViewModel
        , IRecipient<OpenEditorSettingsFlyoutMessage>
        , IRecipient<CloseEditorSettingsFlyoutMessage>
    {
    }
}
