using CommunityToolkit.Mvvm.Input;
using SiMon_Common.Models;

namespace SiMon_Common.Utility;

/// <summary>
/// Example of using menu builder to create a menu item structure
/// </summary>
internal static class MenuBuilderExample
{
	private static MenuItemData CreateSaveMenu()
	{
		var dummyCommand = new RelayCommand(() => { });
		var saveMenu = MenuBuilder.TopLevelSubMenu("Save");
		// AddSubMenu returns the new group, so the CSV and Excel commands go under "As file", not
		// "Save".
		saveMenu.AddCommand("In memory", dummyCommand)
				.AddSubMenu("As file")
				.AddCommand("CSV file", dummyCommand)
				.AddCommand("Excel file", dummyCommand);
		return saveMenu;
	}
}
