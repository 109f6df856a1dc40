/*
 * Swaps the cells of a settings grid for editors that match each parameter's type, and handles
 * clicks on those cells. RowsAdded picks a check box, combo box, text box or button cell for the
 * default (column 1) and value (column 2) of each row, based on the ParameterInfo bound to that
 * row. CellClick opens a combo box's list. For a button in column 2 it opens a type-specific
 * dialog and writes the result to the ParameterInfo only on OK. For a button in column 1 it asks
 * before restoring the default. Both paths rely on columns 1 and 2 being the default and value
 * columns.
 */
using static JaldaRel.Helpers.Texts;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;

namespace JaldaRel.SettingsEditor
{
    public static class DataGridViewHelper
    {
        /// <summary>
        /// e.RowIndex and e.RowCount describe one contiguous block of new rows, so RowIndex 3 with
        /// RowCount 2 handles rows 3 and 4.
        /// </summary>
        public static void RowsAdded(DataGridView dataGridView, DataGridViewRowsAddedEventArgs e)
        {
            for (int i = 0; i < e.RowCount; i++)
            {
                // Every row must be bound to a ParameterInfo, or this cast throws.
                var pi = (ParameterInfo)dataGridView.Rows[e.RowIndex + i].DataBoundItem;
                // The existing cells are read first so their values carry over into the
                // replacement cells.
                var valueCell = dataGridView[2, e.RowIndex + i];
                var defaultCell = dataGridView[1, e.RowIndex + i];
                // The order of tests matters: bool and enum are tested before string and int, and
                // a list of strings or ints fails the !pi.ListType test and falls through to a
                // button.
                if (pi.GetUnderlyingType == typeof(bool))
                {
                    dataGridView[2, e.RowIndex + i] = new DataGridViewCheckBoxCell() { Value = valueCell.Value };
                    dataGridView[1, e.RowIndex + i] = new DataGridViewCheckBoxCell() { Value = defaultCell.Value };
                }
                else if (pi.GetUnderlyingType.BaseType == typeof(Enum))
                {
                    // Only the value column gets a drop-down listing every member of the value's
                    // enum type, while the default is shown as plain text.
                    dataGridView[2, e.RowIndex + i] = new DataGridViewComboBoxCell() { DataSource = Enum.GetValues(valueCell.Value.GetType()), Value = valueCell.Value };
                    dataGridView[1, e.RowIndex + i] = new DataGridViewTextBoxCell() { Value = defaultCell.Value };
                }
                else if (((pi.GetUnderlyingType == typeof(string)) || (pi.GetUnderlyingType == typeof(int))) && !pi.ListType)
                {
                    dataGridView[2, e.RowIndex + i] = new DataGridViewTextBoxCell() { Value = valueCell.Value };
                    dataGridView[1, e.RowIndex + i] = new DataGridViewTextBoxCell() { Value = defaultCell.Value };
                }
                else
                {
                    // Any type not handled above, including lists and complex types, gets a
                    // button; CellClick opens the matching editor. valueCell.Value.GetType() requires
                    // a non-null value here, as does the enum branch.
                    dataGridView[2, e.RowIndex + i] = new DataGridViewButtonCell() { Value = valueCell.Value, ValueType = valueCell.Value.GetType(), UseColumnTextForButtonValue = true };
                    dataGridView[1, e.RowIndex + i] = new DataGridViewButtonCell() { Value = defaultCell.Value, ValueType = defaultCell.Value.GetType(), UseColumnTextForButtonValue = true };
                }
            }
        }

        /// <summary>
        /// Mono's DataGridView raises no RowsAdded for the rows data binding makes, and its cell
        /// indexer inserts the new cell before the old one instead of replacing it. So under Mono
        /// RowsAdded is run for all rows once they are bound, and the cells it swapped out are
        /// taken out of the rows afterwards.
        /// </summary>
        public static void MonoRowsAdded(DataGridView dataGridView)
        {
            // This list is taken before RowsAdded runs, so it holds the cells that existed before
            // the swap and must now be removed.
            var swapped = dataGridView.Rows.Cast<DataGridViewRow>().SelectMany(x => new[] { x.Cells[1], x.Cells[2] }).ToList();
            // Start index 0 and RowCount cover every bound row in one call.
            RowsAdded(dataGridView, new DataGridViewRowsAddedEventArgs(0, dataGridView.RowCount));
            swapped.ForEach(x => x.OwningRow.Cells.Remove(x));
        }

