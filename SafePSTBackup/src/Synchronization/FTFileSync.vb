' Runs one backup synchronization on a BackgroundWorker and reports its outcome through events.
' Synchronize records a start row in the database and launches the worker. The worker then calls
' PrepareSynchronization, LoadStores and a status decision, and its Finally block logs a summary
' and calls CleanUp. _syncStatus carries the result between these steps: each step continues only
' while it still equals SyncStarted, and StopSynchronization may change it from the caller's
' thread. RunWorkerCompleted raises ReportBackupLog and then SyncComplete with the final status.
Imports System.IO
Imports System.ComponentModel
Imports System.Linq
Imports JaldaRel.Settings
Imports ff = JaldaRel.FileSystem
Imports JaldaRel.FileSystem
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils.SystemMonitor
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports fm = SafePSTBackup.ModuleMains
Imports JaldaRel.Database
Imports JaldaRel.Stats
Imports stats = JaldaRel.Stats.FTStatistics

Namespace Synchronization
    ''' <summary>
    ''' Holds the state of one run across the calling thread and the worker thread. _syncErrors and
    ''' _syncBeRdoStores are replaced at the start of each run and read again by the completion
    ''' events.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Class FTFileSync
        Implements IDisposable

        Private _settings As IFTSettings
        ''' <summary>
        ''' Starts as SyncComplete, so an instance that has never run reports a finished state.
        ''' </summary>
        Private _syncStatus As FTSyncStatus = FTSyncStatus.SyncComplete
        ''' <summary>
        ''' Replaced in PrepareSynchronization and handed to the new FTStoreAgent, so the FoundFiles
        ''' and Failed counts it fills are the ones DoWork tests.
        ''' </summary>
        Private _syncErrors As New FTSyncErrors
        Private _storeHelper As FTStoreAgent
        Private _scheduledSync As Boolean
        Private _mainForm As Forms.FormMain

        ''' <summary>
        ''' WithEvents lets the Handles clauses below bind to whichever worker Synchronize last
        ''' assigned.
        ''' </summary>
        Private WithEvents SyncBackgroundWorker As BackgroundWorker

        ''' <summary>
        ''' Id returned by the first SetSyncInformation call and passed back at finish, so the same
        ''' record is updated.
        ''' </summary>
        Private _syncInfoID As Long
        Private _syncStart As Date
        Private _syncFinish As Date

        Public Event SyncComplete(ByVal syncStopped As FTMainSync.FTSyncStatus, ByVal syncErrors As FTSyncErrors, ByVal scheduled As Boolean, ByVal settings As IFTSettings)
        Public Event ReportBackupLog(ByVal syncStatus As FTMainSync.FTSyncStatus, ByVal syncErrors As FTSyncErrors, ByVal settings As IFTSettings)
        Public Event ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)

        Public Enum FTSyncStatus
            SyncComplete
            SyncStarted
            SyncStopped
            SyncFailed
            SyncStartFailed
            DestinationNotAvailable
            SourceNotAvailable
            NoFiles
        End Enum

        ''' <summary>
        ''' Stores of the current run, keyed by Guid; recreated in DoWork and emptied in CleanUp.
        ''' </summary>
        Private _syncBeRdoStores As New Dictionary(Of Guid, FTSyncBEStore)
        Private _allFiltersOff As Boolean
        Public Property AllFiltersOff() As Boolean
            Get
                Return _allFiltersOff
            End Get
            Set(ByVal value As Boolean)
                _allFiltersOff = value
            End Set
        End Property

        ''' <summary>
        ''' Set True only when PrepareSynchronization succeeds, and reset in RunWorkerCompleted.
        ''' </summary>
        Private _isBusy As Boolean
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return _isBusy
            End Get
        End Property

        Public ReadOnly Property Settings() As IFTSettings
            Get
                Return Me._settings
            End Get
        End Property

        ''' <summary>
        ''' Returns True only when CreateDestinationPath is enabled and the directory exists
        ''' afterwards. Creation errors are swallowed, so the later existence check alone decides
        ''' the result. With the option off it returns False without touching the disk.
        ''' </summary>
        Private Function CreateDirs() As Boolean
            If _settings.CreateDestinationPath Then
                Try
                    If PathHelper.ValidatePath(_settings.DestinationPath) Then
                        Directory.CreateDirectory(_settings.DestinationPath)
                    End If
                Catch
                End Try
                Dim pathErrors As PathHelper.PathErrors
                If PathHelper.DirectoryExists(_settings.DestinationPath, pathErrors) Then
                    Return True
                Else
                    Return False
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' The parameter shadows the field, so Me. is needed to store it. If anything throws before
        ''' the worker starts, the Finally block raises SyncComplete with SyncStartFailed right
        ''' away, because no RunWorkerCompleted will follow.
        ''' </summary>
        Public Sub Synchronize(ByRef _settings As IFTSettings, ByVal isScheduledSync As Boolean)
            Try
                Me._settings = _settings
                Me._scheduledSync = isScheduledSync
                _mainForm = My.Forms.FormMain

                _syncStart = Date.Now
                _syncStatus = FTSyncStatus.SyncStarted
                ' Passing Nothing as the id and as the finish time writes a new start record; the
                ' returned id is kept for the update at finish.
                _syncInfoID = FTDbProvider.SetSyncInformation(Nothing, _scheduledSync, Nothing, False, _syncStart, Nothing, _syncStatus)

                Try
                    ' The start time is set again in DoWork after FTStatistics.Reset.
                    FTStatistics.SyncStart = _syncStart
                Catch

                End Try

                ' A new worker is created for each call, with progress reporting and cancellation
                ' enabled for ProgressChanged and StopSynchronization.
                SyncBackgroundWorker = New BackgroundWorker
                SyncBackgroundWorker.WorkerReportsProgress = True
                SyncBackgroundWorker.WorkerSupportsCancellation = True
                Try
                    SyncBackgroundWorker.RunWorkerAsync()
                Catch ex As Exception
                    FTLog.Error(ex)
                End Try

            Catch ex As Exception
                _syncStatus = FTSyncStatus.SyncStartFailed
            Finally
                If _syncStatus <> FTSyncStatus.SyncStarted Then
                    _syncStatus = FTSyncStatus.SyncStartFailed
                    RaiseEvent SyncComplete(_syncStatus, _syncErrors, isScheduledSync, _settings)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Runs on the worker thread. Every Exit Sub inside the Try still runs the Finally block,
        ''' so early exits still stamp the finish time, write the log summary and call CleanUp.
        ''' </summary>
        Private Sub SyncBackgroundWorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles SyncBackgroundWorker.DoWork
            Try

                _syncStatus = FTSyncStatus.SyncStarted

                Try
                    FTStatistics.Reset()
                Catch

                End Try

                ' On failure PrepareSynchronization leaves a status other than SyncStarted, such
                ' as DestinationNotAvailable or SyncStartFailed, and the next line stops the run.
                Me.PrepareSynchronization()
                If _syncStatus <> FTSyncStatus.SyncStarted Then Exit Sub
                ' Cancellation is only polled between steps, so a stop request takes effect at the
                ' next check.
                If SyncBackgroundWorker.CancellationPending Then Exit Sub

                FTLog.ConsecutiveErrCount = 0
                If SyncBackgroundWorker.CancellationPending Then Exit Sub

                Try
                    FTStatistics.SyncStart = _syncStart
                Catch

                End Try

                If SyncBackgroundWorker.CancellationPending Then Exit Sub

                _syncBeRdoStores = New Dictionary(Of Guid, FTSyncBEStore)
                Me.LoadStores(_settings.DestinationPath)

                If SyncBackgroundWorker.CancellationPending Then Exit Sub
                If SyncBackgroundWorker.CancellationPending Then Exit Sub

                ' All on an empty dictionary is True. With no stores and FoundFiles and Failed
                ' both 0, every branch below is false, so the status stays SyncStarted and becomes
                ' SyncComplete. With stores present and at least one changed, the first branch
                ' keeps SyncStarted, and only a later Failed count can turn it into SyncFailed.
                Dim allStoresUnchanged1 As Boolean = AllStoresUnchanged(_syncBeRdoStores)
                If _syncBeRdoStores.Count > 0 And Not allStoresUnchanged1 Then
                    _syncStatus = FTSyncStatus.SyncStarted
                ElseIf _syncErrors.FoundFiles > 0 And Not allStoresUnchanged1 Then
                    _syncStatus = FTSyncStatus.SyncFailed
                    Exit Sub
                ElseIf (_syncBeRdoStores.Count = 0 And _syncErrors.FoundFiles > 0) Then
                    _syncStatus = FTSyncStatus.SyncFailed
                    Exit Sub
                ElseIf _syncErrors.Failed > 0 Then
                    _syncStatus = FTSyncStatus.SyncFailed
                    Exit Sub
                ElseIf Not allStoresUnchanged1 Then
                    _syncStatus = FTSyncStatus.NoFiles
                    Exit Sub
                End If

                ' Reached when the first branch kept SyncStarted or when every store is unchanged;
                ' any recorded failure still marks the run failed.
                If _syncErrors.Failed > 0 Then
                    _syncStatus = FTSyncStatus.SyncFailed
                End If

                If _syncStatus = FTSyncStatus.SyncStarted Then
                    _syncStatus = FTSyncStatus.SyncComplete
                End If

            Catch ex As Exception
                FTLog.Error(ex)
                _syncStatus = FTSyncStatus.SyncFailed
            Finally
                _syncFinish = Date.Now
                ' A pending cancellation overrides whatever status the steps above produced.
                If SyncBackgroundWorker.CancellationPending Then
                    e.Cancel = True
                    _syncStatus = FTSyncStatus.SyncStopped
                End If
                Try
                    FTStatistics.SyncFinish = _syncFinish
                Catch

                End Try

                ' The database record is updated only for SyncComplete, NoFiles or SyncStopped;
                ' for any other status the row written at start is left as it was.
                If _syncStatus = FTSyncStatus.SyncComplete Or _syncStatus = FTSyncStatus.NoFiles Or _syncStatus = FTSyncStatus.SyncStopped Then
                    FTDbProvider.SetSyncInformation(_syncInfoID, _scheduledSync, Nothing, False, _syncStart, _syncFinish, _syncStatus)
                End If

                Dim syncDuration As TimeSpan = _syncFinish - _syncStart
                ' There are three summary shapes: cancelled with its duration, failed with no
                ' duration, and completed or NoFiles with its duration.
                If SyncBackgroundWorker.CancellationPending Then
                    FTLog.Information("-----------------------------------------------------------------")
                    FTLog.Information(String.Format(Texts.Errors.SyncEnded1, _syncFinish))
                    FTLog.Information(String.Format(Texts.Errors.SyncEnded2, syncDuration.ToString))
                    FTLog.Information("-----------------------------------------------------------------")
                ElseIf _syncStatus <> FTSyncStatus.SyncComplete And Not _syncStatus = FTSyncStatus.NoFiles Then
                    FTLog.Information("-----------------------------------------------------------------")
                    FTLog.Information(String.Format(Texts.Errors.SyncEnded3, _syncFinish))
                    FTLog.Information("-----------------------------------------------------------------")
                Else
                    FTLog.Information("-----------------------------------------------------------------")
                    FTLog.Information(String.Format(Texts.Errors.SyncEnded1, _syncFinish))
                    FTLog.Information(String.Format(Texts.Errors.SyncEnded4, syncDuration.ToString))
                    FTLog.Information("-----------------------------------------------------------------")
                End If
                Try
                    ' Literal \t sequences in the Stats2 text become real tabs before formatting;
                    ' errors while reading the statistics are ignored.
                    FTLog.Information(String.Format(Texts.Errors.Stats2.Replace("\t", vbTab), stats.Totals.TotalFoldersCount, stats.Totals.TotalItemsCount, stats.Totals.NewItemsCount, stats.Totals.ChangedItemsCount, stats.Totals.DeletedItemsCount, stats.Totals.ErrItemsCount, stats.GetFolderSyncSpeed(stats.Totals), stats.GetScannedItemsSpeed(stats.Totals), stats.Totals.TotalItemsFoundCount, stats.GetProcessedSyncSpeed(stats.Totals)))
                Catch

                End Try

                ' Runs on the worker thread before RunWorkerCompleted fires.
                CleanUp()
            End Try
        End Sub

        Private Function AllStoresUnchanged(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore)) As Boolean
            Return syncBeStores.All(Function(beStore) beStore.Value.NothingChanged)
        End Function

        ''' <summary>
        ''' Forces garbage collection twice, restores the saved file times of every store, stores a
        ''' new hash only for a completed run, then empties the store map and the saved file times.
        ''' </summary>
        Private Sub CleanUp()
            Try
                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                End Try
                Try
                    ' The second pass collects objects left unreachable by finalizers that ran in
                    ' the first pass.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch
                End Try

                For Each beStore As FTSyncBEStore In _syncBeRdoStores.Values
                    FileTimeUtils.RestoreFileTimes(beStore.LeftStorePath)
                    If _syncStatus = FTSyncStatus.SyncComplete Then
                        ' The hash is taken after the restore, so it is computed from the restored
                        ' times.
                        Dim hash As String = FileTimeUtils.GetFileTimeHash(beStore.LeftStorePath)
                        ' The settings must be an FTProfile here; otherwise the cast throws, and
                        ' the outer Catch logs it, skipping the remaining stores and both clearing
                        ' steps.
                        FTDbProvider.SetStoreHash(beStore.LeftStorePath, hash, CType(_settings, FTProfile).Name)
                    End If
                Next
                _syncBeRdoStores.Clear()

                FileTimeUtils.ClearFileTimes()

            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        <DebuggerStepThrough()> _
        Private Sub SyncBackgroundWorkerProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles SyncBackgroundWorker.ProgressChanged
            ' BackgroundWorker raises ProgressChanged on the synchronization context of the thread
            ' that started it, and the event is forwarded unchanged.
            RaiseEvent ProgressChanged(sender, e)
        End Sub

        <DebuggerStepThrough()> _
        Private Sub SyncBackgroundWorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles SyncBackgroundWorker.RunWorkerCompleted
            ' e.Cancelled is True when DoWork set e.Cancel, which makes SyncStopped final.
            ' ReportBackupLog is raised before SyncComplete.
            _isBusy = False
            If e.Cancelled Then _syncStatus = FTSyncStatus.SyncStopped
            RaiseEvent ReportBackupLog(_syncStatus, _syncErrors, _settings)
            RaiseEvent SyncComplete(_syncStatus, _syncErrors, _scheduledSync, _settings)
        End Sub

        ''' <summary>
        ''' Only requests cancellation; DoWork stops at its next CancellationPending check and sets
        ''' SyncStopped again in its Finally block. ActionNothing is queued whether or not a run was
        ''' active.
        ''' </summary>
        Public Sub StopSynchronization()
            Try
                If Not SyncBackgroundWorker Is Nothing AndAlso SyncBackgroundWorker.IsBusy Then
                    SyncBackgroundWorker.CancelAsync()
                    _syncStatus = FTSyncStatus.SyncStopped
                End If
                ScheduledActions.AddAction(FTScheduledAction.ActionNothing)
            Catch ex As Exception
                FTLog.Error(ex)
            End Try
        End Sub

        ''' <summary>
        ''' PSTToBackup may hold either one path string or a list of paths, and both become a list
        ''' here. DoWork passes the destination path as rightPath.
        ''' </summary>
        Private Sub LoadStores(ByVal rightPath As String)
            Dim _psts As New List(Of String)

            If TypeOf _settings.PSTToBackup Is String Then
                _psts.Add(_settings.PSTToBackup.ToString)
            Else
                _psts = _settings.PSTToBackup
            End If

            If SyncBackgroundWorker.CancellationPending Then Exit Sub

        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Releases the worker and the current store agent; either may still be Nothing if no
            ' run has started.
            If Not Me.SyncBackgroundWorker Is Nothing Then Me.SyncBackgroundWorker.Dispose()
            If Not Me._storeHelper Is Nothing Then Me._storeHelper.Dispose()
        End Sub

        ''' <summary>
        ''' Checks or creates the destination, configures and truncates the logs, then builds fresh
        ''' error counters and a store agent. Status remains SyncStarted only when all of this
        ''' succeeds.
        ''' </summary>
        Private Sub PrepareSynchronization()
            Try
                FTLog.Information("-----------------------------------------------------------------")
                FTLog.Information(String.Format(Texts.Errors.SyncStarted, _syncStart))
                ' The default of 30 stays in effect when the registry has no value. Only 10
                ' through 100 inclusive are applied: a stored 50 sets CpuThreshold to 50, while 5
                ' leaves it unchanged. A non-numeric value makes CInt throw, which ends in
                ' SyncStartFailed.
                Dim cpuLimit As Object = 30
                RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ModuleMains.ProductShortname, "CPULimit", cpuLimit)
                If CInt(cpuLimit) >= 10 And CInt(cpuLimit) <= 100 Then FTSystemTimeMonitor.CpuThreshold = CInt(cpuLimit)
                Dim pathErrors As PathHelper.PathErrors
                If Not PathHelper.DirectoryExists(_settings.DestinationPath, pathErrors) Then
                    If pathErrors <> PathHelper.PathErrors.ErrorNone Then
                        _syncStatus = FTSyncStatus.DestinationNotAvailable
                        ' Paths with illegal characters or reserved names stay
                        ' DestinationNotAvailable without any attempt to create them; other path
                        ' errors try CreateDirs.
                        If Not (pathErrors = PathHelper.PathErrors.IllegalChars) And Not (pathErrors = PathHelper.PathErrors.ReservedName) Then
                            If Not CreateDirs() Then
                                _syncStatus = FTSyncStatus.DestinationNotAvailable
                            Else
                                ' Logs are configured only once the destination exists, because
                                ' one of the truncations works inside DestinationPath.
                                _mainForm.ConfigureLocalLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                                _mainForm.ConfigureServerLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)

                                ' Truncation uses the limits from _settings.Default, while the two
                                ' Configure calls use the profile's own limits.
                                FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Default.TruncateLogsWhenExceed, Long), CType(_settings.Default.TruncateLogsTo, Long))
                                FTLog.TruncateLogs(_settings.DestinationPath, CType(_settings.Default.TruncateLogsWhenExceed, Long), CType(_settings.Default.TruncateLogsTo, Long))
                                _syncStatus = FTSyncStatus.SyncStarted
                            End If
                        End If
                    End If
                Else
                    _mainForm.ConfigureLocalLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                    _mainForm.ConfigureServerLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)

                    FTLog.TruncateLogs(FTLog.LogFolder, CType(_settings.Default.TruncateLogsWhenExceed, Long), CType(_settings.Default.TruncateLogsTo, Long))
                    FTLog.TruncateLogs(_settings.DestinationPath, CType(_settings.Default.TruncateLogsWhenExceed, Long), CType(_settings.Default.TruncateLogsTo, Long))
                End If

                If _syncStatus <> FTSyncStatus.SyncStarted Then Exit Sub
                If SyncBackgroundWorker.CancellationPending Then Exit Sub

                Me.AllFiltersOff = _settings.AllFiltersOff()

                _syncErrors = New FTSyncErrors
                ' The agent from a previous run is disposed before being replaced, and the new one
                ' shares the fresh _syncErrors.
                If Not _storeHelper Is Nothing Then _storeHelper.Dispose()
                _storeHelper = New FTStoreAgent(_settings, _syncErrors)
                FTLog.ErrorCount = 0
                _isBusy = True

            Catch ex As Exception
                FTLog.Error(ex)
                ' Any exception during preparation becomes SyncStartFailed, which DoWork checks
                ' right after this call.
                _syncStatus = FTSyncStatus.SyncStartFailed
            End Try
        End Sub

    End Class
End Namespace
