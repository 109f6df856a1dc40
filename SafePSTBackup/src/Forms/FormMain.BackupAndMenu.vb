' Handles the end of each backup run, along with the tray menu, command-line, window-message and
' timer events around it. When the synchronizer raises SyncComplete, the handler sorts the result
' status, updates and saves the FTErrorCounter.Default counters, and arms PathChecker or
' ConTestTimer to retry. It then writes the sync information and, in its Finally block, reports to
' the monitor client and rearms the main timer. After that it signals _syncNextProfile so the next
' queued profile can run. Menu clicks fill BackupItemQueue through EnqueueBackupProfiles and then
' call StartSynchronization, whose completion comes back to this handler.
Imports System.Threading
Imports JaldaRel.Helpers.ListExtension
Imports JaldaRel.Utils.SystemMonitor
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports SafePSTBackup.Synchronization

Namespace Forms
    Partial Public Class FormMain
        Inherits System.Windows.Forms.Form

#Region "      Private Properties and variables    "

#End Region

#Region "      Components Initialization           "

#End Region

#Region "      Synchronization                     "

#Region "      - Backup methods -"


#End Region

        ''' <summary>
        ''' Receives each SyncComplete event. settings is the profile that ran, and DirectCast turns
        ''' it into an FTProfile to name the error counter entry. If any other IFTSettings type
        ''' arrives, the cast throws, and the Catch below logs the exception.
        ''' </summary>
        Private Sub MainSynchronizerSyncComplete(ByVal _syncStatus As FTMainSync.FTSyncStatus, _
                                                 ByVal syncErrors As JaldaRel.Helpers.FTSyncErrors, _
                                                 ByVal scheduled As Boolean, _
                                                 ByVal connType As ConnectionType, _
                                                 ByVal testResults As ConnectionTestResults, _
                                                 ByVal settings As JaldaRel.Settings.IFTSettings) _
        Handles _mainSynchronizer.SyncComplete
            Try

                ' Clears the running flag first, so later steps see no sync in progress.
                ' SyncStatus may still be overwritten below by the slow-connection branch.
                Synchronizing = False
                SyncStatus = _syncStatus

                Select Case _syncStatus
                        '  check if folders are available
                    Case FTMainSync.FTSyncStatus.DestinationNotAvailable

                        ' A Static local keeps its value between calls of this handler. It counts
                        ' how many times PathChecker has been restarted for an unavailable
                        ' destination.
                        Static pathCheckerIterator As Integer = 0

                        ' Only scheduled runs log and count the missing destination. Manual runs
                        ' go straight to the recheck logic below.
                        If scheduled Then
                            JaldaRel.Log.FTLog.Error(String.Format(JaldaRel.Helpers.Texts.Errors.DestFldNotAvail,
                                                                  settings.DestinationPath))
                            IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder,
                                                 String.Format(JaldaRel.Helpers.Texts.Errors.DestFldNotAvail,
                                                               settings.DestinationPath),
                                                 DirectCast(settings, JaldaRel.Settings.FTProfile).Name)
                            FTErrorCounter.Default.Save()
                        End If

                        Dim _checkInterval As Integer = settings.Default.DestinationFolderCheck

                        ' With DestinationFolderCheck = 3, PathChecker is started three times
                        ' (counter 1, 2, 3). The fourth DestinationNotAvailable stops it and
                        ' resets the counter to 0. A value of 0 turns the limit off, so the
                        ' checker restarts whenever SetPathCheckerInterval returns True.
                        If pathCheckerIterator >= _checkInterval And _checkInterval > 0 Then
                            PathChecker.Stop()
                            pathCheckerIterator = 0

                        ElseIf SetPathCheckerInterval() Then
                            ' The tag holds the matching profile object from GeneralSettings,
                            ' found with Equals, rather than the passed settings reference. First
                            ' throws if no profile matches, and the outer Catch logs that.
                            PathChecker.Tag = GeneralSettings.Profiles.First(Function(p) p.Equals(settings))
                            PathChecker.Start()
                            pathCheckerIterator += 1
                        End If

                    Case FTMainSync.FTSyncStatus.SourceNotAvailable

                        JaldaRel.Log.FTLog.Error(JaldaRel.Helpers.Texts.Errors.SrcPathErr)
                        IncreaseErrorCounter(FTErrorCounter.Default.ErrorCount, _
                                             JaldaRel.Helpers.Texts.Errors.SrcPathErr, _
                                             DirectCast(settings, JaldaRel.Settings.FTProfile).Name)
                        FTErrorCounter.Default.Save()

                    Case FTMainSync.FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace
                        ' not enough required free space on destination
                        IncreaseErrorCounter(FTErrorCounter.Default.DestinationRequiredSpace, _
                                             "Not enough free space in destination directory.", _
                                             DirectCast(settings, JaldaRel.Settings.FTProfile).Name)
                        FTErrorCounter.Default.Save()

                    Case FTMainSync.FTSyncStatus.SyncFailed
                        ' error counters increase
                        Dim errLog As String = "Backup of {0} storage(s) has failed. Failed files:" & _
                                               Environment.NewLine & _
                                               "{1}"
                        Dim failedStores As String = ""
                        ' FailedStores is only walked when at least one store failed. With two
                        ' failed stores a.pst and b.pst, the text becomes each path followed by a
                        ' newline, and it is formatted into errLog together with the count 2.
                        If syncErrors.Failed > 0 Then
                            failedStores = syncErrors.FailedStores.Aggregate(failedStores,
                                                                             Function(current, store) _
                                                                             current & store.PstFullPath &
                                                                             Environment.NewLine)
                        End If

                        IncreaseErrorCounter(FTErrorCounter.Default.Other, _
                                             String.Format(errLog, syncErrors.Failed, failedStores), _
                                             DirectCast(settings, JaldaRel.Settings.FTProfile).Name)
                        FTErrorCounter.Default.Save()

                    ' Completed, stopped and slow-connection-completed runs all count as successes
                    ' here. They reset the slow-connection counter for the connection type used,
                    ' so the retry budget starts fresh for the next run.
                    Case FTMainSync.FTSyncStatus.SyncComplete, _
                         FTMainSync.FTSyncStatus.SyncStopped, _
                         FTMainSync.FTSyncStatus.SyncCompleteSlowConnection

                        'Show a balloontip about a successfull synchronization
                        If NeedToShowBalloon() Then
                            Try
                                ' BalloonTipText holds semicolon-separated alternatives, and one
                                ' is chosen at random. Random.Next excludes its upper bound, so
                                ' with three texts the index is 0, 1 or 2.
                                Dim balloontexts As New List(Of String)(JaldaRel.Helpers.Texts.FormMain.BalloonTipText.Split(";"c))
                                If balloontexts.Count > 0 Then
                                    Dim randombaloonnumber As Integer = New Random().Next(0,
                                                                                           balloontexts.Count)
                                    ' The first argument is the display time in milliseconds
                                    ' (120000, that is two minutes).
                                    NotifyIconTray.ShowBalloonTip(120000,
                                                                  JaldaRel.Helpers.Texts.FormMain.BallonTipTitle,
                                                                  balloontexts(randombaloonnumber),
                                                                  System.Windows.Forms.ToolTipIcon.Info)
                                End If
                            Catch 'in rare occasions this balloon tip can't be shown and raises empty catched exception
                            End Try

                        End If

                        Select Case connType
                            Case ConnectionType.LAN
                                FTErrorCounter.Default.ConnectionSlowLan = 0
                            Case ConnectionType.WAN
                                FTErrorCounter.Default.ConnectionSlowWan = 0
                            Case ConnectionType.Other
                                FTErrorCounter.Default.ConnectionSlowOther = 0
                            ' Any connection type other than LAN, WAN or Other maps to the
                            ' IP-range counter. The same mapping appears twice more in the
                            ' slow-connection branch, and all three must stay in step.
                            Case Else
                                FTErrorCounter.Default.ConnectionSlowIPRange = 0
                        End Select

                        FTErrorCounter.Default.Save()

                    ' The counter for the current connection type is copied into a local, changed,
                    ' and then written back to FTErrorCounter.Default at the end of this branch.
                    Case FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkippedRetry, _
                         FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionTimeoutRetry
                        'Backup is set to wait for a proper connection before executing
                        Dim connectionOptions As JaldaRel.Settings.FTConnection
                        Dim connectionErrorCounter As Integer
                        If connType = ConnectionType.LAN Then
                            connectionOptions = settings.Default.ConnectionLan
                            connectionErrorCounter = FTErrorCounter.Default.ConnectionSlowLan
                        ElseIf connType = ConnectionType.WAN Then
                            connectionOptions = settings.Default.ConnectionWan
                            connectionErrorCounter = FTErrorCounter.Default.ConnectionSlowWan
                        ElseIf connType = ConnectionType.Other Then
                            connectionOptions = settings.Default.ConnectionOther
                            connectionErrorCounter = FTErrorCounter.Default.ConnectionSlowOther
                        Else
                            connectionOptions = settings.Default.ConnectionIPRange
                            connectionErrorCounter = FTErrorCounter.Default.ConnectionSlowIPRange
                        End If
                        ' Keeps the connection options of the last slow-connection result so other
                        ' code can read them.
                        LastConnectionSettings = connectionOptions

                        ' RetryInterval acts as minutes between retries (it is multiplied by 60000
                        ' for the timer), and RetryTimes as the retry limit. Example: RetryTimes 3
                        ' and RetryInterval 10 give three slow results that raise the counter to
                        ' 1, 2 and 3, each restarting ConTestTimer at 600000 ms. The fourth slow
                        ' result finds 3 >= 3, stops the timer, logs the report, resets the
                        ' counter and marks the run skipped.
                        Dim maxRetries As Integer = connectionOptions.RetryInterval
                        Dim attemptCount As Integer = connectionOptions.RetryTimes
                        ' Retries happen only for scheduled runs where both settings are positive.
                        ' Manual runs, or a zero setting, fall to the Else branch, which logs and
                        ' skips at once.
                        If attemptCount > 0 And maxRetries > 0 And scheduled Then
                            If connectionErrorCounter >= attemptCount Then
                                'the maximum allowed runs for this type of backup has reached
                                ConTestTimer.Stop()
                                connectionErrorCounter = 0
                                ' The full report needs connection test results; without them only
                                ' the attempt count is logged.
                                If testResults IsNot Nothing Then
                                    JaldaRel.Log.FTLog.Error(String.Format(JaldaRel.Helpers.Texts.Errors.SlowConnectionReport,
                                                                          {attemptCount,
                                                                           testResults.Type.ToString,
                                                                           testResults.Ping.ToString("00.##"),
                                                                           testResults.PingAllowed,
                                                                           testResults.Utilization.ToString(
                                                                               "00.##"),
                                                                           testResults.UtilizationAllowed,
                                                                           testResults.Speed.ToString("00.##"),
                                                                           testResults.TimeLimitCalculated,
                                                                           testResults.TimeLimitUsed,
                                                                           testResults.UpdateSize.ToString(
                                                                               "00.##")}))

                                Else
                                    JaldaRel.Log.FTLog.Error(String.Format(JaldaRel.Helpers.Texts.Errors.
                                                                           SlowConnectionReportShort,
                                                                           attemptCount.ToString))
                                End If
                                ' Replaces the status set at the top, so the run reads as skipped
                                ' instead of waiting for a retry.
                                SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkipped
                            Else
                                connectionErrorCounter += 1
                                ConTestTimer.Interval = 60000 * maxRetries
                                ' As with PathChecker, the timer tag carries the matching
                                ' GeneralSettings profile so the retry knows what to back up.
                                ConTestTimer.Tag = GeneralSettings.Profiles.First(Function(p) p.Equals(settings))
                                ConTestTimer.Start()
                            End If

                        Else
                            connectionErrorCounter = 0
                            SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailedSlowConnectionSkipped
                            If testResults IsNot Nothing Then
                                JaldaRel.Log.FTLog.Error(String.Format(JaldaRel.Helpers.Texts.Errors.SlowConnectionReport,
                                                                      {attemptCount,
                                                                       testResults.Type.ToString,
                                                                       testResults.Ping.ToString("00.##"),
                                                                       testResults.PingAllowed,
                                                                       testResults.Utilization.ToString("00.##"),
                                                                       testResults.UtilizationAllowed,
                                                                       testResults.Speed.ToString("00.##"),
                                                                       testResults.TimeLimitCalculated,
                                                                       testResults.TimeLimitUsed,
                                                                       testResults.UpdateSize.ToString(
                                                                           "00.##")}))
                            Else
                                JaldaRel.Log.FTLog.Error(String.Format(JaldaRel.Helpers.Texts.Errors.
                                                                       SlowConnectionReportShort,
                                                                       attemptCount.ToString))
                            End If
                        End If

                        If connType = ConnectionType.LAN Then
                            FTErrorCounter.Default.ConnectionSlowLan = connectionErrorCounter
                        ElseIf connType = ConnectionType.WAN Then
                            FTErrorCounter.Default.ConnectionSlowWan = connectionErrorCounter
                        ElseIf connType = ConnectionType.Other Then
                            FTErrorCounter.Default.ConnectionSlowOther = connectionErrorCounter
                        Else
                            FTErrorCounter.Default.ConnectionSlowIPRange = connectionErrorCounter
                        End If

                        FTErrorCounter.Default.Save()

                End Select

                If _syncStatus = 0 Then
                    FormSettings.DestinationAvailable = True
                End If

                JaldaRel.Log.FTLog.Debug("SyncStatus handled. Flushing Sync info to Database. MainSynchronizer_SyncComplete()")
                ' write information to database
                If Not _syncStatus = FTMainSync.FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace Then
                    FlushSyncInformation(syncErrors, settings)
                End If

                'release memory
                MainSynchronizer.Dispose()
                MainSynchronizer = Nothing

            Catch ex As Exception
                JaldaRel.Log.FTLog.Error(ex)
            Finally

                ' Runs even when the handling above threw. It reports the backup file count and
                ' the storage used by those files, then rearms the main timer through
                ' SetTimer(True, False).
                SendClientInfo(settings, False, syncErrors.BackupFiles.Count, GetStorageUsed(syncErrors.BackupFiles))

                SetTimer(True, False)

                Try
                    ' ModuleMains.NoGC turns off the forced collections. Each collect-and-wait
                    ' pair is wrapped on its own so a failure is ignored.
                    If Not ModuleMains.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try

                Try
                    If Not ModuleMains.NoGC Then
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                Catch
                End Try

            End Try

            ' Placed after the Try block so it runs once the Finally work is done. Signalling
            ' _syncNextProfile lets the next queued profile start, _backupSettings is released,
            ' and the scheduler is told the action finished.
            _syncNextProfile.Set()
            _backupSettings = Nothing

            ScheduledActions.ActionCompleted()
        End Sub

        ''' <summary>
        ''' Fills LastSyncTime and LastSyncFinishTime from the database and returns the start time
        ''' only.
        ''' </summary>
        Public Function GetLastSyncTime() As DateTime
            JaldaRel.Database.FTDbProvider.GetSyncInformation(False, Nothing, False, LastSyncTime, LastSyncFinishTime)

            Return LastSyncTime
        End Function

#Region "Starting backup from Popup menu"

        Private Sub OpenSettingsMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles OpenSettingsMenuItem.Click
            ShowSettings()
        End Sub

        ''' <summary>
        ''' Brings the most specific open settings window to the front: the options dialog when it
        ''' is visible, otherwise the settings form. When the settings form is hidden, it is shown
        ''' with GeneralSettings and this form.
        ''' </summary>
        Private Sub ShowSettings()
            Try
                If FormSettings.Visible Then
                    If FormSettings.formOptions IsNot Nothing Then
                        If FormSettings.formOptions.Visible Then
                            FormSettings.formOptions.Activate()
                        Else
                            FormSettings.Activate()
                        End If
                    Else
                        FormSettings.Activate()
                    End If
                Else
                    FormSettings.ShowForm(GeneralSettings, Me)
                End If
            Catch ex As Exception
                JaldaRel.Log.FTLog.Error(ex)
            End Try
        End Sub

        Private Sub BreakBackupMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles BreakBackupMenuItem.Click
            StopSynchronization()
        End Sub

        ''' <summary>
        ''' Selects how EnqueueBackupProfiles picks profiles. Undefined, and any value not listed,
        ''' queues an item with no profile.
        ''' </summary>
        Public Enum EnqueueProfileType
            StartAll
            AnyFirst
            ExactProfile
            Undefined
        End Enum

        ''' <summary>
        ''' StartAll queues each profile that is enabled, defined and has a destination path, and
        ''' returns True even when nothing was added. ExactProfile queues startProfile, or nothing
        ''' when it is Nothing. AnyFirst takes the first enabled, defined profile without checking
        ''' its destination. Any exception falls back to an item with no profile. Items that
        ''' Contains reports as already queued are skipped, and the function returns False.
        ''' </summary>
        Public Function EnqueueBackupProfiles(equeueProfileType As EnqueueProfileType, scheduledBackup As Boolean, historyBackup As Boolean, requestStatus As SafePSTMonitor.Common.Data.BackupRequestStatus, Optional startProfile As JaldaRel.Settings.FTProfile = Nothing) As Boolean
            Dim queueItem As SyncItem = Nothing
            Try

                Select Case equeueProfileType
                    Case EnqueueProfileType.StartAll
                        For Each profile As JaldaRel.Settings.FTProfile In GeneralSettings.Profiles
                            If Not profile.Disabled AndAlso Not profile.IsProfileUndefined AndAlso Not String.IsNullOrEmpty(profile.DestinationPath) Then
                                queueItem = New SyncItem(scheduledBackup, historyBackup, profile, requestStatus)
                                ' StartAll enqueues inside the loop and returns early, so it never
                                ' reaches the shared enqueue step below.
                                If queueItem IsNot Nothing AndAlso Not BackupItemQueue.Contains(queueItem) Then
                                    BackupItemQueue.Enqueue(queueItem)
                                End If
                            End If
                        Next
                        Return True
                    Case EnqueueProfileType.ExactProfile
                        If startProfile IsNot Nothing Then
                            queueItem = New SyncItem(scheduledBackup, historyBackup, startProfile, requestStatus)
                        End If
                    Case EnqueueProfileType.AnyFirst
                        For Each profile As JaldaRel.Settings.FTProfile In GeneralSettings.Profiles
                            If Not profile.Disabled AndAlso Not profile.IsProfileUndefined Then
                                queueItem = New SyncItem(scheduledBackup, historyBackup, profile, requestStatus)
                                Exit For
                            End If
                        Next
                    Case Else
                        queueItem = New SyncItem(scheduledBackup, historyBackup, Nothing, requestStatus)
                End Select

            Catch ex As Exception
                queueItem = New SyncItem(scheduledBackup, historyBackup, Nothing, requestStatus)
            End Try

            If queueItem IsNot Nothing AndAlso Not BackupItemQueue.Contains(queueItem) Then
                BackupItemQueue.Enqueue(queueItem)
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' The clicked item's Tag selects the mode: an FTProfile starts that profile, a Boolean
        ''' starts all profiles, and anything else is undefined. Menu starts pass False for
        ''' scheduled and history, and 0 as the request status.
        ''' </summary>
        Private Sub StartBackupMenuItemClick(ByVal sender As Object, ByVal e As System.EventArgs)
            Dim item As ToolStripMenuItem = DirectCast(sender, ToolStripMenuItem)
            If item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is JaldaRel.Settings.FTProfile Then
                EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, False, False, 0, TryCast(item.Tag, JaldaRel.Settings.FTProfile))
            ElseIf item.Tag IsNot Nothing AndAlso TypeOf item.Tag Is Boolean Then
                EnqueueBackupProfiles(EnqueueProfileType.StartAll, False, False, 0, Nothing)
            Else
                EnqueueBackupProfiles(EnqueueProfileType.Undefined, False, False, 0, Nothing)
            End If
            ' The item at the head of the queue decides which destination path must be present
            ' before the sync starts.
            If BackupItemQueue.Count <> 0 Then
                Dim checkDestination As String
                If BackupItemQueue.Peek.Profile Is Nothing Then
                    checkDestination = BackupSettings.DestinationPath
                Else
                    If BackupItemQueue.Peek.Profile.DestinationPath IsNot BackupSettings.DestinationPath Then
                        checkDestination = BackupSettings.DestinationPath
                    Else
                        checkDestination = BackupItemQueue.Peek.Profile.DestinationPath
                    End If
                End If

                ' With no destination and FreeParametersOnly set, the user is asked to browse for
                ' one. If a path comes back, the run starts; otherwise the head item is dropped.
                ' Without FreeParametersOnly, the interface is refreshed and the head item
                ' dropped, so an item without a destination never stays at the front.
                If String.IsNullOrEmpty(checkDestination) Then
                    If GeneralSettings.FreeParametersOnly Then
                        ' I select profile and there is no dest path, then set dest path according to rule
                        _backupSettings = BackupItemQueue.Peek.Profile

                        FormSettings.ShowDestinationBrowseDialog(True)
                        If Not String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
                            FTErrorCounter.Default.ConnectionSlowLan = 0
                            FTErrorCounter.Default.ConnectionSlowWan = 0
                            FTErrorCounter.Default.ConnectionSlowOther = 0
                            FTErrorCounter.Default.ConnectionSlowIPRange = 0
                            FTErrorCounter.Default.Save()

                            ConTestTimer.Stop()

                            StartSynchronization()
                        Else
                            BackupItemQueue.Dequeue()
                        End If
                    Else
                        UpdateUserInterface()
                        BackupItemQueue.Dequeue()
                    End If
                Else

                    ' A manual start resets all four slow-connection counters and stops any
                    ' pending ConTestTimer retry, so an earlier scheduled retry budget does not
                    ' affect this run.
                    FTErrorCounter.Default.ConnectionSlowLan = 0
                    FTErrorCounter.Default.ConnectionSlowWan = 0
                    FTErrorCounter.Default.ConnectionSlowOther = 0
                    FTErrorCounter.Default.ConnectionSlowIPRange = 0
                    FTErrorCounter.Default.Save()

                    ConTestTimer.Stop()

                    StartSynchronization()
                End If

            End If
        End Sub

