/*
 * Resolves each backup setting of a profile or of the general settings: a getter returns the value
 * stored in Data when it is set and otherwise the value of Default, so an object only keeps what
 * differs from its fallback. Subclasses supply Data and Default, and every setter writes into Data
 * alone. Connections are kept as one list entry per type: reading wraps this object's entry of
 * that type or asks Default for it, and writing replaces the entry of the value's type with a deep
 * copy. DestinationPath is the only setter that raises an event.
 */
using System.Collections.Generic;
using System.Linq;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    /// <summary>
    /// The values the general settings and the profiles have in common. Each reads the stored
    /// value (Data) and, when that is not set, the one of Default.
    /// </summary>
    public abstract class FTSettingsBase : IFTSettings
    {
        /// <summary>
        /// The whole settings object, handed to each FTConnection that GetConnection builds.
        /// </summary>
        internal SpbSettings Root;

        internal FTSettingsBase(SpbSettings root)
        {
            Root = root;
        }

        public event DestinationPathChangedEventHandler DestinationPathChanged;

        /// <summary>
        /// Every getter and setter dereferences this first, so a subclass must return a non-null
        /// Profile, and writes go into whatever object it returns.
        /// </summary>
        internal abstract Profile Data { get; }

        public abstract FTSettings Default { get; }

        public virtual bool IsDefault(string name)
        {
            var property = typeof(Profile).GetProperty(name);
            // The lookup is case-sensitive. A name Profile lacks counts as default, and a
            // non-nullable property such as Disabled never does. For example,
            // IsDefault("SyncInLastMonths") is true while Data.SyncInLastMonths is null, even when
            // Default holds a value.
            return property == null || property.GetValue(Data) == null;
        }

        /// <summary>
        /// True when no filter is on: private items and custom forms are backed up, no month
        /// limit is set and no folder is skipped.
        /// </summary>
        public bool AllFiltersOff()
        {
            // Each month limit counts as off at 0 or below, so a SyncInLastMonthsMails of 3 makes
            // the result false even when every other filter is off. All values are resolved
            // through Default first.
            return GlobalFiltersOff() && SyncInLastMonthsCalendar <= 0 && SyncInLastMonthsJournal <= 0
                && SyncInLastMonthsMails <= 0 && SyncInLastMonthsTasks <= 0 && SkipFolders.Count == 0;
        }

        /// <summary>
        /// Like AllFiltersOff, without the month limits per folder type and the skipped folders.
        /// </summary>
        public bool GlobalFiltersOff()
        {
            // Private items and custom forms must both be backed up, and the overall month limit
            // must be 0 or below.
            return SyncPrivateItems && SyncInLastMonths <= 0 && SyncCustomForms;
        }

        public string DestinationPath
        {
            get { return Data.DestinationPath ?? Default.DestinationPath; }
            set
            {
                // Compares with the stored value, not the resolved one. When Data holds null and
                // Default has a path, setting that same path still stores it and raises the event,
                // which makes the inherited path this object's own. Setting null while nothing is
                // stored returns with no event.
                if (value == Data.DestinationPath)
                    return;
                Data.DestinationPath = value;
                // Raised after the store, so handlers read the new path.
                DestinationPathChanged?.Invoke(this);
            }
        }

        public object PSTToBackup => Data.PSTToBackup ?? Default.PSTToBackup;

        /// <summary>
        /// For reference types such as this one, assigning null clears the own value, so the getter
        /// falls back to Default again.
        /// </summary>
        public string AdminEmail { get => Data.AdminEmail ?? Default.AdminEmail; set => Data.AdminEmail = value; }

        /// <summary>
        /// Value-type setters take a non-nullable value, so through them a setting can be stored
        /// but never handed back to Default.
        /// </summary>
        public BackupType BackupType { get => Data.BackupType ?? Default.BackupType; set => Data.BackupType = value; }

        /// <summary>
        /// The setter ignores which of the four properties it was called through. SetConnection
        /// replaces the entry of value.Type, so assigning a LAN connection to ConnectionWan
        /// replaces the LAN entry.
        /// </summary>
        public FTConnection ConnectionIPRange { get => GetConnection(ConnectionType.Network); set => SetConnection(value); }

        public FTConnection ConnectionLan { get => GetConnection(ConnectionType.LAN); set => SetConnection(value); }

        public FTConnection ConnectionOther { get => GetConnection(ConnectionType.Other); set => SetConnection(value); }

        public FTConnection ConnectionWan { get => GetConnection(ConnectionType.WAN); set => SetConnection(value); }

        public bool CreateDestinationPath { get => Data.CreateDestinationPath ?? Default.CreateDestinationPath; set => Data.CreateDestinationPath = value; }

        public bool CreateNewPSTOnFileCopy { get => Data.CreateNewPSTOnFileCopy ?? Default.CreateNewPSTOnFileCopy; set => Data.CreateNewPSTOnFileCopy = value; }

        public bool CreatePST { get => Data.CreatePST ?? Default.CreatePST; set => Data.CreatePST = value; }

        public bool DeleteDeletedFolders { get => Data.DeleteDeletedFolders ?? Default.DeleteDeletedFolders; set => Data.DeleteDeletedFolders = value; }

        public bool DeleteDeletedItems { get => Data.DeleteDeletedItems ?? Default.DeleteDeletedItems; set => Data.DeleteDeletedItems = value; }

        public bool DeleteDeletedPSTFiles { get => Data.DeleteDeletedPSTFiles ?? Default.DeleteDeletedPSTFiles; set => Data.DeleteDeletedPSTFiles = value; }

        public int DestinationFolderCheck { get => Data.DestinationFolderCheck ?? Default.DestinationFolderCheck; set => Data.DestinationFolderCheck = value; }

        public int DestinationFolderCheckInterval { get => Data.DestinationFolderCheckInterval ?? Default.DestinationFolderCheckInterval; set => Data.DestinationFolderCheckInterval = value; }

        /// <summary>MB.</summary>
        public int DestinationFolderRequiredSpace { get => Data.DestinationFolderRequiredSpace ?? Default.DestinationFolderRequiredSpace; set => Data.DestinationFolderRequiredSpace = value; }

        public bool EnableHistoryBackup { get => Data.EnableHistoryBackup ?? Default.EnableHistoryBackup; set => Data.EnableHistoryBackup = value; }

        public int FailuresLimit { get => Data.FailuresLimit ?? Default.FailuresLimit; set => Data.FailuresLimit = value; }

        /// <summary>
        /// When Data holds the list, the getter returns that list itself, so adding to it changes
        /// the stored filters.
        /// </summary>
        public List<string> FileNameFilters { get => Data.FileNameFilters ?? Default.FileNameFilters; set => Data.FileNameFilters = value; }

        public Scheduling HistoryScheduling { get => Data.HistoryScheduling ?? Default.HistoryScheduling; set => Data.HistoryScheduling = value; }

        public EnabledValue LimitBackupCount { get => Data.LimitBackupCount ?? Default.LimitBackupCount; set => Data.LimitBackupCount = value; }

        public EnabledValue LimitBackupSpace { get => Data.LimitBackupSpace ?? Default.LimitBackupSpace; set => Data.LimitBackupSpace = value; }

        public bool MergeDestinationFiles { get => Data.MergeDestinationFiles ?? Default.MergeDestinationFiles; set => Data.MergeDestinationFiles = value; }

        public PasswordMode PasswordMode { get => Data.PasswordMode ?? Default.PasswordMode; set => Data.PasswordMode = value; }

        public Scheduling Scheduling { get => Data.Scheduling ?? Default.Scheduling; set => Data.Scheduling = value; }

        public string ServerLogPath { get => Data.ServerLogPath ?? Default.ServerLogPath; set => Data.ServerLogPath = value; }

        public List<string> SkipFolders { get => Data.SkipFolders ?? Default.SkipFolders; set => Data.SkipFolders = value; }

        public bool SkipNonLocalPSTs { get => Data.SkipNonLocalPSTs ?? Default.SkipNonLocalPSTs; set => Data.SkipNonLocalPSTs = value; }

        public string SourcePath { get => Data.SourcePath ?? Default.SourcePath; set => Data.SourcePath = value; }

        public bool SyncCustomForms { get => Data.SyncCustomForms ?? Default.SyncCustomForms; set => Data.SyncCustomForms = value; }

        public int SyncInLastMonths { get => Data.SyncInLastMonths ?? Default.SyncInLastMonths; set => Data.SyncInLastMonths = value; }

        public int SyncInLastMonthsCalendar { get => Data.SyncInLastMonthsCalendar ?? Default.SyncInLastMonthsCalendar; set => Data.SyncInLastMonthsCalendar = value; }

        public int SyncInLastMonthsJournal { get => Data.SyncInLastMonthsJournal ?? Default.SyncInLastMonthsJournal; set => Data.SyncInLastMonthsJournal = value; }

        public int SyncInLastMonthsMails { get => Data.SyncInLastMonthsMails ?? Default.SyncInLastMonthsMails; set => Data.SyncInLastMonthsMails = value; }

        public int SyncInLastMonthsTasks { get => Data.SyncInLastMonthsTasks ?? Default.SyncInLastMonthsTasks; set => Data.SyncInLastMonthsTasks = value; }

        public bool SyncPrivateItems { get => Data.SyncPrivateItems ?? Default.SyncPrivateItems; set => Data.SyncPrivateItems = value; }

        /// <summary>MB.</summary>
        public int TruncateLogsTo { get => Data.TruncateLogsTo ?? Default.TruncateLogsTo; set => Data.TruncateLogsTo = value; }

        /// <summary>MB.</summary>
        public int TruncateLogsWhenExceed { get => Data.TruncateLogsWhenExceed ?? Default.TruncateLogsWhenExceed; set => Data.TruncateLogsWhenExceed = value; }

        public bool UseShadowCopy { get => Data.UseShadowCopy ?? Default.UseShadowCopy; set => Data.UseShadowCopy = value; }

        /// <summary>
        /// The connection settings of a type: this object's own entry, else the one of Default.
        /// </summary>
        internal FTConnection GetConnection(ConnectionType type)
        {
            // Fallback works per type: a profile whose list has a LAN entry but no WAN entry reads
            // its own LAN settings and the WAN settings of Default.
            if (Data.Connections != null && Data.Connections.Exists(x => x.Type == type))
                return new FTConnection(Root, Data.Connections, false, type);
            return Default.GetConnection(type);
        }

        /// <summary>
        /// Stores a copy of the value's entry in place of this object's entry of that type. The
        /// list is made anew, since a profile copied from another may share its list.
        /// </summary>
        private void SetConnection(FTConnection value)
        {
            // Removes every entry of the type, duplicates included, and appends the clone at the
            // end; for example, [LAN, WAN] becomes [WAN, LAN] after setting LAN. A null list
            // starts empty. The clone keeps later changes to value.Item out of this list.
            Data.Connections = (Data.Connections ?? new List<Connection>()).Where(x => x.Type != value.Type)
                .Concat(new[] { value.Item.DeepClone() }).ToList();
        }
    }
}
