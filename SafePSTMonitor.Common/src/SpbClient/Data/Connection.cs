using System.Collections.Generic;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// The connection test of one connection type: a slow connection (ping, usage or the
    /// estimated transfer time over its limit) skips, prompts or retries the backup.
    /// </summary>
    public class Connection
    {
        public Connection()
        {
            IPRange = new List<string>();
        }

        public ConnectionType Type { get; set; }

        public bool RunConnectionTest { get; set; }

        public SkipBackup SkipBackup { get; set; }

        /// <summary>Milliseconds.</summary>
        public int PingMaxValue { get; set; }

        public int UsagePercentMaxValue { get; set; }

        /// <summary>MB; 0 always uses EstTimeMaxValueOverThreshold.</summary>
        public int BackupSizeThreshold { get; set; }

        /// <summary>Minutes.</summary>
        public int EstTimeMaxValueBelowThreshold { get; set; }

        /// <summary>Minutes.</summary>
        public int EstTimeMaxValueOverThreshold { get; set; }

        /// <summary>Minutes.</summary>
        public int RetryInterval { get; set; }

        public int RetryTimes { get; set; }

        /// <summary>Only used by the Network entry.</summary>
        public List<string> IPRange { get; set; }

        public Connection DeepClone()
        {
            Connection clone = (Connection)MemberwiseClone();
            clone.IPRange = new List<string>(IPRange);
            return clone;
        }
    }
}
