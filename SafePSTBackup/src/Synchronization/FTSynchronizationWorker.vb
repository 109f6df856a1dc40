' Runs Outlook folder-pair syncing on a background thread while the caller keeps adding pairs.
' AddToIndex puts an IndexingItem on a locked queue and starts the BackgroundWorker when none is
' running. The worker calls FTOutlookFoldersSync.SyncOutlookFolders for each pair it dequeues and
' keeps polling until WaitForFinish sets FinishedAdding and the queue is empty. Success or failure
' ends by raising IndexingWorkerCompleted, whose handler stores the exception and marks the work
' done. WaitForFinish waits for that mark and rethrows the stored exception on the caller's
' thread.
Imports SafePSTMonitor.Common.Data
Imports System.Threading
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports JaldaRel.FileSystem
Imports JaldaRel.StoreProvider
Imports JaldaRel.OutlookFilters

Namespace Synchronization
Public Class IndexingWorker

    Private ReadOnly _queue As New Queue(Of IndexingItem)

    Private WithEvents worker As New System.ComponentModel.BackgroundWorker
    Public Event IndexingWorkerCompleted(ByVal exception As Exception)
    Public ResultException As Exception
    Private _CancellationPending As Boolean

    Sub New()
        worker.WorkerSupportsCancellation = True
        ' Subscribes the class to its own event, so each RaiseEvent in DoWork records the result
        ' even when no other listener exists.
        AddHandler IndexingWorkerCompleted, AddressOf WorkerIndexingWorkerCompleted
    End Sub

#Region "Properties"
    Public ReadOnly Property IsRunning As Boolean
        Get
            Return Not m_workerCompletedIndexing
        End Get
    End Property

    Property CancellationPending As Boolean
        Get
            Return _CancellationPending
        End Get
        Set(value As Boolean)
            _CancellationPending = value
            FTOutlookFoldersSync.OutFolderCancellationPending = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by WaitForFinish and not cleared here, so once it is True the loop ends as soon as
    ''' the queue is empty.
    ''' </summary>
    Private Property FinishedAdding As Boolean

    ''' <summary>
    ''' True means no worker started by Run is still active, so IsRunning is False before the first
    ''' item is queued.
    ''' </summary>
    Private Property m_workerCompletedIndexing As Boolean = True
#End Region

