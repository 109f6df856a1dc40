/*
 * Severity passed with each ILogger message; None is the zero value.
 */
namespace SafePSTMonitor.Common.Enums
{
    public enum LogErrorTypes
    {
        None,
        Error,
        Information
    }
}
