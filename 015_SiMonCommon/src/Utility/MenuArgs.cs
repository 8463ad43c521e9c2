using SiMon_Common.Enums;

namespace SiMon_Common.Utility;

public class MenuArgs
{
	/// <summary>
	/// The icon displayed next to the ui element
	/// </summary>
	public MenuIconKind Icon { get; set; } = MenuIconKind.None;
}

/// <summary>
/// Passing any instance to MenuBuilder, even an empty one, stops the item from using itself as the
/// command parameter.
/// </summary>
public class CommandArgs : MenuArgs
{
	/// <summary>
	/// Parameter to send to the command when executed
	/// </summary>
	public object? CommandParameter { get; set; }

	/// <summary>
	/// A quick bit of text to display what can be presssed
	/// </summary>
	public string Shortcut { get; set; } = string.Empty;

	/// <summary>
	/// A new instance on every access, so changes made by one caller never reach another.
	/// </summary>
	public static CommandArgs Default => new CommandArgs();

	/// <summary>
	/// Creates a new command args with the given parameter value
	/// </summary>
	/// <param name="parameterValue"></param>
	/// <returns></returns>
	public static CommandArgs WithCommandParameter(object? parameterValue) => new CommandArgs { CommandParameter = parameterValue };

	/// <summary>
	/// Creates a new command args with the given shortcut description
	/// </summary>
	/// <param name="shortcutDescription"></param>
	/// <returns></returns>
	public static CommandArgs WithShortcut(string shortcutDescription) => new CommandArgs { Shortcut = shortcutDescription };
}

public class GroupArgs : MenuArgs
{
	/// <summary>
	/// A new instance on every access, like CommandArgs.Default.
	/// </summary>
	public static GroupArgs Default => new GroupArgs();
}
