using System;

namespace SafePSTMonitor.Common.Data
{
    /// <summary>
    /// The state of one profile of a client, as the monitoring service shows it.
    /// </summary>
    public class MonitorData
    {
        public string ProfileName { get; set; }

        public string InstanceName { get; set; }

        public ClientStatus ClientStatus { get; set; }

        public string BackupLocation { get; set; }

        /// <summary>KiB.</summary>
        public long BackupStorageUsed { get; set; }

        public int PSTFilesBackedUp { get; set; }

        public DateTime LastBackupStart { get; set; }

        public DateTime LastSuccessfulBackup { get; set; }

        public DateTime NextScheduledBackup { get; set; }
    }
}
