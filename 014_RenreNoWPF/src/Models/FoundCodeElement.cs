/*
 * Represents one code element (function, sub, class or struct) found at a source line, with a
 * short type label and a display text built from its name and parameters.
 */
using System;
using CommunityToolkit.Mvvm.ComponentModel;
using RenreNo.WPF.Enums;

namespace RenreNo.WPF.Models;

public class FoundCodeElement : ObservableObject 
{
	public CodeElementType CodeElementType { get; }
	public int LineNumber { get; }
	public string Line { get; }

	/// <summary>
	/// Any type outside the four listed maps to "???".
	/// </summary>
	public string CodeElementTypeShortcut => CodeElementType switch
	{
		CodeElementType.Function => "Func",
		CodeElementType.Sub => "Sub",
		CodeElementType.Class => "Class",
		CodeElementType.Struct => "Struct",
		_ => "???"
	};

	public String DisplayString { get
		{
			switch (CodeElementType)
			{
				case CodeElementType.Function:
					// A missing name or parameter list shows as "?", so an unparsed function still
					// displays as "?(?)".
					return (Name ?? "?") +"(" +( MethodParams ?? "?") + ")";
				case CodeElementType.Sub:
					return (Name ?? "?") + "(" + (MethodParams ?? "?") + ")";
				case CodeElementType.Class:
					return Name ?? "";
				case CodeElementType.Struct:
					return Name ?? "";

				default:
					return "???";
			}
		} }

	public string? Name { get; set; } 
	public string? FuncReturnValue { get; set; }
	public string? MethodParams { get; set; }
	public FoundCodeElement(CodeElementType codeElementType, int lineNumber, string line)
	{
		CodeElementType = codeElementType;
		LineNumber = lineNumber+1;
		Line= line;
	}
}
