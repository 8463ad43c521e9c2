namespace SiMon_Common.Utility;

public static class FileHelper
{
	/// <summary>
	/// Gets a path to a temporary directory which has been created
	/// This requires deletion after use to avoid taking up spave on the file system
	/// </summary>
	/// <returns></returns>
	public static string GetTemporaryDirectory()
	{
		// GetTempFileName creates a real file with a unique name; deleting it frees that name for
		// the directory.
		string tempDirectory = Path.GetTempFileName();
		File.Delete(tempDirectory);
		Directory.CreateDirectory(tempDirectory);
		return tempDirectory;
	}
}
