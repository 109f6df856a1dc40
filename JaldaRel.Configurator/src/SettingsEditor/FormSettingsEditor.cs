/*
 * Edits a backup settings file through two grids. One shared FTSettings object is loaded from a
 * config file. The upper grid lists its profiles as a fresh list, and the lower grid lists
 * parameters of either the current profile or the global settings. Each parameter row is a
 * ParameterInfo that carries a setter lambda, so edits made through DataGridViewHelper go straight
 * back into the live profile or settings object. Add, Remove and Clone change the profile
 * collection and then rebuild the upper grid, and Save writes the whole object to
 * settingsFilePath. On Shown, editing stays disabled until a valid or zero-length file is loaded,
 * and the -1 index fields keep the grids from refilling when the same row is reselected.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using JaldaRel.Helpers;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using NameHelper = JaldaRel.Helpers.NameHelper;

namespace JaldaRel.SettingsEditor
{
    public partial class FormSettingsEditor : Form
    {
        /// <summary>
        /// Used both to construct the settings object and as a folder segment in
        /// GetDefaultSettingsDir, so changing it also moves where the default file is looked for.
        /// </summary>
        private const string ProductShortName = "SafePSTBackup";

        #region Variables and Properties

        /// <summary>
        /// The only settings instance the form uses; readonly, so it is refilled by Reload rather
        /// than replaced. Every parameter setter lambda, Save and the profile grid all work on this
        /// one object.
        /// </summary>
        private readonly FTSettings settings = new FTSettings(ProductShortName, false);
        /// <summary>
        /// The path btnSave_Click writes to. It is assigned in btnOpenConfig_Click when a chosen
        /// file passes ValidSettingsFile.
        /// </summary>
        private string settingsFilePath = String.Empty;

        /// <summary>
        /// True while the parameter grid lists global settings. It is flipped by
        /// btnShowGlobalParams_Click and cleared whenever a profile row becomes current.
        /// btnAdd_Click and btnRemove_Click read it to decide whether to switch views.
        /// </summary>
        private bool globalParametersShown;
        /// <summary>
        /// -1 means no parameter row has been handled yet. FillProfileParams and FillGlobalParams
        /// reset it, so the first row of a new list updates the description box. For example, if
        /// row 0 was selected in the old list and row 0 becomes current in the new one, without the
        /// reset 0 == 0 would skip the update and leave the old description showing.
        /// </summary>
        private int currentlySelectedParameterIndex = -1;
        /// <summary>
        /// Same -1 sentinel for the profile grid. It is updated when a different row becomes
        /// current and reset when the profile list is rebuilt.
        /// </summary>
        private int currentlySelectedProfileIndex = -1;

        #endregion

        public FormSettingsEditor()
        {
            // Must run first, because FillTexts and the Mono hook below reach the designer-created
            // grids and columns, which are null until this call creates them.
            InitializeComponent();
            // Mono's DataGridView raises no RowsAdded for rows made by data binding (see MonoRowsAdded).
            if (Type.GetType("Mono.Runtime") != null) dgvParamList.DataBindingComplete += (s, e) => DataGridViewHelper.MonoRowsAdded(dgvParamList);
            // Replaces the designer's fixed captions with the Texts values, so the designer
            // strings only matter if a Texts value is missing.
            FillTexts();
            // Called from the constructor, so it runs before FormSettingsEditor_Shown loads any
            // config file.
            DefaultsManager.Initialize(false);
        }

        private void FillTexts()
        {
            Text = Texts.SettingsEditorGeneral.Title;

            // Columns are addressed by position, which follows the designer's AddRange order:
            // profile grid 0 Name, 1 Disabled; parameter grid 0 Name, 1 DefaultValue, 2 Value, 3
            // Description. Reordering the designer columns would put these headers on the wrong
            // columns.
            dgvProfileList.Columns[0].HeaderText = Texts.SettingsEditorColumnNames.clmProfileName;
            dgvProfileList.Columns[1].HeaderText = Texts.SettingsEditorColumnNames.clmProfileDisabled;

            dgvParamList.Columns[0].HeaderText = Texts.SettingsEditorColumnNames.clmParameterName;
            dgvParamList.Columns[1].HeaderText = Texts.SettingsEditorColumnNames.clmDefaultValue;
            // Column 1, the default-value button column, keeps the button caption the designer
            // gave it. Only column 2's button caption is replaced, below.
            dgvParamList.Columns[2].HeaderText = Texts.SettingsEditorColumnNames.clmValue;

            // The placeholder is filled with nothing at start-up. LoadSettings(string) fills it
            // with the loaded path, and btnShowGlobalParams_Click and
            // dgvProfileList_SelectionChanged fill the second label with the current view's name.
            lblLoadedConfig.Text = String.Format(Texts.SettingsEditorMainEditor.lblLoadedConfig, String.Empty);
            lblParametersShown.Text = String.Format(Texts.SettingsEditorMainEditor.lblParametersShown, String.Empty);
            lblProfileList.Text = Texts.SettingsEditorMainEditor.lblProfileList;

            btnOpenConfig.Text = Texts.SettingsEditorMainEditor.btnOpenConfig;
            btnShowGlobalParams.Text = Texts.SettingsEditorMainEditor.btnShowGlobalParameters;
            btnAdd.Text = Texts.SettingsEditorMainEditor.btnAdd;
            btnRemove.Text = Texts.SettingsEditorMainEditor.btnRemove;
            btnClone.Text = Texts.SettingsEditorMainEditor.btnClone;
            btnSave.Text = Texts.SettingsEditorMainEditor.btnSave;
            ((DataGridViewButtonColumn)dgvParamList.Columns[2]).Text =
                Texts.SettingsEditorMainEditor.clmValueText;
        }

        private void EnableControls()
        {
            EnableDisableControls(true);
        }

        private void DisableControls()
        {
            EnableDisableControls(false);
        }

        /// <summary>
        /// Toggles every editing control together. btnOpenConfig and the labels are left out, so a
        /// file can always be opened even while everything else is disabled.
        /// </summary>
        private void EnableDisableControls(bool enable)
        {
            // Enabling turns Remove and Clone on even when the file has no profiles; their
            // handlers return early when the profile grid has no current row.
            btnAdd.Enabled = enable;
            btnClone.Enabled = enable;
            btnRemove.Enabled = enable;
            btnSave.Enabled = enable;
            btnShowGlobalParams.Enabled = enable;
            dgvProfileList.Enabled = enable;
            dgvParamList.Enabled = enable;
        }

        private string GetDefaultSettingsDir()
        {
            // Nested two-argument Path.Combine calls build ApplicationData, then the fixed folder
            // name, then ProductShortName, then Settings.
            return Path.Combine(Path.Combine(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex"), ProductShortName),
                "Settings");
        }

        private string GetDefaultSettingsFile()
        {
            // The same file name is preselected in the open dialog by btnOpenConfig_Click, so the
            // dialog and the start-up check point at the same default file.
            return Path.Combine(GetDefaultSettingsDir(), "Settings.config");
        }

        private void LoadSettings(string settingsPath)
        {
            // Shows the chosen path in the loaded-config caption.
            lblLoadedConfig.Text = String.Format(Texts.SettingsEditorMainEditor.lblLoadedConfig, settingsPath);
            // Refills the shared settings object from the file.
            settings.Reload(settingsPath);
            // Rebinds the profile grid from the reloaded settings via the parameterless overload.
            LoadSettings();
        }

        private void LoadSettings()
        {
            // Resetting to -1 makes whichever row binding makes current count as a new selection
            // in dgvProfileList_SelectionChanged. That refills the parameter grid for the reloaded
            // profiles even when the row index matches the old one.
            currentlySelectedProfileIndex = -1;
            // ToList makes a new list, so the grid does not see later additions or removals in
            // settings.Profiles until this runs again. That is why Add, Remove and Clone each end
            // by calling it. It also replaces the designer's fTProfileBindingSource as the grid's
            // data source.
            dgvProfileList.DataSource = settings.Profiles.ToList();
        }

        private void FillProfileParams(FTProfile profile)
        {
            // The grid is unbound before Rows.Clear because DataGridView throws
            // InvalidOperationException when rows of a data-bound grid are cleared.
            dgvParamList.DataSource = null;
            dgvParamList.Rows.Clear();
            // Reset so the first row of the new list refreshes the description box (see the
            // field's comment).
            currentlySelectedParameterIndex = -1;

            // Each row gets a literal name, the runtime type of the current value, the profile's
            // default, the current value, and a setter that casts the object back and assigns it
            // to the captured profile. GetType() requires every current value to be non-null, and
            // each cast must match the property's type or the setter throws InvalidCastException.
            // The setters capture this profile, so they keep writing to it after the selection
            // moves. Rows appear in list order, and a profile property missing from this list
            // cannot be edited here.
            List<ParameterInfo> data = new List<ParameterInfo>()
            {
                new ParameterInfo("AdminEmail", profile.AdminEmail.GetType(),
                    profile.Default.AdminEmail, profile.AdminEmail, x => profile.AdminEmail = (string)x),
                new ParameterInfo("BackupType", profile.BackupType.GetType(),
                    profile.Default.BackupType, profile.BackupType, x =>profile.BackupType = (Enums.BackupType)x),
                new ParameterInfo("ConnectionIPRange", profile.ConnectionIPRange.GetType(),
                    profile.Default.ConnectionIPRange, profile.ConnectionIPRange, x =>profile.ConnectionIPRange = (FTConnection)x),
                new ParameterInfo("ConnectionLan", profile.ConnectionLan.GetType(),
                    profile.Default.ConnectionLan, profile.ConnectionLan, x =>profile.ConnectionLan = (FTConnection)x),
                new ParameterInfo("ConnectionOther", profile.ConnectionOther.GetType(),
                    profile.Default.ConnectionOther, profile.ConnectionOther, x =>profile.ConnectionOther = (FTConnection)x),
                new ParameterInfo("ConnectionWan", profile.ConnectionWan.GetType(),
                    profile.Default.ConnectionWan, profile.ConnectionWan, x =>profile.ConnectionWan = (FTConnection)x),
                new ParameterInfo("CreateDestinationPath", profile.CreateDestinationPath.GetType(),
                    profile.Default.CreateDestinationPath, profile.CreateDestinationPath, x =>profile.CreateDestinationPath = (bool)x),
                new ParameterInfo("CreateNewPSTOnFileCopy", profile.CreateNewPSTOnFileCopy.GetType(),
                    profile.Default.CreateNewPSTOnFileCopy, profile.CreateNewPSTOnFileCopy, x =>profile.CreateNewPSTOnFileCopy = (bool)x),
                new ParameterInfo("CreatePST", profile.CreatePST.GetType(),
                    profile.Default.CreatePST, profile.CreatePST, x =>profile.CreatePST = (bool)x),
                new ParameterInfo("DeleteDeletedFolders", profile.DeleteDeletedFolders.GetType(),
                    profile.Default.DeleteDeletedFolders, profile.DeleteDeletedFolders, x =>profile.DeleteDeletedFolders = (bool)x),
                new ParameterInfo("DeleteDeletedItems", profile.DeleteDeletedItems.GetType(),
                    profile.Default.DeleteDeletedItems, profile.DeleteDeletedItems, x =>profile.DeleteDeletedItems = (bool)x),
                new ParameterInfo("DeleteDeletedPSTFiles", profile.DeleteDeletedPSTFiles.GetType(),
                    profile.Default.DeleteDeletedPSTFiles, profile.DeleteDeletedPSTFiles, x =>profile.DeleteDeletedPSTFiles = (bool)x),
                new ParameterInfo("DestinationFolderCheck", profile.DestinationFolderCheck.GetType(),
                    profile.Default.DestinationFolderCheck, profile.DestinationFolderCheck, x =>profile.DestinationFolderCheck = (int)x),
                new ParameterInfo("DestinationFolderCheckInterval", profile.DestinationFolderCheckInterval.GetType(),
                    profile.Default.DestinationFolderCheckInterval, profile.DestinationFolderCheckInterval, x =>profile.DestinationFolderCheckInterval = (int)x),
                new ParameterInfo("DestinationFolderRequiredSpace", profile.DestinationFolderRequiredSpace.GetType(),
                    profile.Default.DestinationFolderRequiredSpace, profile.DestinationFolderRequiredSpace, x =>profile.DestinationFolderRequiredSpace = (int)x),
                new ParameterInfo("DestinationPath", profile.DestinationPath.GetType(),
                    profile.Default.DestinationPath, profile.DestinationPath, x =>profile.DestinationPath = (string)x),
                new ParameterInfo("EnableHistoryBackup", profile.EnableHistoryBackup.GetType(),
                    profile.Default.EnableHistoryBackup, profile.EnableHistoryBackup, x =>profile.EnableHistoryBackup = (bool)x),
                new ParameterInfo("FailuresLimit", profile.FailuresLimit.GetType(),
                    profile.Default.FailuresLimit, profile.FailuresLimit, x =>profile.FailuresLimit = (int)x),
                new ParameterInfo("FileNameFilters", profile.FileNameFilters.GetType(),
                    profile.Default.FileNameFilters, profile.FileNameFilters, x =>profile.FileNameFilters = (List<string>)x),
                new ParameterInfo("HistoryScheduling", profile.HistoryScheduling.GetType(),
                    profile.Default.HistoryScheduling, profile.HistoryScheduling, x =>profile.HistoryScheduling = (Scheduling)x),
                new ParameterInfo("LimitBackupCount", profile.LimitBackupCount.GetType(),
                    profile.Default.LimitBackupCount, profile.LimitBackupCount, x =>profile.LimitBackupCount = (EnabledValue)x),
                new ParameterInfo("LimitBackupSpace", profile.LimitBackupSpace.GetType(),
                    profile.Default.LimitBackupSpace, profile.LimitBackupSpace, x =>profile.LimitBackupSpace = (EnabledValue)x),
                new ParameterInfo("MergeDestinationFiles", profile.MergeDestinationFiles.GetType(),
                    profile.Default.MergeDestinationFiles, profile.MergeDestinationFiles, x =>profile.MergeDestinationFiles = (bool)x),
                new ParameterInfo("PasswordMode", profile.PasswordMode.GetType(),
                    profile.Default.PasswordMode, profile.PasswordMode, x =>profile.PasswordMode = (Enums.PasswordMode)x),
                new ParameterInfo("Scheduling", profile.Scheduling.GetType(),
                    profile.Default.Scheduling, profile.Scheduling, x =>profile.Scheduling = (Scheduling)x),
                new ParameterInfo("ServerLogPath", profile.ServerLogPath.GetType(),
                    profile.Default.ServerLogPath, profile.ServerLogPath, x =>profile.ServerLogPath = (string)x),
                new ParameterInfo("SkipFolders", profile.SkipFolders.GetType(),
                    profile.Default.SkipFolders, profile.SkipFolders, x =>profile.SkipFolders = (List<string>)x),
                new ParameterInfo("SkipNonLocalPSTs", profile.SkipNonLocalPSTs.GetType(),
                    profile.Default.SkipNonLocalPSTs, profile.SkipNonLocalPSTs, x =>profile.SkipNonLocalPSTs = (bool)x),
                new ParameterInfo("SourcePath", profile.SourcePath.GetType(),
                    profile.Default.SourcePath, profile.SourcePath, x =>profile.SourcePath = (string)x),
                new ParameterInfo("SyncCustomForms", profile.SyncCustomForms.GetType(),
                    profile.Default.SyncCustomForms, profile.SyncCustomForms, x =>profile.SyncCustomForms = (bool)x),
                new ParameterInfo("SyncInLastMonths", profile.SyncInLastMonths.GetType(),
                    profile.Default.SyncInLastMonths, profile.SyncInLastMonths, x =>profile.SyncInLastMonths = (int)x),
                new ParameterInfo("SyncInLastMonthsCalendar", profile.SyncInLastMonthsCalendar.GetType(),
                    profile.Default.SyncInLastMonthsCalendar, profile.SyncInLastMonthsCalendar, x =>profile.SyncInLastMonthsCalendar = (int)x),
                new ParameterInfo("SyncInLastMonthsJournal", profile.SyncInLastMonthsJournal.GetType(),
                    profile.Default.SyncInLastMonthsJournal, profile.SyncInLastMonthsJournal, x =>profile.SyncInLastMonthsJournal = (int)x),
                new ParameterInfo("SyncInLastMonthsMails", profile.SyncInLastMonthsMails.GetType(),
                    profile.Default.SyncInLastMonthsMails, profile.SyncInLastMonthsMails, x =>profile.SyncInLastMonthsMails = (int)x),
                new ParameterInfo("SyncInLastMonthsTasks", profile.SyncInLastMonthsTasks.GetType(),
                    profile.Default.SyncInLastMonthsTasks, profile.SyncInLastMonthsTasks, x =>profile.SyncInLastMonthsTasks = (int)x),
                new ParameterInfo("SyncPrivateItems", profile.SyncPrivateItems.GetType(),
                    profile.Default.SyncPrivateItems, profile.SyncPrivateItems, x =>profile.SyncPrivateItems = (bool)x),
                new ParameterInfo("TruncateLogsTo", profile.TruncateLogsTo.GetType(),
                    profile.Default.TruncateLogsTo, profile.TruncateLogsTo, x =>profile.TruncateLogsTo = (int)x),
                new ParameterInfo("TruncateLogsWhenExceed", profile.TruncateLogsWhenExceed.GetType(),
                    profile.Default.TruncateLogsWhenExceed, profile.TruncateLogsWhenExceed, x =>profile.TruncateLogsWhenExceed = (int)x),
                new ParameterInfo("UseShadowCopy", profile.UseShadowCopy.GetType(),
                    profile.Default.UseShadowCopy, profile.UseShadowCopy, x =>profile.UseShadowCopy = (bool)x)
            };

            // Binding the new list adds its rows, which raises RowsAdded, or DataBindingComplete
            // on Mono, for DataGridViewHelper.
            dgvParamList.DataSource = data;
        }

        /// <summary>
        /// Built the same way as FillProfileParams, but defaults come from settings.Default and
        /// setters write to the shared settings object. It also holds entries that have no profile
        /// counterpart, such as ActivationCode, ConfigPath, ServiceHost, ServicePort, HideGUI and
        /// StartWithWindows.
        /// </summary>
        private void FillGlobalParams()
        {
            // Same unbind, clear and reset order as FillProfileParams, for the same reasons.
            dgvParamList.DataSource = null;
            dgvParamList.Rows.Clear();
            currentlySelectedParameterIndex = -1;

            List<ParameterInfo> data = new List<ParameterInfo>()
            {
                new ParameterInfo("ActivationCode", settings.ActivationCode.GetType(),
                    settings.Default.ActivationCode, settings.ActivationCode, x =>settings.ActivationCode = (string)x),
                new ParameterInfo("AdminEmail", settings.AdminEmail.GetType(),
                    settings.Default.AdminEmail, settings.AdminEmail, x =>settings.AdminEmail = (string)x),
                new ParameterInfo("AllowProfileManagement", settings.AllowProfileManagement.GetType(),
                    settings.Default.AllowProfileManagement, settings.AllowProfileManagement, x =>settings.AllowProfileManagement = (bool)x),
                new ParameterInfo("BackupType", settings.BackupType.GetType(),
                    settings.Default.BackupType, settings.BackupType, x =>settings.BackupType = (Enums.BackupType)x),
                new ParameterInfo("ConfigPath", settings.ConfigPath.GetType(),
                    settings.Default.ConfigPath, settings.ConfigPath, x =>settings.ConfigPath = (string)x),
                new ParameterInfo("ConnectionIPRange", settings.ConnectionIPRange.GetType(),
                    settings.Default.ConnectionIPRange, settings.ConnectionIPRange, x =>settings.ConnectionIPRange = (FTConnection)x),
                new ParameterInfo("ConnectionLan", settings.ConnectionLan.GetType(),
                    settings.Default.ConnectionLan, settings.ConnectionLan, x =>settings.ConnectionLan = (FTConnection)x),
                new ParameterInfo("ConnectionOther", settings.ConnectionOther.GetType(),
                    settings.Default.ConnectionOther, settings.ConnectionOther, x =>settings.ConnectionOther = (FTConnection)x),
                new ParameterInfo("ConnectionWan", settings.ConnectionWan.GetType(),
                    settings.Default.ConnectionWan, settings.ConnectionWan, x =>settings.ConnectionWan = (FTConnection)x),
                new ParameterInfo("CreateDestinationPath", settings.CreateDestinationPath.GetType(),
                    settings.Default.CreateDestinationPath, settings.CreateDestinationPath, x =>settings.CreateDestinationPath = (bool)x),
                new ParameterInfo("CreateNewPSTOnFileCopy", settings.CreateNewPSTOnFileCopy.GetType(),
                    settings.Default.CreateNewPSTOnFileCopy, settings.CreateNewPSTOnFileCopy, x => settings.CreateNewPSTOnFileCopy = (bool)x),
                new ParameterInfo("CreatePST", settings.CreatePST.GetType(),
                    settings.Default.CreatePST, settings.CreatePST, x => settings.CreatePST = (bool)x),
                new ParameterInfo("DelayWhenStartedWithWindows", settings.DelayWhenStartedWithWindows.GetType(),
                    settings.Default.DelayWhenStartedWithWindows, settings.DelayWhenStartedWithWindows, x =>settings.DelayWhenStartedWithWindows = (int)x),
                new ParameterInfo("DeleteDeletedFolders", settings.DeleteDeletedFolders.GetType(),
                    settings.Default.DeleteDeletedFolders, settings.DeleteDeletedFolders, x => settings.DeleteDeletedFolders = (bool)x),
                new ParameterInfo("DeleteDeletedItems", settings.DeleteDeletedItems.GetType(),
                    settings.Default.DeleteDeletedItems, settings.DeleteDeletedItems, x => settings.DeleteDeletedItems = (bool)x),
                new ParameterInfo("DeleteDeletedPSTFiles", settings.DeleteDeletedPSTFiles.GetType(),
                    settings.Default.DeleteDeletedPSTFiles, settings.DeleteDeletedPSTFiles, x => settings.DeleteDeletedPSTFiles = (bool)x),
                new ParameterInfo("DestinationFolderCheck", settings.DestinationFolderCheck.GetType(),
                    settings.Default.DestinationFolderCheck, settings.DestinationFolderCheck, x => settings.DestinationFolderCheck = (int)x),
                new ParameterInfo("DestinationFolderCheckInterval", settings.DestinationFolderCheckInterval.GetType(),
                    settings.Default.DestinationFolderCheckInterval, settings.DestinationFolderCheckInterval, x => settings.DestinationFolderCheckInterval = (int)x),
                new ParameterInfo("DestinationFolderRequiredSpace", settings.DestinationFolderRequiredSpace.GetType(),
                    settings.Default.DestinationFolderRequiredSpace, settings.DestinationFolderRequiredSpace, x => settings.DestinationFolderRequiredSpace = (int)x),
                new ParameterInfo("DestinationPath", settings.DestinationPath.GetType(),
                    settings.Default.DestinationPath, settings.DestinationPath, x => settings.DestinationPath = (string)x),
                new ParameterInfo("DetailLogPath", settings.DetailLogPath.GetType(),
                    settings.Default.DetailLogPath, settings.DetailLogPath, x => settings.DetailLogPath = (string)x),
                new ParameterInfo("EnableHistoryBackup", settings.EnableHistoryBackup.GetType(),
                    settings.Default.EnableHistoryBackup, settings.EnableHistoryBackup, x => settings.EnableHistoryBackup = (bool)x),
                new ParameterInfo("FailuresLimit", settings.FailuresLimit.GetType(),
                    settings.Default.FailuresLimit, settings.FailuresLimit, x => settings.FailuresLimit = (int)x),
                new ParameterInfo("FileNameFilters", settings.FileNameFilters.GetType(),
                    settings.Default.FileNameFilters, settings.FileNameFilters, x => settings.FileNameFilters = (List<string>)x),
                new ParameterInfo("HideGUI", settings.HideGUI.GetType(),
                    settings.Default.HideGUI, settings.HideGUI, x => settings.HideGUI = (bool)x),
                new ParameterInfo("HistoryScheduling", settings.HistoryScheduling.GetType(),
                    settings.Default.HistoryScheduling, settings.HistoryScheduling, x => settings.HistoryScheduling = (Scheduling)x),
                new ParameterInfo("LimitBackupCount", settings.LimitBackupCount.GetType(),
                    settings.Default.LimitBackupCount, settings.LimitBackupCount, x => settings.LimitBackupCount = (EnabledValue)x),
                new ParameterInfo("LimitBackupSpace", settings.LimitBackupSpace.GetType(),
                    settings.Default.LimitBackupSpace, settings.LimitBackupSpace, x => settings.LimitBackupSpace = (EnabledValue)x),
                new ParameterInfo("MergeDestinationFiles", settings.MergeDestinationFiles.GetType(),
                    settings.Default.MergeDestinationFiles, settings.MergeDestinationFiles, x => settings.MergeDestinationFiles = (bool)x),
                new ParameterInfo("PasswordMode", settings.PasswordMode.GetType(),
                    settings.Default.PasswordMode, settings.PasswordMode, x => settings.PasswordMode = (Enums.PasswordMode)x),
                new ParameterInfo("Scheduling", settings.Scheduling.GetType(),
                    settings.Default.Scheduling, settings.Scheduling, x => settings.Scheduling = (Scheduling)x),
                new ParameterInfo("ServerLogPath", settings.ServerLogPath.GetType(),
                    settings.Default.ServerLogPath, settings.ServerLogPath, x => settings.ServerLogPath = (string)x),
                new ParameterInfo("ServiceHost", settings.ServiceHost.GetType(),
                    settings.Default.ServiceHost, settings.ServiceHost, x => settings.ServiceHost = (string)x),
                new ParameterInfo("ServicePort", settings.ServicePort.GetType(),
                    settings.Default.ServicePort, settings.ServicePort, x => settings.ServicePort = (int)x),
                new ParameterInfo("SkipFolders", settings.SkipFolders.GetType(),
                    settings.Default.SkipFolders, settings.SkipFolders, x => settings.SkipFolders = (List<string>)x),
                new ParameterInfo("SkipNonLocalPSTs", settings.SkipNonLocalPSTs.GetType(),
                    settings.Default.SkipNonLocalPSTs, settings.SkipNonLocalPSTs, x => settings.SkipNonLocalPSTs = (bool)x),
                new ParameterInfo("SourcePath", settings.SourcePath.GetType(),
                    settings.Default.SourcePath, settings.SourcePath, x => settings.SourcePath = (string)x),
                new ParameterInfo("StartWithWindows", settings.StartWithWindows.GetType(),
                    settings.Default.StartWithWindows, settings.StartWithWindows, x => settings.StartWithWindows = (bool)x),
                new ParameterInfo("SyncCustomForms", settings.SyncCustomForms.GetType(),
                    settings.Default.SyncCustomForms, settings.SyncCustomForms, x => settings.SyncCustomForms = (bool)x),
                new ParameterInfo("SyncInLastMonths", settings.SyncInLastMonths.GetType(),
                    settings.Default.SyncInLastMonths, settings.SyncInLastMonths, x => settings.SyncInLastMonths = (int)x),
                new ParameterInfo("SyncInLastMonthsCalendar", settings.SyncInLastMonthsCalendar.GetType(),
                    settings.Default.SyncInLastMonthsCalendar, settings.SyncInLastMonthsCalendar, x => settings.SyncInLastMonthsCalendar = (int)x),
                new ParameterInfo("SyncInLastMonthsJournal", settings.SyncInLastMonthsJournal.GetType(),
                    settings.Default.SyncInLastMonthsJournal, settings.SyncInLastMonthsJournal, x => settings.SyncInLastMonthsJournal = (int)x),
                new ParameterInfo("SyncInLastMonthsMails", settings.SyncInLastMonthsMails.GetType(),
                    settings.Default.SyncInLastMonthsMails, settings.SyncInLastMonthsMails, x => settings.SyncInLastMonthsMails = (int)x),
                new ParameterInfo("SyncInLastMonthsTasks", settings.SyncInLastMonthsTasks.GetType(),
                    settings.Default.SyncInLastMonthsTasks, settings.SyncInLastMonthsTasks, x => settings.SyncInLastMonthsTasks = (int)x),
                new ParameterInfo("SyncPrivateItems", settings.SyncPrivateItems.GetType(),
                    settings.Default.SyncPrivateItems, settings.SyncPrivateItems, x => settings.SyncPrivateItems = (bool)x),
                new ParameterInfo("TruncateLogsTo", settings.TruncateLogsTo.GetType(),
                    settings.Default.TruncateLogsTo, settings.TruncateLogsTo, x => settings.TruncateLogsTo = (int)x),
                new ParameterInfo("TruncateLogsWhenExceed", settings.TruncateLogsWhenExceed.GetType(),
                    settings.Default.TruncateLogsWhenExceed, settings.TruncateLogsWhenExceed, x => settings.TruncateLogsWhenExceed = (int)x),
                new ParameterInfo("UseMonitoringServiceActivation", settings.UseMonitoringServiceActivation.GetType(),
                    settings.Default.UseMonitoringServiceActivation, settings.UseMonitoringServiceActivation, x => settings.UseMonitoringServiceActivation = (bool)x),
                new ParameterInfo("UseShadowCopy", settings.UseShadowCopy.GetType(),
                    settings.Default.UseShadowCopy, settings.UseShadowCopy, x => settings.UseShadowCopy = (bool)x),
            };

            // Replaces whatever profile list was bound before; the profile grid's selection is not
            // changed.
            dgvParamList.DataSource = data;
        }

        private void btnOpenConfig_Click(object sender, EventArgs e)
        {
            // The dialog opens in the default settings folder with Settings.config preselected.
            string defaultPath = GetDefaultSettingsDir();
            ofdBrowseConfig.InitialDirectory = defaultPath;
            ofdBrowseConfig.FileName = "Settings.config";

            // The loop ends only through break on cancel or return on success; the while test is
            // reached only after a rejected file, when configIsValid is false.
            bool configIsValid=false;
            do
            {
                // Cancelling leaves everything as it was, so when this is reached from
                // FormSettingsEditor_Shown the editing controls stay disabled.
                if (ofdBrowseConfig.ShowDialog() != DialogResult.OK)
                    break;

                // This accepts a zero-length file as well as one that FTSettings.ValidSettingsFile
                // approves.
                configIsValid = ValidSettingsFile(ofdBrowseConfig.FileName);
                if (configIsValid)
                {
                    // The path is stored before loading so that btnSave_Click writes back to the
                    // same file.
                    settingsFilePath = ofdBrowseConfig.FileName;
                    LoadSettings(settingsFilePath);
                    // Editing is enabled only after the load call has returned.
                    EnableControls();
                    return;
                }
                
                // After this message the loop shows the dialog again, so the user can keep
                // choosing until they pick a valid file or cancel.
                MessageBox.Show(this, ofdBrowseConfig.FileName + "\n" + Texts.SettingsEditorMainEditor.msgNotaConfigFile + " " + Texts.SettingsEditorMainEditor.msgSelectConfigFile,
                    Texts.SettingsEditorGeneral.Title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
            } while (!configIsValid);
        }

        private void btnSave_Click(object sender, EventArgs e)
        {
            // Saves settings.GetSettings, the same object whose Profiles list Add, Remove and
            // Clone change directly. The success message appears only if Save returns without
            // throwing.
            settings.Save(settingsFilePath, settings.GetSettings);
            MessageBox.Show(Texts.SettingsEditorMainEditor.msgSavedSuccessfully,
                    Texts.SettingsEditorGeneral.Title, MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        private void btnAdd_Click(object sender, EventArgs e)
        {
            FormEnterProfileName dialog = new FormEnterProfileName();
            if(dialog.ShowDialog() == DialogResult.OK)
            {
                var newName = dialog.ProfileName;
                // The typed name is first normalized by Profile.ValidateName, then passed with all
                // current profile names to NameHelper.GetIndexedName. btnRemove_Click later finds
                // profiles by case-insensitive name, so names need to stay distinct.
                newName = Profile.ValidateName(newName);
                newName = NameHelper.GetIndexedName(newName, settings.Profiles.Select(x => x.Name).ToList());
                // newProfile is not used after this line; the grid is rebuilt from
                // settings.Profiles by the next call.
                FTProfile newProfile = new FTProfile(settings.GetSettings, false, newName);

                LoadSettings();

                // A count of 1 means the list has just gone from empty to one profile.
                // btnRemove_Click disabled Remove and Clone when the list emptied, so they are
                // turned back on here.
                if (settings.Profiles.Count == 1)
                {
                    btnRemove.Enabled = btnClone.Enabled = true;
                    // Calling the toggle while global parameters are shown takes its else branch,
                    // which shows the new profile's parameters if the rebuilt grid has a current
                    // row.
                    if (globalParametersShown)
                        btnShowGlobalParams_Click(sender, e);
                }
            }
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // There is no current row when the list is empty or nothing is selected, so there is
            // nothing to remove.
            if (dgvProfileList.CurrentRow == null)
                return;

            if (MessageBox.Show(Texts.SettingsEditorMainEditor.msgRemoveProfile, Texts.SettingsEditorGeneral.Title, MessageBoxButtons.YesNo) == DialogResult.Yes)
            {
                // The profile is found by case-insensitive name in the underlying list instead of
                // by grid row index, because the grid is bound to a separate copy made by ToList.
                // If no name matches, FindIndex returns -1 and RemoveAt throws
                // ArgumentOutOfRangeException.
                int index = settings.GetSettings.Profiles.FindIndex(x => x.Name.Equals(((FTProfile)dgvProfileList.CurrentRow.DataBoundItem).Name, StringComparison.InvariantCultureIgnoreCase));
                settings.GetSettings.Profiles.RemoveAt(index);
                // Rebuilding the grid also resets the profile index, so the parameter grid follows
                // whichever row becomes current.
                LoadSettings();

                // With no profiles left there is nothing to clone, remove or show, so those
                // buttons go off and the view is forced to global parameters.
                if (settings.Profiles.Count == 0)
                {
                    btnRemove.Enabled = btnClone.Enabled = false;
                    if (!globalParametersShown)
                        btnShowGlobalParams_Click(sender, e);
                }
            }
        }

        private void btnClone_Click(object sender, EventArgs e)
        {
            // Same early return as btnRemove_Click when no profile row is current.
            if (dgvProfileList.CurrentRow == null)
                return;

            if (MessageBox.Show(Texts.SettingsEditorMainEditor.msgCloneProfile, Texts.SettingsEditorGeneral.Title, MessageBoxButtons.YesNo) == DialogResult.Yes)
            {
                // The clone's name starts from the source's name and goes through the same
                // ValidateName and GetIndexedName steps as btnAdd_Click.
                var name = ((FTProfile)dgvProfileList.CurrentRow.DataBoundItem).Name;
                name = Profile.ValidateName(name);
                name = NameHelper.GetIndexedName(name, settings.Profiles.Select(x => x.Name).ToList());
                FTProfile newProfile = new FTProfile(settings.GetSettings, false, name);
                // The source is read from the current row before LoadSettings() rebinds the grid,
                // because rebinding can change CurrentRow.
                Profile profileToCopyFrom = ((FTProfile)dgvProfileList.CurrentRow.DataBoundItem).Profile;

                // The clone always starts enabled, whatever the source's Disabled flag is.
                newProfile.Profile.Disabled = false;
                // The Profile members are copied one assignment at a time. A member not assigned
                // in this list keeps whatever value the FTProfile constructor gave it.
                newProfile.Profile.AdminEmail = profileToCopyFrom.AdminEmail;
                newProfile.Profile.BackupType = profileToCopyFrom.BackupType;
                newProfile.Profile.Connections = profileToCopyFrom.Connections;
                newProfile.Profile.CreateDestinationPath = profileToCopyFrom.CreateDestinationPath;
                newProfile.Profile.CreateNewPSTOnFileCopy = profileToCopyFrom.CreateNewPSTOnFileCopy;
                newProfile.Profile.CreatePST = profileToCopyFrom.CreatePST;
                newProfile.Profile.DeleteDeletedFolders = profileToCopyFrom.DeleteDeletedFolders;
                newProfile.Profile.DeleteDeletedItems = profileToCopyFrom.DeleteDeletedItems;
                newProfile.Profile.DeleteDeletedPSTFiles = profileToCopyFrom.DeleteDeletedPSTFiles;
                newProfile.Profile.DestinationFolderCheck = profileToCopyFrom.DestinationFolderCheck;
                newProfile.Profile.DestinationFolderCheckInterval = profileToCopyFrom.DestinationFolderCheckInterval;
                newProfile.Profile.DestinationFolderRequiredSpace = profileToCopyFrom.DestinationFolderRequiredSpace;
                newProfile.Profile.DestinationPath = profileToCopyFrom.DestinationPath;
                newProfile.Profile.EnableHistoryBackup = profileToCopyFrom.EnableHistoryBackup;
                newProfile.Profile.FailuresLimit = profileToCopyFrom.FailuresLimit;
                // FileNameFilters is assigned by reference, not rebuilt.
                newProfile.Profile.FileNameFilters = profileToCopyFrom.FileNameFilters;
                newProfile.Profile.HistoryScheduling = profileToCopyFrom.HistoryScheduling;
                newProfile.Profile.LimitBackupCount = profileToCopyFrom.LimitBackupCount;
                newProfile.Profile.LimitBackupSpace = profileToCopyFrom.LimitBackupSpace;
                newProfile.Profile.PSTToBackup = profileToCopyFrom.PSTToBackup;
                newProfile.Profile.PasswordMode = profileToCopyFrom.PasswordMode;
                newProfile.Profile.Scheduling = profileToCopyFrom.Scheduling;
                newProfile.Profile.ServerLogPath = profileToCopyFrom.ServerLogPath;
                newProfile.Profile.SkipFolders = profileToCopyFrom.SkipFolders;
                newProfile.Profile.SkipNonLocalPSTs = profileToCopyFrom.SkipNonLocalPSTs;
                newProfile.Profile.SourcePath = profileToCopyFrom.SourcePath;
                newProfile.Profile.SyncCustomForms = profileToCopyFrom.SyncCustomForms;
                newProfile.Profile.SyncInLastMonths = profileToCopyFrom.SyncInLastMonths;
                newProfile.Profile.SyncInLastMonthsCalendar = profileToCopyFrom.SyncInLastMonthsCalendar;
                newProfile.Profile.SyncInLastMonthsJournal = profileToCopyFrom.SyncInLastMonthsJournal;
                newProfile.Profile.SyncInLastMonthsMails = profileToCopyFrom.SyncInLastMonthsMails;
                newProfile.Profile.SyncInLastMonthsTasks = profileToCopyFrom.SyncInLastMonthsTasks;
                newProfile.Profile.SyncPrivateItems = profileToCopyFrom.SyncPrivateItems;
                newProfile.Profile.TruncateLogsTo = profileToCopyFrom.TruncateLogsTo;
                newProfile.Profile.TruncateLogsWhenExceed = profileToCopyFrom.TruncateLogsWhenExceed;
                newProfile.Profile.UseShadowCopy = profileToCopyFrom.UseShadowCopy;

                // Rebuilds the profile grid so the clone appears in it.
                LoadSettings();
            }
        }

        private void btnShowGlobalParams_Click(object sender, EventArgs e)
        {
            // In profile view (false), the click switches to global view, updating both captions
            // before filling the grid.
            if (!globalParametersShown)
            {
                globalParametersShown = true;
                lblParametersShown.Text = String.Format(Texts.SettingsEditorMainEditor.lblParametersShown, Texts.SettingsEditorMainEditor.ShownGlobalParameters);
                btnShowGlobalParams.Text = Texts.SettingsEditorMainEditor.btnShowProfileParameters;
                FillGlobalParams();
            }
            else
            {
                // Switching back needs a current profile row. With none, for example in an empty
                // list, the click does nothing and the global view stays.
                if (dgvProfileList.CurrentRow != null)
                {
                    globalParametersShown = false;
                    lblParametersShown.Text = String.Format(Texts.SettingsEditorMainEditor.lblParametersShown, Texts.SettingsEditorMainEditor.ShownSelectedProfile);
                    btnShowGlobalParams.Text = Texts.SettingsEditorMainEditor.btnShowGlobalParameters;
                    FillProfileParams((FTProfile)dgvProfileList.CurrentRow.DataBoundItem);
                }
            }
        }

        private void dgvProfileList_SelectionChanged(object sender, EventArgs e)
        {
            var currentRow = (sender as DataGridView)?.CurrentRow;
            // Acts only when a real row becomes current and its index differs from the last one
            // handled. For example, after LoadSettings() sets the index to -1, row 0 becoming
            // current passes (0 != -1) and fills its parameters. Clicking row 0 again fails (0 ==
            // 0), so the parameter grid and its scroll position are left alone.
            if (currentRow != null && currentRow.Index != -1 && currentRow.Index != currentlySelectedProfileIndex)
            {
                currentlySelectedProfileIndex = currentRow.Index;
                FTProfile ftProfile = (FTProfile)currentRow.DataBoundItem;
                // Selecting a profile always leaves global view, and the captions are reset to
                // match.
                globalParametersShown = false;
                lblParametersShown.Text = String.Format(Texts.SettingsEditorMainEditor.lblParametersShown, Texts.SettingsEditorMainEditor.ShownSelectedProfile);
                btnShowGlobalParams.Text = Texts.SettingsEditorMainEditor.btnShowGlobalParameters;
                FillProfileParams(ftProfile);
            }
        }

        private void dgvParamList_RowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            // Row setup is delegated to DataGridViewHelper. On Mono this event does not fire for
            // bound rows, and the constructor's DataBindingComplete hook calls MonoRowsAdded
            // instead.
            DataGridViewHelper.RowsAdded(sender as DataGridView, e);
        }

        private void dgvParamList_SelectionChanged(object sender, EventArgs e)
        {
            var currentRow = (sender as DataGridView)?.CurrentRow;
            // The index check keeps the description text from being rewritten when
            // SelectionChanged fires again for the same row.
            if (currentRow != null && currentRow.Index != -1 && currentRow.Index != currentlySelectedParameterIndex)
            {
                currentlySelectedParameterIndex = currentRow.Index;
                // Cell 3 is the hidden Description column, so it relies on the designer's column
                // order. Its value must be non-null for ToString.
                var z = currentRow.Cells[3].Value;
                rtbParamDescription.Text = z.ToString();
            }
        }

        private void dgvParamList_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            // The DefaultValue and Value columns are button columns, and their clicks arrive here
            // as CellClick. The helper also gets the shared settings object.
            DataGridViewHelper.CellClick(sender as DataGridView, e, settings);
        }

        private bool ValidSettingsFile(string fileName)
        {
            // The format check by FTSettings comes first; the file-length check below runs only
            // when it fails.
            bool result = FTSettings.ValidSettingsFile(fileName); 
            if (!result)
            {
                try
                {
                    FileInfo fileInfo = new FileInfo(fileName);
                    // A zero-length file is accepted as a settings file. For example, a 0-byte
                    // Settings.config passes, while a non-empty file that fails the format check
                    // returns false.
                    if (fileInfo.Length == 0)
                        return true;
                }
                catch { }
            }

            return result;
        }

        private void FormSettingsEditor_Shown(object sender, EventArgs e)
        {
            // Editing is disabled before anything is loaded, so nothing can be changed until a
            // file has been accepted.
            DisableControls();

            string configFile = GetDefaultSettingsFile();
            // A missing default file and an invalid one get different messages, but both lead to
            // the open dialog.
            if (File.Exists(configFile))
            {
                if (ValidSettingsFile(configFile))
                {
                    LoadSettings(configFile);
                    // Editing is enabled here only on the default-file path; btnOpenConfig_Click
                    // enables it for a picked file.
                    EnableControls();
                }
                else
                {
                    MessageBox.Show(this, configFile + "\n" + Texts.SettingsEditorMainEditor.msgNotaConfigFile + " " + Texts.SettingsEditorMainEditor.msgSelectConfigFile,
                        Texts.SettingsEditorGeneral.Title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                    // Shows the open dialog after the error; cancelling it leaves the form with
                    // only Open config usable.
                    btnOpenConfig_Click(sender, e);
                }
            }
            else
            {
                MessageBox.Show(this, Texts.SettingsEditorMainEditor.msgConfigFileNotFound + " " + Texts.SettingsEditorMainEditor.msgSelectConfigFile,
                        Texts.SettingsEditorGeneral.Title, MessageBoxButtons.OK, MessageBoxIcon.Stop);
                // Same fallback as above when the default file does not exist.
                btnOpenConfig_Click(sender, e);
            }
        }
    }
}
