using PelroVan.WPF.MacroEditorV2.Events;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Defines a common event stream for all UI elements which should be capable of reacting to changes in a Datakonfig that are inspected.
    /// </summary>
    public interface IChangeDKValue
    {
        /// <summary>
        /// Raised by an element whose inspected Datakonfig value has changed.
        /// </summary>
        event DatakonfigChangeHandler ChangeDatakonfig;
    }
}
