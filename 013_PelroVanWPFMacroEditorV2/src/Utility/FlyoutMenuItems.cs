/*
 * Static tables that pair flyout menu types and actions with display text and ForkAwesome icons,
 * filled once in the static constructor. The Get methods return fresh lists copied from the
 * dictionary values. GetMenuText and GetMenuIcon look up one root entry by its type. The Add
 * extension methods let each table entry be written in one line by building the matching item
 * object, which also stores its own key.
 */
using System.Collections.Generic;

using PelroVan.WPF.MacroEditorV2.Enums.Flyout;
using PelroVan.WPF.MacroEditorV2.Models.Flyouts;

namespace PelroVan.WPF.MacroEditorV2.Utility;

public static class FlyoutMenuItems
{
    /// <summary>
    /// Root flyout entries keyed by type, read by GetMenuText and GetMenuIcon.
    /// </summary>
    public static Dictionary<EditorItemFlyoutMenuType, FlyoutMenuItem> RootMenuItems { get; }

    public static Dictionary<PageFlyoutAction, PageFlyoutMenuOption> PageMenuActions { get; }

    public static Dictionary<VariablesFlyoutAction, VariablesFlyoutMenuOption> VariablesMenuActions { get; }

    public static Dictionary<AnnotationFlyoutAction, AnnotationFlyoutMenuOption> AnnotationMenuActions { get; }

    /// <summary>
    /// Runs once, before any member is first used. Dictionary.Add throws on a repeated key, so each
    /// enum value may appear only once per table. A repeat would fail type initialisation and make
    /// every later access throw TypeInitializationException.
    /// </summary>
    static FlyoutMenuItems()
    {
        var rootMenuItems = new Dictionary<EditorItemFlyoutMenuType, FlyoutMenuItem>();
        // With three arguments, Dictionary's own two-argument Add does not apply, so these calls
        // bind to the extension Add methods below.
        rootMenuItems.Add(EditorItemFlyoutMenuType.ActivityInformation, "Activity information", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Activitypub);
        rootMenuItems.Add(EditorItemFlyoutMenuType.Annotations, "Annotations", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Pencil);
        rootMenuItems.Add(EditorItemFlyoutMenuType.Empty, "Empty", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.NewspaperO);
        rootMenuItems.Add(EditorItemFlyoutMenuType.Functions, "Functions", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Code);
        rootMenuItems.Add(EditorItemFlyoutMenuType.Pages, "Pages", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.FileTextO);
        rootMenuItems.Add(EditorItemFlyoutMenuType.UnlistedPages, "Unlisted pages", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.FileO);
        rootMenuItems.Add(EditorItemFlyoutMenuType.Variables, "Variables", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Database);
        RootMenuItems = rootMenuItems;

        var pageMenuActions = new Dictionary<PageFlyoutAction, PageFlyoutMenuOption>();
        pageMenuActions.Add(PageFlyoutAction.LoadGlobalConfiguration, "Load global configuration", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Download);
        pageMenuActions.Add(PageFlyoutAction.AddPage, "Add page", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Plus);
        pageMenuActions.Add(PageFlyoutAction.ImportPage, "Import page", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.ArrowLeft);
        pageMenuActions.Add(PageFlyoutAction.ExportPage, "Export page", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.ArrowRight);
        // Shares the ArrowRight icon with ExportPage, so the two differ only in text.
        pageMenuActions.Add(PageFlyoutAction.ExportAllPages, "Export all pages", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.ArrowRight);
        pageMenuActions.Add(PageFlyoutAction.CheckForIssues, "Check for issues", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.SpellCheck);
        pageMenuActions.Add(PageFlyoutAction.CheckForCachesInSync, "Check for caches in sync", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.FlagCheckered);
        PageMenuActions = pageMenuActions;

        var variablesMenuActions = new Dictionary<VariablesFlyoutAction, VariablesFlyoutMenuOption>();
        variablesMenuActions.Add(VariablesFlyoutAction.AddVariable, "Add variable", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.Plus);
        VariablesMenuActions = variablesMenuActions;

        var annotationMenuActions = new Dictionary<AnnotationFlyoutAction, AnnotationFlyoutMenuOption>();
        annotationMenuActions.Add(AnnotationFlyoutAction.SimpleText, "Add simple text element", MahApps.Metro.IconPacks.PackIconForkAwesomeKind.FileTextO);
        AnnotationMenuActions = annotationMenuActions;
    }

    #region Get

    /// <summary>
    /// The collection expression copies the values into a new list on each call, so changing the
    /// returned list leaves the table untouched.
    /// </summary>
    public static List<FlyoutMenuItem> GetRootMenuItems() => [.. RootMenuItems.Values];
    public static List<PageFlyoutMenuOption> GetPageMenuActions() => [.. PageMenuActions.Values];
    public static List<VariablesFlyoutMenuOption> GetVariablesMenuActions() => [.. VariablesMenuActions.Values];
    public static List<AnnotationFlyoutMenuOption> GetAnnotationMenuActions() => [.. AnnotationMenuActions.Values];
    /// <summary>
    /// The indexer throws KeyNotFoundException for a type that the static constructor did not add.
    /// </summary>
    public static string GetMenuText(EditorItemFlyoutMenuType menuType) => RootMenuItems[menuType].MenuText;
    public static MahApps.Metro.IconPacks.PackIconForkAwesomeKind GetMenuIcon(EditorItemFlyoutMenuType menuType) => RootMenuItems[menuType].MenuIcon;

    #endregion

    #region Add items

    public static void Add(this Dictionary<EditorItemFlyoutMenuType, FlyoutMenuItem> items, EditorItemFlyoutMenuType menuType, string menuText, MahApps.Metro.IconPacks.PackIconForkAwesomeKind menuIcon)
    {
        // The key is passed again as MenuType, so each entry also records which type it belongs
        // to.
        items.Add(menuType, new(menuText, menuIcon, menuType));
    }

    public static void Add(this Dictionary<PageFlyoutAction, PageFlyoutMenuOption> items, PageFlyoutAction action, string menuText, MahApps.Metro.IconPacks.PackIconForkAwesomeKind menuIcon)
    {
        // The action option types take the icon before the text, the reverse of FlyoutMenuItem's
        // order.
        items.Add(action, new(menuIcon, menuText, action));
    }

    public static void Add(this Dictionary<VariablesFlyoutAction, VariablesFlyoutMenuOption> items, VariablesFlyoutAction action, string menuText, MahApps.Metro.IconPacks.PackIconForkAwesomeKind menuIcon)
    {
        items.Add(action, new(menuIcon, menuText, action));
    }

    public static void Add(this Dictionary<AnnotationFlyoutAction, AnnotationFlyoutMenuOption> items, AnnotationFlyoutAction action, string menuText, MahApps.Metro.IconPacks.PackIconForkAwesomeKind menuIcon)
    {
        items.Add(action, new(menuIcon, menuText, action));
    }

    #endregion
}

/// <summary>
/// Root flyout entry whose get-only properties are fixed at construction.
/// </summary>
public class FlyoutMenuItem
{
    public FlyoutMenuItem(string menuText, MahApps.Metro.IconPacks.PackIconForkAwesomeKind menuIcon, EditorItemFlyoutMenuType menuType)
    {
        MenuText = menuText;
        MenuIcon = menuIcon;
        MenuType = menuType;
    }
    public string MenuText { get; }
    public MahApps.Metro.IconPacks.PackIconForkAwesomeKind MenuIcon { get; }
    public EditorItemFlyoutMenuType MenuType { get; }
}
