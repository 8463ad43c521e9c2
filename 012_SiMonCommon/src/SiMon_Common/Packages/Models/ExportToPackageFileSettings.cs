/*
 * Holds the options for exporting packages to a package file and turns them into a readable,
 * indented summary of the chosen parameters. The settings class carries the paths, the flags and a
 * list of selected packages, each with a default. The extension method reads every option and
 * writes one line for each. It lists the selected packages one per line only when the list is not
 * empty.
 */
using System.Text;

namespace SiMon_Common.Packages.Models
{
    public class ExportToPackageFileSettings
    {
        public string SourcePath { get; set; } = string.Empty;
        public string TargetPath { get; set; } = string.Empty;
        public bool CreateArchive { get; set; } = true;
        public bool KeepTemporaryFiles { get; set; } = false;
        public bool IncludeSamples { get; set; } = false;
        public bool CleanTargetDirectory { get; set; } = true;
        public int SimonPathVersion { get; set; } = 2;
        /// <summary>
        /// The getter has no setter, so callers fill this list rather than replace it; an empty
        /// list means every package is built.
        /// </summary>
        public List<string> BuildSelectedPackages { get; } = new();
    }

    public static class ExportToPackageFileSettingsExtensions
    {
        public static StringBuilder GetParameterStringBuilder(this ExportToPackageFileSettings settings)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append("Set parameter:").AppendLine();
            sb.AppendLine();
            sb.Tab().Append("Source: ").Append(settings.SourcePath).AppendLine();
            sb.Tab().Append("Target: ").Append(settings.TargetPath).AppendLine();
            sb.Tab().Append("Create archives: ").Append(settings.CreateArchive).AppendLine();
            sb.Tab().Append("Clean before build: ").Append(settings.CleanTargetDirectory).AppendLine();
            // The summary prints the negation of KeepTemporaryFiles, so the default false shows as
            // "Clean after build: True".
            sb.Tab().Append("Clean after build: ").Append(!settings.KeepTemporaryFiles).AppendLine();
            sb.Tab().Append("Include samples: ").Append(settings.IncludeSamples).AppendLine();
            sb.Tab().Append("Path version: ").Append(settings.SimonPathVersion).AppendLine();
            var buildAllPacks = settings.BuildSelectedPackages.Count == 0;
            sb.Tab().Append("Building all packages: ").Append(buildAllPacks).AppendLine();
            // The heading and the package lines are skipped when the list is empty, because the
            // line above already reports that all packages are built.
            if (!buildAllPacks)
            {
                sb.Tab().Append("Building packages: ").AppendLine();
                foreach (var pack in settings.BuildSelectedPackages)
                {
                    sb.AppendTabs(2).AppendLine(pack);
                }
            }
            return sb;
        }
    }
}
