/*
 * Adds chainable StringBuilder helpers for indentation, spaces, quoting, padding, whitespace
 * trimming, joined lists and XML comments. Each helper changes the builder passed in and returns
 * it. Space-based indentation width comes from the shared static SpacesPerTab.
 */
namespace System.Text;

public static class StringBuilderExtensions
{
    /// <summary>
    /// Static and settable, so a change affects every later space-indent call in the process.
    /// </summary>
    public static int SpacesPerTab { get; set; } = 4;

    public static StringBuilder Tab(this StringBuilder builder, bool spacesInsteadOfTabs = false) =>
        AppendTabs(builder, 1, spacesInsteadOfTabs: spacesInsteadOfTabs);

    /// <summary>
    /// With tabs 2 and SpacesPerTab 4, space mode appends 8 spaces; otherwise it appends 2 tab
    /// characters. A negative count makes Append throw.
    /// </summary>
    public static StringBuilder AppendTabs(this StringBuilder builder, int tabs, bool spacesInsteadOfTabs = false) =>
        spacesInsteadOfTabs ? builder.Append(' ', tabs * SpacesPerTab) : builder.Append('\t', tabs);

    public static StringBuilder Space(this StringBuilder builder) => builder.Append(' ');

    public static StringBuilder Spaces(this StringBuilder builder, int spaces) => builder.Append(' ', spaces);

    public static StringBuilder Quote(this StringBuilder builder) => builder.Append('"');

    public static StringBuilder Quotes(this StringBuilder builder, object itemToSurroundBy) => builder.Quote().Append(itemToSurroundBy).Quote();

    public static StringBuilder AppendPadded(this StringBuilder builder, string content, int padding)
    {
        builder.Append(content);
        // "abc" padded to 6 gets 3 spaces. Content longer than padding gets none and is not
        // truncated.
        builder.Append(' ', Math.Max(0, padding - content.Length));
        return builder;
    }

    public static StringBuilder TrimStart(this StringBuilder builder)
    {
        if (builder.Length == 0) return builder;

        var i = 0;
        // i ends at the count of leading whitespace characters. If every character is whitespace,
        // i equals Length and Remove empties the builder.
        for (; i < builder.Length; i++)
        {
            if (!char.IsWhiteSpace(builder[i])) { break; }
        }
        return builder.Remove(0, i);
    }

    public static StringBuilder TrimEnd(this StringBuilder builder)
    {
        if (builder.Length == 0) return builder;

        var i = builder.Length - 1;
        // If every character is whitespace, i ends at -1 and Length becomes 0.
        for (; i >= 0; i--)
        {
            if (!char.IsWhiteSpace(builder[i])) { break; }
        }

        if (i < builder.Length - 1)
        {
            builder.Length = i + 1;
        }

        return builder;
    }

    public static StringBuilder AppendMultiple(this StringBuilder builder, IEnumerable<string> items, string separator = ", ")
    {
        var isFirst = true;

        foreach (var item in items)
        {
            // Separators go only between items, so ["a","b","c"] gives "a, b, c". An empty
            // sequence appends nothing.
            if (isFirst)
            {
                isFirst = false;
            }
            else
            {
                builder.Append(separator);
            }

            builder.Append(item);
        }

        return builder;
    }

    public static StringBuilder AppendXmlComment(this StringBuilder builder, string comment)
    {
        // The text is added unescaped inside single spaces, so "x" gives <!-- x -->.
        return builder.Append("<!-- ").Append(comment).Append(" -->");
    }

}
