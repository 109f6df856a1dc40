/*
 * Static helpers that drive a settings-editor grid in which column 3 of each row holds a
 * ParameterInfo and column 1 shows and edits its value. RowsAdded fills column 3 from the parent's
 * DataList when it is empty, then replaces the column-1 cell with a type chosen from the
 * parameter's underlying type. CellClick opens dropdowns, list dialogs or in-place editing.
 * CellValueChanged writes the edited value back into the ParameterInfo, recomputes IsDefault and
 * restyles the cell so non-default values stand out. The grid is cast to
 * AdvancedDataGridView.TreeGridView to read its boldFont, so any other grid type fails with an
 * InvalidCastException when that font is needed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using System.Drawing;

namespace JaldaRel.Configurator
{
    public static class DataGridViewHelper
    {
        /// <summary>
        /// Runs once per batch of added rows and walks each new row from e.RowIndex through
        /// e.RowCount.
        /// </summary>
        public static void RowsAdded(FormSettingsEditor parent, DataGridView dataGridView, 
            DataGridViewRowsAddedEventArgs e)
        {
            for (int i = 0; i < e.RowCount; i++)
            {
                DataGridViewCell dgvc = dataGridView[3, e.RowIndex + i];
                // An empty column-3 cell is filled from parent.DataList at the same index, so
                // DataList positions must match grid rows; for example, two rows added at index 4
                // read DataList[4] and DataList[5].
                var parameterInfo = dgvc.Value == null ? parent.DataList[e.RowIndex + i] : (ParameterInfo)dgvc.Value;
                dgvc.Value = parameterInfo;
                // The order of the checks decides the cell type: bool, then any enum (BaseType is
                // Enum), then list parameters, then EnabledValue, and text for everything else.
                if (parameterInfo.GetUnderlyingType == typeof(bool))
                {
                    dataGridView[1, e.RowIndex + i] = new DataGridViewCheckBoxCell() { Value = parameterInfo.Value };
                    DataGridViewCheckBoxCell cell = (DataGridViewCheckBoxCell)dataGridView[1, e.RowIndex + i];
                    cell.FlatStyle = FlatStyle.Popup;

                    if (parameterInfo.IsDefault)
                    {
                        cell.Style.ForeColor = Color.DimGray;
                    }
                }
                else if (parameterInfo.GetUnderlyingType.BaseType == typeof(Enum))
                {
                    // The combo items come from the runtime type of Value, so Value must be
                    // non-null here.
                    dataGridView[1, e.RowIndex + i] = new DataGridViewComboBoxCell()
                    {
                        DataSource = Enum.GetValues(parameterInfo.Value.GetType()),
                        Value = parameterInfo.Value,
                        ValueType = parameterInfo.Value.GetType()
                    };
                    ((DataGridViewComboBoxCell)dataGridView[1, e.RowIndex + i]).FlatStyle = FlatStyle.Popup;
                }
                else if (parameterInfo.ListType)
                {
                    // UseColumnTextForButtonValue makes the button show the column's Text rather
                    // than Value.
                    dataGridView[1, e.RowIndex + i] = new DataGridViewButtonCell()
                    {
                        Value = parameterInfo.Value,
                        ValueType = parameterInfo.Value.GetType(),
                        UseColumnTextForButtonValue = true
                    };
                    DataGridViewButtonCell cell = (DataGridViewButtonCell)dataGridView[1, e.RowIndex + i];
                    cell.FlatStyle = FlatStyle.Standard;
                    // List cells are always drawn in DimGray, whether or not the list is at its
                    // default.
                    cell.Style = dataGridView[1, e.RowIndex + i].Style;
                    cell.Style.ForeColor = Color.DimGray;
                }
                else if (parameterInfo.GetUnderlyingType == typeof(EnabledValue))
                {
                    // Only the numeric part goes into the cell; the Enabled flag is handed to the
                    // parent, and EnabledCellValueChanged later reads it back through
                    // parent.IsValueEnabled.
                    parent.SetIsValueEnabled(((EnabledValue)parameterInfo.Value).Enabled);
                    dataGridView[1, e.RowIndex + i] = new DataGridViewTextBoxCell()
                    {
                        Value = ((EnabledValue)parameterInfo.Value).Value
                    };
                }
                else
                {
                    dataGridView[1, e.RowIndex + i] = new DataGridViewTextBoxCell() { Value = parameterInfo.Value };
                }
                // Only non-default values get boldFont; default cells keep the font they inherit.
                if (!parameterInfo.IsDefault)
                {
                    dataGridView[1, e.RowIndex + i].Style.Font = ((AdvancedDataGridView.TreeGridView)dataGridView).boldFont;
                }
            }
        }
        
        /// <summary>
        /// Dispatches a click by the kind of cell hit; a header row (index -1) or a null grid is
        /// ignored.
        /// </summary>
        public static void CellClick(FormSettingsEditor parent, DataGridView dataGridView, int rowIndex, int columnIndex, FTSettings settings)
        {
            if (rowIndex == - 1 || dataGridView == null)
            {
                return;
            }

            DataGridViewCell cell = dataGridView[columnIndex, rowIndex];

            if (cell is DataGridViewComboBoxCell)
            {
                // Starting the edit and opening the dropdown together lets a single click show the
                // enum list.
                dataGridView.BeginEdit(true);
                ((ComboBox)dataGridView.EditingControl).DroppedDown = true;
                return;
            }
            // Button cells always return here whatever the column, so they never reach the
            // BeginEdit path below.
            if (cell is DataGridViewButtonCell)
            {
                if (columnIndex == 1)
                {
                    ParameterInfo pi = (ParameterInfo)dataGridView[3, rowIndex].Value;
                    if (pi.ListType)
                    {
                        if (pi.GetUnderlyingType == typeof(string))
                        {
                            // The dialog gets a new list built from the strings, so pi.Value is
                            // only replaced when the dialog returns OK.
                            var fte = new FormListTypeEditor<StringValue>(
                                pi.Name,
                                new List<StringValue>(((List<string>)pi.Value).Select(x => new StringValue(x)))
                                );
                            if (fte.ShowDialog() == DialogResult.OK)
                            {
                                // Null and empty entries are dropped, so ["a", "", "b"] becomes
                                // ["a", "b"]; IsDefault is then true only for an empty list.
                                pi.Value = fte.Value.Select(x => x.Value).Where(x => !String.IsNullOrEmpty(x)).ToList();
                                parent.IsEdited = true;
                                pi.IsDefault = ((List<string>)pi.Value).Count == 0;
                                SetCellFont(pi, dataGridView, cell);
                            }
                        }
                        else if (pi.GetUnderlyingType == typeof(time))
                        {
                            // Each time item goes through new time(x) into a new list, which the
                            // dialog edits in place of pi.Value.
                            var fte = new FormListTypeEditor<time>(
                                pi.Name,
                                new List<time>(((List<time>)pi.Value).Select(x => new time(x)))
                                );
                            if (fte.ShowDialog() == DialogResult.OK)
                            {
                                // Unlike the string case, the dialog's list is stored as returned,
                                // with no filtering.
                                pi.Value = fte.Value;
                                parent.IsEdited = true;
                                pi.IsDefault = ((List<time>)pi.Value).Count == 0;
                                SetCellFont(pi, dataGridView, cell);
                            }
                        }
                    }
                }
                return;
            }
            // For other value cells, FTConnection and Scheduling parameters are not put into edit
            // mode; the rest switch to cell selection so the edit applies to this single cell.
            if (columnIndex == 1)
            {
                ParameterInfo pi = (ParameterInfo)dataGridView[3, rowIndex].Value;
                if (pi.GetUnderlyingType != typeof(FTConnection) && 
                    pi.GetUnderlyingType != typeof(Scheduling))
                {
                    dataGridView.SelectionMode = DataGridViewSelectionMode.CellSelect;
                    dataGridView.BeginEdit(true);
                }
            }
        }

        /// <summary>
        /// Check boxes show default versus non-default by fore colour (DimGray or Black), while
        /// other cells show it through their font.
        /// </summary>
        internal static void SetCellStyle(ParameterInfo parameterInfo, DataGridView dataGridView, DataGridViewCell cell)
        {
            if (cell is DataGridViewCheckBoxCell)
            {
                DataGridViewCheckBoxCell dgvCheckBoxCell = (DataGridViewCheckBoxCell)cell;

                dgvCheckBoxCell.FlatStyle = FlatStyle.Popup;
                if (parameterInfo.IsDefault)
                {
                    dgvCheckBoxCell.Style.ForeColor = Color.DimGray;
                }
                else
                {
                    dgvCheckBoxCell.Style.ForeColor = Color.Black;
                }
            }
            else
            {
                SetCellFont(parameterInfo, dataGridView, cell);
            }
        }

        /// <summary>
        /// Restores the grid's default font for default values and applies the TreeGridView's
        /// boldFont otherwise.
        /// </summary>
        internal static void SetCellFont(ParameterInfo parameterInfo, DataGridView dataGridView, DataGridViewCell cell)
        {
            if (parameterInfo.IsDefault)
            {
                cell.Style.Font = dataGridView.DefaultCellStyle.Font;
            }
            else
            {
                cell.Style.Font = ((AdvancedDataGridView.TreeGridView)dataGridView).boldFont;
            }
        }

        /// <summary>
        /// Builds a new EnabledValue from the cell text and the parent's current enabled flag, then
        /// replaces the parameter's value with it.
        /// </summary>
        internal static void EnabledCellValueChanged(FormSettingsEditor parent, ParameterInfo parameterInfo, DataGridViewCell cell)
        {
            EnabledValue ev = new EnabledValue();

            // Non-numeric text and an empty cell give 0, as they do for a plain int parameter.
            int value;
            int.TryParse(Convert.ToString(cell.Value), out value);
            ev.Value = value;
            ev.Enabled = parent.IsValueEnabled();
            parameterInfo.Value = ev;

            // Default-ness is decided by EnabledValue.Equals against DefaultValue, so both the
            // number and the flag take part.
            if (ev.Equals(parameterInfo.DefaultValue))
            {
                parameterInfo.IsDefault = true;
            }
            else
            {
                parameterInfo.IsDefault = false;
            }
        }
    
        internal static void CellLeave(FormSettingsEditor parent, DataGridView dataGridView, DataGridViewCellEventArgs e, FTSettings settings)
        {
        }

        /// <summary>
        /// Handles edits in column 1 only and marks the parent as edited before working out whether
        /// the value is actually at its default.
        /// </summary>
        internal static void CellValueChanged(FormSettingsEditor parent, DataGridView dataGridView, DataGridViewCellEventArgs e, FTSettings settings)
        {
            if (e.RowIndex == -1 || dataGridView == null)
            {
                return;
            }

            if (e.ColumnIndex == 1)
            {
                parent.IsEdited = true;
                ParameterInfo parameterInfo = (ParameterInfo)dataGridView[3, e.RowIndex].Value;
                DataGridViewCell cell = dataGridView[e.ColumnIndex, e.RowIndex];

                // Text cells split three ways: EnabledValue, plain string, and any other type
                // except FTConnection and Scheduling, which are left untouched.
                if (cell is DataGridViewTextBoxCell)
                {
                    if (parameterInfo.GetUnderlyingType == typeof(EnabledValue))
                    {
                        EnabledCellValueChanged(parent, parameterInfo, cell);
                    }
                    else if (parameterInfo.GetUnderlyingType != typeof(FTConnection) && 
                        parameterInfo.GetUnderlyingType != typeof(Scheduling))
                    {
                        if (parameterInfo.GetUnderlyingType == typeof(string))
                        {
                            // A cleared string cell is turned into "" so the ToString calls below
                            // cannot hit null.
                            if (cell.Value == null)
                            {
                                cell.Value = "";
                            }

                            parameterInfo.Value = cell.Value;

                            if (parameterInfo.DefaultValue != null)
                            {
                                // Default-ness is compared as text; for example, with a default of
                                // "abc", typing "abc" sets IsDefault true. When there is no
                                // default, only an empty string counts as default.
                                parameterInfo.IsDefault = parameterInfo.Value.ToString() == parameterInfo.DefaultValue.ToString();
                            }
                            else
                            {
                                parameterInfo.IsDefault = parameterInfo.Value.ToString() == "";
                            }
                        }
                        else
                        {
                            // The raw cell value is stored, and then the cell is rewritten with
                            // its ToString form.
                            parameterInfo.Value = cell.Value;

                            if (parameterInfo.Value == null)
                            {
                                cell.Value = "";
                                // Both operands are object, so this is a reference comparison that
                                // is true only when DefaultValue is also null.
                                parameterInfo.IsDefault = parameterInfo.Value == parameterInfo.DefaultValue;
                            }
                            else
                            {
                                cell.Value = parameterInfo.Value.ToString();
                                if (parameterInfo.DefaultValue != null)
                                {
                                    parameterInfo.IsDefault = parameterInfo.Value.ToString() == parameterInfo.DefaultValue.ToString();
                                }
                                else
                                {
                                    parameterInfo.IsDefault = parameterInfo.Value.ToString() == "";
                                }
                            }
                        }
                    }
                }
                else if (cell is DataGridViewComboBoxCell)
                {
                    // Combo values are compared to the default through ToString, which for enums
                    // compares member names.
                    parameterInfo.Value = cell.Value;
                    parameterInfo.IsDefault = parameterInfo.Value.ToString() == parameterInfo.DefaultValue.ToString();
                }
                else if (cell is DataGridViewCheckBoxCell)
                {
                    parameterInfo.Value = cell.Value;
                    // Both values are unboxed as bool, so Value and DefaultValue must both hold
                    // bools here.
                    parameterInfo.IsDefault = (bool)parameterInfo.Value == (bool)parameterInfo.DefaultValue;
                }
                // Restyling comes last so the cell's look follows the IsDefault value just
                // computed.
                SetCellStyle(parameterInfo, dataGridView, cell);
            }
        }
    }
}
