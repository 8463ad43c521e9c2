using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.Services;

/// <summary>
/// A share memory implementation of the dependency tracker
/// </summary>
public class MemoryDependencyTracker : IDependencyTracker
{
	private readonly Dictionary<string, string> _Dependencies = new();

	/// <inheritdoc />
	public void AddPackageDependency(string packageName, string dependsOn) => _Dependencies[packageName] = dependsOn;

	/// <inheritdoc />
	/// <remarks>
	/// Nothing here to do
	/// </remarks>
	public void WriteDependencyFile()
	{
		// Not supported
	}
}
