' Shows the backup settings dialog, which lets the user choose a backup destination, start or stop
' a backup and open the options or profile windows. Its view of the settings always comes from
' mainForm through the BackupSettings property, and UpdateUI redraws the dialog from mainForm
' state in one pass. The destination box is a read-only trigger: clicking it opens a folder dialog
' or the profile manager. After each pick, an asynchronous check by PathHelper disables the box
' while it runs and then sets DestinationAvailable. The owner sets NextSyncTime, and each
' assignment causes a full UpdateUI.
Imports JaldaRel.Log
Imports JaldaRel.Helpers
Imports JaldaRel.FileSystem
Imports JaldaRel.Settings
Imports SafePSTMonitor.Common
Imports System.Resources
Imports System.Windows.Forms

Namespace Forms
Public Class FormSettings

    ''' <summary>
    ''' Settings provider passed to both New and ShowForm; Save, Reload and
    ''' Default.AllowProfileManagement are read from it throughout.
    ''' </summary>
    Private generalSettings As FTSettings
    Friend mainForm As FormMain
    Public formOptions As FormOptions
    Public formProfileManagement As FormProfileManagement
    ''' <summary>
    ''' WithEvents field, so each assignment in the BackupSettings getter moves the
    ''' DestinationPathChanged handler from the old settings object to the new one.
    ''' </summary>
    Private WithEvents _backupSettings As IFTSettings
    Private _NextSyncTime As Date
    ''' <summary>
    ''' Gray italic placeholder label that is added inside DestinationPath only while the path is
    ''' empty, and removed again once a path is set.
    ''' </summary>
    Private WithEvents ClickHere As Label
    Private pathError As JaldaRel.FileSystem.PathHelper.PathErrors

#Region "Properties"
    Public ReadOnly Property BackupSettings() As IFTSettings
        Get
            ' Re-read on every access, so the form follows whatever settings object mainForm
            ' currently exposes, and the event wiring of the WithEvents field follows it too.
            Me._backupSettings = mainForm.BackupSettings
            Return Me._backupSettings
        End Get
    End Property

    Public Property NextSyncTime As Date
        Get
            Return _NextSyncTime
        End Get
        Set(value As Date)
            _NextSyncTime = value
            ' Setting the time redraws the whole dialog, not just the next-backup label.
            Me.UpdateUI()
        End Set
    End Property

    ''' <summary>
    ''' Result of the last asynchronous directory check; it starts True in New so the dialog shows
    ''' no unavailable warning before any check has run.
    ''' </summary>
    Protected Friend Property DestinationAvailable() As Boolean

#End Region

#Region "Backupsettings changed event"
    Private Sub BackupSettings_DestinationPathChanged(ByVal sender As IFTSettings) Handles _backupSettings.DestinationPathChanged
        Me.InvokeEx(Function(x)
                        ' With profile management off, an empty path leaves nothing to configure,
                        ' so Options is disabled; with it on, the button follows the busy state
                        ' instead.
                        If String.IsNullOrEmpty(sender.DestinationPath) AndAlso Not generalSettings.Default.AllowProfileManagement Then
                            Me.ButtonOptions.Enabled = False
                        Else
                            If Not Me.mainForm.IsBusy Then
                                Me.ButtonOptions.Enabled = True
                            End If

                            ' The change is saved and then reloaded from the store before
                            ' mainForm._backupSettings is cleared.
                            Me.generalSettings.Save()
                            Me.generalSettings.Reload()
                            mainForm._backupSettings = Nothing
                        End If
                        Return Nothing
                    End Function)
    End Sub
