/*
 * Main menu contract that registers a workspace manager and exposes whether the side menu is open
 * and whether full access is granted. Both flags have setters, so code outside the view model can
 * change them.
 */
using System.Windows;

using CommunityToolkit.Mvvm.Messaging;

using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;
using PelroVan.WPF.MacroEditorV2.Services;

using Forms = System.Windows.Forms;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IMacroEditorMainMenuViewModel
    {
        void RegisterWorkspaceManager(IEditorWorkspaceManager manager);

        bool IsSideMenuOpen { get; set; }

        bool HasFullAccess { get; set; }
    }
}
