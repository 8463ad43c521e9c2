using System.Collections.Generic;

using SiMon_Classes;
using PelroVan.WPF.MacroEditorV2.Models;

namespace PelroVan.WPF.MacroEditorV2.Interfaces
{
    /// <summary>
    /// Turns the current layout into runtime objects and reports configuration issues.
    /// </summary>
    public interface IEditorResultEvaluator
    {
        /// <summary>
        /// Evaluates the layout of the current workspace and its underlying <see cref="SiMon_Classes.clsMacro"/>s and <see cref="SiMon_Classes.clsDataKonfig"/>s.
        /// </summary>
        void AnalyseCurrentConfig();

        /// <summary>
        /// Returns the issues found by the last AnalyseCurrentConfig call, so analysis should run
        /// first.
        /// </summary>
        List<ConfigurationIssue> GetIssues();
        /// <summary>
        /// Creates every macro, both regular instances and custom trigger macros.
        /// </summary>
        List<clsMacro> CreateAllMacros();
        List<clsDataKonfig> CreateDataKonfigs();

        /// <summary>
        /// Uses the current layout to create a List of <see cref="clsMacro"/>s.
        /// These macros should trigger the <see cref="clsDataKonfig"/>s during SiMon runtime.
        /// </summary>
        List<clsMacro> CreateRegularMacroInstances();

        /// <summary>
        /// Retrieves all <see cref="clsDataKonfig"/>s from the configuration and creates a corresponding <see cref="clsMacro"/>.
        /// </summary>
        List<clsMacro> CreateCustomTriggerMacros();

        /// <summary>
        /// Creates the trigger macro data without building full macro objects.
        /// </summary>
        List<DataKonfigTriggerMacro> CreateCustomTriggerMacroData();

        /// <summary>
        /// Iterates over all <see cref="clsMacro"/>s and their <see cref="MacroCodeLine"/>s, matching those with an Behavioral-Pattern.
        /// All matching Behavioral-Pattern are then registered in the datastructures of the <see cref="clsMacro"/>s and <see cref="clsDataKonfig"/>s.
        /// </summary>
        void UpdateForCompatibility();
    }
}
