/*
 * Defines page-level editor messages that carry only their target. Most carry an EditorPage, clear
 * and reload carry an EditorPageWrapper, and export-all and import carry nothing.
 */
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Messages;

/// <summary>
/// Base for messages that act on one page; the page is fixed at construction and cannot be swapped
/// afterwards.
/// </summary>
public abstract class EditorPageMessage(EditorPage page)
{
  public EditorPage Page { get; } = page;
}

public abstract class EditorPageWrapperMessage(EditorPageWrapper pageWrapper)
{
  public EditorPageWrapper PageWrapper { get; } = pageWrapper;
}

public class AddNewPageMessage(EditorPage page) : EditorPageMessage(page);
public class ActivateAllPageMacrosMessage(EditorPage page) : EditorPageMessage(page);
public class DeactivateAllPageMacrosMessage(EditorPage page) : EditorPageMessage(page);
public class ExportPageMessage(EditorPage page) : EditorPageMessage(page);
public class UpdatePagePropertiesMessage(EditorPage page) : EditorPageMessage(page);
public class RestoreHiddenPageMessage(EditorPage page) : EditorPageMessage(page);
public class RemovePageMessage(EditorPage page) : EditorPageMessage(page);
public class ShowIssuesForPageMessage(EditorPage page) : EditorPageMessage(page);
public class PreviewHiddenPageMessage(EditorPage page) : EditorPageMessage(page);
public class ClearPageMessage(EditorPageWrapper pageWrapper) : EditorPageWrapperMessage(pageWrapper);
public class ReloadPageMessage(EditorPageWrapper pageWrapper) : EditorPageWrapperMessage(pageWrapper);
/// <summary>
/// These two carry no data; the message type alone states the request.
/// </summary>
public class ExportAllPagesMessage;
public class ImportPageMessage;
