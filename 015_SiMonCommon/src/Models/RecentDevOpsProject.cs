namespace SiMon_Common.Models;

/// <summary>
/// A DevOps project opened recently, as kept by the local storage.
/// </summary>
public class RecentDevOpsProject
{
}
