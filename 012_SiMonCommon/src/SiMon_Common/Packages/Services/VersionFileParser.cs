/*
 * Builds a version history from the lines of a version file. The first line must be a version, and
 * each following comment line attaches to the most recent version above it. A new version line
 * closes that block into a VersionHistory entry.
 */
using OneOf;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;
using SiMon_Common.Packages.Models;
using System.Diagnostics.CodeAnalysis;

namespace SiMon_Common.Packages.Services;

/// <summary>
/// Parses the version.txt file in the package to build a version history
/// </summary>
public class VersionFileParser : IVersionFileParser
{
	private readonly IExtendedLogger _Logger;

	/// <summary>
	/// Creates a new instance of the file parser
	/// </summary>
	/// <param name="logger">The logger to use</param>
	public VersionFileParser(IExtendedLogger logger)
	{
		_Logger = logger;
	}

	/// <inheritdoc />
	public bool TryParse(IEnumerable<string> fileLines, [NotNullWhen(true)] out VersionHistoryCollection? parsedCollection)
	{
		parsedCollection = null;
		var historyItems = new List<VersionHistory>();
		Version? lastAddedVersion = null;

		// Empty input fails the whole parse, as does a first line that isn't a version;
		// Version.TryParse needs two to four numeric parts, e.g. "1.2".
		if (!fileLines.Any() || !Version.TryParse(fileLines.First(), out var currentVersion))
		{
			_Logger.LogWarning("Failed to parse version file: first line is unexpected");
			return false;
		}

		var currentComments = new List<CommentLine>();

		foreach (var line in fileLines.Skip(1))
		{
			if (string.IsNullOrWhiteSpace(line))
				continue;

			var result = ParseLine(line);

			result.Switch(
				comment => currentComments.Add(comment),
				version => AddVersionToCollection(version.Version),
				unknown => _Logger.LogWarning("Found unsupported line in version.txt: " + unknown.Line)
			);
		}

		// Adds the last version's block, e.g. lines "2.0", "fix", "1.0", "init" give 2.0 with
		// "fix" inside the loop and 1.0 with "init" here.
		if (lastAddedVersion == null || lastAddedVersion != currentVersion)
			AddVersionToCollection(currentVersion);
		parsedCollection = new VersionHistoryCollection(historyItems);
		return parsedCollection is not null;

		void AddVersionToCollection(Version updatedVersion)
		{
			if (currentVersion == null)
			{
				throw new InvalidOperationException("Version is null");
			}

			var comments = currentComments.Select(x => x.Comment);
			var history = new VersionHistory(currentVersion, comments);

			historyItems.Add(history);
			lastAddedVersion = currentVersion;
			// Moves on to the version just read, so the comments that follow attach to it.
			currentVersion = updatedVersion;
			currentComments.Clear();
		}
	}

	private static ParsedLineResult ParseLine(string line)
	{
		// Lines are trimmed first, so indented version numbers still count as versions and
		// comments are stored without surrounding spaces.
		var lineToCheck = line.Trim();
		if (string.IsNullOrWhiteSpace(lineToCheck))
			return new UnknownLine(line);

		if (Version.TryParse(lineToCheck, out var parsedVersion))
			return new VersionLine(line, parsedVersion);

		return new CommentLine(line, lineToCheck);
	}
}
