using JaldaRel.Helpers;
using JaldaRel.Settings;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace JaldaRel.SettingsEditor
{
    public class FormComplexTypeEditor<T> : Form
    {
        private readonly FTSettings settings;
        private readonly T complexObject;
        private readonly T defaultComplexObject;
        private IContainer components;
        private Label lblParameterList;
        private DataGridView dgvParamList;
        private BindingSource parameterInfoBindingSource;
        private Button btnCancel;
        private Button btnOkay;
        private RichTextBox rtbDescription;
        private DataGridViewButtonColumn dataGridViewButtonColumn1;
        private DataGridViewButtonColumn dataGridViewButtonColumn2;
        private DataGridViewButtonColumn dataGridViewButtonColumn3;
        private DataGridViewButtonColumn dataGridViewButtonColumn4;
        private DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private DataGridViewButtonColumn defaultValueDataGridViewTextBoxColumn;
        private DataGridViewButtonColumn valueDataGridViewTextBoxColumn;
        private DataGridViewButtonColumn descriptionDataGridViewTextBoxColumn;
        private int currentlySelectedParameterIndex = -1;

        public FormComplexTypeEditor(FTSettings settings, T complexObject, T defaultComplexObject)
        {
            InitializeComponent();
            // Mono's DataGridView raises no RowsAdded for rows made by data binding (see MonoRowsAdded).
            if (Type.GetType("Mono.Runtime") != null) dgvParamList.DataBindingComplete += (s, e) => DataGridViewHelper.MonoRowsAdded(dgvParamList);
            this.settings = settings;
            this.complexObject = complexObject;
            this.defaultComplexObject = defaultComplexObject;
            this.FillTexts();
            this.FillParams();
        }

        public T Value { get; set; }

        private void FillTexts()
        {
            Text = Texts.SettingsEditorGeneral.Title;
            btnCancel.Text = Texts.SettingsEditorGeneral.btnCancel;
            btnOkay.Text = Texts.SettingsEditorGeneral.btnOkay;
            dgvParamList.Columns[0].HeaderText = Texts.SettingsEditorColumnNames.clmParameterName;
            dgvParamList.Columns[1].HeaderText = Texts.SettingsEditorColumnNames.clmDefaultValue;
            dgvParamList.Columns[2].HeaderText = Texts.SettingsEditorColumnNames.clmValue;
            lblParameterList.Text = Texts.SettingsEditorComplexTypeEditor.lblParameterList;
            (dgvParamList.Columns[2] as DataGridViewButtonColumn).Text = Texts.SettingsEditorComplexTypeEditor.clmValueText;
        }

        private void FillParams()
        {
            List<ParameterInfo> parameterInfoList = null;
            T type = this.complexObject;
            if (type.GetType() == typeof(FTConnection))
            {
                parameterInfoList = this.FillConnectionParams(this.complexObject as FTConnection, this.defaultComplexObject as FTConnection);
            }
            else
            {
                type = this.complexObject;
                if (type.GetType() == typeof(Scheduling))
                {
                    parameterInfoList = this.FillSchedulingParams(this.complexObject as Scheduling, this.defaultComplexObject as Scheduling);
                }
                else
                {
                    type = this.complexObject;
                    if (type.GetType() == typeof(EnabledValue))
                    {
                        parameterInfoList = this.FillEnabledValueParams(this.complexObject as EnabledValue, this.defaultComplexObject as EnabledValue);
                    }
                }
            }
            if (parameterInfoList == null)
                return;
            this.dgvParamList.DataSource = parameterInfoList.Select(x => x).ToList();
        }

        private List<ParameterInfo> FillConnectionParams(FTConnection parameters, FTConnection defaultParams)
        {
            ConnectionType connectionType = parameters.Type;
            List<ParameterInfo> connectionParams = new List<ParameterInfo>()
            {
        new ParameterInfo("BackupSizeThreshold", parameters.BackupSizeThreshold.GetType(), (object) defaultParams.BackupSizeThreshold, (object) parameters.BackupSizeThreshold, (Action<object>) (x => parameters.BackupSizeThreshold = (int) x)),
        new ParameterInfo("EstTimeMaxValueBelowThreshold", parameters.EstTimeMaxValueBelowThreshold.GetType(), (object) defaultParams.EstTimeMaxValueBelowThreshold, (object) parameters.EstTimeMaxValueBelowThreshold, (Action<object>) (x => parameters.EstTimeMaxValueBelowThreshold = (int) x)),
        new ParameterInfo("EstTimeMaxValueOverThreshold", parameters.EstTimeMaxValueOverThreshold.GetType(), (object) defaultParams.EstTimeMaxValueOverThreshold, (object) parameters.EstTimeMaxValueOverThreshold, (Action<object>) (x => parameters.EstTimeMaxValueOverThreshold = (int) x))
            };
            if (connectionType == ConnectionType.Network)
                connectionParams.Add(new ParameterInfo("IPRange", parameters.IPRange.GetType(), (object)defaultParams.IPRange, (object) parameters.IPRange, (Action<object>) (x => parameters.IPRange = (List<string>) x)));
            connectionParams.Add(new ParameterInfo("PingMaxValue", parameters.PingMaxValue.GetType(), (object) defaultParams.PingMaxValue, (object) parameters.PingMaxValue, (Action<object>) (x => parameters.PingMaxValue = (int) x)));
            connectionParams.Add(new ParameterInfo("RetryInterval", parameters.RetryInterval.GetType(), (object) defaultParams.RetryInterval, (object) parameters.RetryInterval, (Action<object>) (x => parameters.RetryInterval = (int) x)));
            connectionParams.Add(new ParameterInfo("RetryTimes", parameters.RetryTimes.GetType(), (object) defaultParams.RetryTimes, (object) parameters.RetryTimes, (Action<object>) (x => parameters.RetryTimes = (int) x)));
            connectionParams.Add(new ParameterInfo("RunConnectionTest", parameters.RunConnectionTest.GetType(), (object) defaultParams.RunConnectionTest, (object) parameters.RunConnectionTest, (Action<object>) (x => parameters.RunConnectionTest = (bool) x)));
            connectionParams.Add(new ParameterInfo("SkipBackup", parameters.SkipBackup.GetType(), (object) defaultParams.SkipBackup, (object) parameters.SkipBackup, (Action<object>) (x => parameters.SkipBackup = (SkipBackup) x)));
            connectionParams.Add(new ParameterInfo("UsagePercentMaxValue", parameters.UsagePercentMaxValue.GetType(), (object) defaultParams.UsagePercentMaxValue, (object) parameters.UsagePercentMaxValue, (Action<object>) (x => parameters.UsagePercentMaxValue = (int) x)));
            return connectionParams;
        }

        private List<ParameterInfo> FillSchedulingParams(Scheduling parameters, Scheduling defaultParams)
        {
            return new List<ParameterInfo>()
            {
        new ParameterInfo("Days", ((object)parameters).GetType().GetProperty("Days").PropertyType, (object) defaultParams.Days, (object) parameters.Days, (Action<object>) (x => parameters.Days = (string) x)),
        new ParameterInfo("Every", ((object)parameters).GetType().GetProperty("Every").PropertyType, (object) defaultParams.Every, (object) parameters.Every, (Action<object>) (x => parameters.Every = (int?) x)),
        new ParameterInfo("MonthDay", ((object)parameters).GetType().GetProperty("MonthDay").PropertyType, (object) defaultParams.MonthDay, (object) parameters.MonthDay, (Action<object>) (x => parameters.MonthDay = (int?) x)),
        new ParameterInfo("Times", ((object)parameters).GetType().GetProperty("Times").PropertyType, (object) defaultParams.Times, (object) parameters.Times, (Action<object>) (x => parameters.Times = (List<time>) x)),
        new ParameterInfo("Type", parameters.Type.GetType(), (object) defaultParams.Type, (object) parameters.Type, (Action<object>) (x => parameters.Type = (ScheduleType) x))
            };
        }

        private List<ParameterInfo> FillEnabledValueParams(EnabledValue parameters, EnabledValue defaultParams)
        {
            return new List<ParameterInfo>()
            {
        new ParameterInfo("Enabled", parameters.Enabled.GetType(), (object) defaultParams.Enabled, (object) parameters.Enabled, (Action<object>) (x => parameters.Enabled = (bool) x)),
        new ParameterInfo("Value", parameters.Value.GetType(), (object) defaultParams.Value, (object) parameters.Value, (Action<object>) (x => parameters.Value = (int) x))
            };
        }

        private void dgvParamList_RowsAdded(object sender, DataGridViewRowsAddedEventArgs e)
        {
            DataGridViewHelper.RowsAdded(sender as DataGridView, e);
        }

        private void dgvParamList_SelectionChanged(object sender, EventArgs e)
        {
            DataGridView dataGridView = sender as DataGridView;
            DataGridViewRow row = dataGridView != null ? dataGridView.CurrentRow : null;
            if (row == null || row.Index == -1 || row.Index == this.currentlySelectedParameterIndex)
                return;
            this.currentlySelectedParameterIndex = row.Index;
            if (row.Cells[3].Value == null)
                return;
            this.rtbDescription.Text = row.Cells[3].Value.ToString();
        }

        private void dgvParamList_CellClick(object sender, DataGridViewCellEventArgs e)
        {
            DataGridViewHelper.CellClick(sender as DataGridView, e, this.settings);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btnOkay_Click(object sender, EventArgs e)
        {
            this.Value = this.complexObject;
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.components = new Container();
            this.lblParameterList = new Label();
            this.dgvParamList = new DataGridView();
            this.parameterInfoBindingSource = new BindingSource(this.components);
            this.nameDataGridViewTextBoxColumn = new DataGridViewTextBoxColumn();
            this.defaultValueDataGridViewTextBoxColumn = new DataGridViewButtonColumn();
            this.valueDataGridViewTextBoxColumn = new DataGridViewButtonColumn();
            this.descriptionDataGridViewTextBoxColumn = new DataGridViewButtonColumn();
            this.btnCancel = new Button();
            this.btnOkay = new Button();
            this.rtbDescription = new RichTextBox();
            this.dataGridViewButtonColumn1 = new DataGridViewButtonColumn();
            this.dataGridViewButtonColumn2 = new DataGridViewButtonColumn();
            this.dataGridViewButtonColumn3 = new DataGridViewButtonColumn();
            this.dataGridViewButtonColumn4 = new DataGridViewButtonColumn();
            ((ISupportInitialize)this.dgvParamList).BeginInit();
            ((ISupportInitialize)this.parameterInfoBindingSource).BeginInit();
            this.SuspendLayout();
            this.lblParameterList.AutoSize = true;
            this.lblParameterList.Location = new Point(12, 30);
            this.lblParameterList.Name = "lblParameterList";
            this.lblParameterList.Size = new Size(73, 13);
            this.lblParameterList.TabIndex = 0;
            this.lblParameterList.Text = "Parameter list:";
            this.dgvParamList.AllowUserToAddRows = false;
            this.dgvParamList.AllowUserToDeleteRows = false;
            this.dgvParamList.AllowUserToResizeColumns = false;
            this.dgvParamList.AllowUserToResizeRows = false;
            this.dgvParamList.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.dgvParamList.AutoGenerateColumns = false;
            this.dgvParamList.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvParamList.BackgroundColor = SystemColors.Window;
            this.dgvParamList.CellBorderStyle = DataGridViewCellBorderStyle.SingleVertical;
            this.dgvParamList.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            this.dgvParamList.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            DataGridViewCellStyle dataGridViewCellStyle1 = new DataGridViewCellStyle();
            dataGridViewCellStyle1.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle1.BackColor = SystemColors.Control;
            dataGridViewCellStyle1.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            dataGridViewCellStyle1.ForeColor = SystemColors.WindowText;
            dataGridViewCellStyle1.Padding = new Padding(0, 3, 2, 3);
            dataGridViewCellStyle1.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = DataGridViewTriState.True;
            this.dgvParamList.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvParamList.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvParamList.Columns.AddRange(this.nameDataGridViewTextBoxColumn, this.defaultValueDataGridViewTextBoxColumn, this.valueDataGridViewTextBoxColumn, this.descriptionDataGridViewTextBoxColumn);
            this.dgvParamList.DataSource = this.parameterInfoBindingSource;
            DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
            dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = SystemColors.Window;
            dataGridViewCellStyle2.Font = new Font("Microsoft Sans Serif", 8.25f, FontStyle.Regular, GraphicsUnit.Point, (byte)0);
            dataGridViewCellStyle2.ForeColor = SystemColors.ControlText;
            dataGridViewCellStyle2.Padding = new Padding(2, 0, 0, 0);
            dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = DataGridViewTriState.False;
            this.dgvParamList.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgvParamList.Location = new Point(12, 46);
            this.dgvParamList.Name = "dgvParamList";
            this.dgvParamList.RowHeadersVisible = false;
            this.dgvParamList.ScrollBars = ScrollBars.Vertical;
            this.dgvParamList.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            this.dgvParamList.ShowCellErrors = false;
            this.dgvParamList.ShowEditingIcon = false;
            this.dgvParamList.ShowRowErrors = false;
            this.dgvParamList.Size = new Size(586, 229);
            this.dgvParamList.TabIndex = 1;
            this.dgvParamList.CellClick += new DataGridViewCellEventHandler(this.dgvParamList_CellClick);
            this.dgvParamList.RowsAdded += new DataGridViewRowsAddedEventHandler(this.dgvParamList_RowsAdded);
            this.dgvParamList.SelectionChanged += new EventHandler(this.dgvParamList_SelectionChanged);
            this.btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnCancel.CausesValidation = false;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(814, 286);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.btnOkay.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnOkay.Location = new Point(722, 286);
            this.btnOkay.Name = "btnOkay";
            this.btnOkay.Size = new Size(75, 23);
            this.btnOkay.TabIndex = 3;
            this.btnOkay.Text = "Okay";
            this.btnOkay.UseVisualStyleBackColor = true;
            this.btnOkay.Click += new EventHandler(this.btnOkay_Click);
            this.rtbDescription.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Right;
            this.rtbDescription.BackColor = SystemColors.Control;
            this.rtbDescription.Location = new Point(604, 46);
            this.rtbDescription.Name = "rtbDescription";
            this.rtbDescription.Size = new Size(285, 229);
            this.rtbDescription.TabIndex = 4;
            this.rtbDescription.Text = "Description";
            this.dataGridViewButtonColumn1.DataPropertyName = "DefaultValue";
            this.dataGridViewButtonColumn1.HeaderText = "DefaultValue";
            this.dataGridViewButtonColumn1.Name = "dataGridViewButtonColumn1";
            this.dataGridViewButtonColumn1.ReadOnly = true;
            this.dataGridViewButtonColumn1.Resizable = DataGridViewTriState.True;
            this.dataGridViewButtonColumn1.SortMode = DataGridViewColumnSortMode.Automatic;
            this.dataGridViewButtonColumn1.Text = "Set to default...";
            this.dataGridViewButtonColumn1.Width = 195;
            this.dataGridViewButtonColumn2.DataPropertyName = "Value";
            this.dataGridViewButtonColumn2.HeaderText = "Value";
            this.dataGridViewButtonColumn2.Name = "dataGridViewButtonColumn2";
            this.dataGridViewButtonColumn2.Resizable = DataGridViewTriState.True;
            this.dataGridViewButtonColumn2.SortMode = DataGridViewColumnSortMode.Automatic;
            this.dataGridViewButtonColumn2.Text = "Configure...";
            this.dataGridViewButtonColumn2.Width = 194;
            this.dataGridViewButtonColumn3.DataPropertyName = "DefaultValue";
            this.dataGridViewButtonColumn3.HeaderText = "DefaultValue";
            this.dataGridViewButtonColumn3.Name = "dataGridViewButtonColumn3";
            this.dataGridViewButtonColumn3.ReadOnly = true;
            this.dataGridViewButtonColumn3.Resizable = DataGridViewTriState.True;
            this.dataGridViewButtonColumn3.SortMode = DataGridViewColumnSortMode.Automatic;
            this.dataGridViewButtonColumn3.Text = "Set to default...";
            this.dataGridViewButtonColumn3.Width = 195;
            this.dataGridViewButtonColumn4.DataPropertyName = "Value";
            this.dataGridViewButtonColumn4.HeaderText = "Value";
            this.dataGridViewButtonColumn4.Name = "dataGridViewButtonColumn4";
            this.dataGridViewButtonColumn4.Resizable = DataGridViewTriState.True;
            this.dataGridViewButtonColumn4.SortMode = DataGridViewColumnSortMode.Automatic;
            this.dataGridViewButtonColumn4.Text = "Configure...";
            this.dataGridViewButtonColumn4.Width = 194;
            this.parameterInfoBindingSource.DataSource = typeof(ParameterInfo);
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Name";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            this.nameDataGridViewTextBoxColumn.ReadOnly = true;
            this.defaultValueDataGridViewTextBoxColumn.DataPropertyName = "DefaultValue";
            this.defaultValueDataGridViewTextBoxColumn.HeaderText = "DefaultValue";
            this.defaultValueDataGridViewTextBoxColumn.Name = "defaultValueDataGridViewTextBoxColumn";
            this.defaultValueDataGridViewTextBoxColumn.ReadOnly = true;
            this.defaultValueDataGridViewTextBoxColumn.Resizable = DataGridViewTriState.True;
            this.defaultValueDataGridViewTextBoxColumn.SortMode = DataGridViewColumnSortMode.Automatic;
            this.defaultValueDataGridViewTextBoxColumn.Text = "Set to default...";
            this.valueDataGridViewTextBoxColumn.DataPropertyName = "Value";
            this.valueDataGridViewTextBoxColumn.HeaderText = "Value";
            this.valueDataGridViewTextBoxColumn.Name = "valueDataGridViewTextBoxColumn";
            this.valueDataGridViewTextBoxColumn.Resizable = DataGridViewTriState.True;
            this.valueDataGridViewTextBoxColumn.SortMode = DataGridViewColumnSortMode.Automatic;
            this.valueDataGridViewTextBoxColumn.Text = "Configure...";
            this.descriptionDataGridViewTextBoxColumn.DataPropertyName = "Description";
            this.descriptionDataGridViewTextBoxColumn.HeaderText = "Description";
            this.descriptionDataGridViewTextBoxColumn.Name = "descriptionDataGridViewTextBoxColumn";
            this.descriptionDataGridViewTextBoxColumn.ReadOnly = true;
            this.descriptionDataGridViewTextBoxColumn.Resizable = DataGridViewTriState.True;
            this.descriptionDataGridViewTextBoxColumn.SortMode = DataGridViewColumnSortMode.Automatic;
            this.descriptionDataGridViewTextBoxColumn.Text = "Configure...";
            this.descriptionDataGridViewTextBoxColumn.Visible = false;
            this.AcceptButton = this.btnOkay;
            this.AutoScaleDimensions = new SizeF(6f, 13f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(901, 321);
            this.Controls.Add((Control)this.rtbDescription);
            this.Controls.Add((Control)this.btnOkay);
            this.Controls.Add((Control)this.btnCancel);
            this.Controls.Add((Control)this.dgvParamList);
            this.Controls.Add((Control)this.lblParameterList);
            this.MinimumSize = new Size(917, 360);
            this.Name = "FormComplexTypeEditor";
            this.Text = "Safe PST Backup - Settings Editor";
            ((ISupportInitialize)this.dgvParamList).EndInit();
            ((ISupportInitialize)this.parameterInfoBindingSource).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
