using System.Collections.ObjectModel;
using System.Windows;

using CommunityToolkit.Mvvm.Input;
using CommunityToolkit.Mvvm.Messaging;

using PelroVan.WPF.MacroEditorV2.Interfaces;
using PelroVan.WPF.MacroEditorV2.Messages;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.ViewModels
{
    /// <summary>
    /// Shows items under the cursor before they are placed; each selection message sets what is
    /// previewed.
    /// </summary>
    public interface IPreviewLayerViewModel : IRegisterWorkspaceManager
        , IRecipient<DatakonfigPreviewItemSelectedMessage>
        , IRecipient<DatakonfigsPreviewItemSelectedMessage>
        , IRecipient<MacroTemplatePreviewItemSelectedMessage>
        , IRecipient<TextAnnotationPreviewItemSelectedMessage>
    {
        /// <summary>
        /// The current position of the cursor on the <see cref="WorkspaceView"/>.
        /// </summary>
        Point CurrentPreviewPosition { get; set; }

        /// <summary>
        /// The collection of <see cref="IEditorItem"/>s which shall be previewed on the <see cref="WorkspaceView"/>.
        /// </summary>
        public ObservableCollection<IEditorWorkspaceItem> CurrentPreviewItems { get; set; }

        /// <summary>
        /// Whether preview should be enabled in the current context.
        /// </summary>
        public bool IsPreviewLayerVisible { get; set; }

        /// <summary>
        /// Clears the current preview items.
        /// </summary>
        IRelayCommand ResetPreviewCommand { get; }
    }
}
