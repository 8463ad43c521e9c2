/*
 * Implements ILogger on top of clsMainLogger for info and error messages. LogDebug writes only to
 * System.Diagnostics.Debug, whose calls are dropped from builds without the DEBUG symbol.
 */
using SiMon_Classes;
using SiMon_Logging;

using System;

namespace SiMon_Common.Services
{
    public class DefaultLoggerService : ILogger
    {
        private readonly clsMainLogger _Logger;

        public DefaultLoggerService(clsMainLogger logger)
        {
            _Logger = logger;
        }

        public void LogDebug(string message)
        {
            System.Diagnostics.Debug.WriteLine(message);
        }

        public void LogError(Exception ex)
        {
            _Logger.LogError(ex);
        }

        public void LogInfo(string msg)
        {
            _Logger.LogInfo(msg);
        }
    }
}
