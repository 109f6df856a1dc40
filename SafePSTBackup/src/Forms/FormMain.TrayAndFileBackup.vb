' Runs the tray side of the main form and finishes file backups. UpdateUserInterface maps the
' current state (busy, not activated, suspended, missing destination, last SyncStatus, backupable
' stores, reachable destination) to one tray icon index, one tooltip and one set of enabled menu
' items, then refreshes the settings form. StartNextSynchronization takes one SyncItem from
' BackupItemQueue, keeps its profile in _backupSettings and runs a new FTMainSync.
' FileSynchronizerSyncComplete stores the outcome in SyncStatus, counts errors, flushes data,
' calls SetTimer and sets _syncNextProfile so the next queued profile can proceed. Per-user
' registry values under the product key control debug logging, the indexing thread and how often
' the completion balloon appears.
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Network
Imports JaldaRel.Settings
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider
Imports JaldaRel.ServiceClient.ServiceClient.Misc
Imports SafePSTBackup.Backup
Imports JaldaRel.FileSystem
Imports JaldaRel.Utils.SystemMonitor
Imports JaldaRel.Utils.SystemMonitor.SpaceUsage

Namespace Forms
    Partial Public Class FormMain
        Inherits Form


#Region ""

#Region "Declarations"

#Region "Enums"

#End Region

#Region "Delegates"
        ''' <summary>
        ''' SetTrayIcon uses this delegate to re-run itself on the form's UI thread when called from
        ''' another thread.
        ''' </summary>
        Private Delegate Sub SetTrayIconDelegate(ByRef icon As Icon)
        ' ReSharper disable UnusedMember.Global
        Public Delegate Function OnActivationLinkDelegate(ByVal httpLink As String) As String
        ' ReSharper restore UnusedMember.Global
#End Region

#Region "Class Variables"

#End Region
#End Region

#Region "Methods"
        ''' <summary>
        ''' Update User interface - tray icon, tooltip, menu etc.
        ''' </summary>
        Protected Friend Sub UpdateUserInterface()
            ' Runs before any state check, because the last branch below puts LastSyncFinishTime
            ' into the tooltip.
            GetLastSyncTime()

            If NotActivated Then
                ActivateMenuItem.Visible = True
            Else
                ActivateMenuItem.Visible = False
            End If

            ' The branches are tested in priority order and only the first true one applies. A
            ' running backup outranks activation, suspension, destination and last-result states.
            ' For example, a busy instance that is also suspended still gets icon index 1, with
            ' Start disabled and Break enabled.
            If IsBusy Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(1)

                StartBackupMenuItem.Enabled = False
                BreakBackupMenuItem.Enabled = True
                RemoveIconMenuItem.Enabled = True
                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.BackupInProgress)
            ElseIf NotActivated Then
                ' Not activated is the only state here in which Start, Break and Remove are all
                ' disabled.
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.FormSettings.NotActivatedWarning)
                StartBackupMenuItem.Enabled = False
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = False
            ElseIf IsBackupSuspended Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.Suspended)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.DestinationPathNotAvailable)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True

            ElseIf SyncStatus = FTMainSync.FTSyncStatus.SyncFailed Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.BackupFailed)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkippedRetry _
                Or SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkippedAlways _
                Or SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionTimeoutRetry _
                Or SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace Then
                'same action - enable menu buttons/ set error icons but tooltip set to failed to start backup
                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.FailedToStartBackup)

                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailed _
                Or SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkipped _
                Or SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionUserAbort Then

                ' These three start failures report BackupFailed, unlike the slow-connection
                ' retry/always/timeout and required-space cases above, which report
                ' FailedToStartBackup.
                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.BackupFailed)

                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf SyncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.DestinationPathNotAvailable)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf SyncStatus = FTMainSync.FTSyncStatus.NoFiles Then
                ' NoFiles uses icon index 0, the same as the idle state, rather than the error
                ' index 2.
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(0)

                Fixes.SetNotifyIconText(NotifyIconTray, Texts.FormSettings.NoFilesToBackup)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
            ElseIf FTOutlookProvider.GetAnyBackupableStores = False Then
                Fixes.SetNotifyIconText(NotifyIconTray, Texts.FormSettings.NoFilesToBackup)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True

                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(0)
            ElseIf FormSettings.DestinationAvailable = False Then
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(2)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True
                Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.DestinationPathNotAvailable)
            Else
                If _trayIcon IsNot Nothing Then _trayIcon.SetIcon(0)
                StartBackupMenuItem.Enabled = True
                BreakBackupMenuItem.Enabled = False
                RemoveIconMenuItem.Enabled = True

                ' A year of 2000 or earlier, such as the default Date value of year 1, shows Idle.
                ' Any later finish time is shown in the full date/short time "f" format after the
                ' LastBackup text.
                If LastSyncFinishTime.Year > 2000 Then
                    Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.LastBackup & " " & LastSyncFinishTime.ToString("f"))
                Else
                    Fixes.SetNotifyIconText(NotifyIconTray, Texts.Status.Idle)
                End If
            End If


            'update ui controls
            FormSettings.UpdateUI()
        End Sub

        ''' <summary>
        ''' Invoke blocks until the marshalled call finishes. The re-entered call sees
        ''' InvokeRequired as False and assigns the icon on the UI thread.
        ''' </summary>
        Protected Friend Sub SetTrayIcon(ByRef _icon As System.Drawing.Icon)
            If Me.InvokeRequired Then
                Me.Invoke(New SetTrayIconDelegate(AddressOf SetTrayIcon), _icon)
                Return
            End If

            'Assign icon to tray icon
            NotifyIconTray.Icon = _icon
        End Sub

        ''' <summary>
        ''' Re-reads general settings. It returns early when licensing fails to initialise or the
        ''' product is not activated, so in that case neither the timer nor the tray is refreshed.
        ''' </summary>
        Protected Friend Sub ReloadConfiguration()
            GeneralSettings.Reload()

            If InitProductLicensing() = False OrElse NotActivated = True Then Return

            If String.IsNullOrEmpty(BackupSettings.DestinationPath) = False Then SetTimer(False, True)

            UpdateUserInterface()
        End Sub

        ''' <summary>
        ''' Returns at once when no backup is running; otherwise it asks both synchronizers to stop.
        ''' </summary>
        Protected Friend Sub StopSynchronization()
            If IsBusy = False Then Return

            MainSynchronizer.StopSynchronization()

            FileSynchronizer.StopSynchronization()
        End Sub
