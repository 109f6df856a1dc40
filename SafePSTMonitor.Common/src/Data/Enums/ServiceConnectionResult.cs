/*
 * Answers the monitoring service gives a client asking to connect.
 */
namespace SafePSTMonitor.Common.Data.Enums
{
    public enum ServiceConnectionResult
    {
        AllowedNoActivation,
        TrialExpired,
        LicensesExceeded,
        LicenseError
    }
}
