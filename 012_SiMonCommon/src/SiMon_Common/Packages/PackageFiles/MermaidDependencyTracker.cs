/*
 * Builds a Mermaid class diagram of package dependencies in memory, with one inheritance arrow per
 * distinct dependency, and writes it to a fixed file name in the configured target directory.
 * AddPackageDependency is called while packages are evaluated. WriteDependencyFile writes the
 * lines collected up to that point.
 */
using SiMon_Classes;
using SiMon_Common.Packages.Models;
using System.Collections.Generic;
using System.IO;
using Contracts = SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.PackageFiles
{
    /// <summary>
    /// Tracks package dependencies and generates a Mermaid class diagram file.
    /// </summary>
    public class MermaidDependencyTracker : Contracts.IDependencyTracker
    {
        private readonly List<string> _DependencyMermaidContent;
        private readonly ExportToPackageFileSettings _Settings;
        private readonly IExtendedLogger _Logger;

        public MermaidDependencyTracker(ExportToPackageFileSettings settings, IExtendedLogger logger)
        {
            // The diagram header has to be the first line, so the list starts with it and the
            // arrows follow.
            _DependencyMermaidContent = ["classDiagram"];
            _Settings = settings;
            _Logger = logger;
        }

        /// <summary>
        /// Registers that <paramref name="packageName"/> depends on <paramref name="dependsOn"/>.
        /// </summary>
        public void AddPackageDependency(string packageName, string dependsOn)
        {
            // Dependencies on @Host are left out of the diagram.
            if (dependsOn == "@Host") return;

            // Example: package A depending on B produces "B <|-- A", with the arrow pointing at
            // the dependency.
            var mermaidMessage = $"{dependsOn} <|-- {packageName}";

            // Identical lines are skipped, so registering the same pair again still draws only one
            // arrow.
            if (_DependencyMermaidContent.Contains(mermaidMessage)) return;
            _DependencyMermaidContent.Add(mermaidMessage);
        }

        /// <summary>
        /// Writes the accumulated dependency diagram to <c>_dependency.mermaid</c> in the target directory.
        /// </summary>
        public void WriteDependencyFile()
        {
            var targetPath = _Settings.TargetPath;

            var fileName = Path.Combine(targetPath, "_dependency.mermaid");
            using (var sw = new StreamWriter(fileName))
            {
                foreach (var line in _DependencyMermaidContent)
                    sw.WriteLine(line);

                sw.Flush();
                sw.Close();

                _Logger.LogInfo("Created dependency chart");
            }
        }
    }
}