#End Region

#Region "Functions"

        Public Sub ConfigureLocalLog(ByVal TruncateWhenExceed As Integer, ByVal TruncateLogsTo As Integer)
            ' Starts at 0, so debug logging is switched on only when DebugLog is read as 1.
            Dim debugLogging As Object = 0

            ' Logs go under the user's ApplicationData folder, in braveBex\<ProductShortname>\Logs.
            _logFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "braveBex")
            _logFolder = Path.Combine(_logFolder, ProductShortname & "\Logs")

            ' The main log is named after ProductShortname with "_Free" appended, and the same
            ' truncation limits are passed to the debug log below.
            FTLog.Configure(_logFolder, ProductShortname & "_Free", TruncateWhenExceed, TruncateLogsTo)

            RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortname, "DebugLog", debugLogging)

            If CInt(debugLogging) = 1 Then
                FTLog.ConfigureDebug(_logFolder, TruncateWhenExceed, TruncateLogsTo)
            End If
        End Sub


        Public Function UseIndexingThread() As Boolean
            ' The starting value of 1 and the final Return True mean the indexing thread is used
            ' unless IndexingThread is read successfully with a value other than 1. For example, a
            ' value of 0 returns False, and a failed read returns True.
            Dim indexingThread As Object = 1

            If RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortname, "IndexingThread", indexingThread) Then
                If CInt(indexingThread) = 1 Then
                    Return True
                End If
                Return False
            End If
            Return True
        End Function

