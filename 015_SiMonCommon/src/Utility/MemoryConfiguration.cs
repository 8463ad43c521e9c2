using Microsoft.Extensions.Configuration;

namespace SiMon_Common.Utility;

public class MemoryConfiguration
{
	/// <summary>
	/// Generates en empty configuration
	/// </summary>
	/// <returns></returns>
	public static IConfiguration EmptyConfiguration()
	{
		// There are no providers, so every key lookup returns null.
		return new ConfigurationBuilder().Build();
	}
}
