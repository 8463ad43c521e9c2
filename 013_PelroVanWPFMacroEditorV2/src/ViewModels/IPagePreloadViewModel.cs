/*
 * Contract for a page preload view model that holds a settable current workspace and receives
 * PreloadPagesMessage through the messenger.
 */
using System.Collections.Frozen;

using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IPagePreloadViewModel : IRecipient<PreloadPagesMessage>
    {
        IEditorWorkspace CurrentWorkspace { get; set; }
    }
}
