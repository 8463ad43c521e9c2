/*
 * Turns a list of project paths into MSBuild ProjectReference elements, one per line, with an
 * optional ItemGroup wrapper. Callers chain SetReferences and ShouldIncludeItemGroupTags, then
 * call Build.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Text;

namespace SiMon_Common
{
	public class ProjectReferenceBuilder
	{
		/// <summary>
		/// Paths are kept as given and trimmed only when rendered.
		/// </summary>
		public List<string> References { get; } = new List<string>();
		private readonly StringBuilder _Builder = new StringBuilder();

		public ProjectReferenceBuilder()
		{
		}


		public bool IncludeItemGroupTags { get; private set; }

		public ProjectReferenceBuilder SetReferences(IEnumerable<string> references)
		{
			References.AddRange(references);
			return this;
		}

		public ProjectReferenceBuilder ShouldIncludeItemGroupTags(bool include)
		{
			IncludeItemGroupTags = include;
			return this;
		}

		private void BuildString()
		{
			if (References.Count == 0) return;
			// Output is appended to the one builder held by the instance.
			StringBuilder builder = _Builder;

			if (IncludeItemGroupTags) builder.Append("<ItemGroup>").AppendLine();

			foreach (string reference in References)
			{
				// For example, " ..\A\A.csproj " is written as a tab followed by <ProjectReference
				// Include="..\A\A.csproj" />.
				string trimmedReference = reference.Trim();
				builder.Append('\t')
					   .Append("<ProjectReference Include=")
					   .Append('\"')
					   .Append(trimmedReference)
					   .Append('\"')
					   .Append(" />")
					   .AppendLine();
			}

			if (IncludeItemGroupTags) builder.Append("</ItemGroup>").AppendLine();
		}

		public string Build()
		{
			BuildString();
			return _Builder.ToString();
		}
	}
}