#End Region

    Private Sub OkButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonClose.Click
        Close()
    End Sub

    Private Sub OptionsClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOptions.Click

        ' Profile management replaces the single-profile options window; afterwards the
        ' start-backup profiles in mainForm are rebuilt to match any edits.
        If generalSettings.Default.AllowProfileManagement Then
            If formProfileManagement Is Nothing Then formProfileManagement = New FormProfileManagement()
            formProfileManagement.ShowForm(generalSettings, Me)

            mainForm.RefreshStartBackupProfiles()
        Else
            If formOptions Is Nothing Then formOptions = New FormOptions()
            formOptions.ShowForm(generalSettings, BackupSettings, Me)
        End If

        ' Runs after either window, so the timer is always reset following any visit to the
        ' options.
        mainForm.SetTimer(True)
    End Sub

    Private Sub FormSettingsFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' formOptions is built in New, so it exists here unless New failed; an open options window
        ' closes with this form.
        If formOptions.Visible Then formOptions.Close()
    End Sub


    Private Sub FormSettingsLoad(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        mainForm.UpdateUserInterface()
    End Sub

    Private Sub FillTexts()
        Try
            Me.Text = Texts.FormSettings.MeText
            Title.Text = Texts.FormSettings.TitleText
            DestinationLabel.Text = Texts.FormSettings.DestinationLabelText
            WarningLink.Text = Texts.FormSettings.MoreInfoText
            LastBackupLabel.Text = Texts.FormSettings.LastBackupLabelText
            StatusLabel.Text = Texts.FormSettings.StatusLabelText

            ' Status starts as Idle; UpdateUI overwrites it with the real state.
            Status.Text = Texts.Status.Idle

            ButtonHelp.Text = Texts.FormSettings.ButtonHelpText
            ButtonOptions.Text = Texts.FormSettings.ButtonOptionsText
            ButtonClose.Text = Texts.FormSettings.ButtonCloseText
            ButtonStartBackup.Text = Texts.FormSettings.ButtonStartBackupText
            ButtonStopBackup.Text = Texts.FormSettings.ButtonStopBackupText

            NextBackupLabel.Text = Texts.FormSettings.NextBackupTimeLabel

            ClickHere.Text = Texts.FormSettings.DestinationPathClickHereToEnterPath

            ExploreToolStripMenuItem.Text = Texts.FormSettings.DestinationExplore
            ChangeToolStripMenuItem.Text = Texts.FormSettings.DestinationChange
            CopyToolStripMenuItem.Text = Texts.FormSettings.DestinationCopy
        Catch ex As Exception
            ' A missing text resource is logged, and any labels already set before it keep their
            ' new text.
            FTLog.Error(ex)
        End Try
    End Sub

    Private Sub DestinationPath_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles DestinationPath.TextChanged
        ' Empty text shows the placeholder and disables Explore and Copy, since both act on the
        ' path text.
        If Not String.IsNullOrEmpty(DestinationPath.Text) Then
            If ClickHere IsNot Nothing Then
                DestinationPath.Controls.Remove(ClickHere)
                ClickHere.Visible = False
            End If
            ExploreToolStripMenuItem.Enabled = True
            CopyToolStripMenuItem.Enabled = True
        Else
            If ClickHere IsNot Nothing Then
                DestinationPath.Controls.Add(ClickHere)
                ClickHere.Visible = True
            End If
            ExploreToolStripMenuItem.Enabled = False
            CopyToolStripMenuItem.Enabled = False
        End If
        ' Focus is moved off the box so it never shows a caret; its MouseClick handler opens the
        ' folder picker instead.
        MainPanel.Select()
    End Sub

    Public Sub ShowForm(ByRef fTSettingsProvider As FTSettings, ByRef mainForm As FormMain)
        generalSettings = fTSettingsProvider

        Me.mainForm = mainForm

        Try
            ' ShowDialog throws if the form is already visible, so it is hidden first; when
            ' HideGUI is set the form is never shown at all.
            Me.Visible = False
            If Not generalSettings.HideGUI Then
                Me.ShowDialog(mainForm)
                ' ShowDialog blocks until the dialog closes, so these lines run only after it
                ' returns; an exception from showing is swallowed.
                Me.Activate()
                Me.TopMost = True
                Me.TopMost = False
            End If
        Catch Ex As Exception
        End Try
    End Sub

    Public Sub New(ByRef fTGeneralSettingsProvider As FTSettings, ByRef mainForm As FormMain)
        InitializeComponent()
        generalSettings = fTGeneralSettingsProvider
        Me.mainForm = mainForm
        Me.DestinationAvailable = True

        ' The placeholder takes the box's size and font at construction, so later resizing of
        ' DestinationPath is not reflected in it.
        ClickHere = New Label()
        ClickHere.AutoSize = False
        ClickHere.Width = DestinationPath.Width
        ClickHere.Height = DestinationPath.Height
        ClickHere.Font = New Font(DestinationPath.Font, FontStyle.Italic)
        ClickHere.ForeColor = Color.Gray
        ClickHere.BackColor = Color.Transparent

        AddHandler ClickHere.MouseClick, AddressOf ClickHere_MouseClick
        DestinationDialog.Description = Texts.FormSettings.DestinationPathDialogDescription

        FormSettingsTooltip.SetToolTip(DestinationPath, Texts.FormSettings.DestinationPathClickHereToEnterPath)
        FormSettingsTooltip.SetToolTip(ClickHere, Texts.FormSettings.DestinationPathClickHereToEnterPath)

        FillTexts()

        ' Created hidden here so FormClosing can test formOptions.Visible without a null check.
        formOptions = New FormOptions()
        formOptions.Visible = False

        ' Shared PathHelper events: any DirectoryExistsASync call, from this form or elsewhere,
        ' toggles this form's path box and spinner.
        AddHandler PathHelper.DirectoryExistsASyncStarted, AddressOf DirectoryCheckerStarted
        AddHandler PathHelper.DirectoryExistsASyncCompleted, AddressOf DirectoryCheckerCompleted

        AdPanel.Controls.Add(AdClose)
        ' Places the close button inside AdPanel at its top-right corner, 2 pixels in from the top
        ' and right edges.
        AdClose.Location = New Point(AdPanel.Width - AdClose.Width - 2, 2)
        FormSettingsTooltip.SetToolTip(AdClose, Texts.FormSettings.AdCloseTooltip)

        SetAnimation()
    End Sub

    Private Sub ButtonStartBackupClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonStartBackup.Click
        ' With no destination, the folder picker opens first, and the backup starts only if the
        ' user actually chose a path.
        If String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
            ShowDestinationBrowseDialog()

            If Not String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
                ' The slow-connection counters are cleared and saved before a manual backup, so
                ' earlier slow-connection results do not block this start.
                FTErrorCounter.Default.ConnectionSlowLan = 0
                FTErrorCounter.Default.ConnectionSlowWan = 0
                FTErrorCounter.Default.ConnectionSlowOther = 0
                FTErrorCounter.Default.ConnectionSlowIPRange = 0
                FTErrorCounter.Default.Save()

                ' The connection test timer is stopped before the exact current profile is queued
                ' and synchronization starts.
                mainForm.ConTestTimer.Stop()
                mainForm.EnqueueBackupProfiles(FormMain.EnqueueProfileType.ExactProfile, False,
                                               False, Nothing, BackupSettings)
                mainForm.StartSynchronization()
            End If
        Else
            FTErrorCounter.Default.ConnectionSlowLan = 0
            FTErrorCounter.Default.ConnectionSlowWan = 0
            FTErrorCounter.Default.ConnectionSlowOther = 0
            FTErrorCounter.Default.ConnectionSlowIPRange = 0
            FTErrorCounter.Default.Save()

            mainForm.ConTestTimer.Stop()
            mainForm.EnqueueBackupProfiles(FormMain.EnqueueProfileType.ExactProfile, False,
                                           False, Nothing, BackupSettings)
            mainForm.StartSynchronization()
        End If
    End Sub

    Private Sub ButtonStopBackupClick(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonStopBackup.Click
        ' Stop only acts while a synchronization is running; otherwise the click does nothing.
        If mainForm.IsBusy Then mainForm.MainSynchronizer.StopSynchronization()
    End Sub

    Public Sub UpdateUI()
        Me.AdPanel.Visible = True
        Me.SetNextSyncTime()

        ' An unset Date has year 1, which fails this test and shows the no-backup text; any real
        ' finish time passes it.
        If Me.mainForm.LastSyncFinishTime.Year > 2000 Then
            Me.LastBackup.Text = Me.mainForm.LastSyncFinishTime.ToString("f")
        Else
            Me.LastBackup.Text = Texts.FormSettings.NoLastBackupTime
        End If

        If Me.mainForm.NotActivated = True Then
            Me.WarningLink.Text = Texts.FormSettings.ActivateHyperlink
        Else
            Me.WarningLink.Text = Texts.FormSettings.MoreInfoText
        End If

        ' Retry is hidden and the warning link goes back to its single-link spot; the
        ' slow-connection branches below bring both back.
        Me.RetryLink.Visible = False
        Me.WarningLink.Location = New Point(278, 14)

        If Not String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
            If ClickHere IsNot Nothing Then
                DestinationPath.Controls.Remove(ClickHere)
                ClickHere.Visible = False
            End If
            DestinationPath.Text = BackupSettings.DestinationPath
            ExploreToolStripMenuItem.Enabled = True
            CopyToolStripMenuItem.Enabled = True
        Else
            If ClickHere IsNot Nothing Then
                ' An empty path is stored back as Nothing before the placeholder is shown.
                BackupSettings.DestinationPath = Nothing
                DestinationPath.Controls.Add(ClickHere)
                ClickHere.Visible = True
            End If
            DestinationPath.Text = String.Empty
            ExploreToolStripMenuItem.Enabled = False
            CopyToolStripMenuItem.Enabled = False
        End If

        ' Branches are checked in order and the first match wins: not activated, then no
        ' destination, busy, destination unavailable, no files, failed directory check, no
        ' backupable stores, and finally idle.
        If Me.mainForm.NotActivated = True Then
            InfoIcon.Image = My.Resources.exclamation
            InfoText.Text = Texts.FormSettings.NotActivatedWarning
            NotifyPanel.Visible = True
            ButtonStartBackup.Visible = False
            ButtonStopBackup.Visible = False
            ButtonOptions.Enabled = False
            ' While a directory check runs the box stays disabled, because
            ' DirectoryCheckerCompleted is what re-enables it.
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = False
            Status.Text = Texts.Status.None
            NextBackupTime.Text = Texts.FormSettings.NoNextBackupTime
        ElseIf String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
            NotifyPanel.Visible = False
            ButtonStartBackup.Visible = True
            ButtonStopBackup.Visible = True
            ButtonOptions.Enabled = False
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
            Status.Text = Texts.Status.None
            NextBackupTime.Text = Texts.FormSettings.NoNextBackupTime
        ElseIf mainForm.IsBusy Then
            Status.Text = Texts.Status.BackupInProgress
            NotifyPanel.Visible = False
            ButtonStartBackup.Visible = True
            ButtonStopBackup.Visible = True
            ButtonStopBackup.Enabled = True
            ButtonStartBackup.Enabled = False
            ButtonOptions.Enabled = False
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = False
        ElseIf mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable Then
            InfoIcon.Image = My.Resources.exclamation
            InfoText.Text = Texts.Status.DestinationPathNotAvailable
            NotifyPanel.Visible = True
            ButtonStartBackup.Visible = False
            ButtonStopBackup.Visible = False
            ButtonOptions.Enabled = True
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
            Status.Text = Texts.Status.BackupFailed
        ElseIf Not mainForm.IsBusy And mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.NoFiles Then
            InfoIcon.Image = My.Resources.exclamation
            InfoText.Text = Texts.FormSettings.NoFilesToBackup
            NotifyPanel.Visible = True
            ButtonStartBackup.Visible = False
            ButtonStopBackup.Visible = False
            ButtonOptions.Enabled = True
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
            Status.Text = Texts.Status.None
        ElseIf Not Me.DestinationAvailable Then
            InfoIcon.Image = My.Resources.exclamation
            InfoText.Text = Texts.Status.DestinationPathNotAvailable
            NotifyPanel.Visible = True
            ButtonStartBackup.Visible = False
            ButtonStopBackup.Visible = False
            ButtonOptions.Enabled = True
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
            Status.Text = Texts.Status.None
        ElseIf Not FTOutlookProvider.GetAnyBackupableStores() Then
            InfoIcon.Image = My.Resources.exclamation
            InfoText.Text = Texts.FormSettings.NoFilesToBackup
            NotifyPanel.Visible = True
            ButtonStartBackup.Visible = False
            ButtonStopBackup.Visible = False
            ButtonOptions.Enabled = True
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
            Status.Text = Texts.Status.None
        ElseIf Not mainForm.IsBusy Then
            ButtonStartBackup.Visible = True
            ButtonStopBackup.Visible = True
            ' Start failures without a connection cause only change the status text, and Start
            ' stays available.
            If mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailed Or
                    mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace Then
                Me.Status.Text = Texts.Status.FailedToStartBackup
                Me.NotifyPanel.Visible = False
            ElseIf mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkippedRetry Or
                mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionTimeoutRetry Then
                Me.Status.Text = Texts.Status.FailedToStartBackup
                Me.InfoIcon.Image = My.Resources.exclamation
                ' The retry interval from the last connection settings is inserted into the
                ' message; for example a RetryInterval of 15 fills the message's placeholder with
                ' 15.
                Me.InfoText.Text = String.Format(Texts.FormSettings.BackupStartFailedConnectionSlow, mainForm.LastConnectionSettings.RetryInterval)
                Me.NotifyPanel.Visible = True
                Me.ButtonStartBackup.Visible = False
                Me.ButtonStopBackup.Visible = False
                Me.RetryLink.Text = Texts.FormSettings.RetryHyperlink
                ' Retry takes the upper slot and the warning link moves down to the lower one so
                ' both fit in the notify panel.
                Me.RetryLink.Location = New Point(278, 5)
                Me.RetryLink.Visible = True
                Me.WarningLink.Location = New Point(278, 22)
            ElseIf mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkipped Or
                mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionUserAbort Then
                Me.Status.Text = Texts.Status.BackupFailed
                Me.InfoIcon.Image = My.Resources.exclamation
                Me.InfoText.Text = Texts.FormSettings.BackupFailedConnectionSlow
                Me.NotifyPanel.Visible = True
                Me.ButtonStartBackup.Visible = False
                Me.ButtonStopBackup.Visible = False
                Me.RetryLink.Text = Texts.FormSettings.RetryHyperlink
                Me.RetryLink.Location = New Point(278, 5)
                Me.RetryLink.Visible = True
                Me.WarningLink.Location = New Point(278, 22)
            ElseIf mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkippedAlways Then
                Me.Status.Text = Texts.Status.FailedToStartBackup
                Me.InfoIcon.Image = My.Resources.exclamation
                Me.InfoText.Text = Texts.FormSettings.BackupStartFailedUnsuitableConnection
                Me.NotifyPanel.Visible = True
                Me.ButtonStartBackup.Visible = False
                Me.ButtonStopBackup.Visible = False
                Me.RetryLink.Text = Texts.FormSettings.RetryHyperlink
                Me.RetryLink.Location = New Point(278, 5)
                Me.RetryLink.Visible = True
                Me.WarningLink.Location = New Point(278, 22)
            ElseIf mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncFailed Then
                Me.Status.Text = Texts.Status.BackupFailed
                Me.NotifyPanel.Visible = False
            Else
                Me.Status.Text = Texts.Status.Idle
                Me.NotifyPanel.Visible = False
            End If
            ' Every idle case ends with Start and Options enabled, even when the buttons
            ' themselves are hidden.
            ButtonStopBackup.Enabled = False
            ButtonStartBackup.Enabled = True
            ButtonOptions.Enabled = True
            If Not PathHelper.PathBeingChecked Then DestinationPath.Enabled = True
        End If
    End Sub

    Private Sub SetNextSyncTime()
        ' A next time is shown only for daily time-span backups or when history backup is on, and
        ' only once a time has been set; the default Date counts as unset.
        If (BackupSettings.BackupType = SpbClient.Data.Enums.BackupType.BackupDailyAtTimeSpan Or BackupSettings.EnableHistoryBackup) And _
            _NextSyncTime <> Nothing Then
            Me.NextBackupTime.Text = _NextSyncTime.ToString("f")
        Else
            Me.NextBackupTime.Text = Texts.FormSettings.NoNextBackupTime
        End If
    End Sub

    Public Sub SetImageList()
        Try
            ' Failures, such as mainForm not being set yet, are ignored and the previous image
            ' list stays in place.
            AdPanel.ImageList = mainForm.ImageList
        Catch
        End Try
    End Sub

    Public Sub SetAnimation()
        Try
            ' Called from New after mainForm has been assigned; if that fails, the panel simply
            ' stays without animation.
            AdPanel.ImageList = mainForm.ImageList
            AdPanel.StartAnimation()
        Catch
        End Try
    End Sub

#Region "DestinationPath events"
    Private Sub DestinationPath_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles DestinationPath.Enter
        ' Keeps the box from ever holding keyboard focus, so a path cannot be typed by hand.
        MainPanel.Select()
    End Sub

    Private Sub DestinationPath_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs) Handles DestinationPath.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Left Then ShowDestinationBrowseDialog()
    End Sub

    Private Sub ClickHere_MouseClick(ByVal sender As Object, ByVal e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then ShowDestinationBrowseDialog()
    End Sub

    ''' <summary>
    ''' The supressSync argument is not read here; both callers get the same behaviour.
    ''' </summary>
    Protected Friend Sub ShowDestinationBrowseDialog(Optional ByVal supressSync As Boolean = True)
        MainPanel.Select()

        ' With profile management on, the profile window is used instead of the folder dialog,
        ' followed by the same profile refresh and timer reset that Options performs.
        If generalSettings.Default.AllowProfileManagement Then
            If formProfileManagement Is Nothing Then formProfileManagement = New FormProfileManagement()
            formProfileManagement.ShowForm(generalSettings, Me)

            mainForm.RefreshStartBackupProfiles()
            mainForm.SetTimer(True)

        Else
            DestinationDialog.SelectedPath = DestinationPath.Text

            ' Records whether there was no destination before the pick; only then is the timer
            ' reset with False once a new path is saved.
            Dim resetSyncIfExists As Boolean = String.IsNullOrEmpty(BackupSettings.DestinationPath)

            If DestinationDialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                ' Paths are compared case-insensitively, so picking the current folder with
                ' different casing saves nothing and starts no check.
                If Not String.IsNullOrEmpty(DestinationDialog.SelectedPath) AndAlso Not DestinationPath.Text.ToLower.Equals(DestinationDialog.SelectedPath.ToLower) Then
                    DestinationPath.Text = DestinationDialog.SelectedPath
                    BackupSettings.DestinationPath = DestinationDialog.SelectedPath
                    generalSettings.Save()
                    ' Starts the asynchronous existence check; DirectoryCheckerStarted and
                    ' DirectoryCheckerCompleted handle the results.
                    PathHelper.DirectoryExistsASync(DestinationPath.Text)
                    If resetSyncIfExists And BackupSettings.IsDefault("DestinationPath") Then
                        mainForm.SetTimer(False)
                    ElseIf resetSyncIfExists Then
                        mainForm.SetTimer(False)
                    End If
                    mainForm.UpdateUserInterface()
                End If
            Else
                ' A cancelled dialog still re-checks the existing path, so the availability
                ' warning is refreshed anyway.
                If Not String.IsNullOrEmpty(DestinationPath.Text) Then
                    PathHelper.DirectoryExistsASync(DestinationPath.Text)
                End If
            End If
        End If

        MainPanel.Select()
    End Sub

    Private Sub DirectoryCheckerCompleted(ByVal dirExists As Boolean)
        PathLoader.Visible = False
        DestinationPath.Enabled = True
        ' DestinationAvailable is set before UpdateUI runs, so the failed-check branch there sees
        ' the fresh result.
        Me.DestinationAvailable = dirExists
        ' Clears a stale unavailable status once the folder exists again; otherwise UpdateUI would
        ' keep showing the unavailable branch, which is checked before DestinationAvailable.
        If Me.DestinationAvailable AndAlso Me.mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable Then
            Me.mainForm.SyncStatus = Synchronization.FTMainSync.FTSyncStatus.SyncComplete
        End If
        mainForm.UpdateUserInterface()
        generalSettings.Save()
    End Sub

    Private Sub DirectoryCheckerStarted()
        ' The box stays disabled until the check completes; UpdateUI leaves it alone while
        ' PathHelper.PathBeingChecked is True.
        DestinationPath.Enabled = False
        PathLoader.Visible = True
    End Sub
#End Region

#Region "DestinationPath > Context Menu"
    Private Sub CopyToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles CopyToolStripMenuItem.Click
        Try
            ' Errors from the clipboard are ignored, so a failed copy leaves the clipboard
            ' unchanged.
            Clipboard.SetText(DestinationPath.Text)
        Catch
        End Try
    End Sub

    Private Sub ChangeToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ChangeToolStripMenuItem.Click
        ShowDestinationBrowseDialog()
    End Sub

    Private Sub ExploreToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ExploreToolStripMenuItem.Click
        Try
            ' Process.Start on a folder path opens it in the shell's file browser; errors such as
            ' a missing folder are ignored.
            If Not String.IsNullOrEmpty(DestinationPath.Text) Then Process.Start(DestinationPath.Text)
        Catch
        End Try
    End Sub
#End Region

    Private Sub AdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AdClose.Click
        ' The vendor page opens only when the user answers Yes; the panel itself is not hidden
        ' here.
        If MessageBox.Show(Me, Texts.Warnings.AdCloseClick, Texts.Warnings.ShowExchangeMessageCaption,
            MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            Try
                Process.Start("http://www.backup-vendor.example/Enterprise.aspx")
            Catch
            End Try
        End If
    End Sub

    Private Sub MoreInfo_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) _
        Handles WarningLink.LinkClicked
        Try

            ' The same link has two roles, matching the text UpdateUI gives it: activation when
            ' the product is not activated, otherwise context help.
            If Me.mainForm.NotActivated = True Then
                Me.mainForm.ActivateMenuItem.PerformClick()
            Else
                Me.mainForm.ProductLicensing.ShowContextHelp("Main_Safe_PST_Backup_Dialog_and_Notification_Area_Icon.htm")
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub ButtonHelp_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ButtonHelp.Click
        Try
            Call mainForm.ProductLicensing.ShowContextHelp(Nothing)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RetryLinkLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles RetryLink.LinkClicked
        ' Retry runs exactly the manual start path, including the counter reset and the folder
        ' picker when no destination is set.
        ButtonStartBackupClick(sender, e)
    End Sub

    Private Sub ButtonOptions_EnabledChanged(sender As Object, e As EventArgs) Handles ButtonOptions.EnabledChanged
        ' VB evaluates the equality before AndAlso, so the test is (Enabled equals path-is-empty)
        ' and profile management off; for example, enabling the button while the path is empty
        ' forces it back off.
        If Me.ButtonOptions.Enabled = String.IsNullOrEmpty(BackupSettings.DestinationPath) AndAlso Not generalSettings.Default.AllowProfileManagement Then
            Me.ButtonOptions.Enabled = False
        End If
    End Sub
End Class
End Namespace
