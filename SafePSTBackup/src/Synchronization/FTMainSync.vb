' Runs one backup of mail store files (PST/OST) to a destination folder on a BackgroundWorker and
' reports how it ended. Synchronize picks the settings, records the run in the database, checks
' the Outlook version and starts the worker. PrepareSynchronization checks the destination, free
' space and available stores, loads the stores through FTStoreAgent and, for UNC destinations,
' runs a connection test whose outcome may stop the run. The shared _syncStatus field carries each
' decision, and StopSynchronization sets cancellation flags that are checked between steps. When
' the worker completes, ReportBackupLog and SyncComplete are raised, and CloseOutlook releases the
' stores and restores their file times.
Imports System.ComponentModel
Imports System.IO
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Network
Imports JaldaRel.Settings
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils.SystemMonitor
Imports SafePSTBackup.Forms
Imports SafePSTBackup.Synchronization.FTSynchronizationProvider
Imports SafePSTMonitor.Common.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums


Namespace Synchronization
<System.Runtime.InteropServices.ComVisible(False)> _
Partial Public Class FTMainSync
    Implements IDisposable

#Region "Public and Shared"
    ''' <summary>
    ''' Values carried by _syncStatus and handed to the SyncComplete and ReportBackupLog events. The
    ''' SyncStart* failures are set during preparation when a run must not go ahead, and the
    ''' SlowConnection variants record how a failed connection test was resolved.
    ''' </summary>
    Public Enum FTSyncStatus
        SyncComplete
        SyncStarted
        SyncStopped
        SyncFailed
        SyncStartFailed
        DestinationNotAvailable
        SourceNotAvailable
        NoFiles
        SyncStartedSlowConnection
        SyncStartFailedSlowConnectionUserAbort
        SyncStartFailedSlowConnectionSkipped
        SyncStartFailedSlowConnectionSkippedAlways
        SyncStartFailedSlowConnectionSkippedRetry
        SyncStartFailedSlowConnectionTimeoutRetry
        SyncStartFailedDestinationFolderRequiredSpace
        SyncCompleteSlowConnection
    End Enum
#End Region

#Region "Private"
    Private _settings As IFTSettings
    ''' <summary>
    ''' Starts as SyncComplete and is set to SyncStarted by Synchronize. Preparation, cancellation
    ''' and the worker then overwrite it, and this single field is what both completion events
    ''' report.
    ''' </summary>
    Private _syncStatus As FTSyncStatus = FTSyncStatus.SyncComplete
    ''' <summary>
    ''' Replaced with a fresh instance in PrepareSynchronization and handed to the store agent, so
    ''' errors the agent records reach the completion events through this same object.
    ''' </summary>
    Private _syncErrors As New FTSyncErrors
    Private _savePassword As Boolean
    Private _storeHelper As FTStoreAgent
    Private _scheduledSync As Boolean
    Private _historySync As Boolean
    ''' <summary>
    ''' Decides, together with the connection settings, whether the connection test runs.
    ''' AdminBackup forces the test on a network destination, and AdminBackupNotOnNetwork skips it.
    ''' </summary>
    Private _requestStatus As BackupRequestStatus
    Private _networkType As NetworkType
    ''' <summary>
    ''' Set from the default network connection in PrepareSynchronization. It keeps its previous
    ''' value for local destinations or when no connection is found, and it is passed with
    ''' SyncComplete when the worker completes.
    ''' </summary>
    Private _connectionType As SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType
    ''' <summary>
    ''' Created only when a connection test fails, so a passed test or no test leaves it as it was.
    ''' </summary>
    Private _connectionTestResults As ConnectionTestResults
#End Region

#Region "Synchronization Data"
    ''' <summary>
    ''' Per-run working sets that PrepareSynchronization creates empty and CloseOutlook sets back to
    ''' Nothing, so they can only be used between those two calls.
    ''' </summary>
    Public NewItemsLeftCollection As Dictionary(Of String, Dictionary(Of String, Items.ClassItem))
    Public NewItemsRightCollection As Dictionary(Of String, Dictionary(Of String, Items.ClassItem))
    Public ModifiedItemsLeftCollection As Collection
    Public ModifiedItemsRightCollection As Collection
    Public NewPairsCollection As Collection
    Public DeletesLeftCollection As Collection
    Public DeletesRightCollection As Collection
#End Region

