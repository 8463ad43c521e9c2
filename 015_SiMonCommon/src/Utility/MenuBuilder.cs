using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Models;

namespace SiMon_Common.Utility;

/// <summary>
/// Handles the creation of different types of menu datamodel objects
/// Use the methods to add data to the command
///
/// e.g.
///
/// MenuItemGroup
/// "File"
/// Command -> red file
/// SubMenu -> open file -> additional submenu
/// SubMenu -> save file
/// </summary>
public static class MenuBuilder
{
	/// <summary>
	/// Creates a top level command (i.e. top level navigational object)
	/// </summary>
	/// <param name="header"></param>
	/// <param name="command"></param>
	/// <returns></returns>
	public static TopLevelMenuItemCommand TopLevelCommand(string header, IRelayCommand command, CommandArgs? args = null)
	{
		// Only a null args makes the item its own command parameter. Any args, even Default, keeps
		// args.CommandParameter, which may be null.
		var useCommandParameterAsSelf = args is null;
		args ??= CommandArgs.Default;
		var topMenuItem = new TopLevelMenuItemCommand { DisplayValue = header, Command = command, CommandParameter = args.CommandParameter, Icon = args.Icon };
		if (useCommandParameterAsSelf)
		{
			topMenuItem.CommandParameter = topMenuItem;			
		}

		return topMenuItem;
	}

	/// <summary>
	/// Creates a top level menu item (i.e. on the top navigational bar)
	/// </summary>
	/// <param name="header"></param>
	/// <returns></returns>
	public static TopLevelMenuItemGroup TopLevelSubMenu(string header, GroupArgs? args = null)
	{
		args ??= GroupArgs.Default;
		return new TopLevelMenuItemGroup { DisplayValue = header, Icon = args.Icon };
	}

	/// <summary>
	/// From a top level item, adds a sub menu entry where we have a command to execute
	/// </summary>
	/// <param name="dataItem"></param>
	/// <param name="header"></param>
	/// <param name="command"></param>
	/// <returns></returns>
	public static MenuItemGroup AddCommand(this MenuItemGroup dataItem, string header, IRelayCommand command, CommandArgs? args = null)
	{
		// Same parameter rule as TopLevelCommand: only a null args makes the item pass itself.
		var useCommandParameterAsSelf = args is null;
		args ??= CommandArgs.Default;
		var menuItem = new SubMenuItemCommand { DisplayValue = header, Command = command, CommandParameter = args.CommandParameter, Icon = args.Icon, ShortcutDescription = args.Shortcut};
		if (useCommandParameterAsSelf)
		{
			menuItem.CommandParameter = menuItem;			
		}

		dataItem.SubMenuItems.Add(menuItem);
		// Returns the parent group, so chained calls add siblings at the same level.
		return dataItem;
	}

	/// <summary>
	/// From a main menu item, adds a subgroup item
	/// </summary>
	/// <param name="dataItem"></param>
	/// <param name="header"></param>
	/// <returns></returns>
	public static MenuItemGroup AddSubMenu(this MenuItemGroup dataItem, string header, GroupArgs? args = null)
	{
		args ??= GroupArgs.Default;
		var menuItem = new SubMenuItemGroup { DisplayValue = header, Icon = args.Icon };
		dataItem.SubMenuItems.Add(menuItem);
		// Returns the new subgroup, not the parent, so later chained calls nest inside it.
		return menuItem;
	}

	/// <summary>
	/// Adds a divider below the current submenu
	/// </summary>
	/// <param name="dataItem"></param>
	/// <returns></returns>
	public static MenuItemGroup AddDivider(this MenuItemGroup dataItem)
	{
		var divider = new MenuDivider();
		dataItem.SubMenuItems.Add(divider);
		// Returns the parent, so chaining continues at the same level after the divider.
		return dataItem;
	}
}
