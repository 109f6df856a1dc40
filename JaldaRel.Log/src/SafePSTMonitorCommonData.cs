using System;

namespace SafePSTMonitor.Common.Data
{
    /// <summary>
    /// The state of a profile's backup, as the program reports it to the monitoring service.
    /// The numbers are stored in the reports table.
    /// </summary>
    public enum ClientStatus
    {
        Unknown = 0,
        Syncing,
        BackupCompleted,
        BackupCompletedViaSlowConnection,
        BackupFailed,
        BackupFailedInSlowConnection,
        BackupSkippedOnSuspend,
        BackupStartFailed,
        SyncBreaked,
        SyncStartedSlowConnection,
        DestinationDriveRequiredSpace,
        DestinationNotAvailable,
        SourceNotAvailable,
        NoDestination,
        NoFiles,
        NoStores,
        NotActivated,
        Disabled,
        Removed
    }

    /// <summary>
    /// One finished backup of a profile.
    /// </summary>
    public class LogReport
    {
        public string ProfileName { get; set; }
        public DateTime ReportTime { get; set; }
        public ClientStatus BackupStatus { get; set; }
        public long BackupSize { get; set; }
        public TimeSpan Duration { get; set; }
        public int FilesTotal { get; set; }
        public int NewItems { get; set; }
        public int ModifiedItems { get; set; }
        public int DeletedItems { get; set; }

        /// <summary>
        /// Two reports with the same values are the same report.
        /// </summary>
        public override bool Equals(object obj)
        {
            LogReport other = obj as LogReport;
            return other != null && other.ProfileName == ProfileName && other.ReportTime == ReportTime
                && other.BackupStatus == BackupStatus && other.BackupSize == BackupSize && other.Duration == Duration
                && other.FilesTotal == FilesTotal && other.NewItems == NewItems && other.ModifiedItems == ModifiedItems
                && other.DeletedItems == DeletedItems;
        }

        public override int GetHashCode()
        {
            return ReportTime.GetHashCode() ^ (ProfileName ?? string.Empty).GetHashCode();
        }
    }
}
