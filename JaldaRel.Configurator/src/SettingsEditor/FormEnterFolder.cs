using JaldaRel.Helpers;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace JaldaRel.SettingsEditor
{
  public class FormEnterFolder : Form
  {
    private IContainer components = (IContainer) null;
    private Button btnOkay;
    private Button btnCancel;
    private ComboBox cbValue;
    private Label lblPromptFolderEntry;

    public FormEnterFolder()
    {
      InitializeComponent();
      FillTexts();
    }

    public string Value { get; set; }

    private void FillTexts()
    {
      Text = Texts.SettingsEditorGeneral.Title;
      btnCancel.Text = Texts.SettingsEditorGeneral.btnCancel;
      btnOkay.Text = Texts.SettingsEditorGeneral.btnOkay;
      lblPromptFolderEntry.Text = Texts.SettingsEditorListTypeEditor.lblPromptFolderEntry;
    }

    private void btnOkay_Click(object sender, EventArgs e)
    {
      if (string.IsNullOrEmpty(cbValue.Text))
        return;
      Value = cbValue.Text;
      DialogResult = DialogResult.OK;
    }

    public void EnableDisableConfirm()
    {
      if (!string.IsNullOrEmpty(cbValue.Text))
      {
        if (btnOkay.Enabled)
          return;
        btnOkay.Enabled = true;
      }
      else
      {
        if (!btnOkay.Enabled)
          return;
        btnOkay.Enabled = false;
      }
    }

    private void cbValue_TextUpdate(object sender, EventArgs e)
    {
      EnableDisableConfirm();
    }

    private void cbValue_SelectedIndexChanged(object sender, EventArgs e)
    {
      EnableDisableConfirm();
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && components != null)
        components.Dispose();
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
        this.btnOkay = new System.Windows.Forms.Button();
        this.btnCancel = new System.Windows.Forms.Button();
        this.cbValue = new System.Windows.Forms.ComboBox();
        this.lblPromptFolderEntry = new System.Windows.Forms.Label();
        this.SuspendLayout();
        // btnOkay
        this.btnOkay.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
        this.btnOkay.DialogResult = System.Windows.Forms.DialogResult.OK;
        this.btnOkay.Enabled = false;
        this.btnOkay.Location = new System.Drawing.Point(38, 75);
        this.btnOkay.Name = "btnOkay";
        this.btnOkay.Size = new System.Drawing.Size(75, 23);
        this.btnOkay.TabIndex = 1;
        this.btnOkay.Text = "OK";
        this.btnOkay.UseVisualStyleBackColor = true;
        this.btnOkay.Click += new System.EventHandler(this.btnOkay_Click);
        // btnCancel
        this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
        this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.btnCancel.Location = new System.Drawing.Point(161, 75);
        this.btnCancel.Name = "btnCancel";
        this.btnCancel.Size = new System.Drawing.Size(75, 23);
        this.btnCancel.TabIndex = 2;
        this.btnCancel.Text = "Cancel";
        this.btnCancel.UseVisualStyleBackColor = true;
        // cbValue
        this.cbValue.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
        | System.Windows.Forms.AnchorStyles.Right)));
        this.cbValue.FormattingEnabled = true;
        this.cbValue.Items.AddRange(new object[] {
            "{olFolderCalendar}",
            "{olFolderContacts}",
            "{olFolderDrafts}",
            "{olFolderInbox}",
            "{olFolderJournal}",
            "{olFolderNotes}",
            "{olFolderOutbox}",
            "{olFolderSentMail}",
            "{olFolderTasks}",
            "{olFolderDeletedItems}",
            "{olFolderJunk}"});
        this.cbValue.Location = new System.Drawing.Point(27, 35);
        this.cbValue.Name = "cbValue";
        this.cbValue.Size = new System.Drawing.Size(220, 21);
        this.cbValue.TabIndex = 3;
        this.cbValue.SelectedIndexChanged += new System.EventHandler(this.cbValue_SelectedIndexChanged);
        this.cbValue.TextUpdate += new System.EventHandler(this.cbValue_TextUpdate);
        // lblPromptFolderEntry
        this.lblPromptFolderEntry.AutoSize = true;
        this.lblPromptFolderEntry.Location = new System.Drawing.Point(12, 9);
        this.lblPromptFolderEntry.Name = "lblPromptFolderEntry";
        this.lblPromptFolderEntry.Size = new System.Drawing.Size(143, 13);
        this.lblPromptFolderEntry.TabIndex = 4;
        this.lblPromptFolderEntry.Text = "Please enter Skipped Folder:";
        // FormEnterFolder
        this.AcceptButton = this.btnOkay;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.CancelButton = this.btnCancel;
        this.ClientSize = new System.Drawing.Size(267, 110);
        this.Controls.Add(this.lblPromptFolderEntry);
        this.Controls.Add(this.cbValue);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnOkay);
        this.MinimumSize = new System.Drawing.Size(283, 149);
        this.Name = "FormEnterFolder";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        this.Text = "Safe PST Backup - Settings Editor";
        this.ResumeLayout(false);
        this.PerformLayout();
    }
  }
}
