/*
 * Declares a builder that reports its target project type and produces a build result.
 */
using SiMon_Common.Packages.Enums;
using SiMon_Common.Packages.FileBuilder;

namespace SiMon_Common.Packages.ProjectBuilder;

public interface IPackageSubProjectBuilder
{
    PackageProjectType ProjectType { get; }
    ProjectBuilderResult Build();
}
