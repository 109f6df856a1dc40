namespace JaldaRel.SettingsEditor
{
    partial class FormSettingsEditor
    {
        /// <summary>
        ///  Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        ///  Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        ///  Required method for Designer support - do not modify
        ///  the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle1 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle2 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle3 = new System.Windows.Forms.DataGridViewCellStyle();
            System.Windows.Forms.DataGridViewCellStyle dataGridViewCellStyle4 = new System.Windows.Forms.DataGridViewCellStyle();
            this.dgvParamList = new System.Windows.Forms.DataGridView();
            this.nameDataGridViewTextBoxColumn1 = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.defaultValueDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.valueDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewButtonColumn();
            this.Description = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.parameterInfoBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.rtbParamDescription = new System.Windows.Forms.RichTextBox();
            this.lblParametersShown = new System.Windows.Forms.Label();
            this.lblProfileList = new System.Windows.Forms.Label();
            this.btnAdd = new System.Windows.Forms.Button();
            this.btnRemove = new System.Windows.Forms.Button();
            this.btnClone = new System.Windows.Forms.Button();
            this.btnSave = new System.Windows.Forms.Button();
            this.dgvProfileList = new System.Windows.Forms.DataGridView();
            this.nameDataGridViewTextBoxColumn = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.clmProfileDisabled = new System.Windows.Forms.DataGridViewCheckBoxColumn();
            this.fTProfileBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.btnOpenConfig = new System.Windows.Forms.Button();
            this.ofdBrowseConfig = new System.Windows.Forms.OpenFileDialog();
            this.btnShowGlobalParams = new System.Windows.Forms.Button();
            this.skipFoldersBindingSource = new System.Windows.Forms.BindingSource(this.components);
            this.lblLoadedConfig = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.dgvParamList)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.parameterInfoBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvProfileList)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.fTProfileBindingSource)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.skipFoldersBindingSource)).BeginInit();
            this.SuspendLayout();
            // 
            // dgvParamList
            // 
            this.dgvParamList.AllowUserToAddRows = false;
            this.dgvParamList.AllowUserToDeleteRows = false;
            this.dgvParamList.AllowUserToResizeRows = false;
            this.dgvParamList.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvParamList.AutoGenerateColumns = false;
            this.dgvParamList.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
            this.dgvParamList.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dgvParamList.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical;
            this.dgvParamList.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            this.dgvParamList.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft;
            dataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle1.Padding = new System.Windows.Forms.Padding(0, 3, 2, 3);
            dataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvParamList.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle1;
            this.dgvParamList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvParamList.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn1,
            this.defaultValueDataGridViewTextBoxColumn,
            this.valueDataGridViewTextBoxColumn,
            this.Description});
            this.dgvParamList.DataSource = this.parameterInfoBindingSource;
            dataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle2.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle2.Padding = new System.Windows.Forms.Padding(2, 0, 0, 0);
            dataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvParamList.DefaultCellStyle = dataGridViewCellStyle2;
            this.dgvParamList.Location = new System.Drawing.Point(12, 293);
            this.dgvParamList.Name = "dgvParamList";
            this.dgvParamList.RowHeadersVisible = false;
            this.dgvParamList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
            this.dgvParamList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvParamList.ShowCellErrors = false;
            this.dgvParamList.ShowEditingIcon = false;
            this.dgvParamList.ShowRowErrors = false;
            this.dgvParamList.Size = new System.Drawing.Size(575, 337);
            this.dgvParamList.TabIndex = 0;
            this.dgvParamList.CellClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.dgvParamList_CellClick);
            this.dgvParamList.RowsAdded += new System.Windows.Forms.DataGridViewRowsAddedEventHandler(this.dgvParamList_RowsAdded);
            this.dgvParamList.SelectionChanged += new System.EventHandler(this.dgvParamList_SelectionChanged);
            // 
            // nameDataGridViewTextBoxColumn1
            // 
            this.nameDataGridViewTextBoxColumn1.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn1.HeaderText = "Parameter Name";
            this.nameDataGridViewTextBoxColumn1.Name = "nameDataGridViewTextBoxColumn1";
            this.nameDataGridViewTextBoxColumn1.ReadOnly = true;
            // 
            // defaultValueDataGridViewTextBoxColumn
            // 
            this.defaultValueDataGridViewTextBoxColumn.DataPropertyName = "DefaultValue";
            this.defaultValueDataGridViewTextBoxColumn.HeaderText = "Default Value";
            this.defaultValueDataGridViewTextBoxColumn.Name = "defaultValueDataGridViewTextBoxColumn";
            this.defaultValueDataGridViewTextBoxColumn.ReadOnly = true;
            this.defaultValueDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.defaultValueDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.defaultValueDataGridViewTextBoxColumn.Text = "Set to default...";
            // 
            // valueDataGridViewTextBoxColumn
            // 
            this.valueDataGridViewTextBoxColumn.DataPropertyName = "Value";
            this.valueDataGridViewTextBoxColumn.HeaderText = "Value";
            this.valueDataGridViewTextBoxColumn.Name = "valueDataGridViewTextBoxColumn";
            this.valueDataGridViewTextBoxColumn.Resizable = System.Windows.Forms.DataGridViewTriState.True;
            this.valueDataGridViewTextBoxColumn.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Automatic;
            this.valueDataGridViewTextBoxColumn.Text = "Configure...";
            // 
            // Description
            // 
            this.Description.DataPropertyName = "Description";
            this.Description.HeaderText = "Description";
            this.Description.Name = "Description";
            this.Description.ReadOnly = true;
            this.Description.Visible = false;
            // 
            // parameterInfoBindingSource
            // 
            this.parameterInfoBindingSource.DataSource = typeof(ParameterInfo);
            // 
            // rtbParamDescription
            // 
            this.rtbParamDescription.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.rtbParamDescription.BackColor = System.Drawing.SystemColors.Control;
            this.rtbParamDescription.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.rtbParamDescription.HideSelection = false;
            this.rtbParamDescription.Location = new System.Drawing.Point(590, 293);
            this.rtbParamDescription.Name = "rtbParamDescription";
            this.rtbParamDescription.ReadOnly = true;
            this.rtbParamDescription.ScrollBars = System.Windows.Forms.RichTextBoxScrollBars.Vertical;
            this.rtbParamDescription.Size = new System.Drawing.Size(296, 337);
            this.rtbParamDescription.TabIndex = 1;
            this.rtbParamDescription.Text = "Description:";
            // 
            // lblParametersShown
            // 
            this.lblParametersShown.AutoSize = true;
            this.lblParametersShown.Location = new System.Drawing.Point(12, 277);
            this.lblParametersShown.Name = "lblParametersShown";
            this.lblParametersShown.Size = new System.Drawing.Size(114, 13);
            this.lblParametersShown.TabIndex = 3;
            this.lblParametersShown.Text = "Parameters shown: {0}";
            // 
            // lblProfileList
            // 
            this.lblProfileList.AutoSize = true;
            this.lblProfileList.Location = new System.Drawing.Point(9, 58);
            this.lblProfileList.Name = "lblProfileList";
            this.lblProfileList.Size = new System.Drawing.Size(54, 13);
            this.lblProfileList.TabIndex = 4;
            this.lblProfileList.Text = "Profile list:";
            // 
            // btnAdd
            // 
            this.btnAdd.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAdd.Location = new System.Drawing.Point(786, 74);
            this.btnAdd.Name = "btnAdd";
            this.btnAdd.Size = new System.Drawing.Size(100, 23);
            this.btnAdd.TabIndex = 5;
            this.btnAdd.Text = "Add...";
            this.btnAdd.UseVisualStyleBackColor = true;
            this.btnAdd.Click += new System.EventHandler(this.btnAdd_Click);
            // 
            // btnRemove
            // 
            this.btnRemove.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnRemove.Location = new System.Drawing.Point(786, 104);
            this.btnRemove.Name = "btnRemove";
            this.btnRemove.Size = new System.Drawing.Size(100, 23);
            this.btnRemove.TabIndex = 6;
            this.btnRemove.Text = "Remove...";
            this.btnRemove.UseVisualStyleBackColor = true;
            this.btnRemove.Click += new System.EventHandler(this.btnRemove_Click);
            // 
            // btnClone
            // 
            this.btnClone.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClone.Location = new System.Drawing.Point(786, 133);
            this.btnClone.Name = "btnClone";
            this.btnClone.Size = new System.Drawing.Size(100, 23);
            this.btnClone.TabIndex = 7;
            this.btnClone.Text = "Clone...";
            this.btnClone.UseVisualStyleBackColor = true;
            this.btnClone.Click += new System.EventHandler(this.btnClone_Click);
            // 
            // btnSave
            // 
            this.btnSave.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSave.Location = new System.Drawing.Point(786, 636);
            this.btnSave.Name = "btnSave";
            this.btnSave.Size = new System.Drawing.Size(100, 23);
            this.btnSave.TabIndex = 8;
            this.btnSave.Text = "Save";
            this.btnSave.UseVisualStyleBackColor = true;
            this.btnSave.Click += new System.EventHandler(this.btnSave_Click);
            // 
            // dgvProfileList
            // 
            this.dgvProfileList.AllowUserToAddRows = false;
            this.dgvProfileList.AllowUserToDeleteRows = false;
            this.dgvProfileList.AllowUserToResizeColumns = false;
            this.dgvProfileList.AllowUserToResizeRows = false;
            this.dgvProfileList.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.dgvProfileList.AutoGenerateColumns = false;
            this.dgvProfileList.BackgroundColor = System.Drawing.SystemColors.Window;
            this.dgvProfileList.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleVertical;
            this.dgvProfileList.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText;
            this.dgvProfileList.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single;
            dataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control;
            dataGridViewCellStyle3.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridViewCellStyle3.Padding = new System.Windows.Forms.Padding(0, 3, 2, 3);
            dataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.True;
            this.dgvProfileList.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle3;
            this.dgvProfileList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dgvProfileList.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.nameDataGridViewTextBoxColumn,
            this.clmProfileDisabled});
            this.dgvProfileList.DataSource = this.fTProfileBindingSource;
            dataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft;
            dataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window;
            dataGridViewCellStyle4.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            dataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText;
            dataGridViewCellStyle4.Padding = new System.Windows.Forms.Padding(2, 0, 0, 0);
            dataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight;
            dataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText;
            dataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.False;
            this.dgvProfileList.DefaultCellStyle = dataGridViewCellStyle4;
            this.dgvProfileList.Location = new System.Drawing.Point(12, 74);
            this.dgvProfileList.MultiSelect = false;
            this.dgvProfileList.Name = "dgvProfileList";
            this.dgvProfileList.RowHeadersVisible = false;
            this.dgvProfileList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
            this.dgvProfileList.ShowCellErrors = false;
            this.dgvProfileList.ShowEditingIcon = false;
            this.dgvProfileList.ShowRowErrors = false;
            this.dgvProfileList.Size = new System.Drawing.Size(768, 141);
            this.dgvProfileList.TabIndex = 11;
            this.dgvProfileList.SelectionChanged += new System.EventHandler(this.dgvProfileList_SelectionChanged);
            // 
            // nameDataGridViewTextBoxColumn
            // 
            this.nameDataGridViewTextBoxColumn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill;
            this.nameDataGridViewTextBoxColumn.DataPropertyName = "Name";
            this.nameDataGridViewTextBoxColumn.HeaderText = "Name";
            this.nameDataGridViewTextBoxColumn.Name = "nameDataGridViewTextBoxColumn";
            // 
            // clmProfileDisabled
            // 
            this.clmProfileDisabled.DataPropertyName = "Disabled";
            this.clmProfileDisabled.FalseValue = "false";
            this.clmProfileDisabled.HeaderText = "Disabled";
            this.clmProfileDisabled.Name = "clmProfileDisabled";
            this.clmProfileDisabled.TrueValue = "true";
            // 
            // fTProfileBindingSource
            // 
            this.fTProfileBindingSource.DataSource = typeof(JaldaRel.Settings.FTProfile);
            // 
            // btnOpenConfig
            // 
            this.btnOpenConfig.Location = new System.Drawing.Point(12, 12);
            this.btnOpenConfig.Name = "btnOpenConfig";
            this.btnOpenConfig.Size = new System.Drawing.Size(100, 23);
            this.btnOpenConfig.TabIndex = 12;
            this.btnOpenConfig.Text = "Open config";
            this.btnOpenConfig.UseVisualStyleBackColor = true;
            this.btnOpenConfig.Click += new System.EventHandler(this.btnOpenConfig_Click);
            // 
            // ofdBrowseConfig
            // 
            this.ofdBrowseConfig.DefaultExt = "config";
            this.ofdBrowseConfig.Filter = "Configuration Files (*.config)|*.config|All Files (*.*)|*.*";
            // 
            // btnShowGlobalParams
            // 
            this.btnShowGlobalParams.Location = new System.Drawing.Point(12, 237);
            this.btnShowGlobalParams.Name = "btnShowGlobalParams";
            this.btnShowGlobalParams.Size = new System.Drawing.Size(137, 23);
            this.btnShowGlobalParams.TabIndex = 13;
            this.btnShowGlobalParams.Text = "Show global parameters";
            this.btnShowGlobalParams.UseVisualStyleBackColor = true;
            this.btnShowGlobalParams.Click += new System.EventHandler(this.btnShowGlobalParams_Click);
            // 
            // skipFoldersBindingSource
            // 
            this.skipFoldersBindingSource.DataMember = "SkipFolders";
            this.skipFoldersBindingSource.DataSource = this.fTProfileBindingSource;
            // 
            // lblLoadedConfig
            // 
            this.lblLoadedConfig.AutoSize = true;
            this.lblLoadedConfig.Location = new System.Drawing.Point(118, 17);
            this.lblLoadedConfig.Name = "lblLoadedConfig";
            this.lblLoadedConfig.Size = new System.Drawing.Size(79, 13);
            this.lblLoadedConfig.TabIndex = 14;
            this.lblLoadedConfig.Text = "Loaded Config:";
            // 
            // FormSettingsEditor
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(901, 671);
            this.Controls.Add(this.lblLoadedConfig);
            this.Controls.Add(this.btnShowGlobalParams);
            this.Controls.Add(this.btnOpenConfig);
            this.Controls.Add(this.dgvProfileList);
            this.Controls.Add(this.dgvParamList);
            this.Controls.Add(this.btnSave);
            this.Controls.Add(this.btnClone);
            this.Controls.Add(this.btnRemove);
            this.Controls.Add(this.btnAdd);
            this.Controls.Add(this.lblProfileList);
            this.Controls.Add(this.lblParametersShown);
            this.Controls.Add(this.rtbParamDescription);
            this.MinimumSize = new System.Drawing.Size(917, 710);
            this.Name = "FormSettingsEditor";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Safe PST Backup - Settings Editor";
            this.Shown += new System.EventHandler(this.FormSettingsEditor_Shown);
            ((System.ComponentModel.ISupportInitialize)(this.dgvParamList)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.parameterInfoBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.dgvProfileList)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.fTProfileBindingSource)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.skipFoldersBindingSource)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.DataGridView dgvParamList;
        private System.Windows.Forms.RichTextBox rtbParamDescription;
        private System.Windows.Forms.Label lblParametersShown;
        private System.Windows.Forms.Label lblProfileList;
        private System.Windows.Forms.Button btnAdd;
        private System.Windows.Forms.Button btnRemove;
        private System.Windows.Forms.Button btnClone;
        private System.Windows.Forms.Button btnSave;
        private System.Windows.Forms.DataGridView dgvProfileList;
        private System.Windows.Forms.Button btnOpenConfig;
        private System.Windows.Forms.OpenFileDialog ofdBrowseConfig;
        private System.Windows.Forms.BindingSource fTProfileBindingSource;
        private System.Windows.Forms.BindingSource skipFoldersBindingSource;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewCheckBoxColumn clmProfileDisabled;
        private System.Windows.Forms.BindingSource parameterInfoBindingSource;
        private System.Windows.Forms.Button btnShowGlobalParams;
        private System.Windows.Forms.DataGridViewTextBoxColumn nameDataGridViewTextBoxColumn1;
        private System.Windows.Forms.DataGridViewButtonColumn defaultValueDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewButtonColumn valueDataGridViewTextBoxColumn;
        private System.Windows.Forms.DataGridViewTextBoxColumn Description;
        private System.Windows.Forms.Label lblLoadedConfig;
    }
}
