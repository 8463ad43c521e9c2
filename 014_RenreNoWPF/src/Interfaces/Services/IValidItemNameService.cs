using System;

namespace RenreNo.WPF.Interfaces.Services
{
    /// <summary>
    /// Rule methods return regex patterns as strings; the IsValid methods apply the checks.
    /// </summary>
    public interface IValidItemNameService
    {
        /// <summary>Object name regex for the identification of valid macro names</summary>
        string GetValidMacroNameRule();

        /// <summary>Object name regex for the identification of valid macro temolate names</summary>
        string GetValidMacroTemplateNameRule();

        /// <summary>Object name regex for the identification of valid formula names Regex.IsMatch</summary>
        string GetValidFormulaNameRule();

        /// <summary>Object name regex for the identification of valid rules names</summary>
        string GetValidRuleNameRule();

        /// <summary>Object name regex for the identification of valid class names</summary>
        string GetValidClassNameRule();


        /// <summary>Checks the string if to determine if it is allowed within a file name </summary>
        bool IsValidFileName(string name);

        /// <summary>Checks the class name for correctness and returns the result</summary>
        bool IsValidClassName(string name);

        /// <summary>Checks the formula name for correctness and returns the result</summary>
        bool IsValidFormulaName(string name);

        /// <summary>Checks the macro name for correctness and returns the result</summary>
        bool IsValidMacroName(string name);

        /// <summary>Checks the macro template name for correctness and returns the result</summary>
        bool IsValidMacroTemplateName(string name);

        /// <summary>Checks the rule name for correctness and returns the result</summary>
        bool IsValidRuleName(string? name);
    }
}
