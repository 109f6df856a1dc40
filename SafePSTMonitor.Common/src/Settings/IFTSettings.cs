using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    public delegate void DestinationPathChangedEventHandler(IFTSettings sender);

    /// <summary>
    /// What the general settings and a profile share: the values a backup runs with.
    /// </summary>
    public interface IFTSettings
    {
        event DestinationPathChangedEventHandler DestinationPathChanged;

        /// <summary>
        /// The values this object falls back to for the ones it doesn't set: the general settings
        /// for a profile, the built-in defaults for the general settings.
        /// </summary>
        FTSettings Default { get; }

        /// <summary>
        /// True when the named value is not set here and is read through Default.
        /// </summary>
        bool IsDefault(string name);

        bool AllFiltersOff();

        bool GlobalFiltersOff();

        string DestinationPath { get; set; }

        BackupType BackupType { get; }

        bool EnableHistoryBackup { get; }

        Scheduling Scheduling { get; set; }

        Scheduling HistoryScheduling { get; set; }

        EnabledValue LimitBackupCount { get; set; }

        EnabledValue LimitBackupSpace { get; set; }

        int TruncateLogsWhenExceed { get; }

        int TruncateLogsTo { get; }

        bool CreateDestinationPath { get; }

        /// <summary>
        /// The PST files to back up, a List(Of String); "*" stands for all.
        /// </summary>
        object PSTToBackup { get; }

        bool UseShadowCopy { get; }

        int DestinationFolderRequiredSpace { get; }

        PasswordMode PasswordMode { get; }

        bool SyncPrivateItems { get; }

        int SyncInLastMonths { get; }

        int SyncInLastMonthsCalendar { get; }

        int SyncInLastMonthsJournal { get; }

        int SyncInLastMonthsMails { get; }

        int SyncInLastMonthsTasks { get; }
    }
}