#Region "Background worker"

    ''' <summary>
    ''' Created anew by each Synchronize call, and its ProgressChanged and RunWorkerCompleted are
    ''' relayed as this class's own events. Its CancellationPending flag is checked between the
    ''' steps of PrepareSynchronization and LoadStores.
    ''' </summary>
    Private WithEvents SyncBackgroundWorker As BackgroundWorker

#End Region

#Region "Local variables"

    Private _syncInfoID As Long
    Private _syncStart As DateTime
    Private _syncFinish As DateTime
    Private _skipPassworded As Boolean

#End Region

#Region "Events"

    ''' <summary>
    ''' Raised in two places: from Synchronize's Finally block when the start fails, with no
    ''' connection data, or from RunWorkerCompleted after a run.
    ''' </summary>
    Public Event SyncComplete(ByVal syncStopped As FTSyncStatus, ByVal syncErrors As FTSyncErrors, ByVal scheduled As Boolean, ByVal connectionType As SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType, ByVal connectionTestResults As ConnectionTestResults, ByVal settings As IFTSettings)
    ''' <summary>
    ''' Raised only from RunWorkerCompleted, just before SyncComplete.
    ''' </summary>
    Public Event ReportBackupLog(ByVal syncStatus As FTSyncStatus, ByVal syncErrors As FTSyncErrors, ByVal settings As IFTSettings)
    Public Shadows Event ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)

