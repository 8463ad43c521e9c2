/*
 * Scans source text line by line for Visual Basic style declarations: public functions and subs,
 * plus classes and structures. Four case-insensitive regular expressions in static fields do the
 * matching. TryFindCodeElements drives the scan and TryMatch runs one pattern on one line. A
 * Create…Result helper per kind turns the capture groups into a FoundCodeElement holding the kind,
 * the line index and the raw line.
 */
using RenreNo.WPF.Enums;
using RenreNo.WPF.Models;
using System.Text.RegularExpressions;

namespace RenreNo.WPF.Business
{
    internal class CodeElementFinder
    {
        /// <summary>
        /// Returns matches in line order, or an empty list when nothing matches. The stored line
        /// number is the index into the split array, so the first line is 0.
        /// </summary>
        internal static List<FoundCodeElement> TryFindCodeElements(string code, string lineSeparator = "\n")
        {
            List<FoundCodeElement> foundCodeElements = new List<FoundCodeElement>();

            // Null, empty or whitespace-only input returns the empty list before any splitting.
            if (string.IsNullOrWhiteSpace(code)) return foundCodeElements;

            // Splits on the given separator only. With the default "\n", text using "\r\n" keeps a
            // trailing "\r" on each line, which the patterns tolerate because none is anchored to
            // the line end.
            string[] codeLines = code.Split(lineSeparator);

            for (var i = 0; i < codeLines.Length; i++)
            {
                // Patterns are tried in the order function, sub, class, struct, and the first hit
                // wins, so a line yields at most one element.
                string currentLine = codeLines[i];

                // function
                if (TryMatch(_FuncRegex, currentLine, out Match functionMatch))
                {
                    // For "Public Function Add(a As Integer, b As Integer) As Integer" this
                    // records Name "Add", MethodParams "a As Integer, b As Integer" and
                    // FuncReturnValue "Integer".
                    foundCodeElements.Add(CreateFuncResult(functionMatch, i, currentLine));
                }
                // sub
                else if (TryMatch(_SubRegex, currentLine, out Match SubMatch))
                {
                    foundCodeElements.Add(CreateSubResult(SubMatch, i, currentLine));
                }
                // class
                else if (TryMatch(_ClassRegex, currentLine, out Match classMatch))
                {
                    foundCodeElements.Add(CreateClassResult(classMatch, i, currentLine));
                }
                // struct
                else if (TryMatch(_StructRegex, currentLine, out Match strucMatch))
                {
                    foundCodeElements.Add(CreateStructResult(strucMatch, i, currentLine));
                }
                else { }
            }

            return foundCodeElements;
        }

        /// <summary>
        /// The out Match is assigned even on failure, so callers read it only when the result is
        /// true.
        /// </summary>
        private static bool TryMatch(Regex regex, string line, out Match match)
        {
            match = regex.Match(line);
            return match.Success;
        }

        private static FoundCodeElement CreateFuncResult(Match match, int lineNumber, string line)
        {
            string funcName = match.Groups[1].Value;
            string funcParams = match.Groups[2].Value;
            string returnValue = match.Groups[3].Value;

            return new FoundCodeElement(CodeElementType.Function, lineNumber, line)
            {
                Name = funcName,
                MethodParams = funcParams,
                FuncReturnValue = returnValue,
            };
        }

        private static FoundCodeElement CreateSubResult(Match match, int lineNumber, string line)
        {
            string funcName = match.Groups[1].Value;
            string funcParams = match.Groups[2].Value;

            return new FoundCodeElement(CodeElementType.Sub, lineNumber, line)
            {
                Name = funcName,
                MethodParams = funcParams,
            };
        }

        private static FoundCodeElement CreateClassResult(Match match, int lineNumber, string line)
        {
            string funcName = match.Groups[1].Value;

            return new FoundCodeElement(CodeElementType.Class, lineNumber, line)
            {
                Name = funcName,
            };
        }

        private static FoundCodeElement CreateStructResult(Match match, int lineNumber, string line)
        {
            string funcName = match.Groups[1].Value;

            return new FoundCodeElement(CodeElementType.Struct, lineNumber, line)
            {
                Name = funcName,
            };
        }

        /// <summary>
        /// Only public functions with an "as" return clause match. The parameter group allows
        /// letters, digits, underscores, spaces, parentheses, equals signs, quotes and commas, so a
        /// parameter list containing a dot, such as a qualified type name, does not match.
        /// </summary>
        private static readonly Regex _FuncRegex = new Regex(@"public[\s]+(?:shared[\s]+)?function[\s]+([A-Za-z0-9_]+)\(([A-Za-z0-9_ \(\)\=\"",]*)\) as ([A-Za-z0-9_ \(\),]+)", RegexOptions.IgnoreCase);
        /// <summary>
        /// Same shape without a return clause: "Public Sub Run()" yields Name "Run" and empty
        /// MethodParams.
        /// </summary>
        private static readonly Regex _SubRegex = new Regex(@"public[\s]+(?:shared[\s]+)?sub[\s]+([A-Za-z0-9_]+)\(([A-Za-z0-9_ \(\)\=\"",]*)\)", RegexOptions.IgnoreCase);
        private static readonly Regex _ClassRegex = new Regex(@"(?:public|friend|protected|private)[\s]+class[\s]+([A-Za-z0-9_]+)", RegexOptions.IgnoreCase);
        /// <summary>
        /// "struct(?:ure)?" accepts both "Struct" and "Structure". A second modifier between the
        /// first one and the keyword prevents a match here and in the class pattern.
        /// </summary>
        private static readonly Regex _StructRegex = new Regex(@"(?:public|friend|protected|private)[\s]+struct(?:ure)?[\s]+([A-Za-z0-9_]+)", RegexOptions.IgnoreCase);
    }
}
