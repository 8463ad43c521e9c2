using CommunityToolkit.Mvvm.ComponentModel;

namespace PelroVan.WPF.MacroEditorV2.Models
{
    /// <summary>
    /// POCO class used to store all important data from trigger items,<br/>
    /// which are used to decide whether an item is rendered in its completed state
    /// </summary>
    public partial class InputDataTrigger : ObservableObject
    {
        /// <summary>
        /// The name identifies the trigger item, and IsHidden is its hidden state at creation.
        /// </summary>
        public InputDataTrigger(string name, bool isHidden)
        {
            this.Name = name;
            this.IsHidden = isHidden;
        }
        [ObservableProperty]
        private string _Name = "";

        [ObservableProperty]
        private bool _IsHidden = false;
    }
}
