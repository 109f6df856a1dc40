' Drives scheduled backups for the main form. A Windows Forms timer tick works out when the next
' daily and history backups fall due, for each profile and for the general settings, stores those
' times through FTDbProvider, queues the due profiles and starts synchronization.
' StartSynchronization runs a background starter thread that marshals each queued item to the UI
' thread and waits for a signal between items, so queued profiles start one at a time. SetTimer
' re-arms the tick at once and passes a reload flag through the timer's Tag. GetStatus reports
' each profile's state from the busy flag, the queue and the last stored sync status.
Imports System.ComponentModel
Imports System.Linq
Imports System.Threading
Imports JaldaRel.CustomUI
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports JaldaRel.Stats
Imports JaldaRel.Utils
Imports Interop.Redemption
Imports SafePSTMonitor.Common
Imports SafePSTMonitor.Common.Data
Imports SafePSTMonitor.Common.SpbClient.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums
Imports SafePSTBackup.Synchronization
Imports SafePSTBackup.Synchronization.FTMainSync

Namespace Forms

    Partial Public Class FormMain
        Inherits Form

        ''' <summary>
        ''' Gets clients status
        ''' </summary>
        ''' <param name="profileNameList">list of selected profile names</param>
        ''' <returns>Retuns a dictionary containing the profile and it's status</returns>
        Private Function GetStatus(ByVal profileNameList As List(Of String)) As Dictionary(Of String, ClientStatus)
            ' Names are matched against profiles case-sensitively, so a name with no exact match
            ' is left out of the result. A name listed twice makes Dictionary.Add throw
            ' ArgumentException.
            Dim result As New Dictionary(Of String, ClientStatus)

            For Each name As String In profileNameList
                Dim profile = GeneralSettings.Profiles.FirstOrDefault(Function(x) x.Name.Equals(name))
                If profile IsNot Nothing Then

                    ' The checks run in a fixed order: disabled, then not activated, then running
                    ' or queued, then setup problems. The stored outcome of the previous run
                    ' decides only at the end.
                    If profile.Disabled Then
                        result.Add(name, ClientStatus.Disabled)
                        Continue For
                    End If

                    ' The Activated case is empty, so the NotActivated flag is consulted here only
                    ' when the license state is something else. An activated product falls through
                    ' to the sync checks.
                    Select Case ProductLicensing.ActivationState
                        Case Activationstatus.Activated
                        Case Else
                            If NotActivated Then
                                result.Add(name, ClientStatus.NotActivated)
                                Continue For
                            End If
                    End Select

                    ' The status is read before the busy test so that a running profile can be
                    ' reported as started over a slow connection.
                    Dim statuscode As FTSyncStatus = FTDbProvider.GetLastBackupSyncStatus(name, False)
                    Dim ProfileSyncing As Boolean = False
                    ' Which synchronizer to compare depends on the Outlook version. Above 9 the
                    ' main synchronizer's profile is used, and at 9 or below the file
                    ' synchronizer's. Both comparisons ignore case.
                    If IsBusy AndAlso RegistryHelper.GetOutlookVesion > 9 AndAlso name.Equals(CType(_mainSynchronizer.Settings, FTProfile).Name, StringComparison.InvariantCultureIgnoreCase) Then
                        ProfileSyncing = True
                    ElseIf IsBusy AndAlso RegistryHelper.GetOutlookVesion <= 9 AndAlso name.Equals(CType(_fileSynchronizer.Settings, FTProfile).Name, StringComparison.InvariantCultureIgnoreCase) Then
                        ProfileSyncing = True
                    End If

                    If IsBusy AndAlso ProfileSyncing = True Then
                        If statuscode = FTSyncStatus.SyncStartedSlowConnection Then
                            result.Add(name, ClientStatus.SyncStartedSlowConnection)
                        Else
                            result.Add(name, ClientStatus.Syncing)
                        End If
                    ElseIf BackupItemQueue.Any(Function(x) x.ProfileName.Equals( _
                    name, StringComparison.InvariantCultureIgnoreCase)) Then
                        ' A profile waiting in the queue counts as syncing even before its turn,
                        ' because the starter thread will still run it.
                        result.Add(name, ClientStatus.Syncing)
                    Else
                        ' NotActivated is tested again here because the earlier test only applies
                        ' it when the license state is not Activated.
                        If NotActivated Then
                            result.Add(name, ClientStatus.NotActivated)
                            Continue For
                        End If
                        ' Each remaining check reports the first setup problem it finds. For
                        ' example, an empty destination gives NoDestination even if the last run
                        ' failed.
                        If String.IsNullOrEmpty(Profile.DestinationPath) Then
                            result.Add(name, ClientStatus.NoDestination)
                        Else
                            If BackupSkippedOnSuspend Then
                                result.Add(name, ClientStatus.BackupSkippedOnSuspend)
                            Else
                                ' GetAnyBackupableStores takes no profile, so this check gives the
                                ' same answer for every name in the list.
                                If Not FTOutlookProvider.GetAnyBackupableStores() Then
                                    result.Add(name, ClientStatus.NoStores)
                                Else
                                    ' DestinationAvailable is likewise a single shared flag, not
                                    ' one per profile.
                                    If FormSettings.DestinationAvailable = False Then
                                        result.Add(name, ClientStatus.DestinationNotAvailable)
                                    Else
                                        ' The last stored sync status decides only when no sync is
                                        ' running and no setup problem was found, and
                                        ' ClientStatusOf maps it.
                                        result.Add(name, ClientStatusOf(statuscode))
                                    End If
                                End If
                            End If
                        End If

                    End If

                End If

            Next

            Return result

        End Function

        ''' <summary>
        ''' The status the monitoring server is told for a backup run that ended with status.
        ''' </summary>
        Private Shared Function ClientStatusOf(ByVal status As FTSyncStatus) As ClientStatus
            ' Five slow-connection start failures collapse into BackupFailedInSlowConnection. Any
            ' status not listed, such as SyncStartedSlowConnection, is reported as BackupFailed.
            Select Case status
                Case FTSyncStatus.DestinationNotAvailable
                    Return ClientStatus.DestinationNotAvailable
                Case FTSyncStatus.NoFiles
                    Return ClientStatus.NoFiles
                Case FTSyncStatus.SourceNotAvailable
                    Return ClientStatus.SourceNotAvailable
                Case FTSyncStatus.SyncComplete
                    Return ClientStatus.BackupCompleted
                Case FTSyncStatus.SyncFailed
                    Return ClientStatus.BackupFailed
                Case FTSyncStatus.SyncStartFailed
                    Return ClientStatus.BackupStartFailed
                Case FTSyncStatus.SyncStopped
                    Return ClientStatus.SyncBreaked
                Case FTSyncStatus.SyncStartFailedSlowConnectionUserAbort, _
                FTSyncStatus.SyncStartFailedSlowConnectionSkipped, _
                FTSyncStatus.SyncStartFailedSlowConnectionSkippedAlways, _
                FTSyncStatus.SyncStartFailedSlowConnectionSkippedRetry, _
                FTSyncStatus.SyncStartFailedSlowConnectionTimeoutRetry
                    Return ClientStatus.BackupFailedInSlowConnection
                Case FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace
                    Return ClientStatus.DestinationDriveRequiredSpace
                Case FTSyncStatus.SyncCompleteSlowConnection
                    Return ClientStatus.BackupCompletedViaSlowConnection
                Case Else
                    Return ClientStatus.BackupFailed
            End Select
        End Function

        ''' <summary>
        ''' Configure which log listener should send info to server
        ''' </summary>
        Public Sub ConfigureServerLog(ByVal TruncateWhenExceed As Integer, ByVal TruncateLogsTo As Integer)

            ' Each profile gets its own server log listener, keyed by its destination path and
            ' name, with the product short name plus "_Free" as the source. Both truncation limits
            ' are passed through unchanged.
            For Each profile In GeneralSettings.Profiles
                FTLog.ConfigureServerListener(profile.DestinationPath, ModuleMains.ProductShortname & "_Free", profile.Name, TruncateWhenExceed, TruncateLogsTo)
            Next

        End Sub


        Private Sub FillTexts()
            ' Menu captions come from the localized Texts. If one assignment throws, the error is
            ' logged and the captions after it keep their previous text.
            Try

                Me.AboutMenuItem.Text = Texts.FormMain.AboutMenuItemText
                Me.OpenSettingsMenuItem.Text = Texts.FormMain.OpenSettingsMenuItemText
                Me.StartBackupMenuItem.Text = Texts.FormMain.StartBackupMenuItemText
                Me.BreakBackupMenuItem.Text = Texts.FormMain.BreakBackupMenuItemText
                Me.SuspendMenuItem.Text = Texts.FormMain.SuspendMenuItemText
                Me.HowToRestoreMenuItem.Text = Texts.FormMain.HowToRestoreMenuItemText
                Me.GoEnterpriseMenuItem.Text = Texts.FormMain.GoEnterpriseMenuItemText
                Me.ActivateMenuItem.Text = Texts.FormMain.ActivateMenuItemText
                Me.HelpMenuItem.Text = Texts.FormMain.HelpMenuItemText
                Me.ReportMenuItem.Text = Texts.FormMain.ReportMenuItemText
                Me.UpdateMenuItem.Text = Texts.FormMain.UpdateMenuItemText
                Me.RemoveIconMenuItem.Text = Texts.FormMain.RemoveIconMenuItemText
                Me.ExitMenuItem.Text = Texts.FormMain.ExitMenuItemText

            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub


        Private Sub ThreadSynchronizationStarter()
            ' Runs off the UI thread and loops while items are queued. Invoke blocks until
            ' StartNextSynchronization has run on the UI thread, and then the wait holds the loop
            ' until _syncNextProfile is signalled. As a result, queued profiles start one after
            ' another, at least three seconds apart. Once the queue is empty the thread ends, and
            ' StartSynchronization has to create a new one.
            While BackupItemQueue.Count > 0
                Me.Invoke(New MethodInvoker(AddressOf StartNextSynchronization))
                _syncNextProfile.WaitOne()
                Thread.Sleep(3000)
            End While
        End Sub

        Public Sub StartSynchronization()
            Try

                ' The suspend-skip flag is cleared on every start attempt, so GetStatus stops
                ' reporting a skipped backup once a start has been tried.
                BackupSkippedOnSuspend = False

                ' A running sync is not interrupted. The request is only logged, and the queued
                ' items stay where they are.
                If IsBusy Then
                    FTLog.Information(Texts.Errors.UnableToStartSync)
                    Exit Sub
                End If

                ' Without activation the run is marked SyncStartFailed and the UI is refreshed,
                ' and no starter thread is created.
                If NotActivated Then
                    SetActivationError("")
                    SyncStatus = FTSyncStatus.SyncStartFailed
                    UpdateUserInterface()
                    Exit Sub
                End If

                ' Only one starter thread runs at a time. While one is alive it keeps draining the
                ' queue, so a second call goes straight on to DoCurrentAction. The thread is a
                ' background thread, so it does not keep the process alive on exit.
                If _syncStarterThread Is Nothing OrElse Not _syncStarterThread.IsAlive Then
                    _syncStarterThread = New Thread(AddressOf ThreadSynchronizationStarter)
                    _syncStarterThread.IsBackground = True
                    _syncStarterThread.SetApartmentState(ApartmentState.STA)
                    _syncStarterThread.Start()
                End If

                ScheduledActions.DoCurrentAction(False)

            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        Protected Friend Function SetPathCheckerInterval() As Boolean
            Try
                ' The setting is in minutes, so 5 gives 300000 ms. A product below 1 makes the
                ' Windows Forms Timer.Interval setter throw, and that is reported as False instead
                ' of propagating.
                PathChecker.Interval = 60000 * BackupSettings.Default.DestinationFolderCheckInterval
            Catch

                Return False

            End Try

            Return True
        End Function

        Public Sub SetTimer(ByVal clearBackupSettings As Boolean, Optional ByVal reload As Boolean = False)

            Try
                ' All timer and queue changes run on the UI thread through InvokeEx, so callers on
                ' other threads never touch the form's timer directly.
                Me.InvokeEx(Function(f)

                                'Frequency
                                If reload Then
                                    ' With reload, the schedule settings are picked again before
                                    ' the tick reads them.
                                    f._backupSettings = GetSchedule()
                                End If
                                ' The next tick follows at once and reads the reload flag from Tag.
                                f.SyncTimer.Stop()
                                ' SyncTimerTick reads the flag with CBool and clears Tag in its
                                ' Finally block, so only this one tick reloads. A Tag of Nothing
                                ' reads as False.
                                f.SyncTimer.Tag = reload
                                f.SyncTimer.Interval = 1
                                f.SyncTimer.Start()

                                'Next SyncDate
                                If clearBackupSettings Then
                                    ' Clearing drops the profiles waiting to be backed up and
                                    ' re-arms the one-time notice that destination space is
                                    ' exhausted.
                                    f.BackupItemQueue.Clear()
                                    f.DestinationSpaceExhaustedNotified = False
                                End If

                                If f.IsBusy = False Then
                                    f.UpdateUserInterface()
                                End If
                                ' The Boolean result is ignored, so an invalid check interval
                                ' leaves PathChecker at its previous interval.
                                SetPathCheckerInterval()
                            End Function)

            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The settings whose schedule applies, picked anew from the current settings.
        ''' </summary>
        Private Function GetSchedule() As IFTSettings
            ' The field is cleared before BackupSettings is read, and SetTimer stores the returned
            ' value back into it.
            _backupSettings = Nothing
            Return BackupSettings
        End Function

        Private Sub PathCheckerTick(ByVal sender As Object, ByVal e As EventArgs) Handles PathChecker.Tick
            Try

                ' The timer is stopped first so the check runs once per arming. This handler does
                ' not restart it, so it must be started again from elsewhere.
                PathChecker.Stop()

                ' PathChecker.Tag carries the profile to queue. A synchronization starts only when
                ' that profile is actually enqueued.
                If EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, False, False, BackupRequestStatus.None, PathChecker.Tag) Then
                    StartSynchronization()
                End If

            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        Private Sub SyncTimerTick(ByVal sender As Object, ByVal e As EventArgs) Handles SyncTimer.Tick
            Dim NextTimeChanged As Boolean = False
            Try
                ' The timer stays disabled for the whole tick so a long pass over the database
                ' cannot overlap the next tick. The Finally block restarts it.
                SyncTimer.Enabled = False
                ' One timestamp is taken and passed to every schedule check, so all profiles are
                ' judged against the same instant.
                Dim tmpDate = DateTime.Now
                Dim historyBackupScheduleTime As DateTime = DateTime.MinValue
                Dim historyBackupProfile As FTProfile = Nothing
                Dim historyBackupSyncTimerInterval As Integer = 0
                Dim historyBackupProfileList As List(Of FTProfile) = Nothing
                Dim historyEnabledProfiles As Boolean = False

                ' The history phase runs when general history backup is on, or when at least one
                ' enabled profile with a destination has its own history backup.
                If Not GeneralSettings.Profiles Is Nothing AndAlso _
                    GeneralSettings.Profiles.Any( _
                      Function(profile) _
                          profile.EnableHistoryBackup AndAlso _
                          Not profile.Disabled AndAlso Not String.IsNullOrEmpty(profile.DestinationPath)) Then
                    historyEnabledProfiles = True
                End If

                If GeneralSettings.EnableHistoryBackup OrElse historyEnabledProfiles Then
                    ' The Boolean third argument selects the history overload. Its outputs only
                    ' feed the queue here; the timer's next wait and NextSyncTime come from the
                    ' daily phase below.
                    Dim returnedHistoryBackup = GetNextBackupTime(CBool(SyncTimer.Tag), GeneralSettings.HistoryScheduling, GeneralSettings.EnableHistoryBackup, GeneralSettings.Profiles, historyBackupProfileList, historyBackupProfile, tmpDate, historyBackupScheduleTime, historyBackupSyncTimerInterval, NextTimeChanged, True)
                    ' With only the general history schedule due, no list is made.
                    If returnedHistoryBackup AndAlso historyBackupProfileList IsNot Nothing Then
                        For Each p In historyBackupProfileList
                            ' The profile that the current settings point at is skipped while the
                            ' starter thread is alive, so it is not queued again while the queue
                            ' is still being worked through.
                            If CType(BackupSettings, FTProfile).Name.Equals(p.Name) AndAlso _syncStarterThread IsNot Nothing AndAlso _syncStarterThread.IsAlive Then
                                Continue For
                            End If

                            ' These calls pass True as the third flag, which the log line reports
                            ' as a history backup. The daily phase below passes False there.
                            If EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, True, True, BackupRequestStatus.None, p) Then
                                FTLog.Debug(String.Format("Profile added to Backup Queue. Profile Name: {0} - History Backup: {1}", p.Name, True))
                            End If
                        Next
                    End If
                End If

                Dim backupScheduleTime As DateTime = DateTime.MinValue
                Dim backupProfile As FTProfile = Nothing
                Dim syncTimerInterval As Integer = 0
                Dim result As Boolean = False
                Dim backupProfileList As List(Of FTProfile) = Nothing
                Dim generalBackupType As BackupType = BackupType.None

                ' generalBackupType only records whether any enabled profile with a destination is
                ' Daily. It decides whether the daily phase runs, while the overload itself
                ' receives BackupSettings.BackupType.
                If Not GeneralSettings.Profiles Is Nothing AndAlso _
                    GeneralSettings.Profiles.Any( _
                      Function(profile) _
                          profile.BackupType = BackupType.Daily AndAlso _
                          Not profile.Disabled AndAlso Not String.IsNullOrEmpty(profile.DestinationPath)) Then
                    generalBackupType = BackupType.Daily
                End If

                If BackupSettings.BackupType = BackupType.Daily OrElse generalBackupType = BackupType.Daily Then
                    ' The BackupType argument selects the daily overload. That overload looks at
                    ' profile schedules when any profile is Daily, and at the general schedule
                    ' only otherwise.
                    result = GetNextBackupTime(CBool(SyncTimer.Tag), BackupSettings.Scheduling, BackupSettings.BackupType, GeneralSettings.Profiles, backupProfileList, backupProfile, tmpDate, backupScheduleTime, syncTimerInterval, NextTimeChanged)

                    If result Then
                        For Each p In backupProfileList
                            ' The general schedule's Nothing entry queues a backup of the general
                            ' settings.
                            If p Is Nothing Then
                                EnqueueBackupProfiles(EnqueueProfileType.Undefined, True, False, BackupRequestStatus.None)
                                Continue For
                            End If
                            If CType(BackupSettings, FTProfile).Name.Equals(p.Name) AndAlso _syncStarterThread IsNot Nothing AndAlso _syncStarterThread.IsAlive Then
                                Continue For
                            End If

                            If EnqueueBackupProfiles(EnqueueProfileType.ExactProfile, True, False, BackupRequestStatus.None, p) Then
                                FTLog.Debug(String.Format("Profile added to Backup Queue. Profile Name: {0} - History Backup: {1}", p.Name, False))
                            End If
                        Next
                    End If
                End If

                If result Then
                    ' NextSyncTime and _backupSettings take the earliest upcoming time and its
                    ' profile. When only the general schedule applies, the profile stays Nothing.
                    NextSyncTime = backupScheduleTime
                    _backupSettings = backupProfile
                    ' An interval of 1 brings the next tick back at once, and that tick recomputes
                    ' every schedule after the start.
                    SyncTimer.Interval = 1
                    If IsBackupSuspended Then
                        ' While suspended the due profiles stay queued and the skip is reported.
                        BackupSkippedOnSuspend = True
                    ElseIf Not IsBusy Then
                        StartSynchronization()
                    Else
                        FTLog.Information(Texts.Errors.BackupSkipped)
                    End If
                    ' A due backup that is skipped or refused waits for the schedule again, so
                    ' the skip or the refusal is not repeated every millisecond.
                    If IsBackupSuspended OrElse IsBusy OrElse NotActivated Then SyncTimer.Interval = syncTimerInterval
                Else
                    ' When nothing is due, the timer waits until the earliest next time; for
                    ' example, a syncTimerInterval of 1200000 waits 20 minutes. If the daily phase
                    ' did not run, backupScheduleTime stays DateTime.MinValue and the interval
                    ' stays 0.
                    NextSyncTime = backupScheduleTime
                    _backupSettings = backupProfile
                    ' With nothing scheduled (interval 0) the timer looks again in an hour, the
                    ' longest wait it takes; SetTimer re-arms it when the settings change.
                    SyncTimer.Interval = If(syncTimerInterval > 0, syncTimerInterval, 3600000)
                End If

            Catch ex As Exception
                FTLog.Error(ex)
            Finally
                ' Either phase can set NextTimeChanged, and client info is sent to the server once
                ' per tick however many profiles changed.
                If NextTimeChanged Then
                    FTLog.Debug("Next scheduled backup time has changed for some profile...")
                    SendClientInfo(Nothing, True, -1, -1L)

                End If
                SyncTimer.Tag = Nothing
                ' This also runs when the tick failed, so scheduling continues with whatever
                ' interval was last set.
                SyncTimer.Start()
                UpdateUserInterface()
            End Try
        End Sub

        ''' <summary>
        ''' History overload. It covers each enabled profile that has history backup and a
        ''' destination, and then the general history schedule when that is enabled. For each
        ''' schedule it reads the last successful sync, asks the per-schedule GetNextBackupTime
        ''' whether a backup is due and when the next one falls, and writes that time back to the
        ''' stored schedule. It returns True if any schedule is due. Due profiles go into
        ''' backupProfileList, which is created on first use and so can stay Nothing. nextBackupTime
        ''' and syncTimerInterval end up holding the earliest next time and its interval.
        ''' </summary>
        Private Function GetNextBackupTime(ByVal reload As Boolean, ByVal scheduling As Scheduling, ByVal generalHistoryBackupEnabled As Boolean, ByVal profiles As List(Of FTProfile), ByRef backupProfileList As List(Of FTProfile), ByRef nextBackupProfile As FTProfile, ByVal tmpDate As DateTime, ByRef nextBackupTime As DateTime, ByRef syncTimerInterval As Integer, ByRef nextTimeChanged As Boolean, Optional ByVal isHistory As Boolean = False) As Boolean

            Dim lastSuccessfullSyncDateTime As DateTime
            Dim lastCancelDateTime As DateTime
            ' The far-future start value stands for "none found yet". If no schedule is checked,
            ' it is returned to the caller with an interval of 0.
            Dim nextBackupTimeInternal = New DateTime(2050, 1, 1)
            Dim syncTimerIntervalInternal = 0
            Dim returnGetNextBackupTimeInternal = False
            Dim tmpReturnGetNextBackupTimeInternal = False

            If Not profiles Is Nothing Then
                For Each profile In profiles
                    If profile.EnableHistoryBackup = False OrElse profile.Disabled = True OrElse String.IsNullOrEmpty(profile.DestinationPath) Then
                        Continue For
                    End If

                    'Next SyncDate
                    'Getting historyBackup or Backup information
                    FTDbProvider.GetSyncInformation(True, profile.Name, isHistory, lastSuccessfullSyncDateTime, lastCancelDateTime)
                    ' A profile that has never completed a backup gets its stored schedule reset
                    ' on reload, before the schedule is read below, so that read sees the reset.
                    If reload AndAlso lastSuccessfullSyncDateTime = DateTime.MinValue Then
                        ResetScheduledTime(profile.Name, isHistory)
                    End If

                    Dim existsScheduleTime As Boolean
                    Dim backupScheduleTime =
                    FTDbProvider.GetSyncSchedule(profile.Name, isHistory, existsScheduleTime)

                    ' This holds the stored time only when one existed; otherwise it stays
                    ' Nothing. The lifted <> below then yields Nothing, which If treats as False,
                    ' so writing a first schedule does not count as a change.
                    Dim backupScheduleTimeBefore As New DateTime?
                    If existsScheduleTime Then
                        backupScheduleTimeBefore = New DateTime(backupScheduleTime.Ticks)
                    End If

                    ' nextBackupTime and syncTimerInterval are reused as scratch outputs of the
                    ' per-schedule overload. At the end, the running minimum replaces their
                    ' values.
                    tmpReturnGetNextBackupTimeInternal = GetNextBackupTime(profile.Name, profile.HistoryScheduling, lastSuccessfullSyncDateTime, backupScheduleTime, tmpDate, nextBackupTime, syncTimerInterval, isHistory)

                    If tmpReturnGetNextBackupTimeInternal Then
                        If backupProfileList Is Nothing Then backupProfileList = New List(Of FTProfile)
                        backupProfileList.Add(profile)
                        returnGetNextBackupTimeInternal = tmpReturnGetNextBackupTimeInternal
                    End If

                    ' This keeps the earliest time. For example, with A next at 10:00 (interval
                    ' 3600000) and B at 09:30 (interval 1800000), B's time, interval and profile
                    ' win. On a tie the earlier profile in the list stays, because the test is
                    ' strict.
                    If nextBackupTimeInternal > nextBackupTime Then
                        nextBackupTimeInternal = nextBackupTime
                        syncTimerIntervalInternal = syncTimerInterval
                        nextBackupProfile = profile
                    End If

                    ' An existing row is updated; otherwise a new schedule row is inserted.
                    If existsScheduleTime Then
                        FTDbProvider.UpdateSyncSchedule(profile.Name, nextBackupTime, isHistory)
                    Else
                        FTDbProvider.SetSyncSchedule(profile.Name, nextBackupTime, isHistory)
                    End If

                    If backupScheduleTimeBefore <> nextBackupTime Then
                        nextTimeChanged = True
                    End If
                Next
            End If

            ' The general history schedule is read and stored under a Nothing name but reset under
            ' String.Empty. A due general backup sets the return value but adds nothing to the
            ' list and does not change nextBackupProfile.
            If generalHistoryBackupEnabled Then
                'Next SyncDate
                'Getting historyBackup or Backup information
                FTDbProvider.GetSyncInformation(True, Nothing, isHistory, lastSuccessfullSyncDateTime, lastCancelDateTime)
                Dim existsScheduleTime As Boolean
                Dim backupScheduleTime =
                FTDbProvider.GetSyncSchedule(Nothing, isHistory, existsScheduleTime)

                If reload AndAlso lastSuccessfullSyncDateTime = DateTime.MinValue Then
                    ResetScheduledTime(String.Empty, isHistory)
                End If

                Dim backupScheduleTimeBefore As New DateTime?
                If existsScheduleTime Then
                    backupScheduleTimeBefore = New DateTime(backupScheduleTime.Ticks)
                End If

                tmpReturnGetNextBackupTimeInternal = GetNextBackupTime(String.Empty, scheduling, lastSuccessfullSyncDateTime, backupScheduleTime, tmpDate, nextBackupTime, syncTimerInterval, isHistory)

                If tmpReturnGetNextBackupTimeInternal Then
                    returnGetNextBackupTimeInternal = tmpReturnGetNextBackupTimeInternal
                End If

                If nextBackupTimeInternal > nextBackupTime Then
                    nextBackupTimeInternal = nextBackupTime
                    syncTimerIntervalInternal = syncTimerInterval
                End If

                If existsScheduleTime Then
                    FTDbProvider.UpdateSyncSchedule(Nothing, nextBackupTime, isHistory)
                Else
                    FTDbProvider.SetSyncSchedule(Nothing, nextBackupTime, isHistory)
                End If

                If backupScheduleTimeBefore <> nextBackupTime Then
                    nextTimeChanged = True
                End If
            End If

            ' The ByRef outputs receive the minimum only now, after the loop has used them as
            ' scratch for each call.
            nextBackupTime = nextBackupTimeInternal
            syncTimerInterval = syncTimerIntervalInternal

            Return returnGetNextBackupTimeInternal
        End Function

        ''' <summary>
        ''' Daily overload. It works like the history overload but is driven by each profile's
        ''' BackupType and Scheduling. The profile pass and the general pass exclude each other: the
        ''' general schedule is examined only when no enabled profile with a destination is Daily. A
        ''' due general schedule is listed as a Nothing entry, which SyncTimerTick turns into a
        ''' general backup.
        ''' </summary>
        Private Function GetNextBackupTime(ByVal reload As Boolean, ByVal scheduling As Scheduling, ByVal generalBackupType As BackupType, ByVal profiles As List(Of FTProfile), ByRef backupProfileList As List(Of FTProfile), ByRef nextBackupProfile As FTProfile, ByVal tmpDate As DateTime, ByRef nextBackupTime As DateTime, ByRef syncTimerInterval As Integer, ByRef nextTimeChanged As Boolean, Optional ByVal isHistory As Boolean = False) As Boolean
            Dim lastSuccessfullSyncDateTime As DateTime
            Dim lastCancelDateTime As DateTime
            Dim nextBackupTimeInternal = New DateTime(2050, 1, 1)
            Dim syncTimerIntervalInternal = 0
            Dim returnGetNextBackupTimeInternal = False
            Dim tmpReturnGetNextBackupTimeInternal = False

            ' The Any test repeats the filter used inside the loop, so reaching the loop means at
            ' least one profile is processed.
            If Not profiles Is Nothing AndAlso profiles.Any(Function(x) x.BackupType = BackupType.Daily AndAlso Not x.Disabled AndAlso Not String.IsNullOrEmpty(x.DestinationPath)) Then
                For Each profile In profiles
                    If profile.BackupType <> BackupType.Daily OrElse profile.Disabled OrElse String.IsNullOrEmpty(profile.DestinationPath) Then
                        Continue For
                    End If

                    'Next BackupDate
                    'Getting Backup information
                    FTDbProvider.GetSyncInformation(True, profile.Name, isHistory, lastSuccessfullSyncDateTime, lastCancelDateTime)
                    If reload AndAlso lastSuccessfullSyncDateTime = DateTime.MinValue Then
                        ResetScheduledTime(profile.Name, isHistory)
                    End If

                    Dim existsScheduleTime As Boolean
                    Dim backupScheduleTime =
                    FTDbProvider.GetSyncSchedule(profile.Name, isHistory, existsScheduleTime)
                    Dim backupScheduleTimeBefore As New DateTime?
                    If existsScheduleTime Then
                        backupScheduleTimeBefore = New DateTime(backupScheduleTime.Ticks)
                    End If
                    ' This uses the profile's Scheduling, where the history overload uses
                    ' HistoryScheduling. SyncTimerTick leaves isHistory at its default of False
                    ' here.
                    tmpReturnGetNextBackupTimeInternal = GetNextBackupTime(profile.Name, profile.Scheduling, lastSuccessfullSyncDateTime, backupScheduleTime, tmpDate, nextBackupTime, syncTimerInterval, isHistory)

                    If tmpReturnGetNextBackupTimeInternal Then
                        If backupProfileList Is Nothing Then backupProfileList = New List(Of FTProfile)
                        backupProfileList.Add(profile)
                        returnGetNextBackupTimeInternal = tmpReturnGetNextBackupTimeInternal
                    End If

                    If nextBackupTimeInternal > nextBackupTime Then
                        nextBackupTimeInternal = nextBackupTime
                        syncTimerIntervalInternal = syncTimerInterval
                        nextBackupProfile = profile
                    End If

                    If existsScheduleTime Then
                        FTDbProvider.UpdateSyncSchedule(profile.Name, nextBackupTime, isHistory)
                    Else
                        FTDbProvider.SetSyncSchedule(profile.Name, nextBackupTime, isHistory)
                    End If

                    If backupScheduleTimeBefore <> nextBackupTime Then
                        nextTimeChanged = True
                    End If
                Next
            ElseIf generalBackupType = BackupType.Daily Then
                'Next BackupDate
                'Getting Backup information
                FTDbProvider.GetSyncInformation(True, Nothing, isHistory, lastSuccessfullSyncDateTime, lastCancelDateTime)
                If reload AndAlso lastSuccessfullSyncDateTime = DateTime.MinValue Then
                    ResetScheduledTime(String.Empty, isHistory)
                End If

                Dim existsScheduleTime As Boolean
                Dim backupScheduleTime =
                FTDbProvider.GetSyncSchedule(Nothing, isHistory, existsScheduleTime)
                Dim backupScheduleTimeBefore As New DateTime?
                If existsScheduleTime Then
                    backupScheduleTimeBefore = New DateTime(backupScheduleTime.Ticks)
                End If
                ' With no Daily profile, the general settings' scheduling is applied under an
                ' empty name.
                tmpReturnGetNextBackupTimeInternal = GetNextBackupTime(String.Empty, scheduling, lastSuccessfullSyncDateTime, backupScheduleTime, tmpDate, nextBackupTime, syncTimerInterval, isHistory)

                If tmpReturnGetNextBackupTimeInternal Then
                    If backupProfileList Is Nothing Then backupProfileList = New List(Of FTProfile)
                    backupProfileList.Add(Nothing)
                    returnGetNextBackupTimeInternal = tmpReturnGetNextBackupTimeInternal
                End If

                If nextBackupTimeInternal > nextBackupTime Then
                    nextBackupTimeInternal = nextBackupTime
                    syncTimerIntervalInternal = syncTimerInterval
                End If

                If existsScheduleTime Then
                    FTDbProvider.UpdateSyncSchedule(Nothing, nextBackupTime, isHistory)
                Else
                    FTDbProvider.SetSyncSchedule(Nothing, nextBackupTime, isHistory)
                End If

                If backupScheduleTimeBefore <> nextBackupTime Then
                    nextTimeChanged = True
                End If
            End If

            ' If no profile is Daily and the general type is not Daily either, neither branch
            ' runs. The caller then gets False, the far-future time and an interval of 0.
            nextBackupTime = nextBackupTimeInternal
            syncTimerInterval = syncTimerIntervalInternal
            Return returnGetNextBackupTimeInternal
        End Function

    End Class
End Namespace
