/*
 * Empty abstract observable base class. Only derived classes can be constructed.
 */
using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    public abstract partial class ItemDisplayHelper : ObservableObject
    {
        protected ItemDisplayHelper()
        {
        }
    }
}
