/*
 * Holds one log entry's text, level, optional exception and timestamp, and builds a display string
 * that adds the exception only to Error-level entries.
 */
using System;
using System.Text;
using Microsoft.Extensions.Logging;

namespace SiMon_Common.Models
{
    public class LoggingMessage
    {
        /// <summary>
        /// Log message
        /// </summary>
        public string Content { get; set; } = string.Empty;

        public Exception Exception { get; set; }

        public LogLevel LogLevel { get; set; }

        /// <summary>
        /// Message with exception message
        /// </summary>
        public string DisplayMessage { get => GetDisplayMessage(); }

        /// <summary>
        /// Rebuilt on each read of DisplayMessage, so later changes to Content, LogLevel or
        /// Exception show up.
        /// </summary>
        private string GetDisplayMessage()
        {
            var message = new StringBuilder();
            message.Append(Content);

            // A null Exception fails the pattern and is skipped, and exceptions at lower levels
            // are left out.
            if (LogLevel == LogLevel.Error && Exception is Exception exception)
            {
                message.Append(": ").Append(exception);
            }

            return message.ToString();
        }

        public DateTime Timestamp { get; set; }
    }
}
