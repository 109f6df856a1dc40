Imports SafePSTBackup.ServiceClient.ServiceClient
Imports System.Threading
Imports System.Collections.ObjectModel
Imports Synchronization = SafePSTBackup.Synchronization
Imports JaldaRel.Log
Imports Redemption
Imports JaldaRel.Database
Imports JaldaRel.Stats
Imports JaldaRel.Settings
Imports JaldaRel.OutlookFilters

Namespace Forms
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' Dispose is also called with disposing False, and then the managed parts are skipped.
            ' Those parts are the timers, tray icon, tray menu and balloon tip, all created with
            ' Me.components as their container.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs for both values of disposing, so the base form releases its own resources even
            ' when the component container was skipped or threw.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.PathChecker = New System.Windows.Forms.Timer(Me.components)
        Me.SyncTimer = New System.Windows.Forms.Timer(Me.components)
        Me.NotifyIconTray = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.TrayMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.StartBackupMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.BreakBackupMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SuspendMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HowToRestoreMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.GoEnterpriseMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ReportMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UpdateMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ActivateMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.RemoveIconMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenSettingsMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ExitMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.NewsTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BalloonTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ConTestTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TrayMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIconTray
        '
        Me.NotifyIconTray.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.NotifyIconTray.ContextMenuStrip = Me.TrayMenu
        Me.NotifyIconTray.Icon = CType(resources.GetObject("NotifyIconTray.Icon"), System.Drawing.Icon)
        Me.NotifyIconTray.Text = "Safe PST Backup"
        '
        'TrayMenu
        '
        Me.TrayMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StartBackupMenuItem, Me.BreakBackupMenuItem, Me.SuspendMenuItem, Me.HowToRestoreMenuItem, Me.ToolStripSeparator1, Me.GoEnterpriseMenuItem, Me.HelpMenuItem, Me.ReportMenuItem, Me.UpdateMenuItem, Me.ActivateMenuItem, Me.AboutMenuItem, Me.ToolStripSeparator2, Me.RemoveIconMenuItem, Me.OpenSettingsMenuItem, Me.ExitMenuItem})
        Me.TrayMenu.Name = "TrayMenu"
        Me.TrayMenu.Size = New System.Drawing.Size(278, 302)
        '
        'StartBackupMenuItem
        '
        Me.StartBackupMenuItem.Name = "StartBackupMenuItem"
        Me.StartBackupMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.StartBackupMenuItem.Text = "Start backup"
        '
        'BreakBackupMenuItem
        '
        Me.BreakBackupMenuItem.Enabled = False
        Me.BreakBackupMenuItem.Name = "BreakBackupMenuItem"
        Me.BreakBackupMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.BreakBackupMenuItem.Text = "Break backup"
        '
        'SuspendMenuItem
        '
        Me.SuspendMenuItem.CheckOnClick = True
        Me.SuspendMenuItem.Name = "SuspendMenuItem"
        Me.SuspendMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.SuspendMenuItem.Text = "Suspend performing backup"
        '
        'HowToRestoreMenuItem
        '
        Me.HowToRestoreMenuItem.Name = "HowToRestoreMenuItem"
        Me.HowToRestoreMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.HowToRestoreMenuItem.Text = "How to &Restore..."
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(274, 6)
        '
        'GoEnterpriseMenuItem
        '
        Me.GoEnterpriseMenuItem.Name = "GoEnterpriseMenuItem"
        Me.GoEnterpriseMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.GoEnterpriseMenuItem.Text = "Go Safe PST Backup &Enterprise"
        Me.GoEnterpriseMenuItem.Visible = False
        '
        'HelpMenuItem
        '
        Me.HelpMenuItem.Name = "HelpMenuItem"
        Me.HelpMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.HelpMenuItem.Text = "&Help"
        '
        'ReportMenuItem
        '
        Me.ReportMenuItem.Name = "ReportMenuItem"
        Me.ReportMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.ReportMenuItem.Text = "Report a &Problem"
        '
        'UpdateMenuItem
        '
        Me.UpdateMenuItem.Name = "UpdateMenuItem"
        Me.UpdateMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.UpdateMenuItem.Text = "&Check for updates"
        '
        'ActivateMenuItem
        '
        Me.ActivateMenuItem.Name = "ActivateMenuItem"
        Me.ActivateMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.ActivateMenuItem.Text = "Activate..."
        Me.ActivateMenuItem.Visible = False
        '
        'AboutMenuItem
        '
        Me.AboutMenuItem.Name = "AboutMenuItem"
        Me.AboutMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.AboutMenuItem.Text = "About Safe PST Backup Free"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(274, 6)
        '
        'RemoveIconMenuItem
        '
        Me.RemoveIconMenuItem.Name = "RemoveIconMenuItem"
        Me.RemoveIconMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.RemoveIconMenuItem.Text = "Re&move Safe PST Backup Free Icon"
        '
        'OpenSettingsMenuItem
        '
        Me.OpenSettingsMenuItem.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.OpenSettingsMenuItem.Name = "OpenSettingsMenuItem"
        Me.OpenSettingsMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.OpenSettingsMenuItem.Text = "Open Safe PST Backup Free Settings"
        '
        'ExitMenuItem
        '
        Me.ExitMenuItem.AccessibleName = "E"
        Me.ExitMenuItem.Name = "ExitMenuItem"
        Me.ExitMenuItem.Size = New System.Drawing.Size(277, 22)
        Me.ExitMenuItem.Text = "&Exit"
        '
        'NewsTimer
        '
        Me.NewsTimer.Interval = 1000
        '
        'BalloonTip
        '
        Me.BalloonTip.IsBalloon = True
        Me.BalloonTip.ToolTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.BalloonTip.ToolTipTitle = "Did you know..."
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 400)
        Me.ControlBox = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FormMain"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "SyncPST_BE"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.TrayMenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to these components. Assigning a new object to one of
    ''' these fields moves those handlers to it.
    ''' </summary>
    Friend WithEvents PathChecker As System.Windows.Forms.Timer
    ''' <summary>
    ''' None of the timers is enabled in InitializeComponent. Only NewsTimer gets an interval (1000
    ''' ms); the rest keep the Windows Forms default of 100 ms.
    ''' </summary>
    Friend WithEvents SyncTimer As System.Windows.Forms.Timer
    ''' <summary>
    ''' Right-clicking this icon opens TrayMenu, and Text is the icon's tooltip. Visible is not set
    ''' here, so the icon stays hidden until something shows it. The form itself has no border, is
    ''' minimized and is kept off the taskbar, so this menu is the visible interface.
    ''' </summary>
    Friend WithEvents NotifyIconTray As System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' AddRange places the items in menu order, top to bottom, with the two separators splitting
    ''' them into three groups.
    ''' </summary>
    Friend WithEvents TrayMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents OpenSettingsMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StartBackupMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' Starts disabled.
    ''' </summary>
    Friend WithEvents BreakBackupMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HowToRestoreMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' GoEnterpriseMenuItem and ActivateMenuItem both start hidden.
    ''' </summary>
    Friend WithEvents GoEnterpriseMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ReportMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents RemoveIconMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewsTimer As System.Windows.Forms.Timer
    Friend WithEvents BalloonTip As System.Windows.Forms.ToolTip
    Friend WithEvents ActivateMenuItem As System.Windows.Forms.ToolStripMenuItem
    ''' <summary>
    ''' CheckOnClick flips Checked on each click before the Click event fires.
    ''' </summary>
    Friend WithEvents SuspendMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ConTestTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' Called with the result of an activation attempt.
    ''' </summary>
    Public Delegate Sub OnActivationDelegate(activated As Boolean)

    ''' <summary>
    ''' Nothing until assigned.
    ''' </summary>
    Public ProductLicensing As JaldaRel.Helpers.ProductLicensing
    Public NotActivated As Boolean = False
    Private WithEvents _newsDownloader As JaldaRel.Helpers.FTNewsDownloader

    ''' <summary>
    ''' Starts as Nothing. Because the field is WithEvents, assigning a new client moves any
    ''' Handles-bound handlers to it and detaches them from the old one.
    ''' </summary>
    Public WithEvents Client As Global.ServiceClient.ServiceClient.ServiceClient = Nothing

    ''' <summary>
    ''' Each FormMain creates its own logger when the form is constructed.
    ''' </summary>
    Public Logger As FTLogger = New FTLogger()

    Private _activationError As JaldaRel.Helpers.ActivationErrorStatus

    ''' <summary>
    ''' Starts as Nothing, so code that reads it has to handle the case where no session has been
    ''' set yet.
    ''' </summary>
    Private globalRdoSession As RDOSession = Nothing

    ''' <summary>
    ''' Win32 message sent to ask whether the session may end for logoff or shutdown.
    ''' </summary>
    Private Const WM_QUERYENDSESSION As Integer = &H11
    ''' <summary>
    ''' lParam flag on the session-end messages.
    ''' </summary>
    Private Const ENDSESSION_CLOSEAPP As Integer = &H1
    ''' <summary>
    ''' Win32 message sent once the end-session decision has been made.
    ''' </summary>
    Private Const WM_ENDSESSION As Integer = &H16

    Private _logFolder As String

    Private WithEvents _generalSettings As FTSettings
    ''' <summary>
    ''' Friend, so code in the same assembly can reach this field. Being WithEvents, replacing it
    ''' rebinds any Handles clauses.
    ''' </summary>
    Friend WithEvents _backupSettings As IFTSettings

    Private _formSettings As FormSettings
    Private _trayIcon As FTTrayIcon
    Public SyncStatus As Synchronization.FTMainSync.FTSyncStatus
    ''' <summary>
    ''' LastSyncTime, LastSyncFinishTime and _NextSyncTime hold Date.MinValue until assigned.
    ''' </summary>
    Public LastSyncTime As Date
    Public LastSyncFinishTime As Date
    Public _NextSyncTime As Date
    ''' <summary>
    ''' Stays Nothing until a queue is assigned, so it must be created before it is used.
    ''' </summary>
    Private _backupItemQueue As Queue(Of Synchronization.SyncItem) = Nothing
    Private _autoStart As Boolean = False
    ''' <summary>
    ''' Starts unsignaled. Each Set releases one waiting thread and then resets itself, so one
    ''' signal lets through one wait.
    ''' </summary>
    Private ReadOnly _syncNextProfile As New AutoResetEvent(False)
    ''' <summary>
    ''' Nothing until a thread is assigned.
    ''' </summary>
    Private _syncStarterThread As Thread
    Public ImageList As New Collection(Of JaldaRel.CustomUI.FTAdStruct)
    Private WithEvents _mainSynchronizer As Synchronization.FTMainSync
    Private WithEvents _fileSynchronizer As Synchronization.FTFileSync

    ''' <summary>
    ''' These three flags all start False.
    ''' </summary>
    Public IsBackupSuspended As Boolean = False
    Friend DestinationSpaceExhaustedNotified As Boolean = False
    Private BackupSkippedOnSuspend As Boolean = False

    Protected Friend Synchronizing As Boolean = False

    Friend LastConnectionSettings As FTConnection

    ''' <summary>
    ''' Nothing until assigned. Invoking it while it is Nothing throws NullReferenceException, so
    ''' check it before calling.
    ''' </summary>
    Public ActivationFunc As OnActivationDelegate

    ''' <summary>
    ''' Shared, so every FormMain instance uses this one value.
    ''' </summary>
    Private Shared _startImmediately As Boolean = False

    ''' <summary>
    ''' InitializeComponent creates Me.components and every control and timer field. It must run
    ''' before any of them is used, and Dispose relies on the components it registers.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
End Namespace
