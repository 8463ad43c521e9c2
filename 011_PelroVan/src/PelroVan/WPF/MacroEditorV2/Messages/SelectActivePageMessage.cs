/*
 * Record message naming one editor page wrapper as its single value.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public record class SelectActivePageMessage(EditorPageWrapper PageWrapper);
}
