using System.Collections.Generic;
using System.Linq;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// The values of one backup profile as they are stored and exchanged with the monitoring
    /// service. A value left empty (null) is not set by the profile: it is read from the general
    /// settings.
    /// </summary>
    public class Profile
    {
        private static readonly char[] InvalidNameChars = { '\\', '/', ':', '*', '?', '"', '<', '>', '|' };

        public string Name { get; set; }

        public bool Disabled { get; set; }

        public string AdminEmail { get; set; }

        public BackupType? BackupType { get; set; }

        public List<Connection> Connections { get; set; }

        public bool? CreateDestinationPath { get; set; }

        public bool? CreateNewPSTOnFileCopy { get; set; }

        public bool? CreatePST { get; set; }

        public bool? DeleteDeletedFolders { get; set; }

        public bool? DeleteDeletedItems { get; set; }

        public bool? DeleteDeletedPSTFiles { get; set; }

        public int? DestinationFolderCheck { get; set; }

        public int? DestinationFolderCheckInterval { get; set; }

        public int? DestinationFolderRequiredSpace { get; set; }

        public string DestinationPath { get; set; }

        public bool? EnableHistoryBackup { get; set; }

        public int? FailuresLimit { get; set; }

        public List<string> FileNameFilters { get; set; }

        public Scheduling HistoryScheduling { get; set; }

        public EnabledValue LimitBackupCount { get; set; }

        public EnabledValue LimitBackupSpace { get; set; }

        public bool? MergeDestinationFiles { get; set; }

        public List<string> PSTToBackup { get; set; }

        public PasswordMode? PasswordMode { get; set; }

        public Scheduling Scheduling { get; set; }

        public string ServerLogPath { get; set; }

        public List<string> SkipFolders { get; set; }

        public bool? SkipNonLocalPSTs { get; set; }

        public string SourcePath { get; set; }

        public bool? SyncCustomForms { get; set; }

        public int? SyncInLastMonths { get; set; }

        public int? SyncInLastMonthsCalendar { get; set; }

        public int? SyncInLastMonthsJournal { get; set; }

        public int? SyncInLastMonthsMails { get; set; }

        public int? SyncInLastMonthsTasks { get; set; }

        public bool? SyncPrivateItems { get; set; }

        public int? TruncateLogsTo { get; set; }

        public int? TruncateLogsWhenExceed { get; set; }

        public bool? UseShadowCopy { get; set; }

        /// <summary>
        /// A profile name made from any text, e.g. a destination path: trimmed, without trailing
        /// separators, with the characters a file name can't hold replaced by '_'.
        /// </summary>
        public static string ValidateName(string name)
        {
            name = (name ?? string.Empty).Trim().TrimEnd('\\', '/');
            return new string(name.Select(x => InvalidNameChars.Contains(x) ? '_' : x).ToArray());
        }

        /// <summary>
        /// Takes over the schedule values the monitoring service sends; the ones it leaves empty
        /// stay as they are.
        /// </summary>
        public void SchedulingMerge(Profile changed)
        {
            BackupType = changed.BackupType ?? BackupType;
            Scheduling = changed.Scheduling ?? Scheduling;
            HistoryScheduling = changed.HistoryScheduling ?? HistoryScheduling;
            EnableHistoryBackup = changed.EnableHistoryBackup ?? EnableHistoryBackup;
            LimitBackupCount = changed.LimitBackupCount ?? LimitBackupCount;
            LimitBackupSpace = changed.LimitBackupSpace ?? LimitBackupSpace;
        }
    }
}
