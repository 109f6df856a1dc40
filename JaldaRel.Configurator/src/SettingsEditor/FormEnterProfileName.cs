/*
 * Asks for a profile name in a small modal dialog. The OK button stays disabled until the box
 * holds a non-whitespace character. Clicking it copies the text into ProfileName and, through its
 * DialogResult, closes the dialog with OK.
 */
using JaldaRel.Helpers;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace JaldaRel.SettingsEditor
{
  public class FormEnterProfileName : Form
  {
    private IContainer components = (IContainer) null;
    private Button btnOkay;
    private Button btnCancel;
    private TextBox tbProfileName;
    private Label lblPromptProfileName;

    public FormEnterProfileName()
    {
      InitializeComponent();
      FillTexts();
    }

    public string ProfileName { get; set; }

    private void FillTexts()
    {
      Text = Texts.SettingsEditorGeneral.Title;
      btnCancel.Text = Texts.SettingsEditorGeneral.btnCancel;
      btnOkay.Text = Texts.SettingsEditorGeneral.btnOkay;
    }

    private void btnOkay_Click(object sender, EventArgs e)
    {
      // The text is kept as typed, including leading or trailing spaces; on Cancel ProfileName is
      // left unset.
      ProfileName = tbProfileName.Text;
    }

    private void tbProfileName_TextChanged(object sender, EventArgs e)
    {
      btnOkay.Enabled = !string.IsNullOrWhiteSpace(tbProfileName.Text);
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
        this.tbProfileName = new System.Windows.Forms.TextBox();
        this.lblPromptProfileName = new System.Windows.Forms.Label();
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
        // tbProfileName
        this.tbProfileName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
        | System.Windows.Forms.AnchorStyles.Right)));
        this.tbProfileName.Location = new System.Drawing.Point(27, 35);
        this.tbProfileName.Name = "tbProfileName";
        this.tbProfileName.Size = new System.Drawing.Size(220, 20);
        this.tbProfileName.TabIndex = 0;
        this.tbProfileName.TextChanged += new System.EventHandler(this.tbProfileName_TextChanged);
        // lblPromptProfileName
        this.lblPromptProfileName.AutoSize = true;
        this.lblPromptProfileName.Location = new System.Drawing.Point(12, 9);
        this.lblPromptProfileName.Name = "lblPromptProfileName";
        this.lblPromptProfileName.Size = new System.Drawing.Size(143, 13);
        this.lblPromptProfileName.TabIndex = 4;
        this.lblPromptProfileName.Text = "Please enter the profile name:";
        // FormEnterProfileName
        this.AcceptButton = this.btnOkay;
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.CancelButton = this.btnCancel;
        this.ClientSize = new System.Drawing.Size(267, 110);
        this.Controls.Add(this.lblPromptProfileName);
        this.Controls.Add(this.tbProfileName);
        this.Controls.Add(this.btnCancel);
        this.Controls.Add(this.btnOkay);
        this.MinimumSize = new System.Drawing.Size(283, 149);
        this.Name = "FormEnterProfileName";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
        this.Text = "Safe PST Backup - Settings Editor";
        this.ResumeLayout(false);
        this.PerformLayout();
    }
  }
}
