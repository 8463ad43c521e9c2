using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace SiMon_Common.Utility;

/// <summary>
/// Handles cleaning of filename characters
/// </summary>
public static class FileNameSanitizer
{
	/// <summary>
	/// Sanitises a given file into a filesystem friendly one
	/// </summary>
	/// <param name="input"></param>
	/// <returns></returns>
	public static string Sanitize(string input)
	{
		StringBuilder builder = new StringBuilder();
		// Trimming first means outer whitespace is dropped rather than turned into underscores.
		string trimmed = input.Trim();
		for (int i = 0; i < trimmed.Length; i++)
		{
			char character = trimmed[i];
			// Forbidden characters are removed outright, so the result can be shorter than the
			// input, or empty.
			if (_ForbiddenFileNameChars.Contains(character))
			{
				continue;
			}

			if (char.IsWhiteSpace(character))
			{
				builder.Append('_');
			}
			else
				builder.Append(character);
		}

		return builder.ToString();
	}

	private static readonly HashSet<char> _ForbiddenFileNameChars = new HashSet<char>();

	static FileNameSanitizer()
	{
		var invalidChars = Path.GetInvalidFileNameChars();
		foreach (var c in invalidChars)
			_ForbiddenFileNameChars.Add(c);
	}
}
