/*
 * Observable template name plus its package list. Replacing Packages notifies bindings, but adding
 * items to the existing list does not.
 */
using CommunityToolkit.Mvvm.ComponentModel;
using System.Collections.Generic;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public partial class EditorPageExportTemplateData : ObservableObject
    {
        [ObservableProperty]
        private string _TemplateName = "";

        [ObservableProperty]
        private List<EditorPageExportPackageData> _Packages = [];
    }
}
