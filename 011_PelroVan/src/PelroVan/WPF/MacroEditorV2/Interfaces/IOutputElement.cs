/*
 * An IO element that also carries an output datakonfig.
 */
using SiMon_Classes;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IOutputElement : IIOElement
    {
        clsDataKonfig OutputDK { get; set; }
    }
}
