/*
 * Immutable message that only holds the WorkspaceSetting given to its constructor, exposed
 * read-only through Setting.
 */
using PelroVan.WPF.MacroEditorV2.Enums;

namespace PelroVan.WPF.MacroEditorV2.Messages;

public class NavigateToSettingsPageMessage(WorkspaceSetting setting)
{
    public WorkspaceSetting Setting { get; } = setting;
}
