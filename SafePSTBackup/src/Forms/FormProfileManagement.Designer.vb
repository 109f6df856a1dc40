Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormProfileManagement
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormProfileManagement))
        Me.lblSelectDestination = New System.Windows.Forms.Label()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.DestinationDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.tsContainer = New System.Windows.Forms.ToolStripContainer()
        Me.tsManageBar = New System.Windows.Forms.ToolStrip()
        Me.tsBtnAdd = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnSettings = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnBrowse = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnStatusChange = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnRemove = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnMoveDown = New System.Windows.Forms.ToolStripButton()
        Me.tsBtnMoveUp = New System.Windows.Forms.ToolStripButton()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.pnlProfileManagement = New System.Windows.Forms.Panel()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lvProfiles = New JaldaRel.CustomUI.FTListView()
        Me.clmName = New System.Windows.Forms.ColumnHeader()
        Me.clmStatus = New System.Windows.Forms.ColumnHeader()
        Me.tsContainer.TopToolStripPanel.SuspendLayout()
        Me.tsContainer.SuspendLayout()
        Me.tsManageBar.SuspendLayout()
        Me.pnlProfileManagement.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSelectDestination
        '
        Me.lblSelectDestination.AutoSize = True
        Me.lblSelectDestination.BackColor = System.Drawing.Color.White
        Me.lblSelectDestination.Location = New System.Drawing.Point(78, 26)
        Me.lblSelectDestination.Name = "lblSelectDestination"
        Me.lblSelectDestination.Size = New System.Drawing.Size(170, 13)
        Me.lblSelectDestination.TabIndex = 8
        Me.lblSelectDestination.Text = "Click ""Add..."" to create new profile"
        '
        'btnClose
        '
        Me.btnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnClose.Location = New System.Drawing.Point(568, 432)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 24)
        Me.btnClose.TabIndex = 7
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'tsContainer
        '
        Me.tsContainer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        'tsContainer.BottomToolStripPanel
        '
        Me.tsContainer.BottomToolStripPanel.BackColor = System.Drawing.SystemColors.Control
        Me.tsContainer.BottomToolStripPanelVisible = False
        '
        'tsContainer.ContentPanel
        '
        Me.tsContainer.ContentPanel.BackColor = System.Drawing.Color.White
        Me.tsContainer.ContentPanel.Size = New System.Drawing.Size(620, 5)
        Me.tsContainer.LeftToolStripPanelVisible = False
        Me.tsContainer.Location = New System.Drawing.Point(6, 69)
        Me.tsContainer.Name = "tsContainer"
        Me.tsContainer.RightToolStripPanelVisible = False
        Me.tsContainer.Size = New System.Drawing.Size(620, 30)
        Me.tsContainer.TabIndex = 9
        Me.tsContainer.Text = "ToolStripContainer1"
        '
        'tsContainer.TopToolStripPanel
        '
        Me.tsContainer.TopToolStripPanel.BackColor = System.Drawing.Color.White
        Me.tsContainer.TopToolStripPanel.Controls.Add(Me.tsManageBar)
        Me.tsContainer.TopToolStripPanel.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        '
        'tsManageBar
        '
        Me.tsManageBar.AllowMerge = False
        Me.tsManageBar.AutoSize = False
        Me.tsManageBar.BackColor = System.Drawing.Color.Transparent
        Me.tsManageBar.Dock = System.Windows.Forms.DockStyle.None
        Me.tsManageBar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsManageBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsBtnAdd, Me.tsBtnSettings, Me.tsBtnBrowse, Me.tsBtnStatusChange, Me.tsBtnRemove, Me.tsBtnMoveDown, Me.tsBtnMoveUp})
        Me.tsManageBar.Location = New System.Drawing.Point(3, 0)
        Me.tsManageBar.Name = "tsManageBar"
        Me.tsManageBar.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.tsManageBar.Size = New System.Drawing.Size(617, 25)
        Me.tsManageBar.TabIndex = 0
        '
        'tsBtnAdd
        '
        Me.tsBtnAdd.AutoSize = False
        Me.tsBtnAdd.Image = My.Resources.Resources.Add
        Me.tsBtnAdd.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsBtnAdd.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnAdd.Name = "tsBtnAdd"
        Me.tsBtnAdd.Size = New System.Drawing.Size(100, 22)
        Me.tsBtnAdd.Text = "Add..."
        Me.tsBtnAdd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tsBtnSettings
        '
        Me.tsBtnSettings.AutoSize = False
        Me.tsBtnSettings.Image = My.Resources.Resources.Settings
        Me.tsBtnSettings.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsBtnSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnSettings.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnSettings.Name = "tsBtnSettings"
        Me.tsBtnSettings.Size = New System.Drawing.Size(110, 22)
        Me.tsBtnSettings.Text = "Settings..."
        '
        'tsBtnBrowse
        '
        Me.tsBtnBrowse.AutoSize = False
        Me.tsBtnBrowse.Image = My.Resources.Resources.Browse
        Me.tsBtnBrowse.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsBtnBrowse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnBrowse.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnBrowse.Name = "tsBtnBrowse"
        Me.tsBtnBrowse.Size = New System.Drawing.Size(110, 22)
        Me.tsBtnBrowse.Text = "Browse..."
        '
        'tsBtnStatusChange
        '
        Me.tsBtnStatusChange.AutoSize = False
        Me.tsBtnStatusChange.Image = My.Resources.Resources.Enabled
        Me.tsBtnStatusChange.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsBtnStatusChange.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnStatusChange.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnStatusChange.Name = "tsBtnStatusChange"
        Me.tsBtnStatusChange.Size = New System.Drawing.Size(100, 22)
        Me.tsBtnStatusChange.Text = "Enable"
        '
        'tsBtnRemove
        '
        Me.tsBtnRemove.Image = My.Resources.Resources.Remove
        Me.tsBtnRemove.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tsBtnRemove.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnRemove.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnRemove.Name = "tsBtnRemove"
        Me.tsBtnRemove.Size = New System.Drawing.Size(70, 22)
        Me.tsBtnRemove.Text = "Remove"
        '
        'tsBtnMoveDown
        '
        Me.tsBtnMoveDown.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsBtnMoveDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsBtnMoveDown.Image = My.Resources.Resources.ArrowDown
        Me.tsBtnMoveDown.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnMoveDown.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnMoveDown.Name = "tsBtnMoveDown"
        Me.tsBtnMoveDown.Size = New System.Drawing.Size(23, 22)
        Me.tsBtnMoveDown.Text = "Move Down"
        '
        'tsBtnMoveUp
        '
        Me.tsBtnMoveUp.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.tsBtnMoveUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsBtnMoveUp.Image = My.Resources.Resources.ArrowUp
        Me.tsBtnMoveUp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsBtnMoveUp.Margin = New System.Windows.Forms.Padding(3, 1, 0, 2)
        Me.tsBtnMoveUp.Name = "tsBtnMoveUp"
        Me.tsBtnMoveUp.Size = New System.Drawing.Size(23, 22)
        Me.tsBtnMoveUp.Text = "Move Up"
        '
        'btnHelp
        '
        Me.btnHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnHelp.Location = New System.Drawing.Point(8, 433)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(75, 23)
        Me.btnHelp.TabIndex = 11
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'pnlProfileManagement
        '
        Me.pnlProfileManagement.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlProfileManagement.BackColor = System.Drawing.Color.White
        Me.pnlProfileManagement.Controls.Add(Me.PictureBox1)
        Me.pnlProfileManagement.Controls.Add(Me.lvProfiles)
        Me.pnlProfileManagement.Controls.Add(Me.tsContainer)
        Me.pnlProfileManagement.Controls.Add(Me.lblSelectDestination)
        Me.pnlProfileManagement.Location = New System.Drawing.Point(9, 9)
        Me.pnlProfileManagement.Name = "pnlProfileManagement"
        Me.pnlProfileManagement.Size = New System.Drawing.Size(634, 413)
        Me.pnlProfileManagement.TabIndex = 12
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.ProfileManagementIcon
        Me.PictureBox1.Location = New System.Drawing.Point(28, 23)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(34, 34)
        Me.PictureBox1.TabIndex = 11
        Me.PictureBox1.TabStop = False
        '
        'lvProfiles
        '
        Me.lvProfiles.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lvProfiles.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.clmName, Me.clmStatus})
        Me.lvProfiles.FullRowSelect = True
        Me.lvProfiles.HideSelection = False
        Me.lvProfiles.Location = New System.Drawing.Point(9, 105)
        Me.lvProfiles.MultiSelect = False
        Me.lvProfiles.Name = "lvProfiles"
        Me.lvProfiles.ShowItemToolTips = True
        Me.lvProfiles.Size = New System.Drawing.Size(616, 295)
        Me.lvProfiles.TabIndex = 10
        Me.lvProfiles.UseCompatibleStateImageBehavior = False
        Me.lvProfiles.View = System.Windows.Forms.View.Details
        '
        'clmName
        '
        Me.clmName.Text = "Name"
        Me.clmName.Width = 515
        '
        'clmStatus
        '
        Me.clmStatus.Text = "Status"
        Me.clmStatus.Width = 97
        '
        'FormProfileManagement
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(651, 471)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.pnlProfileManagement)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormProfileManagement"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Safe PST Backup - Profile Management"
        Me.tsContainer.TopToolStripPanel.ResumeLayout(False)
        Me.tsContainer.ResumeLayout(False)
        Me.tsContainer.PerformLayout()
        Me.tsManageBar.ResumeLayout(False)
        Me.tsManageBar.PerformLayout()
        Me.pnlProfileManagement.ResumeLayout(False)
        Me.pnlProfileManagement.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblSelectDestination As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents DestinationDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents tsContainer As System.Windows.Forms.ToolStripContainer
    Friend WithEvents tsManageBar As System.Windows.Forms.ToolStrip
    Friend WithEvents tsBtnAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnSettings As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnBrowse As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnStatusChange As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnRemove As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnMoveUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsBtnMoveDown As System.Windows.Forms.ToolStripButton
    Friend WithEvents lvProfiles As JaldaRel.CustomUI.FTListView
    Friend WithEvents clmName As System.Windows.Forms.ColumnHeader
    Friend WithEvents clmStatus As System.Windows.Forms.ColumnHeader
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents pnlProfileManagement As System.Windows.Forms.Panel
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
End Class
End Namespace
