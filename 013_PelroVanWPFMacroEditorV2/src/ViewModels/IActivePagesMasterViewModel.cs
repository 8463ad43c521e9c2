/*
 * Master variant of the active pages view model, identified by the constant MasterId.
 */
using CommunityToolkit.Mvvm.Messaging;

using PelroVan.WPF.MacroEditorV2.Enums;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.ViewModels.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    public interface IActivePagesMasterViewModel : IActivePagesViewModel
    {
        public const string MasterId = "ActivePageMaster";
    }
}
