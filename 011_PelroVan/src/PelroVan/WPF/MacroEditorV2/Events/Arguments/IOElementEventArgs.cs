/*
 * Event arguments that carry one IO element, set once at construction and read-only afterwards.
 */
using PelroVan.WPF.MacroEditorV2.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Events.Arguments
{
    public class IOElementEventArgs : EventArgs
    {
        public IOElementEventArgs(IIOElement ioElement)
        {
            IOElement = ioElement;
        }

        public IIOElement IOElement { get; }
    }
}
