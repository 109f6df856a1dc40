/*
 * Logging contract: every Log, LogEvent and Debug call takes either an exception or a message, and
 * all but Debug also take a LogErrorTypes severity.
 */
using System;
using SafePSTMonitor.Common.Enums;

namespace SafePSTMonitor.Common.Interfaces
{
    public interface ILogger
    {
        string ApplicationName { get; }

        bool DebugModeEnabled { get; }

        void Log(Exception exception, LogErrorTypes type);

        void Log(string message, LogErrorTypes type);

        void LogEvent(Exception exception, LogErrorTypes type);

        void LogEvent(string message, LogErrorTypes type);

        void Debug(string message);
    }
}
