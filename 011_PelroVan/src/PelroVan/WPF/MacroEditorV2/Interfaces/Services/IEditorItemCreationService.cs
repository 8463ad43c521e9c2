using SiMon_Classes;
using System.Threading.Tasks;

namespace PelroVan.WPF.MacroEditorV2.Interfaces.Services
{
    public interface IEditorItemCreationService
    {
        /// <summary>
        /// Datakonfig items are editable unless isReadOnly is true.
        /// </summary>
        Task<IEditorWorkspaceItem> CreateDatakonfigItem(clsDataKonfig dk, bool isReadOnly = false);
        Task<IEditorWorkspaceItem> CreateMacroItem(clsMacroVorlage macroTemplate);

        /// <summary>
        /// Creates a simple TextAnnotationItem object.
        /// </summary>
        /// <returns>
        /// A <see cref="IEditorWorkspaceItem"/> object that can be added to a <see cref="IEditorWorkspace"/> and used by <see cref="EditorPageWrapper.WorkspaceCollection"/>.
        /// </returns>
        IEditorWorkspaceItem CreateTextAnnotationItem();
    }
}
