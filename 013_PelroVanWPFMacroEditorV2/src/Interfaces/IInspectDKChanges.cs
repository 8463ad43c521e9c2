/*
 * Contract for an object that raises Datakonfig change inspection events.
 */
using PelroVan.WPF.MacroEditorV2.Events;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    public interface IInspectDKChanges
    {
        event InspectDatakonfigChangesHandler InspectDatakonfigChanges;
    }
}
