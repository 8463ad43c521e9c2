using System;
using System.IO;

namespace SiMon_Logging
{
    /// <summary>Order = severity: a logger writes messages at or above its own level.</summary>
    public enum SimonLogLevel
    {
        Debug_with_Debug_Serializations,
        Debug,
        Info,
        Basic,
        Warning,
        Error
    }

    /// <summary>
    /// The logger every part writes through: to the console and/or to one file per system name
    /// below <see cref="DefaultLoggingLocation"/>.
    /// </summary>
    public class clsMainLogger
    {
        public enum LoggerPlatform
        {
            Windows,
            GarroDor,
            Host,
            DotNET,
            maui_maui
        }

        private static readonly object FileLock = new object();

        /// <summary>Folder of the log files; the host sets it from its start settings.</summary>
        public static string DefaultLoggingLocation { get; set; } = Path.Combine(AppContext.BaseDirectory, "logs");

        private readonly bool _toConsole;
        private readonly bool _toFile;
        private readonly string _appName;
        private readonly string _logFileDir;
        private readonly SimonLogLevel _level;

        public LoggerPlatform Platform { get; }

        public clsMainLogger(bool logOutputToConsole, bool logOutputToFile, string appName,
            LoggerPlatform platform = LoggerPlatform.Windows, bool consoleOutput = true,
            string logFileDir = null, SimonLogLevel Loglevel = SimonLogLevel.Info)
        {
            _toConsole = logOutputToConsole && consoleOutput;
            _toFile = logOutputToFile;
            _appName = string.IsNullOrWhiteSpace(appName) ? "SiMon" : appName;
            _logFileDir = logFileDir;
            _level = Loglevel;
            Platform = platform;
        }

        public void LogTrace(string message) => Write(SimonLogLevel.Debug_with_Debug_Serializations, "TRACE", message);
        public void LogDebug(string message) => Write(SimonLogLevel.Debug, "DEBUG", message);
        public void LogInfo(string message) => Write(SimonLogLevel.Info, "INFO", message);
        public void LogSuccess(string message) => Write(SimonLogLevel.Info, "SUCCESS", message);
        public void LogWarning(string message) => Write(SimonLogLevel.Warning, "WARN", message);
        public void LogError(string message) => Write(SimonLogLevel.Error, "ERROR", message);
        public void LogError(Exception ex) => Write(SimonLogLevel.Error, "ERROR", ex?.ToString());

        /// <summary>The system event log exists on Windows only; elsewhere the entry goes to the log as an error.</summary>
        public void LogEventLog(string message) => Write(SimonLogLevel.Error, "EVENT", message);

        private void Write(SimonLogLevel level, string tag, string message)
        {
            if (level < _level) return;
            var line = $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} [{tag}] {_appName}: {message}";
            if (_toConsole) Console.WriteLine(line);
            if (!_toFile) return;
            try
            {
                var dir = string.IsNullOrEmpty(_logFileDir) ? DefaultLoggingLocation : _logFileDir;
                lock (FileLock)
                {
                    Directory.CreateDirectory(dir);
                    File.AppendAllText(Path.Combine(dir, _appName + ".log"), line + Environment.NewLine);
                }
            }
            catch (IOException) { }
            catch (UnauthorizedAccessException) { }
        }
    }
}