#Region "Methods"
    Public Sub AddToIndex(syncDirection As Short, ByRef leftFolder As Redemption.RDOFolder,
                          ByRef rightFolder As Redemption.RDOFolder, syncID As Integer, leftStoreGUID As Guid,
                          ByRef settings As IFTSettings)
        SyncLock _queue
            _queue.Enqueue(New IndexingItem(syncDirection, leftFolder, rightFolder, syncID, leftStoreGUID))
        End SyncLock
        Try
            FTLog.Debug("Indexing Thread: New Folder Pair Enqueued (" & FTOutlookProvider.GetFolderPath(leftFolder) &
                        ", " & FTOutlookProvider.GetFolderPath(rightFolder) & ") Items in Queue = " &
                        _queue.Count.ToString)
        Catch ex As Exception

        End Try
        ' If a worker is already running, Run returns without starting another and the running
        ' loop picks up the new item; the settings passed here are then unused.
        Run(settings)
    End Sub

    Private Sub WorkerDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles worker.DoWork
        Try
            ' Polls an empty queue without sleeping until FinishedAdding is set, so pairs added
            ' during a long sync are still processed.
            While _queue.Count > 0 Or Not FinishedAdding

                Dim item As IndexingItem? = Nothing
                ' Only the dequeue is locked. The sync below runs outside the lock, so AddToIndex
                ' is not blocked meanwhile.
                SyncLock _queue
                    If _queue.Count > 0 Then
                        Try

                            item = _queue.Dequeue()
                            FTLog.Debug("Indexing Thread: Folder Pair Dequeued (" &
                                        FTOutlookProvider.GetFolderPath(item.Value.LeftFolder) & ", " &
                                        FTOutlookProvider.GetFolderPath(item.Value.RightFolder) &
                                        ") Items in Queue = " &
                                        _queue.Count.ToString)
                        Catch ex As Exception

                        End Try
                    End If
                End SyncLock
                If item IsNot Nothing Then
                    Try
                        FTLog.Debug("Indexing Thread: Starting Indexing for folder Pair (" &
                                    FTOutlookProvider.GetFolderPath(item.Value.LeftFolder) & ", " &
                                    FTOutlookProvider.GetFolderPath(item.Value.RightFolder) & ") Items in Queue = " &
                                    _queue.Count.ToString)
                    Catch ex As Exception

                    End Try
                    ' Uses the settings from the Run call that started this worker. An exception
                    ' from one pair is not caught here: it ends the whole loop, and any pairs
                    ' still queued are left unprocessed.
                    FTOutlookFoldersSync.SyncOutlookFolders(item.Value.SyncDirection, item.Value.LeftFolder,
                                                            item.Value.RightFolder, item.Value.SyncId,
                                                            item.Value.LeftStoreGuid,
                                                            DirectCast(e.Argument, IFTSettings))
                End If
                ' Checked after each pair, so the current pair always finishes; after a cancel the
                ' method completes normally with no exception.
                If CancellationPending Then
                    Exit While
                End If
            End While
        Catch ex As FTDiskSpaceException
            ' Passed on without the error log entry that other exceptions get.
            RaiseEvent IndexingWorkerCompleted(ex)
            Return
        Catch ex As Exception
            FTLog.Error(String.Format(Texts.Errors.IndexingCriticalFailure, ex.Message), ex)
            RaiseEvent IndexingWorkerCompleted(ex)
            Return
        End Try
        FTLog.Debug("Indexing Thread: All queue items have been processed. Quiting...")

        RaiseEvent IndexingWorkerCompleted(Nothing)
    End Sub

    Private Sub Run(ByRef settings As IFTSettings)
        ' Example: the first AddToIndex call, with the flag True, one queued item, no cancel and
        ' an idle worker, starts the worker; a second call while it runs finds the flag False and
        ' returns.
        If m_workerCompletedIndexing AndAlso (_queue.Count > 0 And Not CancellationPending And Not worker.IsBusy) Then
            Try
                ' Cleared before starting so WaitForFinish cannot mistake a starting worker for a
                ' finished one, and restored in the Catch if RunWorkerAsync throws.
                m_workerCompletedIndexing = False
                worker.RunWorkerAsync(settings)
            Catch ex As Exception
                m_workerCompletedIndexing = True
            End Try

        End If
    End Sub

    Public Sub WaitForFinish()
        FinishedAdding = True
        FTLog.Debug("Indexing Thread: Main synchronization thread informed that it's waiting for indexing to complete.")
        ' Polls every 500 ms; if no worker was ever started, the flag is still True and this
        ' returns at once.
        Do While Not m_workerCompletedIndexing
            Thread.Sleep(500)
        Loop
        FTLog.Debug("Indexing Thread: Indexing has been complete. Returning to Main synchronization thread.")
        If ResultException IsNot Nothing Then
            ' ResultException is not reset here, so it keeps this value until the handler next
            ' stores one.
            Throw ResultException
        End If
    End Sub

    ''' <summary>
    ''' This is RunWorkerCompleted event of indexing thread. It is in worker class which is operating the indexing one.
    ''' </summary>
    Private Sub WorkerRunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles worker.RunWorkerCompleted
        m_workerCompletedIndexing = True
    End Sub

    ''' <summary>
    ''' This is IndexingWorkerCompleted event of indexing thread. It is in thread class which is operating the indexing one.
    ''' </summary>
    Private Sub WorkerIndexingWorkerCompleted(result As Exception)
        ' Runs on the worker thread; Nothing means the loop ended, normally or by cancel, without
        ' error.
        ResultException = result
        m_workerCompletedIndexing = True
    End Sub

#End Region
End Class

''' <summary>
''' Predefined structure for storing Outlook folders information for Indexig thread 
''' </summary>
Public Structure IndexingItem
    ''' <summary>
    ''' What sync direction should be processed
    ''' </summary>
    Public ReadOnly SyncDirection As Short

    ''' <summary>
    ''' Left Outlook folder object
    ''' </summary>
    Public ReadOnly LeftFolder As Redemption.RDOFolder

    ''' <summary>
    ''' Right / Output Outlook folder object
    ''' </summary>
    Public ReadOnly RightFolder As Redemption.RDOFolder

    ''' <summary>
    ''' SyncID in database
    ''' </summary>
    Public ReadOnly SyncId As Integer

    ''' <summary>
    ''' Outlook Store GUID of Left store
    ''' </summary>
    Public ReadOnly LeftStoreGuid As Guid

    ''' <summary>
    ''' Constructor for Indexing item structure
    ''' </summary>
    Sub New(SyncDirection As Short, ByRef LeftFolder As Redemption.RDOFolder, ByRef RightFolder As Redemption.RDOFolder,
            syncID As Integer, LeftStoreGUID As Guid)
        ' The fields are ReadOnly, so the item is fixed once built; the folder fields hold
        ' references to the caller's RDOFolder objects, not copies.
        Me.SyncDirection = SyncDirection
        Me.LeftFolder = LeftFolder
        Me.RightFolder = RightFolder
        Me.SyncId = syncID
        Me.LeftStoreGuid = LeftStoreGUID
    End Sub
End Structure
End Namespace
