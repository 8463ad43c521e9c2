using SiMon_Classes;
using SiMon_Common.Interfaces;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Message send when the cache of the editor is out of sync with the cache on the
/// windows machine. This comparison is done when the editor cache is loaded.
/// <see cref="PelroVan.WPF.MacroEditorV2.Services.IEditorLoadAfterSourceUpdateService.LoadAfterSourceUpdate(PelroVan.WPF.MacroEditorV2.ViewModels.Editor.EditorViewModel)"/>
/// </summary>
/// <remarks>
/// The application should handled this message. At the time of implementing this message, the only viable way 
/// to handle this message is to use a message coordinator <see cref="IMessageCoordinator"/> service that has been
/// implemented for the editor <see cref="MacroEditorMessageCoordinator"/>.
/// </remarks>
/// <param name="Cache">The old cache loaded in the editor.</param>
/// <param name="ItemFinderResult">The itemfinder that was unable to locate all assigned pages.</param>
public record OpenEditorCacheOutOfSyncWindowMessage(clsCacheBase Cache, EditorItemFinderResult ItemFinderResult) : IMessage;