#End Region
    ''' <summary>
    ''' Helpers whose ReportEvent is forwarded as worker progress. StopSynchronization sets their
    ''' CancellationPending so they can stop along with the worker.
    ''' </summary>
    Private WithEvents AppChange As FTApplySyncChanges = Nothing
    Private WithEvents OutlookSync As FTOutlookSynchronization = Nothing

    ''' <summary>
    ''' Loaded stores keyed by Guid. LoadStores replaces the dictionary with the one the store agent
    ''' returns, and CloseOutlook clears it and sets it to Nothing, so it must be recreated before
    ''' each run.
    ''' </summary>
    Private _syncBeRdoStores As New Dictionary(Of Guid, FTSyncBEStore)

#Region "Properties"

    ''' <summary>
    ''' Set from the settings in PrepareSynchronization and passed on to the store agent.
    ''' </summary>
    Public Property AllFiltersOff() As Boolean
        Get
            Return _allFiltersOff
        End Get
        Set(ByVal value As Boolean)
            _allFiltersOff = value
        End Set
    End Property
    Private _allFiltersOff As Boolean

    ''' <summary>
    ''' Becomes True during store preparation in PrepareSynchronization and stays True until
    ''' RunWorkerCompleted. It stays False if preparation returns before that point.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            Return _isBusy
        End Get
    End Property
    Private _isBusy As Boolean

    Public ReadOnly Property Settings As IFTSettings
        Get
            Return _settings
        End Get
    End Property

#End Region

#Region "Public Methods"


    ''' <summary>
    ''' Returns True only when CreateDestinationPath is on and the destination exists after the
    ''' attempt. Creation errors are swallowed because the existence check afterwards decides the
    ''' result. With CreateDestinationPath off, nothing is created and the result is False.
    ''' </summary>
    Private Function CreateDirs() As Boolean
        'make new folder & Recheck
        If _settings.CreateDestinationPath Then
            Try
                ' ValidatePath guards the call, so a malformed path is never handed to
                ' CreateDirectory.
                If PathHelper.ValidatePath(_settings.DestinationPath) Then Directory.CreateDirectory(_settings.DestinationPath)
            Catch

            End Try

            Dim errors As PathHelper.PathErrors
            If PathHelper.DirectoryExists(_settings.DestinationPath, errors) Then
                Return True
            End If
            Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Records the run in the database, checks the Outlook version and starts the worker with the
    ''' chosen settings. A non-null backupProfile takes precedence over the settings argument. The
    ''' parameter _settings shadows the field, so Me._settings is needed wherever the field is
    ''' meant.
    ''' </summary>
    Public Sub Synchronize(ByRef _settings As IFTSettings,
                             ByVal isScheduledSync As Boolean,
                             ByVal backupProfile As FTProfile,
                             ByVal isHistorySync As Boolean,
                             ByVal requestStatus As BackupRequestStatus)

        ' Starts as a failure, so an exception thrown before the worker starts is still reported
        ' as SyncStartFailed by the Finally block.
        Dim startStatus As FTSyncStatus = FTSyncStatus.SyncStartFailed
        Try
            If backupProfile Is Nothing Then
                Me._settings = _settings
            Else
                Me._settings = backupProfile
            End If
            _scheduledSync = isScheduledSync
            _historySync = isHistorySync
            _requestStatus = requestStatus

            _syncStart = DateTime.Now
            _syncStatus = FTSyncStatus.SyncStarted

            If Not backupProfile Is Nothing Then
                FTLog.Debug(String.Format("[Synchronization] BackupProfile is NOT NULL. {0}", backupProfile.Name))

                ' The returned ID identifies this run's record, and the finish time is left as
                ' Date.MinValue for now. The two calls differ only in passing the profile name or
                ' Nothing.
                _syncInfoID = JaldaRel.Database.FTDbProvider.SetSyncInformation(Nothing, _
                                                                       _scheduledSync, backupProfile.Name, _
                                                                       isHistorySync, _
                                                                       _syncStart, Date.MinValue, _
                                                                       _syncStatus)

            Else
                FTLog.Debug("[Synchronization] BackupProfile is NULL.")

                _syncInfoID = JaldaRel.Database.FTDbProvider.SetSyncInformation(Nothing, _
                                                                       _scheduledSync, Nothing, _
                                                                       isHistorySync, _
                                                                       _syncStart, Date.MinValue, _
                                                                       _syncStatus)
            End If

            ' Statistics are best effort, and a failure there must not stop the run.
            Try
                JaldaRel.Stats.FTStatistics.SyncStart = _syncStart
            Catch

            End Try

            '1 Check Oultook version
            If RegistryHelper.GetOutlookVesion() <= 9 Then
                ' A version number of 9 or below marks the run SyncStartFailed. startStatus then
                ' differs from SyncStarted, and the Finally block reports the failure.
                _syncStatus = FTSyncStatus.SyncStartFailed
                FTLog.Error(Texts.Errors.FreeEditionOL2000)
            End If


            ' Progress reporting and cancellation are both enabled because the progress relays
            ' call ReportProgress and StopSynchronization calls CancelAsync. Either call throws
            ' InvalidOperationException on a worker without the matching flag.
            SyncBackgroundWorker = New BackgroundWorker
            SyncBackgroundWorker.WorkerReportsProgress = True
            SyncBackgroundWorker.WorkerSupportsCancellation = True

            Try
                ' Captured just before the start, so the Finally check sees the status this method
                ' set and not one the worker writes later.
                startStatus = _syncStatus
                SyncBackgroundWorker.RunWorkerAsync(Me._settings)
            Catch ex As Exception
                FTLog.Error(ex)
            End Try

        Catch ex As Exception
            _syncStatus = FTSyncStatus.SyncStartFailed
        Finally
            ' Any status other than SyncStarted, whether from the version check or from an
            ' exception, is reported as SyncStartFailed through SyncComplete, with no connection
            ' type or test results. It is the status from before the worker started, which sets
            ' its own as soon as it runs.
            If startStatus <> FTSyncStatus.SyncStarted Then
                _syncStatus = FTSyncStatus.SyncStartFailed
                ' This SyncComplete passes the settings argument rather than the chosen profile,
                ' because inside this method _settings names the parameter.
                RaiseEvent SyncComplete(_syncStatus, _syncErrors, (isScheduledSync), Nothing, Nothing, _settings)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Enumerable.All returns True for an empty dictionary, so having no stores counts as all
    ''' unchanged.
    ''' </summary>
    Private Function AllStoresUnchanged(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore)) As Boolean

        Return syncBeStores.All(Function(beStore) beStore.Value.NothingChanged)

    End Function

    ''' <summary>
    ''' Keys are collected first and removed afterwards, because removing entries while enumerating
    ''' a Dictionary throws InvalidOperationException.
    ''' </summary>
    Private Sub RemoveUnchangedStores(ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore))
        Dim keysToRemove As New List(Of Guid)
        For Each beStore In syncBeStores
            If beStore.Value.NothingChanged Then
                keysToRemove.Add(beStore.Key)
            End If
        Next
        For Each key In keysToRemove
            syncBeStores.Remove(key)
        Next
    End Sub

    ''' <summary>
    ''' Ends a run by releasing every loaded store, dropping the working collections and forcing
    ''' garbage collection. It then restores each store's file times and, after a complete sync,
    ''' saves a file-time hash per store under the profile name. Errors are logged, the store
    ''' dictionary always ends up Nothing, and a second call does nothing.
    ''' </summary>
    Private Sub CloseOutlook()
        Try

            If Not _syncBeRdoStores Is Nothing Then

                FTLog.Debug("Releasing storages. Logging out of Sessions and garbage collecting..")
                For Each beStore As FTSyncBEStore In _syncBeRdoStores.Values
                    beStore.Release()
                Next
                FTLog.Debug("Done releasing storages.")

                ' Dropping these references lets the following garbage collections reclaim the
                ' items they hold.
                NewItemsLeftCollection = Nothing
                NewItemsRightCollection = Nothing
                NewPairsCollection = Nothing
                ModifiedItemsLeftCollection = Nothing
                ModifiedItemsRightCollection = Nothing
                DeletesLeftCollection = Nothing
                DeletesRightCollection = Nothing

                ' Collecting and waiting for finalizers twice lets objects freed by the first
                ' pass's finalizers be collected in the second pass, before any file times are
                ' restored.
                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch

                End Try

                Try
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                Catch

                End Try

                For Each beStore In _syncBeRdoStores.Values
                    FileTimeUtils.RestoreFileTimes(beStore.LeftStorePath)

                    ' Only a fully completed run saves a hash. Stopped or failed runs restore the
                    ' times but leave the stored hash unchanged. The hash is read after the
                    ' restore, so it reflects the restored times.
                    If _syncStatus = FTSyncStatus.SyncComplete Then
                        Dim hash As String = FileTimeUtils.GetFileTimeHash(beStore.LeftStorePath)

                        JaldaRel.Database.FTDbProvider.SetStoreHash(beStore.LeftStorePath, hash, CType(_settings, FTProfile).Name)

                    End If

                Next

                _syncBeRdoStores.Clear()

                FileTimeUtils.ClearFileTimes()
            End If

        Catch ex As Exception
            FTLog.Error(ex)
        Finally
            _syncBeRdoStores = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Re-raises the worker's progress as this class's own ProgressChanged event, keeping the
    ''' worker as sender.
    ''' </summary>
    <DebuggerStepThrough()> Private Sub SyncBackgroundWorkerProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs) Handles SyncBackgroundWorker.ProgressChanged

        RaiseEvent ProgressChanged(sender, e)

    End Sub

    ''' <summary>
    ''' A cancelled run is reported as SyncStopped, whatever status it had. ReportBackupLog is
    ''' raised before SyncComplete, and unlike the start-failure path, this SyncComplete carries the
    ''' connection type and test results.
    ''' </summary>
    <DebuggerStepThrough()> Private Sub SyncBackgroundWorkerRunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs) Handles SyncBackgroundWorker.RunWorkerCompleted
        _isBusy = False
        If (e.Cancelled()) Then _syncStatus = FTSyncStatus.SyncStopped

        RaiseEvent ReportBackupLog(_syncStatus, _syncErrors, _settings)
        RaiseEvent SyncComplete(_syncStatus, _syncErrors, _scheduledSync, _connectionType, _connectionTestResults, _settings)
    End Sub

    ''' <summary>
    ''' Only a running worker is cancelled. The two helpers get their own flag, and CancelAsync only
    ''' requests cancellation, which takes effect where the flag is checked. The status becomes
    ''' SyncStopped at once, and the ActionNothing entry is queued whether or not a run was active.
    ''' </summary>
    Public Sub StopSynchronization()
        Try
            If SyncBackgroundWorker IsNot Nothing AndAlso SyncBackgroundWorker.IsBusy Then
                If AppChange IsNot Nothing Then
                    AppChange.CancellationPending = True
                End If

                If OutlookSync IsNot Nothing Then
                    OutlookSync.CancellationPending = True
                End If
                SyncBackgroundWorker.CancelAsync()
                _syncStatus = FTSyncStatus.SyncStopped
            End If
            ScheduledActions.AddAction(FTScheduledAction.ActionNothing)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards a helper's progress value through the worker, so listeners receive it through
    ''' ProgressChanged. Errors are logged instead of reaching the helper.
    ''' </summary>
    Private Sub AppChange_ReportEvent(ByVal Value As Integer) Handles AppChange.ReportEvent
        Try
            SyncBackgroundWorker.ReportProgress(Value)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The same relay as AppChange_ReportEvent, for the Outlook synchronization helper.
    ''' </summary>
    Private Sub OutlookSync_ReportEvent(ByVal Value As Integer) Handles OutlookSync.ReportEvent
        Try
            SyncBackgroundWorker.ReportProgress(Value)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Builds the list of PST paths from PSTToBackup, which holds either a single path string or a
    ''' List(Of String). Any other type makes the CType throw, and PrepareSynchronization's handler
    ''' catches that exception. Stores are loaded only when no cancellation is pending; otherwise
    ''' the dictionary the caller created stays empty.
    ''' </summary>
    Private Sub LoadStores(ByVal rightPath As String)

            ' make the list
            Dim pstsToBackupList As New List(Of String)
            If TypeOf (_settings.PSTToBackup) Is String Then
                pstsToBackupList.Add(_settings.PSTToBackup.ToString)
            Else
                pstsToBackupList = CType(_settings.PSTToBackup, List(Of String))
            End If

            'Start loading stores
            FTLog.Debug("Loading storages (PST/OST Files)")
            Dim savePath As Boolean = _settings.Default.CreatePST

            If Not SyncBackgroundWorker.CancellationPending Then 'Load all right stores

                ' The store agent's result replaces _syncBeRdoStores entirely, and its count is
                ' what PrepareSynchronization logs next.
                _syncBeRdoStores = _storeHelper.LoadProfileStorages(rightPath, savePath, pstsToBackupList, _
                                                                    _settings.Default.FileNameFilters, True, _
                                                                    _settings.Default.SkipNonLocalPSTs, _
                                                                    _settings.UseShadowCopy, False, False)  'create new storages
            End If

    End Sub

    ''' <summary>
    ''' Disposes the worker and the store agent. Loaded stores are released by CloseOutlook, not
    ''' here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        If SyncBackgroundWorker IsNot Nothing Then
            SyncBackgroundWorker.Dispose()
        End If

        If _storeHelper IsNot Nothing Then
            _storeHelper.Dispose()
        End If

    End Sub


