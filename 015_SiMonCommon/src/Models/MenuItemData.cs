using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Enums;

namespace SiMon_Common.Models;

/// <summary>
/// One entry of a view model's menu, as built by MenuBuilder.
/// </summary>
public abstract class MenuItemData
{
    public string DisplayValue { get; set; } = string.Empty;

    public MenuIconKind Icon { get; set; } = MenuIconKind.None;
}

/// <summary>
/// An entry holding sub entries.
/// </summary>
public abstract class MenuItemGroup : MenuItemData
{
    public List<MenuItemData> SubMenuItems { get; } = new();
}

/// <summary>
/// An entry that runs a command.
/// </summary>
public abstract class MenuItemCommand : MenuItemData
{
    public IRelayCommand? Command { get; set; }

    public object? CommandParameter { get; set; }

    public string ShortcutDescription { get; set; } = string.Empty;
}

public class TopLevelMenuItemGroup : MenuItemGroup
{
}

public class SubMenuItemGroup : MenuItemGroup
{
}

public class TopLevelMenuItemCommand : MenuItemCommand
{
}

public class SubMenuItemCommand : MenuItemCommand
{
}

public class MenuDivider : MenuItemData
{
}