#Region "Balloon Tip"
        ''' <summary>
        ''' The date[2] value holds a FILETIME tick count written when a balloon is closed or
        ''' clicked. A value of 0 or less returns True, meaning the balloon is due.
        ''' </summary>
        Private Function NeedToShowBalloon() As Boolean
            Dim dateOfBallonShownInt As Object = 0

            RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortname, "date[2]", dateOfBallonShownInt)

            If CLng(dateOfBallonShownInt) > 0 Then
                Dim dateOfBallonShown As Date = Date.FromFileTime(CLng(dateOfBallonShownInt))
                ' The balloon is due again once 14 days have passed. For example, if it was last
                ' closed on the 1st at noon, it is due from noon on the 15th.
                If Date.Now.AddDays(-14) >= dateOfBallonShown Then
                    Return True
                End If
                Return False
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' Records the time only when not suspended. While suspended, the balloon on screen is the
        ''' suspension notice shown on resume, so closing it does not restart the 14-day interval.
        ''' </summary>
        Private Sub NotifyIconTray_BalloonTipClosed(ByVal sender As Object, ByVal e As EventArgs) Handles NotifyIconTray.BalloonTipClosed
            If IsBackupSuspended Then Return
            RegistryHelper.WriteRegistryValue(1, "Software\braveBex\" & ProductShortname, "date[2]", Date.Now.ToFileTime.ToString)
        End Sub

        ''' <summary>
        ''' Any exception, including one from Process.Start, is swallowed, and the registry write is
        ''' then skipped, so the balloon can come back on the next completed backup.
        ''' </summary>
        Private Sub NotifyIconTray_BalloonTipClicked(ByVal sender As Object, ByVal e As EventArgs) Handles NotifyIconTray.BalloonTipClicked
            Try
                If IsBackupSuspended Then Return

                System.Diagnostics.Process.Start("http://www.backup-product.example/Enterprise.aspx")
                RegistryHelper.WriteRegistryValue(1, "Software\braveBex\" & ProductShortname, "date[2]", Date.Now.ToFileTime.ToString)
            Catch
            End Try
        End Sub
#End Region

#Region "Form Controls"

        Private Sub HowToRestoreMenuItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles HowToRestoreMenuItem.Click
            Try
                ' Opens a fixed help topic. Failures are ignored so a menu click never raises an
                ' error.
                ProductLicensing.ShowContextHelp("PST_Backup_and_Restore.htm")
            Catch ex As Exception
            End Try
        End Sub

        Private Sub GoEnterpriseMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles GoEnterpriseMenuItem.Click
            Try
                System.Diagnostics.Process.Start("http://www.backup-product.example/Enterprise.aspx")
            Catch ex As Exception
            End Try
        End Sub

        Private Sub HelpMenuItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles HelpMenuItem.Click
            Try
                ProductLicensing.ShowContextHelp(Nothing)
            Catch ex As Exception
            End Try
        End Sub

        Private Sub ActivateMenuItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles ActivateMenuItem.Click
            Try
                ' Activate is called with an empty string and the licensing state is then re-read.
                ' Only a successful, activated result refreshes the tray and reports this
                ' instance.
                ProductLicensing.Activate("")
                If InitProductLicensing() = False OrElse NotActivated = True Then Return

                UpdateUserInterface()

                If Client.IsConnected Then
                    ' Monitor data is gathered for every configured profile by name, logged, and
                    ' submitted under the same client id.
                    Dim profileData As Dictionary(Of String, MonitorData) = GetMonitorData(GeneralSettings.Profiles.Select(Function(x) x.Name).ToList())
                    LogClientInstance(Client.ClientId, profileData)
                    Client.SubmitClientInstance(Client.ClientId, profileData)
                End If
            Catch ex As Exception
            End Try
        End Sub


        Private Sub SuspendMenuItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles SuspendMenuItem.Click
            ' IsBackupSuspended follows the item's Checked state. Resuming clears
            ' BackupSkippedOnSuspend and calls SetTimer; suspending only refreshes the tray so the
            ' Suspended icon and tooltip appear.
            IsBackupSuspended = SuspendMenuItem.Checked
            If IsBackupSuspended = False Then
                BackupSkippedOnSuspend = False
                SetTimer(False, False)
            Else
                UpdateUserInterface()
            End If
        End Sub

#End Region

#End Region

#Region "Functions"

#Region "Suspend / Sleep"
        ''' <summary>
        ''' On Resume while suspended, a reminder balloon is shown for 5000 ms. On Suspend, any
        ''' running backup is stopped before the machine sleeps. Other modes are only logged.
        ''' </summary>
        Private Sub SystemEventsPowerModeChanged(ByVal sender As Object, ByVal e As Microsoft.Win32.PowerModeChangedEventArgs)
            If e.Mode = PowerModes.Resume Then
                FTLog.Information(Texts.Information.PowerModesResume)

                If IsBackupSuspended Then NotifyIconTray.ShowBalloonTip(5000, Texts.FormMain.BalloonTipTitleSuspended, Texts.FormMain.BalloonTipTextSuspended, ToolTipIcon.Info)
            ElseIf e.Mode = PowerModes.StatusChange Then
                FTLog.Information(Texts.Information.PowerModesStatusChange)
            ElseIf e.Mode = PowerModes.Suspend Then
                FTLog.Information(Texts.Information.PowerModesSuspend)
                StopSynchronization()
            End If
        End Sub
#End Region

#Region "Tray Icon"

#End Region



#Region "Synchronization"

#Region "Main Synchronizer"

        ''' <summary>
        ''' Both synchronizers route their log reports through SendLogReport with the same
        ''' arguments.
        ''' </summary>
        Private Sub MainSynchronizerReportBackupLog(ByVal SyncStatus As FTMainSync.FTSyncStatus, ByVal syncErrors As FTSyncErrors, settings As IFTSettings) Handles _mainSynchronizer.ReportBackupLog
            SendLogReport(SyncStatus, syncErrors, settings)
        End Sub

        Private Sub FileSynchronizerReportBackupLog(ByVal SyncStatus As FTMainSync.FTSyncStatus, ByVal syncErrors As FTSyncErrors, settings As IFTSettings) Handles _fileSynchronizer.ReportBackupLog
            SendLogReport(SyncStatus, syncErrors, settings)
        End Sub

#Region "File Synchronizer"

        ''' <summary>
        ''' The Finally block calls SetTimer whatever the outcome and forces garbage collection
        ''' unless NoGC is set. After that, client info is reported, _syncNextProfile is set so
        ''' waiters can start the next queued profile, _backupSettings is cleared, and
        ''' ScheduledActions is told the action is done.
        ''' </summary>
        Private Sub FileSynchronizerSyncComplete(ByVal _syncStatus As FTMainSync.FTSyncStatus, ByVal syncErrors As FTSyncErrors, ByVal scheduled As Boolean, settings As IFTSettings) Handles _fileSynchronizer.SyncComplete
            Try
                'enable timers
                Synchronizing = False
                ' UpdateUserInterface reads SyncStatus to choose the tray icon and tooltip, so the
                ' result is stored before the status is handled.
                SyncStatus = _syncStatus

                Select Case _syncStatus
                    Case FTMainSync.FTSyncStatus.DestinationNotAvailable 'destination not available
                        ' Static keeps this count across calls on the same form instance. A
                        ' successful backup does not reset it; it returns to 0 only when the limit
                        ' below is reached.
                        Static numberOfDestinationPathCheck As Integer

                        ' Only scheduled runs log the unavailable destination and add to the
                        ' DestinationFolder error counter.
                        If scheduled Then
                            FTLog.Error(String.Format(Texts.Errors.DestFldNotAvail, settings.DestinationPath))
                            IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Texts.Errors.DestFldNotAvail, settings.DestinationPath), CType(settings, FTProfile).Name)
                            FTErrorCounter.Default.Save()
                        End If

                        Dim destinationFolderCheck As Integer = settings.Default.DestinationFolderCheck

                        ' With DestinationFolderCheck set to 3, the checker is started on the
                        ' first three failures (count 0, 1, 2). On the fourth failure the count is
                        ' 3, so PathChecker stops and the count resets. A limit of 0 or less never
                        ' stops it.
                        If numberOfDestinationPathCheck >= destinationFolderCheck And destinationFolderCheck > 0 Then
                            PathChecker.Stop()
                            numberOfDestinationPathCheck = 0

                            Exit Select
                        End If

                        ' When SetPathCheckerInterval returns False, the checker is not started
                        ' and the count does not increase.
                        If SetPathCheckerInterval() = False Then Exit Select

                        ' First throws when no profile name matches, ignoring case. The Catch then
                        ' logs the error, which skips the flush and the dispose below, but the
                        ' Finally block still runs.
                        Dim profile = GeneralSettings.Profiles.First(Function(x) x.Name.Equals(CType(settings, FTProfile).Name, StringComparison.InvariantCultureIgnoreCase))

                        PathChecker.Tag = profile
                        PathChecker.Start()

                        numberOfDestinationPathCheck += 1
                    Case FTMainSync.FTSyncStatus.SourceNotAvailable 'pst folder(s) not found
                        FTLog.Error(Texts.Errors.SrcPathErr)
                        IncreaseErrorCounter(FTErrorCounter.Default.ErrorCount, Texts.Errors.SrcPathErr, CType(settings, FTProfile).Name)
                        FTErrorCounter.Default.Save()
                    Case FTMainSync.FTSyncStatus.SyncFailed
                        ' Each failed store's full path goes on its own line. For example, two
                        ' failures give "Backup of 2 storage(s) has failed" followed by two paths;
                        ' with no failures the list is empty.
                        Dim failedText As String = "Backup of {0} storage(s) has failed. Failed files:" & Environment.NewLine & "{1}"
                        Dim failedStoreNames As String = ""

                        If syncErrors.Failed > 0 Then
                            For Each store As FTFailedStore In syncErrors.FailedStores
                                failedStoreNames &= store.PstFullPath & Environment.NewLine
                            Next
                        End If

                        IncreaseErrorCounter(FTErrorCounter.Default.Other, String.Format(failedText, syncErrors.Failed, failedStoreNames), CType(settings, FTProfile).Name)
                        FTErrorCounter.Default.Save()
                    Case FTMainSync.FTSyncStatus.SyncComplete
                        If NeedToShowBalloon() Then
                            Try
                                ' BalloonTipText holds several tips separated by semicolons. One
                                ' is picked at random and shown for 2*60*1000 ms, which is two
                                ' minutes.
                                Dim strings As New List(Of String)(Texts.FormMain.BalloonTipText.Split(";"c))

                                If strings.Count > 0 Then
                                    Const min As Integer = 0
                                    Dim max As Integer = strings.Count - 1
                                    Dim randomNum As New Random()
                                    ' The upper bound of Random.Next is exclusive, so max + 1 lets
                                    ' the last tip be chosen. With three tips, cnt is 0, 1 or 2.
                                    Dim cnt As Integer = randomNum.Next(min, max + 1)
                                    NotifyIconTray.ShowBalloonTip(2 * 60 * 1000, Texts.FormMain.BallonTipTitle, strings(cnt), ToolTipIcon.Info)
                                End If
                            Catch
                            End Try
                        End If

                    Case FTMainSync.FTSyncStatus.NoFiles

                    Case Else

                End Select

                FTLog.Debug("SyncStatus handled. Flushing Sync info to Database. MainSynchronizer_SyncComplete()")

                'Flush data to database
                FlushSyncInformation(syncErrors, settings)

                ' Releases the synchronizer and clears the field. Both steps are skipped if any
                ' earlier step in the Try throws.
                FileSynchronizer.Dispose()
                FileSynchronizer = Nothing

            Catch ex As Exception
                FTLog.Error(ex)
            Finally
                SetTimer(False, False)

                Try
                    If NoGC = False Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try

                Try
                    If NoGC = False Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try
            End Try

            ' The storage used is computed from the same BackupFiles collection whose count is
            ' sent.
            SendClientInfo(CType(settings, FTProfile), False, syncErrors.BackupFiles.Count, GetStorageUsed(syncErrors.BackupFiles))

            ' Setting _syncNextProfile releases whatever waits on it to start the next profile.
            ' _backupSettings, assigned in StartNextSynchronization, is cleared after that.
            _syncNextProfile.Set()
            _backupSettings = Nothing
            ScheduledActions.ActionCompleted()
        End Sub

