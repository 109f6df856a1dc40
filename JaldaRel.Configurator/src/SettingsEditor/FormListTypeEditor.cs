/*
 * Lets the user edit a list of T entries in a grid bound to a BindingList that wraps the caller's
 * list, so adding and removing rows changes that list directly. OK commits any open cell edit,
 * copies the entries into Value and closes with DialogResult.OK; Cancel only closes, leaving Value
 * null.
 */
using JaldaRel.Helpers;
using SafePSTMonitor.Common.SpbClient.Data;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace JaldaRel.SettingsEditor
{
    /// <summary>
    /// Edits the entries of a list parameter in a grid, one row per entry, with a column per
    /// property of the entry type. The list passed in is edited in place; Value is set on OK.
    /// </summary>
    public class FormListTypeEditor<T> : Form where T : new()
    {
        private readonly string paramName;
        /// <summary>
        /// Wraps the constructor's list without copying it, so each Add and RemoveAt here also
        /// changes that list.
        /// </summary>
        private readonly BindingList<T> items;
        private IContainer components;
        private Label lblParameterList;
        private DataGridView dgvItems;
        private Button btnAdd;
        private Button btnRemove;
        private Button btnCancel;
        private Button btnOkay;

        public FormListTypeEditor(string paramName, List<T> value)
        {
            InitializeComponent();
            this.paramName = paramName;
            this.items = new BindingList<T>(value);
            this.FillTexts();
            this.dgvItems.DataSource = this.items;
        }

        public List<T> Value { get; set; }

        private void FillTexts()
        {
            Text = Texts.SettingsEditorGeneral.Title;
            btnCancel.Text = Texts.SettingsEditorGeneral.btnCancel;
            btnOkay.Text = Texts.SettingsEditorGeneral.btnOkay;
            btnAdd.Text = Texts.SettingsEditorMainEditor.btnAdd;
            btnRemove.Text = Texts.SettingsEditorMainEditor.btnRemove;
            lblParameterList.Text = this.paramName + ":";
        }

        /// <summary>
        /// A skipped folder is entered or picked from Outlook's default folders; any other entry
        /// is added empty and its Value cell opened for typing.
        /// </summary>
        private void btnAdd_Click(object sender, EventArgs e)
        {
            if (this.paramName == "SkipFolders")
            {
                var form = new FormEnterFolder();
                if (form.ShowDialog() == DialogResult.OK)
                    this.items.Add((T)(object)new StringValue(form.Value));
                return;
            }
            this.items.Add(new T());
            // The new entry is the last row, e.g. with 3 items it is row index 2; T needs a
            // property named Value so the grid has a column of that name.
            this.dgvItems.CurrentCell = this.dgvItems.Rows[this.items.Count - 1].Cells["Value"];
            this.dgvItems.BeginEdit(true);
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            // The row index equals the list index because the grid is bound straight to items and
            // AllowUserToAddRows is off.
            if (this.dgvItems.CurrentRow != null)
                this.items.RemoveAt(this.dgvItems.CurrentRow.Index);
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btnOkay_Click(object sender, EventArgs e)
        {
            // A cell still being typed in is committed before the list is taken.
            this.dgvItems.EndEdit();
            this.Value = this.items.ToList();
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
            this.dgvItems = new DataGridView();
            this.btnAdd = new Button();
            this.btnRemove = new Button();
            this.btnCancel = new Button();
            this.btnOkay = new Button();
            ((ISupportInitialize)this.dgvItems).BeginInit();
            this.SuspendLayout();
            this.lblParameterList.AutoSize = true;
            this.lblParameterList.Location = new Point(12, 9);
            this.lblParameterList.Name = "lblParameterList";
            this.lblParameterList.Size = new Size(73, 13);
            this.lblParameterList.TabIndex = 0;
            this.lblParameterList.Text = "Parameter:";
            this.dgvItems.AllowUserToAddRows = false;
            this.dgvItems.AllowUserToDeleteRows = false;
            this.dgvItems.AllowUserToResizeRows = false;
            this.dgvItems.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            this.dgvItems.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvItems.BackgroundColor = SystemColors.Window;
            this.dgvItems.Location = new Point(12, 28);
            this.dgvItems.MultiSelect = false;
            this.dgvItems.Name = "dgvItems";
            this.dgvItems.RowHeadersVisible = false;
            this.dgvItems.Size = new Size(295, 228);
            this.dgvItems.TabIndex = 1;
            this.btnAdd.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.btnAdd.Location = new Point(313, 28);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new Size(75, 23);
            this.btnAdd.TabIndex = 2;
            this.btnAdd.Text = "Add...";
            this.btnAdd.UseVisualStyleBackColor = true;
            this.btnAdd.Click += new EventHandler(this.btnAdd_Click);
            this.btnRemove.Anchor = AnchorStyles.Top | AnchorStyles.Right;
            this.btnRemove.Location = new Point(313, 57);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new Size(75, 23);
            this.btnRemove.TabIndex = 3;
            this.btnRemove.Text = "Remove";
            this.btnRemove.UseVisualStyleBackColor = true;
            this.btnRemove.Click += new EventHandler(this.btnRemove_Click);
            this.btnCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnCancel.CausesValidation = false;
            this.btnCancel.DialogResult = DialogResult.Cancel;
            this.btnCancel.Location = new Point(313, 265);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new Size(75, 23);
            this.btnCancel.TabIndex = 5;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new EventHandler(this.btnCancel_Click);
            this.btnOkay.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.btnOkay.Location = new Point(232, 265);
            this.btnOkay.Name = "btnOkay";
            this.btnOkay.Size = new Size(75, 23);
            this.btnOkay.TabIndex = 4;
            this.btnOkay.Text = "Okay";
            this.btnOkay.UseVisualStyleBackColor = true;
            this.btnOkay.Click += new EventHandler(this.btnOkay_Click);
            this.AutoScaleDimensions = new SizeF(6f, 13f);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new Size(400, 300);
            this.Controls.Add((Control)this.btnOkay);
            this.Controls.Add((Control)this.btnCancel);
            this.Controls.Add((Control)this.btnRemove);
            this.Controls.Add((Control)this.btnAdd);
            this.Controls.Add((Control)this.dgvItems);
            this.Controls.Add((Control)this.lblParameterList);
            this.MinimumSize = new Size(416, 339);
            this.Name = "FormListTypeEditor";
            this.StartPosition = FormStartPosition.CenterParent;
            this.Text = "Safe PST Backup - Settings Editor";
            ((ISupportInitialize)this.dgvItems).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
