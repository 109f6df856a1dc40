Imports System.ComponentModel
Imports System.IO
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider

Namespace Synchronization
Partial Public Class FTMainSync

    ''' <summary>
    ''' The running main form, taken on the thread that creates the synchronizer. The worker thread
    ''' uses it as its FormMain, since Visual Basic's default form instances are per thread.
    ''' </summary>
    Private ReadOnly _mainForm As Forms.FormMain = My.Forms.FormMain

    ''' <summary>
    ''' The backup run: prepares the destination and loads the store pairs, searches each changed
    ''' store for new, modified and deleted items, applies them to its backup store and closes
    ''' the stores. The outcome is left in _syncStatus for RunWorkerCompleted.
    ''' </summary>
    Private Sub SyncBackgroundWorkerDoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs) Handles SyncBackgroundWorker.DoWork
        My.Forms.m_FormMain = _mainForm
        Try
            _syncStatus = FTSyncStatus.SyncStarted
            Try
                FTStatistics.Reset()
            Catch
            End Try

            PrepareSynchronization()
            If _syncStatus <> FTSyncStatus.SyncStarted AndAlso _syncStatus <> FTSyncStatus.SyncStartedSlowConnection Then Exit Sub
            If SyncBackgroundWorker.CancellationPending Then Exit Sub

            FTLog.ConsecutiveErrCount = 0
            Try
                FTStatistics.SyncStart = _syncStart
            Catch
            End Try

            If _syncBeRdoStores.Count = 0 AndAlso _syncErrors.Failed > 0 Then
                _syncStatus = FTSyncStatus.SyncFailed
                Exit Sub
            End If

            ' Stores whose files have not changed since the last complete run are not searched;
            ' _syncBeRdoStores keeps them all for CloseOutlook.
            Dim changedStores As New Dictionary(Of Guid, FTSyncBEStore)(_syncBeRdoStores)
            RemoveUnchangedStores(changedStores)

            If changedStores.Count > 0 Then
                OutlookSync = New FTOutlookSynchronization(_syncErrors)
                FTOutlookFoldersSync.SetCollections(NewItemsLeftCollection, NewItemsRightCollection, NewPairsCollection,
                                                    ModifiedItemsLeftCollection, ModifiedItemsRightCollection,
                                                    DeletesLeftCollection, DeletesRightCollection)
                ' A sync ID is one store pair's (Sync returns the last pair's), so the pairs are searched
                ' and applied one at a time, each from empty change lists. A failed apply fails the run
                ' but does not keep the next pair from being applied.
                Dim applied As FTSyncStatus = _syncStatus
                For Each store In changedStores
                    Dim pair As New Dictionary(Of Guid, FTSyncBEStore) From {{store.Key, store.Value}}
                    NewItemsLeftCollection.Clear()
                    NewItemsRightCollection.Clear()
                    For Each changes As Collection In {NewPairsCollection, ModifiedItemsLeftCollection, ModifiedItemsRightCollection, DeletesLeftCollection, DeletesRightCollection}
                        changes.Clear()
                    Next
                    Dim syncID As Long = OutlookSync.Sync(1, pair, _syncStatus, _settings)
                    If SyncBackgroundWorker.CancellationPending Then Exit Sub
                    If _syncStatus <> FTSyncStatus.SyncStarted AndAlso _syncStatus <> FTSyncStatus.SyncStartedSlowConnection Then Exit Sub

                    AppChange = New FTApplySyncChanges(_settings, NewItemsLeftCollection, NewItemsRightCollection, NewPairsCollection,
                                                       ModifiedItemsLeftCollection, ModifiedItemsRightCollection,
                                                       DeletesLeftCollection, DeletesRightCollection)
                    AppChange.Apply(1, syncID, OutlookSync.ItemsCount, pair, applied)
                    applied = AppChange.SyncStatus
                    If SyncBackgroundWorker.CancellationPending Then Exit Sub
                    ' Sync honours a stop request between stores.
                    If ScheduledActions.ActionPending = FTScheduledAction.ActionStop Then Exit For
                Next
                _syncStatus = applied
            End If

            If _syncErrors.Failed > 0 Then
                _syncStatus = FTSyncStatus.SyncFailed
            ElseIf _syncStatus = FTSyncStatus.SyncStarted Then
                _syncStatus = FTSyncStatus.SyncComplete
            ElseIf _syncStatus = FTSyncStatus.SyncStartedSlowConnection Then
                _syncStatus = FTSyncStatus.SyncCompleteSlowConnection
            End If

        Catch ex As Exception
            FTLog.Error(ex)
            _syncStatus = FTSyncStatus.SyncFailed
        Finally
            e.Cancel = SyncBackgroundWorker.CancellationPending
            _syncFinish = Date.Now
            Try
                FTStatistics.SyncFinish = _syncFinish
            Catch
            End Try

            CloseOutlook()
            If _historySync AndAlso _syncStatus = FTSyncStatus.SyncComplete Then
                Try
                    DropOldHistorySets()
                Catch ex As Exception
                    FTLog.Error(ex)
                End Try
            End If

            If _syncStatus = FTSyncStatus.SyncComplete Or _syncStatus = FTSyncStatus.SyncCompleteSlowConnection Or _syncStatus = FTSyncStatus.NoFiles Or e.Cancel Then
                FTDbProvider.SetSyncInformation(_syncInfoID, _scheduledSync, If(TypeOf _settings Is FTProfile, CType(_settings, FTProfile).Name, Nothing),
                                                _historySync, _syncStart, _syncFinish, If(e.Cancel, FTSyncStatus.SyncStopped, _syncStatus))
            End If

            Dim syncDuration As TimeSpan = _syncFinish - _syncStart
            FTLog.Information("-----------------------------------------------------------------")
            If e.Cancel Then
                FTLog.Information(String.Format(Texts.Errors.SyncEnded1, _syncFinish))
                FTLog.Information(String.Format(Texts.Errors.SyncEnded2, syncDuration.ToString))
            ElseIf _syncStatus <> FTSyncStatus.SyncComplete AndAlso _syncStatus <> FTSyncStatus.SyncCompleteSlowConnection AndAlso _syncStatus <> FTSyncStatus.NoFiles Then
                FTLog.Information(String.Format(Texts.Errors.SyncEnded3, _syncFinish))
            Else
                FTLog.Information(String.Format(Texts.Errors.SyncEnded1, _syncFinish))
                FTLog.Information(String.Format(Texts.Errors.SyncEnded4, syncDuration.ToString))
            End If
            FTLog.Information("-----------------------------------------------------------------")
            Try
                FTLog.Information(String.Format(Texts.Errors.Stats2.Replace("\t", vbTab), FTStatistics.Totals.TotalFoldersCount, FTStatistics.Totals.TotalItemsCount, FTStatistics.Totals.NewItemsCount, FTStatistics.Totals.ChangedItemsCount, FTStatistics.Totals.DeletedItemsCount, FTStatistics.Totals.ErrItemsCount, FTStatistics.GetFolderSyncSpeed(FTStatistics.Totals), FTStatistics.GetScannedItemsSpeed(FTStatistics.Totals), FTStatistics.Totals.TotalItemsFoundCount, FTStatistics.GetProcessedSyncSpeed(FTStatistics.Totals)))
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' A history backup goes into a new folder of its own under the destination's History folder,
    ''' so each one is a new full set.
    ''' </summary>
    Private Function HistorySetPath() As String
        Return Directory.CreateDirectory(Path.Combine(_settings.DestinationPath, "History", _syncStart.ToString("yyyyMMdd-HHmmss-fff"))).FullName
    End Function

    ''' <summary>
    ''' Deletes the oldest history sets past the count limit, and those past the space limit (in
    ''' GB) counted from the newest; the newest set always stays.
    ''' </summary>
    Private Sub DropOldHistorySets()
        Dim sets = New DirectoryInfo(Path.Combine(_settings.DestinationPath, "History")).GetDirectories().OrderByDescending(Function(d) d.Name).ToList()
        Dim used As Long = 0
        For i = 0 To sets.Count - 1
            used += sets(i).GetFiles("*", SearchOption.AllDirectories).Sum(Function(f) f.Length)
            If i > 0 AndAlso ((_settings.LimitBackupCount.Enabled AndAlso i >= _settings.LimitBackupCount.Value) OrElse
                              (_settings.LimitBackupSpace.Enabled AndAlso used > _settings.LimitBackupSpace.Value * 1073741824L)) Then
                FTLog.Information("Deleting the old history backup " & sets(i).FullName)
                sets(i).Delete(True)
            End If
        Next
    End Sub

End Class
End Namespace
