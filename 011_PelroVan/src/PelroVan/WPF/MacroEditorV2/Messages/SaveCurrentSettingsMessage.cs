/*
 * Message that carries a WorkspaceSettings instance, set once in the constructor and exposed
 * read-only.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using CommunityToolkit.Mvvm.Messaging.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class SaveCurrentSettingsMessage
    {
        public WorkspaceSettings Settings { get; }

        public SaveCurrentSettingsMessage(WorkspaceSettings settings)
        {
            Settings = settings;
        }
    }
}
