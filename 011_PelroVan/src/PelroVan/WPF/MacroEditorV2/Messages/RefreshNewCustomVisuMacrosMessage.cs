/*
 * A message with no data; its type alone is the signal.
 */
namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class RefreshNewCustomVisuMacrosMessage
    {
        public RefreshNewCustomVisuMacrosMessage()
        {
        }
    }
}
