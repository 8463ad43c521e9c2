/*
 * Immutable message carrying the page wrapper to add to the active pages.
 */
using OneOf;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.ViewModels;

public record AddPageToActivePagesMessage(EditorPageWrapper PageWrapper);
