/*
 * Holds one lazily built FTSettings of built-in defaults, which FTSettings.Default returns, so a
 * value the general settings leave null falls back to it. Initialize builds it and records
 * OldConfig, which FTSettings.Reload checks to take over values from the older file form. When
 * that takeover is wanted, Initialize must therefore run before settings are loaded. Without a
 * call, the first read of Defaults initializes with oldConfig false.
 */
using System.Collections.Generic;
using System.Linq;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    /// <summary>
    /// The built-in defaults, which the general settings read for the values they don't set.
    /// </summary>
    public static class DefaultsManager
    {
        /// <summary>
        /// Null until Initialize runs; each Initialize call replaces it with a newly built object.
        /// </summary>
        private static FTSettings defaults;

        /// <summary>
        /// Whether the settings take over the values of the older form of the settings file.
        /// </summary>
        internal static bool OldConfig { get; private set; }

        internal static FTSettings Defaults
        {
            get
            {
                // A first read before any Initialize call builds the defaults with OldConfig
                // false, so no old values are taken over.
                if (defaults == null)
                    Initialize(false);
                return defaults;
            }
        }

        /// <summary>
        /// Makes the defaults. With oldConfig the settings read afterwards take over the values
        /// that the older form of the file (Settings/MainSettings) holds and the new form doesn't
        /// set, as the program does on its first start after an update.
        /// </summary>
        public static void Initialize(bool oldConfig)
        {
            // Set before the defaults are built; every later FTSettings.Reload reads it.
            OldConfig = oldConfig;
            // Both schedules are built first because the Profile initializer below assigns them by
            // reference.
            Scheduling scheduling = new Scheduling { Type = ScheduleType.Hourly, Every = 240 };
            Scheduling historyScheduling = new Scheduling { Type = ScheduleType.Monthly, MonthDay = 1 };
            // The time string goes through GetMonthlyTime and back through SetMonthlyTime, so
            // history backups default to day 1 of the month at 16:00.
            historyScheduling.SetMonthlyTime(historyScheduling.GetMonthlyTime("16:00:00"));

            // Wrapping the SpbSettings in FTSettings gives the defaults the same accessors as
            // loaded settings. Connections holds one entry for each of the four connection types,
            // which FTConnection copies when copyDefaults is set. SyncInterval,
            // SyncIntervalMinutes and SyncStartTime are not set here because FTSettings reads them
            // as 0 or null without consulting Default. PSTToBackup "*" is the default list of
            // files to back up, and log truncation defaults to 200 once 1024 is exceeded.
            defaults = new FTSettings(new SpbSettings
            {
                ActivationCode = string.Empty,
                ActivationIn14Days = false,
                AllowProfileManagement = true,
                ConfigPath = string.Empty,
                DelayWhenStartedWithWindows = 3,
                DetailLogPath = string.Empty,
                HideGUI = false,
                ServiceHost = string.Empty,
                ServicePort = 0,
                StartWithWindows = true,
                UseMonitoringServiceActivation = false,
                General = new Profile
                {
                    AdminEmail = string.Empty,
                    BackupType = BackupType.Daily,
                    Connections = new[] { ConnectionType.LAN, ConnectionType.WAN, ConnectionType.Other, ConnectionType.Network }
                        .Select(x => new Connection
                        {
                            Type = x,
                            RunConnectionTest = false,
                            SkipBackup = SkipBackup.No,
                            PingMaxValue = 100,
                            UsagePercentMaxValue = 80,
                            BackupSizeThreshold = 100,
                            EstTimeMaxValueBelowThreshold = 10,
                            EstTimeMaxValueOverThreshold = 30,
                            RetryInterval = 30,
                            RetryTimes = 3
                        }).ToList(),
                    CreateDestinationPath = true,
                    CreateNewPSTOnFileCopy = false,
                    CreatePST = true,
                    DeleteDeletedFolders = false,
                    DeleteDeletedItems = true,
                    DeleteDeletedPSTFiles = false,
                    DestinationFolderCheck = 3,
                    DestinationFolderCheckInterval = 5,
                    DestinationFolderRequiredSpace = 0,
                    DestinationPath = string.Empty,
                    EnableHistoryBackup = false,
                    FailuresLimit = 3,
                    FileNameFilters = new List<string>(),
                    HistoryScheduling = historyScheduling,
                    LimitBackupCount = new EnabledValue { Enabled = false, Value = 10 },
                    LimitBackupSpace = new EnabledValue { Enabled = false, Value = 100 },
                    MergeDestinationFiles = false,
                    PSTToBackup = new List<string> { "*" },
                    PasswordMode = PasswordMode.AskAndStore,
                    Scheduling = scheduling,
                    ServerLogPath = string.Empty,
                    SkipFolders = new List<string>(),
                    SkipNonLocalPSTs = false,
                    SourcePath = string.Empty,
                    SyncCustomForms = true,
                    SyncInLastMonths = 0,
                    SyncInLastMonthsCalendar = 0,
                    SyncInLastMonthsJournal = 0,
                    SyncInLastMonthsMails = 0,
                    SyncInLastMonthsTasks = 0,
                    SyncPrivateItems = true,
                    TruncateLogsTo = 200,
                    TruncateLogsWhenExceed = 1024,
                    UseShadowCopy = false
                }
            });
        }
    }
}
