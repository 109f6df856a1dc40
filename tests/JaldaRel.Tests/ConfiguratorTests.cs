/*
 * Tests for the settings editor. Each test writes a settings file with two profiles, "Work" with a
 * destination path and "Home" disabled, then loads it into a form that is never shown by invoking
 * the form's private LoadSettings. The form's click handlers are called directly, and the test
 * checks the grids, the form's private settings object or a fresh reload of the saved file. Any
 * modal dialog a handler opens is answered by a timer set up by OnDialog. That timer must be
 * started before the handler that opens the dialog, because the handler blocks until the dialog
 * closes.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using JaldaRel.Settings;
using JaldaRel.SettingsEditor;
using ParameterInfo = JaldaRel.SettingsEditor.ParameterInfo;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>
    /// The settings editor's form, unshown, driven through its own handlers; the dialogs it opens
    /// are answered as a user would.
    /// </summary>
    public class ConfiguratorTests
    {
        private static string SettingsFile()
        {
            // Every call gets its own new temp folder, so tests never share or overwrite a
            // settings file.
            string folder = Path.Combine(Path.GetTempPath(), "configurator-" + Guid.NewGuid());
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, "Settings.config");
            var settings = new FTSettings("SafePSTBackupTests", false);
            settings.Reload(path);
            // Work is created first and Home second, which is the row order the first test expects
            // in the profile grid.
            new FTProfile(settings.GetSettings, false, "Work").DestinationPath = "/backup/work";
            new FTProfile(settings.GetSettings, false, "Home").Disabled = true;
            settings.Save(path, settings.GetSettings);
            return path;
        }

        private static FormSettingsEditor Open(string path, FormSettingsEditor form = null)
        {
            // Passing an existing form loads a second file into it, which lets the first test
            // check that the new file's rows replace the old ones.
            form = form ?? new FormSettingsEditor();
            // LoadSettings is private and is looked up by its single string parameter. If it is
            // renamed, GetMethod returns null and Invoke throws a NullReferenceException.
            typeof(FormSettingsEditor).GetMethod("LoadSettings", BindingFlags.NonPublic | BindingFlags.Instance, null, new[] { typeof(string) }, null)
                .Invoke(form, new object[] { path });
            return form;
        }

        private static void Handler(Form form, string name)
        {
            // The sender is passed as null and the arguments as EventArgs.Empty, so any handler
            // that reads its sender sees null.
            form.GetType().GetMethod(name, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new object[] { null, EventArgs.Empty });
        }

        private static FTSettings Settings(FormSettingsEditor form)
        {
            // This is the form's in-memory model, which already holds unsaved edits before
            // btnSave_Click writes them to the file.
            return (FTSettings)typeof(FormSettingsEditor).GetField("settings", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        private static DataGridView Grid(Form form, string name)
        {
            // The Controls indexer only searches the form's direct children, so a grid placed
            // inside a panel would come back as null.
            return (DataGridView)form.Controls[name];
        }

        private static ParameterInfo Parameter(DataGridView grid, string name)
        {
            // Each row is bound to a ParameterInfo. Single throws when the name is missing or
            // appears twice, so either mistake makes the test fail. Setting Value on the returned
            // object edits the bound item, not the cell.
            return grid.Rows.Cast<DataGridViewRow>().Select(x => (ParameterInfo)x.DataBoundItem).Single(x => x.Name == name);
        }

        /// <summary>
        /// Once the next modal dialog is open, act answers it.
        /// </summary>
        private static void OnDialog(Action<Form> act)
        {
            // This is a Windows Forms timer, so its Tick runs on the UI thread, and it also runs
            // inside a modal dialog's message loop. That is how act gets to run while ShowDialog
            // is still blocking the handler.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // The last open modal form is taken as the newest dialog. Until one opens, the
                // tick returns and tries again 50 ms later.
                Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(x => x.Modal);
                if (dialog == null)
                    return;
                // The timer is stopped before act runs, so a further dialog that act itself opens
                // is not answered by the same callback.
                timer.Stop();
                act(dialog);
            };
            timer.Start();
        }

        private static void Press(Form dialog, string button)
        {
            // Ampersands are stripped so that a mnemonic caption such as "&Yes" matches "Yes".
            // First throws if no button has that caption.
            dialog.Controls.OfType<Button>().First(x => x.Text.Replace("&", "") == button).PerformClick();
        }

        private static FTSettings Reload(string path)
        {
            // A fresh settings object reads the file exactly as it was saved, independent of the
            // form's in-memory copy.
            var settings = new FTSettings("SafePSTBackupTests", false);
            settings.Reload(path);
            return settings;
        }

        [Fact]
        public void ALoadedFileListsItsProfilesAndTheirParametersWithEditingCells()
        {
            FormSettingsEditor form = Open(SettingsFile());
            DataGridView profiles = Grid(form, "dgvProfileList");
            DataGridView parameters = Grid(form, "dgvParamList");

            Assert.Equal(new[] { "Work", "Home" }, profiles.Rows.Cast<DataGridViewRow>().Select(x => ((FTProfile)x.DataBoundItem).Name));
            // Work's profile parameters give 39 rows. After the switch to global parameters the
            // count below is 49.
            Assert.Equal(39, parameters.RowCount);
            Assert.Equal("/backup/work", Parameter(parameters, "DestinationPath").Value);
            // Every row must have non-empty text in its fourth column.
            Assert.All(parameters.Rows.Cast<DataGridViewRow>(), x => Assert.False(string.IsNullOrEmpty(x.Cells[3].Value as string)));
            // The cells of the value column suit the parameter's type.
            Assert.IsType<DataGridViewCheckBoxCell>(parameters[2, parameters.Rows.Cast<DataGridViewRow>().First(x => x.Cells[0].Value.Equals("CreatePST")).Index]);
            // These assertions fix the grid order: row 1 must hold a choice cell and row 2 a
            // button cell.
            Assert.IsType<DataGridViewComboBoxCell>(parameters[2, 1]);
            Assert.IsType<DataGridViewButtonCell>(parameters[2, 2]);
            Assert.Equal(4, parameters.Rows[0].Cells.Count);

            Handler(form, "btnShowGlobalParams_Click");
            Assert.Equal(49, parameters.RowCount);
            Assert.Equal("ActivationCode", Parameter(parameters, "ActivationCode").Name);

            // Another file opened in its place shows the parameters of its own first profile.
            string other = SettingsFile();
            // The second file's first profile, Work, gets a different destination path, so the
            // value seen after the reload shows which file is loaded.
            FTSettings settings = Reload(other);
            settings.Profiles.First().DestinationPath = "/backup/other";
            settings.Save(other, settings.GetSettings);
            Open(other, form);
            // The parameters variable still points to the same grid control, so the reload rebinds
            // its rows rather than replacing the grid.
            Assert.Equal("/backup/other", Parameter(parameters, "DestinationPath").Value);
        }

        [Fact]
        public void ParametersEditedThroughTheGridAreSavedAndLoadBack()
        {
            string path = SettingsFile();
            FormSettingsEditor form = Open(path);
            DataGridView parameters = Grid(form, "dgvParamList");

            // Text cells hand over text; the check box and the choice hand over their values.
            Parameter(parameters, "DestinationFolderCheck").Value = "7";
            // The check box cell takes a bool, while DestinationFolderCheck above takes the text
            // "7".
            Parameter(parameters, "CreatePST").Value = false;
            Parameter(parameters, "BackupType").Value = "Backup";
            // Making the value cell of LimitBackupCount current lets the CellClick call below find
            // its row. This parameter is edited in a nested editor that has Enabled and Value
            // rows.
            parameters.CurrentCell = parameters[2, parameters.Rows.Cast<DataGridViewRow>().First(x => x.Cells[0].Value.Equals("LimitBackupCount")).Index];
            // The answer is queued first because CellClick opens the nested editor modally and
            // does not return until it is closed.
            OnDialog(editor =>
            {
                DataGridView grid = Grid(editor, "dgvParamList");
                Parameter(grid, "Enabled").Value = true;
                Parameter(grid, "Value").Value = "5";
                Press(editor, "OK");
            });
            DataGridViewHelper.CellClick(parameters, new DataGridViewCellEventArgs(2, parameters.CurrentCell.RowIndex), Settings(form));

            Handler(form, "btnShowGlobalParams_Click");
            // ServicePort only appears in the grid after the switch to global parameters.
            Parameter(parameters, "ServicePort").Value = "8080";
            // Saving shows a message box, which is answered with OK.
            OnDialog(message => Press(message, "OK"));
            Handler(form, "btnSave_Click");

            FTSettings loaded = Reload(path);
            FTProfile work = loaded.Profiles.First();
            // The text "7" entered in the grid reads back as the integer 7.
            Assert.Equal(7, work.DestinationFolderCheck);
            Assert.False(work.CreatePST);
            Assert.Equal(BackupType.Backup, work.BackupType);
            Assert.Equal(new EnabledValue { Enabled = true, Value = 5 }, work.LimitBackupCount);
            Assert.Equal(8080, loaded.ServicePort);
            // Home's Disabled flag was never touched in the grid, so it must survive the save
            // unchanged.
            Assert.True(loaded.Profiles.Last().Disabled);
        }

        [Fact]
        public void ProfilesAreAddedClonedAndRemoved()
        {
            string path = SettingsFile();
            FormSettingsEditor form = Open(path);
            DataGridView profiles = Grid(form, "dgvProfileList");

            OnDialog(dialog =>
            {
                dialog.Controls["tbProfileName"].Text = "Laptop";
                Press(dialog, "OK");
            });
            Handler(form, "btnAdd_Click");
            // Cloning asks a yes/no question. The clone of Work is named "Work (1)", and this
            // assertion shows it is added at the end of the list.
            OnDialog(message => Press(message, "Yes"));
            Handler(form, "btnClone_Click");
            // Row 0, Work, is selected so that Remove deletes it.
            profiles.CurrentCell = profiles[0, 0];
            OnDialog(message => Press(message, "Yes"));
            Handler(form, "btnRemove_Click");
            // The parameters shown are now those of the profile selected in Work's place.
            Parameter(Grid(form, "dgvParamList"), "DestinationPath").Value = "/backup/home";

            // With Work removed, the order is Home first, then Laptop, which was added, then the
            // clone, which was appended last.
            Assert.Equal(new[] { "Home", "Laptop", "Work (1)" }, Settings(form).Profiles.Select(x => x.Name));
            Assert.Equal(3, profiles.RowCount);
            OnDialog(message => Press(message, "OK"));
            Handler(form, "btnSave_Click");

            FTSettings loaded = Reload(path);
            Assert.Equal(new[] { "Home", "Laptop", "Work (1)" }, loaded.Profiles.Select(x => x.Name));
            Assert.Equal("/backup/home", loaded.Profiles[0].DestinationPath);
            // The clone keeps Work's destination path and enabled state, not Home's disabled flag.
            Assert.Equal("/backup/work", loaded.Profiles.Last().DestinationPath);
            Assert.False(loaded.Profiles.Last().Disabled);
        }
    }
}
