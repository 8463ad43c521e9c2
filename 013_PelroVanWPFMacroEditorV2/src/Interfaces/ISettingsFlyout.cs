/*
 * Internal settings flyout contract that adds an ItemSaved event to saving and cleanup.
 */
using PelroVan.WPF.MacroEditorV2.Events;

using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    internal interface ISettingsFlyout : ISavable, ICleanUp
    {
        event SettingsFlyoutSaveEventHandler ItemSaved;
    }
}
