using SafePSTMonitor.Common.Classes;

namespace SafePSTMonitor.Common.Data
{
    /// <summary>
    /// The outcome of settings sent by the monitoring service to a client.
    /// </summary>
    public class SetSpbResult
    {
        public bool SavedSuccessfully { get; set; }

        public Error Exception { get; set; }
    }
}
