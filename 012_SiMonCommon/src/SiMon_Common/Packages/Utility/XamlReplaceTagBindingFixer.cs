/*
 * Returns the input rewritten by XamlReplaceTagRegex.Replace.
 */
using System.CodeDom.Compiler;
using SiMon_Common.Utility;

namespace SiMon_Common.Packages.Utility;

public static class XamlReplaceTagBindingFixer
{
    public static string FixCode(string input) => XamlReplaceTagRegex.Replace(input);
}