#End Region

        Private Sub RemoveIconMenuItemClick(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles RemoveIconMenuItem.Click
            ' Opens the vendor's web page in the default browser only after the user answers Yes.
            ' A failure to launch the browser is ignored.
            If MessageBox.Show(JaldaRel.Helpers.Texts.Warnings.ShowExchangeMessage,
                               JaldaRel.Helpers.Texts.Warnings.ShowExchangeMessageCaption, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                Try
                    Process.Start("http://www.backup-vendor.example/Enterprise.aspx")
                Catch ex As Exception

                End Try
            End If
        End Sub

        Private Sub ExitMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ExitMenuItem.Click
            Close()
        End Sub

#End Region

#Region "      Main form and system events         "

#Region " Command line args handler   "

        ''' <summary>
        ''' Among the listed arguments, only /autostart has an effect, and only in the first
        ''' instance. It blocks the calling thread for DelayWhenStartedWithWindows minutes and then
        ''' sets _autoStart. Other arguments are only logged. When no arguments are given, a later
        ''' instance that was not autostarted opens the settings window instead.
        ''' </summary>
        Public Sub HandleCommandLineParams(ByVal args As System.Collections.ObjectModel.ReadOnlyCollection(Of String),
                                           ByVal firstInstance As Boolean)
            If args.Count > 0 Then
                Dim nonParams As New List(Of String)
                nonParams.Add("help")
                nonParams.Add("/help")
                nonParams.Add("-help")
                nonParams.Add("?")
                nonParams.Add("/?")
                nonParams.Add("-?")

                Dim notValidParams As New List(Of String)

                '   handle params
                For Each param As String In args
                    ' Lowercasing and trimming let forms such as " /AutoStart " match.
                    param = param.ToLower.Trim
                    JaldaRel.Log.FTLog.Debug(String.Format("Found CommandLine param: {0} - FirstInstance: {1}", param,
                                                          firstInstance.ToString))

                    If param.Equals("/autostart") And firstInstance Then
                        ' 60000 ms per unit, so a delay setting of 2 waits 120000 ms before
                        ' continuing.
                        Thread.Sleep(60000 * GeneralSettings.DelayWhenStartedWithWindows)
                        _autoStart = True
                        Continue For
                    End If

                Next

            ElseIf Not _autoStart And Not firstInstance Then
                ShowSettings()
            End If
        End Sub
#End Region

#Region " Handle Icon on TaskBar events    "

        Private Sub NotifyIconTrayMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) _
        Handles NotifyIconTray.MouseDoubleClick
            ' Only a left double-click opens settings; other buttons are ignored.
            If e.Button = MouseButtons.Left Then
                ShowSettings()
            End If
        End Sub

        Private Sub ReportMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles ReportMenuItem.Click
            ' Problem reports are only offered when licensing exists and started up successfully.
            If ProductLicensing IsNot Nothing AndAlso ProductLicensing.InitiationSuccessful Then
                ProductLicensing.ReportProblem()
            End If
        End Sub

        Private Sub AboutMenuItemClick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles AboutMenuItem.Click
            If ProductLicensing IsNot Nothing Then
                ' Records whether the product was unactivated before the About dialog opened.
                ' Activation done inside the dialog is then noticed afterwards.
                Dim wasNotActivated As Boolean = False
                If Not ProductLicensing.ActivationState = JaldaRel.Helpers.ActivationStatus.AS_Activated Then
                    wasNotActivated = NotActivated
                End If
                ProductLicensing.ShowAbout()

                If wasNotActivated AndAlso _
                   ProductLicensing.ActivationState = JaldaRel.Helpers.ActivationStatus.AS_Activated Then
                    ' When activation happened in the dialog, the not-activated state is cleared.
                    ' The backup timer is rearmed only if a destination path exists, and the
                    ' interface is refreshed.
                    NotActivated = False
                    If Not String.IsNullOrEmpty(BackupSettings.DestinationPath) Then
                        SetTimer(False, True)
                    End If
                    UpdateUserInterface()


                    'Register a new installtion in the monitor when activation is successfull
                    If Client.IsConnected Then
                        ' Monitor data is built for every configured profile, keyed by profile
                        ' name, then logged and submitted under the current client id.
                        Dim clientMonitorData As Dictionary(Of String, SafePSTMonitor.Common.Data.MonitorData) = GetMonitorData(GeneralSettings.Profiles.Select(Function(x) x.Name).ToList)
                        LogClientInstance(Client.ClientId, clientMonitorData)
                        Client.SubmitClientInstance(Client.ClientId, clientMonitorData)
                    End If

                End If

            End If
        End Sub

#End Region

        Private Sub UpdateMenuItemClick(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles UpdateMenuItem.Click
            If ProductLicensing IsNot Nothing Then
                ProductLicensing.CheckForUpdates()
            End If
        End Sub

        ''' <summary>
        ''' DebuggerStepThrough stops the debugger from stepping into this often-called message
        ''' handler. Exceptions here, including those from the base WndProc, are swallowed.
        ''' </summary>
        <Diagnostics.DebuggerStepThrough()> _
        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Try
                If m.Msg = WM_QUERYENDSESSION Or m.Msg = WM_ENDSESSION Then
                    'Windows is shutting down.
                    'If the user had started a backup cycle, it should be terminated by the system.

                    If (m.LParam.ToString = 1.ToString) Then
                        System.Windows.Forms.Application.Exit()
                    End If

                End If
                MyBase.WndProc(m)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Always returns the unknown-error code, whatever the actual activation state.
        ''' </summary>
        Private Function GetActivationErrorCode() As JaldaRel.Helpers.ActivationErrorStatus
            Return JaldaRel.Helpers.ActivationErrorStatus.AES_UnknownError
        End Function

#End Region

#Region "      AutoRun helper methods"

        ''' <summary>
        ''' Enabling writes a Run registry value holding the quoted executable path followed by
        ''' /autostart, which HandleCommandLineParams recognises at the next start. Disabling
        ''' deletes that value. A failure in either case is logged, not thrown.
        ''' </summary>
        Private Sub ChangeStartWithWindowsStatus(ByVal _enabled As Boolean)
            ' change the registry value
            If _enabled Then
                Dim regkey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
                Dim regValueName As String = "Safe PST Backup"
                Dim regValueContent As Object = """" & System.Reflection.Assembly.GetExecutingAssembly.Location & """ /autostart"
                If Not JaldaRel.Helpers.RegistryHelper.WriteRegistryValue(1S, regkey, regValueName, regValueContent) Then
                    ' error writing to registry
                    JaldaRel.Log.FTLog.Error(JaldaRel.Helpers.Texts.Errors.AutoRunErr1)
                End If
            Else
                ' delete from registry
                If Not JaldaRel.Helpers.RegistryHelper.DeleteRegistryKey(1S, "Software\Microsoft\Windows\CurrentVersion\Run", "Safe PST Backup") Then
                    ' error deleting from registry
                    JaldaRel.Log.FTLog.Error(JaldaRel.Helpers.Texts.Errors.AutoRunErr2)
                End If
            End If
        End Sub

#End Region

#Region "Downloaded news"

        Private Sub NewsTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles NewsTimer.Tick
            Const url As String = "http://marketing.backup-vendor.example/SafePSTBackup/products1_b468x60.xml"
            ' The timer is stopped while the interval changes and restarted after the download
            ' call. The first tick uses the initial interval, and every later tick comes after
            ' 18000000 ms (five hours).
            NewsTimer.Stop()
            NewsTimer.Interval = 18000000
            ' The registry value NewsUrl, where set, points the download elsewhere.
            Dim newsUrl As Object = url
            JaldaRel.Helpers.RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortname, "NewsUrl", newsUrl)
            ' newsUrl is held as an Object for the registry reader, so CStr turns it back into the
            ' string the downloader expects.
            NewsDownloader.DownloadMetadata(CStr(newsUrl))
            NewsTimer.Start()
        End Sub
#End Region


    End Class
End Namespace
