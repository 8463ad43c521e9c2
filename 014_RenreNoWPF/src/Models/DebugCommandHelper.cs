/*
 * Wraps a debug command with a label for display.
 */
using System;
using System.Windows.Input;

using SiMon_Classes;

using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models
{
    /// <summary>
    /// Represents a command for debug purposes including its description.
    /// </summary>
    public class DebugCommandHelper
    {
        public DebugCommandHelper(ICommand command, DebugCommandType commandType, string? displayName = null)
        {
            Command = command;
            CommandType = commandType;
            // The label prefers the explicit display name, then a non-blank enum description, then
            // the enum member's name. With no display name and a blank description, the label is
            // the member name itself.
            string name = commandType.ToString();
            var enumDescription = commandType.GetEnumDescription();
            if (!string.IsNullOrWhiteSpace(enumDescription))
                name = enumDescription;
            DisplayName = displayName ?? name;
        }

        public DebugCommandType CommandType { get; }
        public string DisplayName { get; }
        public ICommand Command { get; }
    }
}
