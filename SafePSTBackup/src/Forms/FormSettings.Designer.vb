Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormSettings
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormSettings))
        Me.ButtonsPanel = New System.Windows.Forms.Panel()
        Me.ButtonClose = New System.Windows.Forms.Button()
        Me.ButtonOptions = New System.Windows.Forms.Button()
        Me.ButtonHelp = New System.Windows.Forms.Button()
        Me.DestinationDialog = New System.Windows.Forms.FolderBrowserDialog()
        Me.DestinationMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ExploreToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChangeToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.CopyToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.FormSettingsTooltip = New System.Windows.Forms.ToolTip(Me.components)
        Me.MainPanel = New JaldaRel.CustomUI.FTRoundGradientPanel()
        Me.AdClose = New System.Windows.Forms.PictureBox()
        Me.PathLoader = New System.Windows.Forms.PictureBox()
        Me.AdPanel = New JaldaRel.CustomUI.ImageSlide()
        Me.NextBackupTime = New System.Windows.Forms.Label()
        Me.NextBackupLabel = New System.Windows.Forms.Label()
        Me.Status = New System.Windows.Forms.Label()
        Me.LastBackup = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.LastBackupLabel = New System.Windows.Forms.Label()
        Me.DestinationPath = New System.Windows.Forms.TextBox()
        Me.DestinationLabel = New System.Windows.Forms.Label()
        Me.Title = New System.Windows.Forms.Label()
        Me.ButtonStartBackup = New System.Windows.Forms.Button()
        Me.ButtonStopBackup = New System.Windows.Forms.Button()
        Me.NotifyPanel = New JaldaRel.CustomUI.FTRoundGradientPanel()
        Me.RetryLink = New System.Windows.Forms.LinkLabel()
        Me.WarningLink = New System.Windows.Forms.LinkLabel()
        Me.InfoIcon = New System.Windows.Forms.PictureBox()
        Me.InfoText = New System.Windows.Forms.Label()
        Me.ButtonsPanel.SuspendLayout()
        Me.DestinationMenu.SuspendLayout()
        Me.MainPanel.SuspendLayout()
        CType(Me.AdClose, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PathLoader, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AdPanel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.NotifyPanel.SuspendLayout()
        CType(Me.InfoIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ButtonsPanel
        '
        Me.ButtonsPanel.Controls.Add(Me.ButtonClose)
        Me.ButtonsPanel.Controls.Add(Me.ButtonOptions)
        Me.ButtonsPanel.Controls.Add(Me.ButtonHelp)
        Me.ButtonsPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonsPanel.Location = New System.Drawing.Point(0, 285)
        Me.ButtonsPanel.Name = "ButtonsPanel"
        Me.ButtonsPanel.Size = New System.Drawing.Size(468, 43)
        Me.ButtonsPanel.TabIndex = 0
        '
        'ButtonClose
        '
        Me.ButtonClose.Location = New System.Drawing.Point(377, 8)
        Me.ButtonClose.Name = "ButtonClose"
        Me.ButtonClose.Size = New System.Drawing.Size(75, 23)
        Me.ButtonClose.TabIndex = 1
        Me.ButtonClose.Text = "Close"
        Me.ButtonClose.UseVisualStyleBackColor = True
        '
        'ButtonOptions
        '
        Me.ButtonOptions.Location = New System.Drawing.Point(91, 8)
        Me.ButtonOptions.Name = "ButtonOptions"
        Me.ButtonOptions.Size = New System.Drawing.Size(92, 23)
        Me.ButtonOptions.TabIndex = 7
        Me.ButtonOptions.Text = "&Options..."
        Me.ButtonOptions.UseVisualStyleBackColor = True
        '
        'ButtonHelp
        '
        Me.ButtonHelp.Location = New System.Drawing.Point(10, 8)
        Me.ButtonHelp.Name = "ButtonHelp"
        Me.ButtonHelp.Size = New System.Drawing.Size(75, 23)
        Me.ButtonHelp.TabIndex = 3
        Me.ButtonHelp.Text = "Help"
        Me.ButtonHelp.UseVisualStyleBackColor = True
        '
        'DestinationMenu
        '
        Me.DestinationMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ExploreToolStripMenuItem, Me.ChangeToolStripMenuItem, Me.ToolStripSeparator1, Me.CopyToolStripMenuItem})
        Me.DestinationMenu.Name = "DestinationMenu"
        Me.DestinationMenu.Size = New System.Drawing.Size(125, 76)
        '
        'ExploreToolStripMenuItem
        '
        Me.ExploreToolStripMenuItem.Name = "ExploreToolStripMenuItem"
        Me.ExploreToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.ExploreToolStripMenuItem.Text = "&Explore"
        '
        'ChangeToolStripMenuItem
        '
        Me.ChangeToolStripMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.ChangeToolStripMenuItem.Name = "ChangeToolStripMenuItem"
        Me.ChangeToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.ChangeToolStripMenuItem.Text = "C&hange..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(121, 6)
        '
        'CopyToolStripMenuItem
        '
        Me.CopyToolStripMenuItem.Name = "CopyToolStripMenuItem"
        Me.CopyToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.CopyToolStripMenuItem.Text = "&Copy"
        '
        'FormSettingsTooltip
        '
        Me.FormSettingsTooltip.AutomaticDelay = 100
        Me.FormSettingsTooltip.AutoPopDelay = 1500
        Me.FormSettingsTooltip.InitialDelay = 100
        Me.FormSettingsTooltip.ReshowDelay = 20
        '
        'MainPanel
        '
        Me.MainPanel.BackColor = System.Drawing.SystemColors.Control
        Me.MainPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.MainPanel.BorderColor = System.Drawing.Color.Black
        Me.MainPanel.BorderRadius = 10.0!
        Me.MainPanel.BorderWidth = 1.0!
        Me.MainPanel.ColorA = System.Drawing.Color.FromArgb(CType(CType(170, Byte), Integer), CType(CType(204, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.MainPanel.ColorB = System.Drawing.Color.White
        Me.MainPanel.Controls.Add(Me.AdClose)
        Me.MainPanel.Controls.Add(Me.PathLoader)
        Me.MainPanel.Controls.Add(Me.AdPanel)
        Me.MainPanel.Controls.Add(Me.NextBackupTime)
        Me.MainPanel.Controls.Add(Me.NextBackupLabel)
        Me.MainPanel.Controls.Add(Me.Status)
        Me.MainPanel.Controls.Add(Me.LastBackup)
        Me.MainPanel.Controls.Add(Me.StatusLabel)
        Me.MainPanel.Controls.Add(Me.LastBackupLabel)
        Me.MainPanel.Controls.Add(Me.DestinationPath)
        Me.MainPanel.Controls.Add(Me.DestinationLabel)
        Me.MainPanel.Controls.Add(Me.Title)
        Me.MainPanel.Controls.Add(Me.ButtonStartBackup)
        Me.MainPanel.Controls.Add(Me.ButtonStopBackup)
        Me.MainPanel.Controls.Add(Me.NotifyPanel)
        Me.MainPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.MainPanel.EnableGradient = True
        Me.MainPanel.EnableRoundCorners = False
        Me.MainPanel.FillColor = System.Drawing.SystemColors.Control
        Me.MainPanel.GradientFillStyle = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
        Me.MainPanel.Location = New System.Drawing.Point(0, 0)
        Me.MainPanel.Name = "MainPanel"
        Me.MainPanel.Padding = New System.Windows.Forms.Padding(40, 0, 40, 0)
        Me.MainPanel.Size = New System.Drawing.Size(468, 287)
        Me.MainPanel.TabIndex = 1
        '
        'AdClose
        '
        Me.AdClose.BackColor = System.Drawing.Color.Transparent
        Me.AdClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.AdClose.Image = My.Resources.Resources.Close16
        Me.AdClose.Location = New System.Drawing.Point(452, 223)
        Me.AdClose.Name = "AdClose"
        Me.AdClose.Size = New System.Drawing.Size(16, 16)
        Me.AdClose.TabIndex = 10
        Me.AdClose.TabStop = False
        '
        'PathLoader
        '
        Me.PathLoader.BackColor = System.Drawing.Color.Transparent
        Me.PathLoader.Image = My.Resources.Resources.pathAnimation
        Me.PathLoader.Location = New System.Drawing.Point(434, 58)
        Me.PathLoader.Name = "PathLoader"
        Me.PathLoader.Size = New System.Drawing.Size(24, 24)
        Me.PathLoader.TabIndex = 9
        Me.PathLoader.TabStop = False
        Me.PathLoader.Visible = False
        '
        'AdPanel
        '
        Me.AdPanel.BackColor = System.Drawing.Color.White
        Me.AdPanel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.AdPanel.DefaultImage = My.Resources.Resources.dk_468x60
        Me.AdPanel.DefaultTitle = "Duplicate Killer - Find, merge and remove Outlook duplicates automatically."
        Me.AdPanel.DefaultURL = "http://www.dedup-tool.example/?pcode=AFFILIATE_CODE"
        Me.AdPanel.Image = My.Resources.Resources.dk_468x60
        Me.AdPanel.ImageCursor = System.Windows.Forms.Cursors.Hand
        Me.AdPanel.Location = New System.Drawing.Point(0, 223)
        Me.AdPanel.Name = "AdPanel"
        Me.AdPanel.Size = New System.Drawing.Size(468, 64)
        Me.AdPanel.TabIndex = 8
        Me.AdPanel.TabStop = False
        Me.AdPanel.TransitionInterval = 20
        '
        'NextBackupTime
        '
        Me.NextBackupTime.AutoSize = True
        Me.NextBackupTime.BackColor = System.Drawing.Color.Transparent
        Me.NextBackupTime.Location = New System.Drawing.Point(234, 181)
        Me.NextBackupTime.Name = "NextBackupTime"
        Me.NextBackupTime.Size = New System.Drawing.Size(31, 13)
        Me.NextBackupTime.TabIndex = 7
        Me.NextBackupTime.Text = "none"
        '
        'NextBackupLabel
        '
        Me.NextBackupLabel.AutoSize = True
        Me.NextBackupLabel.BackColor = System.Drawing.Color.Transparent
        Me.NextBackupLabel.Location = New System.Drawing.Point(40, 181)
        Me.NextBackupLabel.Name = "NextBackupLabel"
        Me.NextBackupLabel.Size = New System.Drawing.Size(137, 13)
        Me.NextBackupLabel.TabIndex = 6
        Me.NextBackupLabel.Text = "Next backup scheduled on:"
        '
        'Status
        '
        Me.Status.AutoSize = True
        Me.Status.BackColor = System.Drawing.Color.Transparent
        Me.Status.Location = New System.Drawing.Point(234, 205)
        Me.Status.Name = "Status"
        Me.Status.Size = New System.Drawing.Size(25, 13)
        Me.Status.TabIndex = 0
        Me.Status.Text = "Idle"
        '
        'LastBackup
        '
        Me.LastBackup.AutoSize = True
        Me.LastBackup.BackColor = System.Drawing.Color.Transparent
        Me.LastBackup.Location = New System.Drawing.Point(234, 157)
        Me.LastBackup.Name = "LastBackup"
        Me.LastBackup.Size = New System.Drawing.Size(31, 13)
        Me.LastBackup.TabIndex = 0
        Me.LastBackup.Text = "none"
        '
        'StatusLabel
        '
        Me.StatusLabel.AutoSize = True
        Me.StatusLabel.BackColor = System.Drawing.Color.Transparent
        Me.StatusLabel.Location = New System.Drawing.Point(40, 205)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(42, 13)
        Me.StatusLabel.TabIndex = 0
        Me.StatusLabel.Text = "Status:"
        '
        'LastBackupLabel
        '
        Me.LastBackupLabel.AutoSize = True
        Me.LastBackupLabel.BackColor = System.Drawing.Color.Transparent
        Me.LastBackupLabel.Location = New System.Drawing.Point(40, 157)
        Me.LastBackupLabel.Name = "LastBackupLabel"
        Me.LastBackupLabel.Size = New System.Drawing.Size(68, 13)
        Me.LastBackupLabel.TabIndex = 0
        Me.LastBackupLabel.Text = "Last backup:"
        '
        'DestinationPath
        '
        Me.DestinationPath.BackColor = System.Drawing.SystemColors.Window
        Me.DestinationPath.CausesValidation = False
        Me.DestinationPath.ContextMenuStrip = Me.DestinationMenu
        Me.DestinationPath.Cursor = System.Windows.Forms.Cursors.Hand
        Me.DestinationPath.Location = New System.Drawing.Point(43, 60)
        Me.DestinationPath.Name = "DestinationPath"
        Me.DestinationPath.ReadOnly = True
        Me.DestinationPath.Size = New System.Drawing.Size(382, 21)
        Me.DestinationPath.TabIndex = 2
        '
        'DestinationLabel
        '
        Me.DestinationLabel.AutoSize = True
        Me.DestinationLabel.BackColor = System.Drawing.Color.Transparent
        Me.DestinationLabel.Font = New System.Drawing.Font("Tahoma", 8.0!)
        Me.DestinationLabel.Location = New System.Drawing.Point(43, 44)
        Me.DestinationLabel.Name = "DestinationLabel"
        Me.DestinationLabel.Size = New System.Drawing.Size(147, 13)
        Me.DestinationLabel.TabIndex = 0
        Me.DestinationLabel.Text = "Backup destination directory:"
        '
        'Title
        '
        Me.Title.AutoSize = True
        Me.Title.BackColor = System.Drawing.Color.Transparent
        Me.Title.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Title.ForeColor = System.Drawing.Color.Navy
        Me.Title.Location = New System.Drawing.Point(30, 11)
        Me.Title.Name = "Title"
        Me.Title.Size = New System.Drawing.Size(258, 19)
        Me.Title.TabIndex = 0
        Me.Title.Text = "Backup your Outlook Automatically"
        '
        'ButtonStartBackup
        '
        Me.ButtonStartBackup.Location = New System.Drawing.Point(43, 96)
        Me.ButtonStartBackup.Name = "ButtonStartBackup"
        Me.ButtonStartBackup.Size = New System.Drawing.Size(115, 23)
        Me.ButtonStartBackup.TabIndex = 4
        Me.ButtonStartBackup.Text = "Start Backup"
        Me.ButtonStartBackup.UseVisualStyleBackColor = True
        '
        'ButtonStopBackup
        '
        Me.ButtonStopBackup.Enabled = False
        Me.ButtonStopBackup.Location = New System.Drawing.Point(164, 96)
        Me.ButtonStopBackup.Name = "ButtonStopBackup"
        Me.ButtonStopBackup.Size = New System.Drawing.Size(115, 23)
        Me.ButtonStopBackup.TabIndex = 5
        Me.ButtonStopBackup.Text = "Stop Backup"
        Me.ButtonStopBackup.UseVisualStyleBackColor = True
        '
        'NotifyPanel
        '
        Me.NotifyPanel.BackColor = System.Drawing.Color.Transparent
        Me.NotifyPanel.BorderColor = System.Drawing.Color.FromArgb(CType(CType(64, Byte), Integer), CType(CType(64, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.NotifyPanel.BorderRadius = 10.0!
        Me.NotifyPanel.BorderWidth = 0.5!
        Me.NotifyPanel.ColorA = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.NotifyPanel.ColorB = System.Drawing.Color.White
        Me.NotifyPanel.Controls.Add(Me.RetryLink)
        Me.NotifyPanel.Controls.Add(Me.WarningLink)
        Me.NotifyPanel.Controls.Add(Me.InfoIcon)
        Me.NotifyPanel.Controls.Add(Me.InfoText)
        Me.NotifyPanel.EnableGradient = False
        Me.NotifyPanel.EnableRoundCorners = True
        Me.NotifyPanel.FillColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(153, Byte), Integer))
        Me.NotifyPanel.GradientBrush = Nothing
        Me.NotifyPanel.GradientFillStyle = System.Drawing.Drawing2D.LinearGradientMode.Horizontal
        Me.NotifyPanel.Location = New System.Drawing.Point(43, 96)
        Me.NotifyPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.NotifyPanel.Name = "NotifyPanel"
        Me.NotifyPanel.Size = New System.Drawing.Size(382, 43)
        Me.NotifyPanel.TabIndex = 0
        '
        'RetryLink
        '
        Me.RetryLink.AutoSize = True
        Me.RetryLink.Location = New System.Drawing.Point(278, 5)
        Me.RetryLink.Name = "RetryLink"
        Me.RetryLink.Size = New System.Drawing.Size(46, 13)
        Me.RetryLink.TabIndex = 1
        Me.RetryLink.TabStop = True
        Me.RetryLink.Text = "Retry..."
        '
        'WarningLink
        '
        Me.WarningLink.AutoSize = True
        Me.WarningLink.Location = New System.Drawing.Point(278, 22)
        Me.WarningLink.Name = "WarningLink"
        Me.WarningLink.Size = New System.Drawing.Size(88, 13)
        Me.WarningLink.TabIndex = 0
        Me.WarningLink.TabStop = True
        Me.WarningLink.Text = "More information"
        '
        'InfoIcon
        '
        Me.InfoIcon.Image = My.Resources.Resources.exclamation
        Me.InfoIcon.Location = New System.Drawing.Point(12, 9)
        Me.InfoIcon.Name = "InfoIcon"
        Me.InfoIcon.Size = New System.Drawing.Size(24, 24)
        Me.InfoIcon.TabIndex = 0
        Me.InfoIcon.TabStop = False
        '
        'InfoText
        '
        Me.InfoText.AutoEllipsis = True
        Me.InfoText.Location = New System.Drawing.Point(42, 5)
        Me.InfoText.Name = "InfoText"
        Me.InfoText.Size = New System.Drawing.Size(230, 32)
        Me.InfoText.TabIndex = 0
        Me.InfoText.Text = "No personal folder files to backup."
        Me.InfoText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'FormSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(468, 328)
        Me.Controls.Add(Me.ButtonsPanel)
        Me.Controls.Add(Me.MainPanel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Safe PST Backup - Free"
        Me.ButtonsPanel.ResumeLayout(False)
        Me.DestinationMenu.ResumeLayout(False)
        Me.MainPanel.ResumeLayout(False)
        Me.MainPanel.PerformLayout()
        CType(Me.AdClose, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PathLoader, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AdPanel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.NotifyPanel.ResumeLayout(False)
        Me.NotifyPanel.PerformLayout()
        CType(Me.InfoIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonsPanel As System.Windows.Forms.Panel
    Friend WithEvents Title As System.Windows.Forms.Label
    Friend WithEvents DestinationLabel As System.Windows.Forms.Label
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents LastBackupLabel As System.Windows.Forms.Label
    Friend WithEvents ButtonClose As System.Windows.Forms.Button
    Friend WithEvents ButtonOptions As System.Windows.Forms.Button
    Friend WithEvents ButtonHelp As System.Windows.Forms.Button
    Friend WithEvents DestinationDialog As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents InfoIcon As System.Windows.Forms.PictureBox
    Friend WithEvents InfoText As System.Windows.Forms.Label
    Friend WithEvents WarningLink As System.Windows.Forms.LinkLabel
    Friend WithEvents MainPanel As JaldaRel.CustomUI.FTRoundGradientPanel
    Friend WithEvents NotifyPanel As JaldaRel.CustomUI.FTRoundGradientPanel
    Public WithEvents DestinationPath As System.Windows.Forms.TextBox
    Public WithEvents Status As System.Windows.Forms.Label
    Public WithEvents LastBackup As System.Windows.Forms.Label
    Friend WithEvents ButtonStopBackup As System.Windows.Forms.Button
    Friend WithEvents ButtonStartBackup As System.Windows.Forms.Button
    Friend WithEvents NextBackupTime As System.Windows.Forms.Label
    Friend WithEvents NextBackupLabel As System.Windows.Forms.Label
    Friend WithEvents AdPanel As JaldaRel.CustomUI.ImageSlide
    Friend WithEvents FormSettingsTooltip As System.Windows.Forms.ToolTip
    Friend WithEvents PathLoader As System.Windows.Forms.PictureBox
    Friend WithEvents DestinationMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ExploreToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChangeToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CopyToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AdClose As System.Windows.Forms.PictureBox
    Friend WithEvents RetryLink As System.Windows.Forms.LinkLabel
End Class
End Namespace
