/*
 * Checks clsMainLogger's level filter with Warning as the level. Info must be left out of
 * LevelTest.log in a fresh temp directory, while warning and error are written.
 */
using System.IO;
using SiMon_Logging;
using Xunit;

public class clsMainLoggerTests
{
    [Fact]
    public void WritesItsLevelAndAboveToTheFileButNothingBelow()
    {
        var dir = Path.Combine(Path.GetTempPath(), "simon-log-" + Path.GetRandomFileName());
        var logger = new clsMainLogger(false, true, "LevelTest", clsMainLogger.LoggerPlatform.Host, true, dir, SimonLogLevel.Warning);
        logger.LogInfo("below the level");
        logger.LogWarning("at the level");
        logger.LogError("above the level");
        // The file name comes from the logger name given to the constructor.
        var text = File.ReadAllText(Path.Combine(dir, "LevelTest.log"));
        Assert.DoesNotContain("below the level", text);
        Assert.Contains("at the level", text);
        Assert.Contains("above the level", text);
        Directory.Delete(dir, true);
    }
}