#End Region

        Private Sub ConTestTimerTick(sender As Object, e As EventArgs) Handles ConTestTimer.Tick
            Try
                ' Stops the timer first so each arming fires only once. If a backup is already
                ' running, the method gives up without restarting the timer.
                ConTestTimer.Stop()
                If IsBusy Then Return

                ' ConTestTimer.Tag holds the scheduled profile whose start was put off.
                If EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, True, False, BackupRequestStatus.None, ConTestTimer.Tag) Then
                    ' Synchronization starts only when the exact profile was queued successfully.
                    StartSynchronization()
                End If
            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

#End Region

        Private Sub StartNextSynchronization()
            'update interface
            Synchronizing = True
            ' Synchronizing is set before the tray refresh and the dequeue.
            UpdateUserInterface()

            Dim item As SyncItem = BackupItemQueue.Dequeue()

            ' Holds the dequeued profile until FileSynchronizerSyncComplete sets it back to
            ' Nothing.
            _backupSettings = item.Profile

            ' The item's Profile can be Nothing, and the log line then says so in place of a name.
            If Not (item.Profile Is Nothing) Then
                FTLog.Debug(String.Format("[Synchronization Starter] Removed SyncItem from BackupItemQueue. [ProfileName: {0}] - [ScheduledSync: {1}] - [HistorySync: {2}] - [BackupRequestStatus: {3}]", item.Profile.Name, item.Schduled, item.HistoryBackup, item.BackupRequestStatus.ToString))
            Else
                FTLog.Debug(String.Format("[Synchronization Starter] Removed SyncItem from BackupItemQueue. [ProfileName: PROFILE IS NULL] - [ScheduledSync: {0}] - [HistorySync: {1}] - [BackupRequestStatus: {2}]", item.Schduled, item.HistoryBackup, item.BackupRequestStatus.ToString))
            End If

            FormSettings.UpdateUI()

            FTLog.Debug("[Synchronization Starter] Using FTMainSync for synchronization.")

            ' A new FTMainSync is created for each run and replaces any earlier MainSynchronizer.
            MainSynchronizer = New FTMainSync()
            MainSynchronizer.Synchronize(BackupSettings, item.Schduled, item.Profile, item.HistoryBackup, item.BackupRequestStatus)

            If RegistryHelper.GetOutlookVesion > 9 Then
                SendClientInfo(Nothing, True, -1, -1L)
            Else
                SendClientInfo(Nothing, True, -1, -1L)
            End If
        End Sub

#End Region

#End Region
#End Region
    End Class
End Namespace