#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Checks what a run needs before any store is synchronized and leaves the outcome in
    ''' _syncStatus: CPU limit, destination folder, free space, available stores, store loading and,
    ''' for UNC destinations, the connection test. Failure paths set the status before returning,
    ''' while cancellation checks return without changing it. Any exception sets SyncStartFailed.
    ''' </summary>
    Private Sub PrepareSynchronization()
        Try
            FTLog.Information("-----------------------------------------------------------------")
            FTLog.Information(String.Format(Texts.Errors.SyncStarted, _syncStart))


            ' 30 is the starting value handed to the registry read. Only a result from 10 to 100
            ' is applied: 5 or 150 leave CpuThreshold unchanged, while 50 sets it to 50.
            Dim cpuLimit As Object = 30
            RegistryHelper.ReadRegistryValue(RegistryHelper.RegistryHives.LocalMachine, "Software\braveBex\" & ModuleMains.ProductShortname, "CPULimit", cpuLimit)
            If CInt(cpuLimit) >= 10 And CInt(cpuLimit) <= 100 Then
                FTSystemTimeMonitor.CpuThreshold = CInt(cpuLimit)
            End If

            Dim pathError As PathHelper.PathErrors
            ' A missing destination with a real error first becomes DestinationNotAvailable.
            ' Illegal characters and reserved names get no creation attempt, and other errors try
            ' CreateDirs and return to SyncStarted only if the folder then exists. A False result
            ' with NoError leaves the status unchanged.
            If (PathHelper.DirectoryExists(_settings.DestinationPath, pathError) = False) Then
                If pathError <> PathHelper.PathErrors.NoError Then
                    _syncStatus = FTSyncStatus.DestinationNotAvailable
                    If Not pathError = PathHelper.PathErrors.IllegalChars And Not pathError = PathHelper.PathErrors.ReservedName Then

                        If (CreateDirs() = False) Then
                            _syncStatus = FTSyncStatus.DestinationNotAvailable
                        Else
                            'configure local and server log
                            My.Forms.FormMain.ConfigureLocalLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                            My.Forms.FormMain.ConfigureServerLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                            FTLog.TruncateLogs(FTLog.LogFolder, _settings.Default.TruncateLogsWhenExceed, _settings.Default.TruncateLogsTo)
                            FTLog.TruncateLogs(_settings.DestinationPath, _settings.Default.TruncateLogsWhenExceed, _settings.Default.TruncateLogsTo)
                            _syncStatus = FTSyncStatus.SyncStarted
                        End If
                    End If
                End If
            Else
                'configure local and server log
                My.Forms.FormMain.ConfigureLocalLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                My.Forms.FormMain.ConfigureServerLog(_settings.TruncateLogsWhenExceed, _settings.TruncateLogsTo)
                FTLog.TruncateLogs(FTLog.LogFolder, _settings.Default.TruncateLogsWhenExceed, _settings.Default.TruncateLogsTo)
                FTLog.TruncateLogs(_settings.DestinationPath, _settings.Default.TruncateLogsWhenExceed, _settings.Default.TruncateLogsTo)
            End If

            ' From here on, a status other than SyncStarted ends preparation.
            If _syncStatus <> FTSyncStatus.SyncStarted Then Exit Sub

            'check destination free space, If sett/advanced, check requirede space, 

            Dim GBFree As ULong

            ' The check applies only when a required amount is set and the free space could be
            ' read, so a failing GetFreeSpace lets the run proceed. For example, a requirement of
            ' 500 with 200 free fails with SyncStartFailedDestinationFolderRequiredSpace, while
            ' 800 free passes.
            If (_settings.DestinationFolderRequiredSpace > 0) AndAlso (FreeSpaceHelper.GetFreeSpace(_settings.DestinationPath, GBFree)) AndAlso
                (GBFree < _settings.DestinationFolderRequiredSpace) Then
                'cancel backup
                FTLog.Error(String.Format("Backup did not start, because destination path has {0} MB free space, where space required is {1} MB.", GBFree, _settings.DestinationFolderRequiredSpace))
                _syncStatus = FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace
                Return
            End If

            FTOutlookProvider.ClearFolderPathCache()

            ' Fresh collections for this run, since CloseOutlook left the previous ones as
            ' Nothing.
            NewItemsLeftCollection = New Dictionary(Of String, Dictionary(Of String, Items.ClassItem))
            NewItemsRightCollection = New Dictionary(Of String, Dictionary(Of String, Items.ClassItem))
            NewPairsCollection = New Collection
            ModifiedItemsLeftCollection = New Collection
            ModifiedItemsRightCollection = New Collection
            DeletesLeftCollection = New Collection
            DeletesRightCollection = New Collection

            ' With no backupable store at all, the run ends as NoFiles before the store agent is
            ' created.
            Dim hasStores As Boolean = FTOutlookProvider.GetAnyBackupableStores()
            If Not hasStores Then
                FTLog.Error(Texts.Errors.NoStores)
                _syncStatus = FTSyncStatus.NoFiles
                Return
            End If

            _savePassword = _settings.PasswordMode = PasswordMode.Save

            If (SyncBackgroundWorker.CancellationPending) Then Exit Sub

            _skipPassworded = False

            ''' STORE PREPARATION SECTION
            AllFiltersOff = _settings.AllFiltersOff()
            Dim accountName As String = String.Empty
            ' A new error list for each run, shared with the store agent so that the errors it
            ' records are the ones reported later.
            _syncErrors = New FTSyncErrors
            _storeHelper = New FTStoreAgent(_settings, _syncErrors, _savePassword, _skipPassworded, AllFiltersOff, accountName)

            FTLog.ErrorCount = 0

            ' IsBusy becomes True only here, after the destination and store checks, and
            ' RunWorkerCompleted sets it back.
            _isBusy = True

            _syncBeRdoStores = New Dictionary(Of Guid, FTSyncBEStore)

            ' History syncs load stores against HistorySetPath, and all other runs against the
            ' destination path.
            LoadStores(If(_historySync, HistorySetPath(), _settings.DestinationPath))

            Dim beStoresCount As Integer = _syncBeRdoStores.Count
            FTLog.Debug(beStoresCount.ToString & " storages loaded")

            'loading stores, but not applying update
            If (SyncBackgroundWorker.CancellationPending) Then Exit Sub

            If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub


            Dim destinationIsUNC As Boolean = JaldaRel.FileSystem.Network.IsUNCPath(_settings.DestinationPath)

            ' A local destination needs no connection test, so the run is marked SyncStarted and
            ' preparation ends here.
            If Not destinationIsUNC Then
                FTLog.Debug("Connection Test: Destination path is not UNC (non-network path), no need to test connection.")
                Me._syncStatus = FTSyncStatus.SyncStarted
                Exit Sub
            End If

            _networkType = New NetworkType
            Dim connection As NetworkConnection = _networkType.GetDefaultConnection

            If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub

            If connection IsNot Nothing Then

                Dim connectionSettings As FTConnection

                'set connection type
                If connection.Type = JaldaRel.Network.ConnectionType.LAN Then
                    connectionSettings = _settings.Default.ConnectionLan
                    _connectionType = SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType.LAN
                ElseIf connection.Type = JaldaRel.Network.ConnectionType.WAN Then
                    connectionSettings = _settings.Default.ConnectionWan
                    _connectionType = SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType.WAN
                Else
                    connectionSettings = _settings.Default.ConnectionOther
                    _connectionType = SafePSTMonitor.Common.SpbClient.Data.Enums.ConnectionType.Other
                End If

                ' In the test condition below, And binds tighter than Or, so the test runs either
                ' when it is enabled, SkipBackup is not No and the request is Empty, or when the
                ' request is AdminBackup. destinationIsUNC is already True here. For example,
                ' AdminBackup tests even with RunConnectionTest off, while the same settings with
                ' an Empty request go to the ElseIf.
                If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub

                'Can we run the Test?

                'if run connection test = true and its network path and (skipBackup is prompt or yes) Or request status = 2 and is network path = run test
                'if run connection test = false then exit sub
                'if run connection test = true but not network path, skipbackup = no, still proceed to backup

                If (connectionSettings.RunConnectionTest And destinationIsUNC) And
                    (connectionSettings.SkipBackup <> SkipBackup.No) And (_requestStatus = BackupRequestStatus.Empty) Or _
                    ((_requestStatus = BackupRequestStatus.AdminBackup) And destinationIsUNC) Then

                    'Init test
                    Dim tests As ConnectionTests
                    ' The ping and utilization limits come from the chosen connection settings.
                    tests = New ConnectionTests(connectionSettings.PingMaxValue, connectionSettings.UsagePercentMaxValue)

                    'Start Test
                    If _requestStatus = BackupRequestStatus.AdminBackup Then
                        FTLog.Debug("Connection Test: Test demanded by admin. Ignoring RunConnectionTest parameter.")
                    Else
                        FTLog.Debug("Connection Test: Test for this connection is enabled, this is a UNC path and SkipBackup is Yes or Prompt")

                    End If

                    Dim hostName As String = JaldaRel.FileSystem.Network.ResolveRemotePath(_settings.DestinationPath)
                    FTLog.Debug("Connection Test: Destination hostname = " & hostName)
                    ' The resolved host name is what the ping and utilization test targets.
                    Dim ping As Boolean = tests.TestPingAndUtilization(connection, hostName)

                    FTLog.Debug("Connection Test: Ping And Utilization Test returned = " & ping.ToString & ", Avg. Ping = " & tests.averagePing.ToString("00.##") & ", Avg. Utilization = " & tests.averageUtilization.ToString("00.##"))

                    If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub

                    ' The estimated amount of data to copy feeds the transfer speed test and
                    ' decides which time limit applies.
                    Dim updateSize As Long = GetUpdateSize()
                    FTLog.Debug("Connection Test: Update Size in bytes= " & updateSize.ToString)

                    Dim TransferSpeedTestMaxTime As Integer = 0
                    ' A threshold of 0 always uses the over-threshold time; otherwise the update
                    ' size in MB is compared. With a threshold of 100, an update of 157,286,400
                    ' bytes (150 MB) uses the over-threshold time, and 52,428,800 bytes (50 MB)
                    ' uses the below-threshold time.
                    If connectionSettings.BackupSizeThreshold = 0 Then
                        'always use the withThreshhold time
                        TransferSpeedTestMaxTime = connectionSettings.EstTimeMaxValueOverThreshold
                    Else
                        'Calculate based on the tresholdvalue if updateSize is greater of less
                        If updateSize / 1024 / 1024 >= connectionSettings.BackupSizeThreshold Then
                            TransferSpeedTestMaxTime = connectionSettings.EstTimeMaxValueOverThreshold
                        Else
                            TransferSpeedTestMaxTime = connectionSettings.EstTimeMaxValueBelowThreshold
                        End If
                    End If

                    Dim speed As Boolean = tests.TestTransferSpeed(_settings.DestinationPath, updateSize, TransferSpeedTestMaxTime)

                    FTLog.Debug("Connection Test: Transfer Speed Test returned = " & speed.ToString & ", bytes per second = " & tests.bytesPerSecond.ToString("00.##") & ", TimeToBackup calculated = " & tests.timeToBackup.ToString & ", TimeToBackup max allowed = " & tests.timeLimit.ToString)

                    If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub

                    ' Both ping and transfer speed must pass, and either failure takes the Else
                    ' branch.
                    If ping And speed Then
                        'Test OK, continue
                        FTLog.Debug("Connection Test: Tests returned True and connection appears to be good")
                        _syncStatus = FTSyncStatus.SyncStarted
                    Else
                        'test failed, see what to do

                        'save test results for stast server
                        _connectionTestResults = New ConnectionTestResults
                        _connectionTestResults.Type = _connectionType
                        _connectionTestResults.Utilization = tests.averageUtilization
                        _connectionTestResults.UtilizationAllowed = connectionSettings.UsagePercentMaxValue
                        _connectionTestResults.Ping = tests.averagePing
                        _connectionTestResults.PingAllowed = connectionSettings.PingMaxValue
                        _connectionTestResults.Speed = tests.bytesPerSecond
                        _connectionTestResults.TimeLimitCalculated = tests.timeToBackup
                        _connectionTestResults.TimeLimitUsed = tests.timeLimit
                        ' The byte count is divided by 1024 twice, so 104,857,600 bytes gives 100.
                        _connectionTestResults.UpdateSize = updateSize / 1024 / 1024

                        ' SkipBackup decides the outcome: Prompt asks the user, Yes skips with a
                        ' retry status, and an admin request with No continues as a
                        ' slow-connection run. Any other combination leaves the status unchanged.
                        If connectionSettings.SkipBackup = SkipBackup.Prompt Then
                            FTLog.Debug("Connection Test: Tests returned false and SkipBackup = Prompt. Showing user dialog")
                            'Show custom confirm dialog
                            Dim dr As DialogResult = FormConnectionSlow.ShowNewDialog(connectionSettings)
                            ' OK continues and Cancel aborts. Any other dialog result is treated
                            ' as a timeout that asks for a retry.
                            If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub

                            If dr = Windows.Forms.DialogResult.OK Then 'perform backup
                                FTLog.Debug("Connection Test: User chose to continue with backup anyway.")
                                _syncStatus = FTSyncStatus.SyncStartedSlowConnection
                                _connectionTestResults.UserAction = ConnectionTestDialogActions.ActionContinue
                            ElseIf dr = Windows.Forms.DialogResult.Cancel Then 'skip backup
                                FTLog.Debug("Connection Test: User chose to skip backup.")
                                _syncStatus = FTSyncStatus.SyncStartFailedSlowConnectionUserAbort
                                _connectionTestResults.UserAction = ConnectionTestDialogActions.ActionCancel
                            Else
                                FTLog.Debug("Connection Test: user did not take any action in 60 seconds. Skipping backup...")
                                'user didnt take any action in 60 seconds
                                FTLog.Error(String.Format(Texts.Errors.SlowConnectionDialogTimeout, connectionSettings.RetryInterval.ToString))
                                _syncStatus = FTSyncStatus.SyncStartFailedSlowConnectionTimeoutRetry
                                _connectionTestResults.UserAction = ConnectionTestDialogActions.ActionTimeout
                            End If
                        ElseIf connectionSettings.SkipBackup = SkipBackup.Yes Then
                            FTLog.Debug("Connection Test: Tests returned false and SkipBackup = Yes. Skipping backup...")
                            'SkipBackup = yes, skip backup in case of slow connection
                            _syncStatus = FTSyncStatus.SyncStartFailedSlowConnectionSkippedRetry
                        ElseIf ((_requestStatus = BackupRequestStatus.AdminBackup) And (connectionSettings.SkipBackup = SkipBackup.No)) Then
                            'Not handled, passing through ?
                            FTLog.Debug("Connection Test: Tests returned false and SkipBackup = No. Continuing anyway...")
                            _syncStatus = FTSyncStatus.SyncStartedSlowConnection
                        End If
                    End If
                    'We cannot run the test for whatever reason
                    'If we are here, connection is not marked to skip always, or request is not admin request
                    'We know that settings demand backup regardless of test results
                    'We will not run it, because requestType is always or skipBackup is mode "No" or "Yes"
                ElseIf Not (_requestStatus = BackupRequestStatus.AdminBackupNotOnNetwork) Then

                    'If RunConnectionTest = False and request is not AdminBacupNotOnNetwork, go ahead, no test
                    'If SkipBackup = No and request<>AdminBackupnotOnNetwork, go ahead this is always
                    'If RunConnectionTest = True and SkipBAckup = No and request <>AdminBackupNotOnNetwork, go ahead this is always
                    ' One special case: run test and skip backup on no and not net

                    If Not connectionSettings.RunConnectionTest Then 'test disabled
                        ' This branch is reached when the test condition failed and the request is
                        ' not AdminBackupNotOnNetwork. A disabled test or SkipBackup set to No
                        ' lets the run start without testing.
                        FTLog.Debug("Connection Test: Test disabled for this connection type.")
                        _syncStatus = FTSyncStatus.SyncStarted
                        Exit Sub
                    Else

                        If connectionSettings.SkipBackup = SkipBackup.No Then 'if skipBackup no, no need to test
                            FTLog.Debug("Connection Test: SkipBackup = No, no need to test connection as we are not skipping it no matter what the result is.")
                            _syncStatus = FTSyncStatus.SyncStarted
                            Exit Sub
                        End If

                        destinationIsUNC = JaldaRel.FileSystem.Network.IsUNCPath(_settings.DestinationPath)
                        If Not destinationIsUNC Then
                            FTLog.Debug("Connection Test: Destination path is not UNC (non-network path), no need to test connection.")
                            _syncStatus = FTSyncStatus.SyncStarted
                            Exit Sub
                        End If

                    End If

                    'How did we get here?
                    Dim skipbackupAlways As Boolean = connectionSettings.SkipBackup = SkipBackup.Yes


                    destinationIsUNC = JaldaRel.FileSystem.Network.IsUNCPath(_settings.DestinationPath)

                    ' Reached only with the test enabled and SkipBackup not No, which means a
                    ' request status other than Empty and AdminBackup. SkipBackup Yes then skips
                    ' the run as SyncStartFailedSlowConnectionSkippedAlways without testing, and
                    ' any other value leaves the status unchanged.
                    If skipbackupAlways And destinationIsUNC Then
                        FTLog.Debug("Connection Test: SkipBackup = Yes, no need to test connection. Skipping backup...")
                        _syncStatus = FTSyncStatus.SyncStartFailedSlowConnectionSkippedAlways
                        Exit Sub
                    End If
                Else
                    ' AdminBackupNotOnNetwork requests start without a test.
                    _syncStatus = FTSyncStatus.SyncStarted
                    'backup request not on network
                    'these are admin backups, not running the test, and proceeding
                End If

                If (SyncBackgroundWorker.CancellationPending = True) Then Exit Sub
            Else
                ' Without a default connection, no test runs and the status stays SyncStarted, so
                ' the run is not blocked.
                FTLog.Error("Could not get default connection")
            End If

        Catch ex As Exception
            ' Any exception during preparation, such as a failed PSTToBackup cast or a file error
            ' in GetUpdateSize, ends the run as SyncStartFailed.
            FTLog.Error(ex)
            ' just proceed with the same settings
            _syncStatus = FTSyncStatus.SyncStartFailed
        End Try
    End Sub

    ''' <summary>
    ''' Sums, over the stores whose two paths are both set, how many bytes the backup is expected to
    ''' add at the destination. When both files exist, only growth counts: a 500 MB left store over
    ''' a 450 MB right one adds 50 MB, and a smaller left store adds nothing.
    ''' </summary>
    Private Function GetUpdateSize() As Long
        Dim updateSize As Long = 0
        For Each beStore In _syncBeRdoStores

            If (Not String.IsNullOrEmpty(beStore.Value.LeftStorePath) And Not String.IsNullOrEmpty(beStore.Value.RightStorePath)) Then

                If File.Exists(beStore.Value.LeftStorePath) And File.Exists(beStore.Value.RightStorePath) Then
                    Dim leftFile As New FileInfo(beStore.Value.LeftStorePath)
                    Dim rightFile As New FileInfo(beStore.Value.RightStorePath)

                    If leftFile.Length > rightFile.Length Then
                        updateSize += (leftFile.Length - rightFile.Length)
                    End If
                Else
                    ' When either file is missing, the whole left file is counted, as on a first
                    ' backup with no right file. If the left file is the missing one, Length
                    ' throws FileNotFoundException.
                    Dim leftFile As New FileInfo(beStore.Value.LeftStorePath)
                    updateSize += leftFile.Length
                End If
            End If

        Next
        Return updateSize
    End Function

#End Region


End Class
End Namespace