        /// <summary>
        /// Header clicks, which have RowIndex -1, and a null grid are ignored.
        /// </summary>
        public static void CellClick(DataGridView dataGridView,
              DataGridViewCellEventArgs e,
              FTSettings settings)
        {
            if ((e.RowIndex != -1) && (dataGridView != null))
            {
                DataGridViewCell dgvCell = dataGridView[e.ColumnIndex, e.RowIndex];
                if (dgvCell is DataGridViewComboBoxCell)
                {
                    // BeginEdit creates the EditingControl that the following casts rely on, so it
                    // must run before them.
                    dataGridView.BeginEdit(true);
                    // Mono's combo box cell leaves its list at the first item, not at the cell's value.
                    if (Type.GetType("Mono.Runtime") != null) ((ComboBox)dataGridView.EditingControl).SelectedItem = dgvCell.Value;
                    ((ComboBox)dataGridView.EditingControl).DroppedDown = true;
                    return;
                }
                if (dgvCell is DataGridViewButtonCell)
                {
                    // The parameter is read from CurrentRow rather than from e.RowIndex.
                    var pi = (ParameterInfo)dataGridView.CurrentRow.DataBoundItem;
                    if (e.ColumnIndex == 2)
                    {
                        if (pi.GetUnderlyingType == typeof(FTConnection))
                        {
                            var con = (FTConnection)pi.Value;
                            // The editor gets a new FTConnection whose list is built from
                            // DeepClone of each entry, not pi.Value itself. pi.Value is replaced
                            // only when the dialog returns OK.
                            var connectionClone = new FTConnection(settings.GetSettings, con.ConnectionList.Select(x => x.DeepClone()).ToList(), false, con.Type);

                            var form = new FormComplexTypeEditor<FTConnection>(settings, connectionClone, (FTConnection)pi.DefaultValue);

                            if (form.ShowDialog() == DialogResult.OK)
                            {
                                pi.Value = form.Value;
                            }
                        }
                        else if (pi.GetUnderlyingType == typeof(Scheduling))
                        {
                            // The editor works on a Scheduling built from the current value by
                            // constructor, and the result is assigned only on OK.
                            var form = new FormComplexTypeEditor<Scheduling>(settings, new SafePSTMonitor.Common.SpbClient.Data.Scheduling((Scheduling)pi.Value), (Scheduling)pi.DefaultValue);

                            if (form.ShowDialog() == DialogResult.OK)
                            {
                                pi.Value = form.Value;
                            }
                        }
                        else if (pi.GetUnderlyingType == typeof(EnabledValue))
                        {
                            // EnabledValue follows the same pattern: a new instance from the
                            // current value, assigned back only on OK.
                            var form = new FormComplexTypeEditor<EnabledValue>(settings, new SafePSTMonitor.Common.SpbClient.Data.EnabledValue((EnabledValue)pi.Value), (EnabledValue)pi.DefaultValue);

                            if (form.ShowDialog() == DialogResult.OK)
                            {
                                pi.Value = form.Value;
                            }
                        }
                        else if (pi.ListType)
                        {
                            if (pi.GetUnderlyingType == typeof(string))
                            {
                                // Strings are wrapped in StringValue for the list editor. On OK
                                // they are unwrapped and empty entries dropped, so ["a", "", "b"]
                                // is saved as ["a", "b"].
                                var form = new FormListTypeEditor<StringValue>(pi.Name, new List<StringValue>(((List<string>)pi.Value).Select(x => new StringValue(x))));

                                if (form.ShowDialog() == DialogResult.OK)
                                {
                                    pi.Value = form.Value.Select(x => x.Value).Where(x => !string.IsNullOrEmpty(x)).ToList();
                                }
                            }
                            else if (pi.GetUnderlyingType == typeof(time))
                            {
                                // The editor receives a new list of new time objects made from
                                // each entry, not pi.Value's own list.
                                var form = new FormListTypeEditor<time>(pi.Name, new List<time>(((List<time>)pi.Value).Select(x => new time(x))));

                                if (form.ShowDialog() == DialogResult.OK)
                                {
                                    pi.Value = form.Value;
                                }
                            }

                        }
                    }
                    else if (e.ColumnIndex == 1)
                    {
                        // A button in the default column asks for confirmation. Yes copies
                        // DefaultValue into Value, and No leaves it unchanged.
                        if (MessageBox.Show(SettingsEditorGeneral.msgSetDefaultValue, SettingsEditorGeneral.Title,MessageBoxButtons.YesNo ) == DialogResult.Yes)
                        {
                            pi.Value = pi.DefaultValue;
                        }
                    }
                }
            }
        }
    }
}
