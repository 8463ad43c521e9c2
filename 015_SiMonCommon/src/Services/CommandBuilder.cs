/*
 * Builds a command-line string fluently: each Append method writes into the shared StringBuilder
 * and returns the same instance for chaining. Commands, switches and properties are each followed
 * by a space, which GetCommand keeps.
 */
using System.Text;

namespace SiMon_Common.Services;

public class CommandBuilder
{
    public StringBuilder Builder { get; } = new();

    public string GetCommand()
    {
        return Builder.ToString();
    }

    public CommandBuilder AppendCommand(string command)
    {
        Builder.Append(command).Append(' ');
        return this;
    }

    public CommandBuilder AppendSwitch(string @switch)
    {
        Builder.Append(@switch).Append(' ');
        return this;
    }

    public CommandBuilder AppendProperty(string flag, string value)
    {
        Builder.Append(flag).Append(' ');
        // Embedded quotes are always backslash-escaped, and quotes are added around the value only
        // if it has spaces. For example, flag -m with value a "b" gives -m "a \"b\"".
        bool containsSpaces = value.Contains(' ');
        if (containsSpaces) Builder.Append('\"');

        Builder.Append(value.Replace("\"", "\\\""));

        if (containsSpaces) Builder.Append('\"');
        Builder.Append(' ');
        return this;
    }

    public CommandBuilder Append<T>(T value)
    {
        Builder.Append(value);
        return this;
    }

    public CommandBuilder AppendLine(string value)
    {
        Builder.AppendLine(value);
        return this;
    }
}
