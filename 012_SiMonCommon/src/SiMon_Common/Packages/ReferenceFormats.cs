namespace SiMon_Common.Packages;

public static class ReferenceFormats
{
    /// <summary>
    /// Format with a project path to get an MSBuild project reference.
    /// </summary>
    public const string ProjectInclude = "<ProjectReference Include=\"{0}\" />";

    public static class Avalonia
    {
        public const string StyleInclude = "<StyleInclude Source=\"avares://{0}/{1}\" />";
        public const string ResourceInclude = "<ResourceInclude Source=\"avares://{0}/{1}\" />";
    }
}
