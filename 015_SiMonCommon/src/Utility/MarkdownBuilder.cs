using System.Linq;
using System.Text;

namespace SiMon_Common.Utility;

/// <summary>
/// Handles the creation of plain markdown file
/// </summary>
public class MarkdownBuilder
{
	/// <summary>
	/// Every method appends to this one buffer and returns this, so chained calls must run in
	/// output order.
	/// </summary>
	private readonly StringBuilder _Builder = new StringBuilder();

	/// <summary>
	/// Adds a header line
	/// </summary>
	/// <param name="text"></param>
	/// <param name="level"></param>
	/// <returns></returns>
	public MarkdownBuilder AddHeader(string text, int level = 1)
	{
		// Levels outside 1 to 7 fall back to 1 instead of throwing, e.g. level 0 or 9 gives "#
		// text".
		if (level < 1 || level > 7)
			level = 1;

		// Blank lines on both sides keep the heading apart from neighbouring paragraphs.
		_Builder.AppendLine();

		_Builder
		   .Append(new string('#', level))
		   .Append(' ')
		   .Append(text)
		   .AppendLine();

		_Builder.AppendLine();

		return this;
	}

	/// <summary>
	/// Signifies the start of a code block - requires a small amount of manual fiddling
	/// i.e. Start, create content, end
	/// </summary>
	/// <param name="identifier"></param>
	/// <returns></returns>
	public MarkdownBuilder AddCodeBlockStart(string identifier = "")
	{
		// The identifier is the fence's info string, e.g. "json" gives ```json. Each start needs a
		// matching AddCodeBlockEnd.
		_Builder
		   .Append("```")
		   .Append(identifier)
		   .AppendLine();
		return this;
	}

	/// <summary>
	/// ENds a code block
	/// </summary>
	/// <returns></returns>
	public MarkdownBuilder AddCodeBlockEnd()
	{
		_Builder
		   .Append("```")
		   .AppendLine();
		// Trailing blank line keeps following text apart from the closing fence.
		_Builder.AppendLine();
		return this;
	}

	/// <summary>
	/// Adds a complete code block entry in one hit
	/// </summary>
	/// <param name="text"></param>
	/// <param name="identifier"></param>
	/// <returns></returns>
	public MarkdownBuilder AddCodeBlock(string text, string identifier = "")
	{
		AddCodeBlockStart(identifier);

		// The text is padded with blank lines, so the block opens and closes with an empty line.
		_Builder.AppendLine();
		_Builder.AppendLine(text);
		_Builder.AppendLine();

		AddCodeBlockEnd();
		return this;
	}

	/// <summary>
	/// Writes a part of text inline (i.e. in the middle of a sentence)
	/// </summary>
	/// <param name="text"></param>
	/// <returns></returns>
	public MarkdownBuilder AppendInlineBlock(string text)
	{
		_Builder
		   .Append('`')
		   .Append(text)
		   .Append('`');
		return this;
	}

	/// <summary>
	/// Appends content to the file
	/// </summary>
	/// <param name="text"></param>
	/// <returns></returns>
	public MarkdownBuilder Append(string text = "")
	{
		_Builder.Append(text);
		return this;
	}

	/// <summary>
	/// Adds a line to the end of the builder
	/// </summary>
	/// <param name="text"></param>
	/// <param name="addHtmlLineBreak"></param>
	/// <returns></returns>
	public MarkdownBuilder AppendLine(string text = "", bool addHtmlLineBreak = true)
	{
		_Builder.AppendLine(text);
		// A single newline does not break a rendered Markdown line, so "<br>" forces the visible
		// break.
		if (addHtmlLineBreak)
			_Builder.AppendLine("<br>");
		return this;
	}

	/// <summary>
	/// Adds a horizontal line
	/// </summary>
	/// <returns></returns>
	public MarkdownBuilder AddSeparator()
	{
		_Builder.AppendLine();
		// Blank lines around "-----" stop it from being read as a heading underline for the
		// previous line.
		_Builder.AppendLine("-----");
		_Builder.AppendLine();
		return this;
	}

	/// <summary>
	/// Adds html target url
	/// </summary>
	/// <param name="name"></param>
	/// <param name="urlTarget"></param>
	/// <returns></returns>
	public MarkdownBuilder AddUrl(string name, string urlTarget)
	{
		_Builder.Append('[').Append(name).Append(']');
		_Builder.Append('(').Append(urlTarget).Append(')');
		return this;
	}

	/// <summary>
	/// Adds a collapsible area with a header text
	/// and content once expanded
	/// </summary>
	/// <param name="description"></param>
	/// <param name="content"></param>
	/// <returns></returns>
	public MarkdownBuilder AddCollapsibleArea(string description, string content)
	{
		AddCollapsibleAreaStart(description);
		// Content is written as given, with no escaping.
		_Builder.Append(content).AppendLine();
		AddCollapsibleAreaEnd();

		return this;
	}

	/// <summary>
	/// Like code blocks, configures the section where it will be displayed
	/// </summary>
	/// <param name="description"></param>
	/// <returns></returns>
	public MarkdownBuilder AddCollapsibleAreaStart(string description)
	{
		_Builder.AppendLine();
		_Builder.Append("<details>").AppendLine();
		// Writes "<summary>", the description and "</summary>" on three separate lines.
		_Builder.Append("<summary>").AppendLine(description).Append("</summary>").AppendLine();
		// Blank line after the summary lets Markdown inside the HTML block render as Markdown.
		_Builder.AppendLine();

		return this;
	}

	/// <summary>
	/// Closes the write block
	/// </summary>
	/// <returns></returns>
	public MarkdownBuilder AddCollapsibleAreaEnd()
	{
		_Builder.AppendLine();
		_Builder.Append("</details>").AppendLine();
		_Builder.AppendLine();
		return this;
	}

	/// <summary>
	/// Writes the header column with its delimiters + row of delimiters
	/// </summary>
	/// <param name="columns"></param>
	/// <returns></returns>
	public MarkdownBuilder AddTableHeader(params string[] columns)
	{
		AddTableRow(columns);

		// One "|-" per column, e.g. three columns give "|-|-|-|". Call this once, before any
		// AddTableRow.
		for (int i = 0; i < columns.Length; i++)
			_Builder.Append("|-");

		_Builder.AppendLine("|");

		return this;
	}

	/// <summary>
	/// Appends a row of data with its value (delimited) beneath the column
	/// </summary>
	/// <param name="columns"></param>
	/// <returns></returns>
	public MarkdownBuilder AddTableRow(params string[] columns)
	{
		// Only the first cell gets a leading pipe and each cell closes with its own, e.g. ("a",
		// "b") gives "| a | b |". No columns gives an empty line.
		bool isFirstColumn = true;
		foreach (string column in columns)
		{
			if (isFirstColumn)
				_Builder.Append('|');
			_Builder.Append(' ').Append(column).Append(' ').Append('|');
			isFirstColumn = false;
		}

		_Builder.AppendLine();
		return this;
	}

	/// <summary>
	/// Generates the final content
	/// </summary>
	/// <returns></returns>
	public MarkdownContent Build() => new MarkdownContent(_Builder.ToString());
}

/// <summary>
/// Contains the final generated file as markdown string
/// </summary>
/// <param name="Content"></param>
public record MarkdownContent(string Content);
