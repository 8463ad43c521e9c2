/*
 * Collects log messages into an in-memory text that starts with a fixed header, prints each
 * message to the console with a three-letter level prefix, and counts warnings and errors as they
 * come in. Every Log method goes through LogAndStore, which formats the line, prints it and
 * appends it to the text under a semaphore. WriteOut is meant to be called once at the end of a
 * run: it appends a summary built from the counters and writes the whole text to the given path.
 */
using System.Text;
using Microsoft.Extensions.Logging;
using SiMon_Classes;
using SiMon_Common.Packages.Contracts;

namespace SiMon_Common.Packages.PackageFiles;

public class ExportFileSummaryLogger : IExtendedFileLogger
{
    private readonly StringBuilder _LogBuilder = new();
    /// <summary>
    /// Single-slot semaphore, so appends to the shared StringBuilder happen one at a time.
    /// </summary>
    private readonly SemaphoreSlim _Semaphore = new(1, 1);
    private int _Warnings;
    private int _Errors;

    public ExportFileSummaryLogger()
    {
        _LogBuilder.AppendLine("This files contains the logging information for the latest package export run.");
        _LogBuilder.AppendLine("This file is auto-generated.");
        _LogBuilder.AppendLine();
        _LogBuilder.AppendLine("Log:");
        _LogBuilder.AppendLine();
    }

    public void WriteOut(string filePath)
    {
        // The summary lines take the normal logging path, so they also reach the console and carry
        // a level prefix. The warning and error count lines raise the counters again, but the
        // counters have already been read by then.
        LogInfo("");

        if (_Warnings != 0 || _Errors != 0)
        {
            LogInfo("");

            if (_Warnings != 0) LogWarning($"Warnings: {_Warnings}");
            if (_Errors != 0) LogError($"Errors: {_Errors}");
        }
        else
        {
            LogInfo("No warnings or errors during package creation");
        }

        // File.WriteAllText replaces any file already at filePath.
        File.WriteAllText(filePath, _LogBuilder.ToString());
    }

    #region Implementation of ILogger

    public void LogError(string message, Exception exception)
    {
        var logEntry = $"{message}: {exception}";
        LogAndStore(logEntry, LogLevel.Error);

        _Errors++;
    }

    public void LogError(string message)
    {
        LogAndStore(message ?? "", LogLevel.Error);

        _Errors++;
    }

    public void LogError(Exception exception)
    {
        var logEntry = $"{exception}";
        LogAndStore(logEntry, LogLevel.Error);

        _Errors++;
    }

    public void LogWarning(string message)
    {
        LogAndStore(message ?? "", LogLevel.Warning);
        _Warnings++;
    }

    public void LogSuccess(string message)
    {
        LogAndStore(message ?? "", LogLevel.Information);
    }

    public void LogTrace(string message)
    {
        LogAndStore(message ?? "", LogLevel.Trace);
    }

    public void LogInfo(string message)
    {
        LogAndStore(message ?? "", LogLevel.Information);
    }

    public void LogDebug(string message)
    {
        LogAndStore(message ?? "", LogLevel.Debug);
    }

    private void LogAndStore(string message, LogLevel logLevel)
    {
        var logMessage = $"[{GetLogLevelString(logLevel)}] {message}";
        Console.WriteLine(logMessage);

        AddToBuilder(logMessage);
    }

    private void AddToBuilder(string message)
    {
        try
        {
            _Semaphore.Wait();

            _LogBuilder.AppendLine(message);
        }
        finally
        {
            _Semaphore.Release();
        }
    }

    private static string GetLogLevelString(LogLevel logLevel)
    {
        var result = logLevel.ToString();
        // Takes the first three letters of the enum name and upper-cases them, e.g. Information
        // becomes INF, Warning WAR and Error ERR.
        var sub = result.Length < 3 ? "???" : result.Substring(0, 3);

        return sub.ToUpper();
    }

    #endregion Implementation of ILogger
}
