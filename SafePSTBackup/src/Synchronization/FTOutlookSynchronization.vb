' Backs up each configured pair of Outlook stores by mirroring the left store's folder tree into
' the right store through Redemption objects, and keeps a SQLite record of each store pair and its
' folder mappings. Sync first walks both trees to total the folders and items for progress. Then,
' for each pair, it registers the pair in tblSync, caches default folders, picks folder filters,
' optionally deletes right-side folders whose left counterpart is gone, copies the root and each
' top-level folder recursively, and stamps the pair's sync time. Shared fields carry the current
' pair's GUIDs, sync ID, filters and cancel flag between the recursive methods, so DefinePSTSQL
' and filter selection must run before any folder work for a pair. An unavailable destination
' aborts the run, an unavailable store is skipped, disk-space errors propagate, and other
' per-store failures are counted.
Imports JaldaRel.Helpers
Imports JaldaRel.Database
Imports JaldaRel.Settings
Imports JaldaRel.OutlookFilters
Imports JaldaRel.Log
Imports JaldaRel.FileSystem
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils.SystemMonitor
Imports System.Threading
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Namespace Synchronization
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Partial Public Class FTOutlookSynchronization
    ''' <summary>
    ''' Row ID of the current store pair in tblSync. It stays -1 until DefinePSTSQL finds a nonzero
    ''' ID or inserts a row, is passed with every folder-mapping call, and is what Sync returns. It
    ''' is not reset between pairs, so a pair whose row ID reads as 0 or null keeps the previous
    ''' pair's value.
    ''' </summary>
    Dim _syncID As Long = -1
    ''' <summary>
    ''' Running total of processed objects used by ProgressPlus, compared against ItemsCount; Sync
    ''' sets it back to 0 at the start of each run.
    ''' </summary>
    Dim _currentCount As Long = 0
    ''' <summary>
    ''' Maps folder EntryID to its default-folder kind for the current left store; rebuilt for every
    ''' pair by CreateDefaulFolderCollectionLeft.
    ''' </summary>
    Dim _defaulFolderCollectionLeft As New Generic.Dictionary(Of String, Redemption.rdoDefaultFolders)
    ''' <summary>
    ''' Same map for the current right store; SyncDeletedFolder checks it so a default folder of the
    ''' backup store is never deleted, even when its left counterpart cannot be found.
    ''' </summary>
    Dim _defaulFolderCollectionRight As New Generic.Dictionary(Of String, Redemption.rdoDefaultFolders)
    ''' <summary>
    ''' Created fresh at the start of each Sync; the CancellationPending setter and the final
    ''' WaitForFinish both reach it, so both need Sync to have created it first.
    ''' </summary>
    Dim _indexingWorker As IndexingWorker
    ''' <summary>
    ''' Target folder resolved by SyncRootFolder. It is a field rather than a local, and
    ''' CopyToBackupFolder is called with no target argument, so it must be set before that call.
    ''' </summary>
    Dim _newFolder As Redemption.RDOFolder = Nothing
    ''' <summary>
    ''' Counters object supplied by the caller and shared with it: Sync increments Succeed or Failed
    ''' once per store, appends to FailedStores and copies the log's error count into Errors.
    ''' </summary>
    Private ReadOnly _syncErrors As FTSyncErrors

    ''' <summary>
    ''' GUID of the source store of the pair being processed; set per pair in Sync and read by
    ''' SyncRootFolder for every database mapping call.
    ''' </summary>
    Private _leftStoreGUID As Guid
    Private _rightStoreGUID As Guid

    ''' <summary>
    ''' Used to skip the current store when one of its stores is not available
    ''' </summary>
    ''' <remarks></remarks>
    Dim _skipStore As Boolean

    ''' <summary>
    ''' Used to transport progress between classes
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ReportEvent(ByVal value As Integer)

    ''' <summary>
    ''' Backing flag for CancellationPending; the loops in this class poll it between folders and
    ''' return early once it is True.
    ''' </summary>
    Private _CancellationPending As Boolean = False

    ''' <summary>
    ''' (Leave it as Public) -- Used to cancel the process thread and worker queues
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CancellationPending() As Boolean
        Get
            Return _CancellationPending
        End Get
        Set(ByVal Value As Boolean)
            ' The value is copied to the folder-sync flag and the indexing worker as well, so a
            ' single assignment stops all three. Set it only after Sync has created
            ' _indexingWorker; before that, the last line dereferences Nothing.
            _CancellationPending = Value
            FTOutlookFoldersSync.OutFolderCancellationPending = Value
            _indexingWorker.CancellationPending = Value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilt for every store pair from the settings folder; holds selective folder filters per
    ''' profile name and then per left store path.
    ''' </summary>
    Private _FilterManager As FolderFilterManager

    ''' <summary>
    ''' FFT Folders/Stores filters
    ''' </summary>
    ''' <remarks></remarks>
    Private Property FilterManager() As FolderFilterManager
        Get
            Return Me._FilterManager
        End Get
        Set(ByVal Value As FolderFilterManager)
            Me._FilterManager = Value
        End Set
    End Property

    ''' <summary>
    ''' Folders to ignore for the current store pair; IsFolderIgnored searches this list, so it must
    ''' be assigned before any folder is visited.
    ''' </summary>
    Private _FolderFilters As List(Of Folder)

    ''' <summary>
    ''' Ignored Folders
    ''' </summary>
    ''' <remarks></remarks>
    Private Property FolderFilters() As List(Of Folder)
        Get
            Return Me._FolderFilters
        End Get
        Set(ByVal Value As List(Of Folder))
            Me._FolderFilters = Value
        End Set
    End Property

    ''' <summary>
    ''' The errors object is kept, not copied, so every count Sync records here is visible to the
    ''' caller's instance.
    ''' </summary>
    Public Sub New(ByRef syncErrors As FTSyncErrors)
        _syncErrors = syncErrors
    End Sub

    ''' <summary>
    ''' Runs one full backup over every pair in syncBeStores and returns _syncID as left by the last
    ''' pair processed. Every cancel path ends in Return Nothing, which for a Long function yields
    ''' 0. syncStatus is written only when the destination is missing or an unexpected error
    ''' escapes; settings must be an FTProfile, since its profile name is read through a cast.
    ''' </summary>
    Public Function Sync(ByVal syncDirection As Short, ByRef syncBeStores As Generic.Dictionary(Of Guid, FTSyncBEStore), ByRef syncStatus As FTMainSync.FTSyncStatus, ByRef settings As IFTSettings) As Long

        Dim syncItem As FTSyncBEStore
        Dim fromFolder As Redemption.RDOFolder = Nothing
        Dim toFolder As Redemption.RDOFolder = Nothing

        Try

            _indexingWorker = New IndexingWorker
            ' Carry a cancel that is already pending into the folder-sync flag before any work
            ' starts, because the property setter only propagates new assignments.
            FTOutlookFoldersSync.OutFolderCancellationPending = Me.CancellationPending

            ' so we can reset progress
            _currentCount = 0

            '--find the total number of objects to move as a progress tracker = idiot foolproof ( ;-) )
            For Each syncItem In syncBeStores.Values()
                ' Both trees feed the same total, so ItemsCount counts left and right objects
                ' together. A store that cannot be read is skipped silently here; the failure will
                ' surface again in the copy loop below.
                Try
                    GetFoldersCount(syncItem.LeftStore.IPMRootFolder.Folders, _itemsCount)
                    GetFoldersCount(syncItem.RightStore.IPMRootFolder.Folders, _itemsCount)
                Catch
                End Try
                ' Cancelling during the count pass returns 0 before any store is touched.
                If CancellationPending Then Return Nothing
            Next

            If CancellationPending Then Return Nothing
            '--For each PST , move objects
            For Each syncItem In syncBeStores.Values()
                ' Reset per pair; the error handlers in either folder loop set it when the left or
                ' right store proves unreachable.
                _skipStore = False
                Try
                    _leftStoreGUID = syncItem.SRCGuid
                    _rightStoreGUID = syncItem.DESTGuid
                    ' Must run before any folder work, because SyncRootFolder and
                    ' SyncDeletedFolder record and remove mappings under the _syncID set here.
                    DefinePSTSQL(_leftStoreGUID, _rightStoreGUID)
                    CreateDefaulFolderCollectionLeft(syncItem.LeftStore)
                    ' The right map is what protects backup default folders in the deletion pass
                    ' that follows.
                    CreateDefaulFolderCollectionRight(syncItem.RightStore)


                    FilterManager = New FolderFilterManager(GetSettingsFolder())

                    ' Selective filters win when the profile has an entry for this left store
                    ' path; otherwise the global skip list from settings decides. If settings is
                    ' not an FTProfile, the cast throws and the whole pair is counted as failed by
                    ' the outer catch.
                    If FilterManager.Filters.Contains(CType(settings, FTProfile).Name) AndAlso FilterManager.Filters(CType(settings, FTProfile).Name).Contains(syncItem.LeftStorePath) Then
                        FolderFilters = FilterManager.Filters(CType(settings, FTProfile).Name)(syncItem.LeftStorePath).Folders
                    Else
                        FolderFilters = New List(Of Folder)
                        FolderFilters = FTOutlookProvider.GetIgnoredFolders(settings.Default.SkipFolders, syncItem.LeftStore)
                    End If

                    ' Back up PST settings
                    FTLog.Debug("Backing up storage " & syncItem.LeftStorePath & " to " & syncItem.RightStorePath)
                    ' The deletion pass runs before the copy pass and walks the right store,
                    ' removing backup folders whose mapped source folder no longer exists.
                    If settings.Default.DeleteDeletedFolders Then
                        'Administer Deleted Folders

                        With syncItem.RightStore.IPMRootFolder
                            ' From the Right Folder we are able to delete items and subfolders that were deleted from the left folder
                            Dim dCounter As Integer
                            ' We are iterating from the right to left
                            For dCounter = CType(.Folders.Count, Integer) To 1 Step -1
                                Try
                                    fromFolder = .Folders.Item(dCounter)

                                    ' We can sync Private Folders
                                    If FTOutlookProvider.IsFolderHidden(fromFolder) Then Continue For

                                    ' An ignored folder is never deleted itself, but its
                                    ' subfolders are still checked, since ignoring a path does not
                                    ' extend to its children.
                                    If IsFolderIgnored(FTOutlookProvider.GetFolderPathNoRoot(fromFolder)) Then
                                        ' Sync deleted folder
                                        SyncDeletedFolderChildren(fromFolder, syncItem)
                                    Else

                                        ' Sync deleted folder
                                        SyncDeletedFolder(fromFolder, syncItem)
                                        ' Sync deleted folder children
                                        SyncDeletedFolderChildren(fromFolder, syncItem)

                                    End If

                                    ' Fire event for the cancel procedure
                                    If Me.CancellationPending Then
                                        Return Nothing
                                    End If

                                    ' Throttle between top-level folders using the delay supplied
                                    ' by the system monitor.
                                    Thread.Sleep(FTSystemTimeMonitor.Delay)
                                Catch fileEx As Exception
                                    ' Log the Store Error
                                    FTLog.Error(fileEx)
                                    Dim dFolder As PathHelper.PathErrors
                                    ' Error triage, checked in order: a missing destination path
                                    ' (with a nonzero error code) ends the whole run; an
                                    ' unreachable left or right store skips just this pair; any
                                    ' other error is only logged and the loop moves on to the next
                                    ' folder.
                                    If Not PathHelper.DirectoryExists(settings.DestinationPath, dFolder) AndAlso dFolder <> 0 Then

                                        ' Reported back through the ByRef status so the caller can
                                        ' tell a missing destination apart from a general failure.
                                        syncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable

                                        ' Changed to destination because we will log most likely to destination and not to source
                                        FTLog.Error(String.Format(Texts.Errors.DestFldNotAvail2, settings.DestinationPath))

                                        ' This error occurs in different part of the application and the address was always
                                        ' text.Errors.DestNotAvail which was wrong. Now , it detects the proper error need to be saved

                                        My.Forms.FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Texts.Errors.DestFldNotAvail2, settings.DestinationPath), CType(settings, FTProfile).Name)

                                        ' Returns 0 and processes no further stores, since every
                                        ' later pair would hit the same missing destination.
                                        Return Nothing

                                    ElseIf Not FTStoreAgent.CheckStoreAvailable(syncItem.LeftStore, syncItem.LeftStorePath) Then
                                        ' Exit For leaves only the folder loop; the check after
                                        ' the With block then moves on to the next pair without
                                        ' counting it as a success or a failure.
                                        _skipStore = True
                                        FTLog.Error(String.Format(Texts.Errors.StoreNotAvail, syncItem.LeftStorePath))
                                        Exit For
                                    ElseIf Not FTStoreAgent.CheckStoreAvailable(syncItem.RightStore, syncItem.RightStorePath) Then
                                        _skipStore = True
                                        FTLog.Error(String.Format(Texts.Errors.StoreNotAvail, syncItem.RightStorePath))
                                        Exit For
                                    End If
                                End Try
                            Next
                        End With
                    End If

                    ' A skipped pair gets no copy pass, no Succeed count and no sync-time update.
                    If _skipStore Then
                        Continue For
                    End If

                    ' Check whether global filters are on
                    Dim globalFiltersOff As Boolean = settings.GlobalFiltersOff

                    FTLog.Debug("Global filters ON (SyncPrivates, SyncCustomForms, SyncInLastMonths, etc.. = " & globalFiltersOff.ToString)

                    ' BUG - Allow sync folder' child folders - Even though its parent folder has been filtered (selectively or globally)
                    Dim allowedFolderCopyList As New Generic.List(Of String)


                    ' Check if there is a need to sync the Root Folder. 
                    If FilterManager.Filters.Contains(CType(settings, FTProfile).Name) AndAlso FilterManager.Filters(CType(settings, FTProfile).Name).Contains(syncItem.LeftStorePath) Then
                        ' With a selective filter the root is copied only when the filter does not
                        ' list it; without a filter entry the root is always copied.
                        If Not FilterManager.Filters(CType(settings, FTProfile).Name)(syncItem.LeftStorePath).ContainsRoot Then
                            'Copy from the root of the left pst
                            FTLog.Debug("Backing up root folder (IPMRoot)")
                            fromFolder = syncItem.LeftStore.IPMRootFolder
                            SyncRootFolder(fromFolder, syncItem, False, settings)
                        End If
                    Else
                        'Copy from the root of the left pst
                        fromFolder = syncItem.LeftStore.IPMRootFolder
                        SyncRootFolder(fromFolder, syncItem, False, settings)
                    End If

                    'For each folder in the left PST , recursively create a folder hierarchy in the right PST

                    With syncItem.LeftStore.IPMRootFolder
                        Dim lCounter As Integer
                        ' We are iterating from left to right
                        For lCounter = 1 To CType(.Folders.Count, Integer) Step 1
                            Try
                                fromFolder = .Folders.Item(lCounter)

                                ' Always check for hidden folders and continue
                                If FTOutlookProvider.IsFolderHidden(fromFolder) Then Continue For

                                ' An ignored top-level folder contributes nothing itself, but
                                ' SyncChildren still visits its subfolders and applies the filter
                                ' to each one.
                                If IsFolderIgnored(FTOutlookProvider.GetFolderPathNoRoot(fromFolder)) Then
                                    ' Sync children only
                                    SyncChildren(fromFolder, syncItem, False, allowedFolderCopyList, settings)
                                Else
                                    ' Sync folder and children (if partial filter is about children too)
                                    ' Also fire keep the list of allowed children (BUG)
                                    SyncFolder(fromFolder, syncItem, False, allowedFolderCopyList, settings)
                                    SyncChildren(fromFolder, syncItem, False, allowedFolderCopyList, settings)
                                End If

                                ' Fire event for the cancel procedure
                                If Me.CancellationPending Then Return Nothing

                                ' Throttle between top-level folders, as in the deletion pass.
                                Thread.Sleep(FTSystemTimeMonitor.Delay)
                            Catch fileEx As FTDiskSpaceException
                                ' Disk-space failures skip the triage below and propagate through
                                ' every catch to the caller, ending the run.
                                Throw
                            Catch ex As Exception
                                ' Log the Store Error
                                FTLog.Error(ex)
                                Dim dFolder As PathHelper.PathErrors
                                ' Same triage as the deletion pass: a missing destination ends the
                                ' run, an unreachable store skips the pair, and anything else only
                                ' skips this top-level folder and its subtree.
                                If Not PathHelper.DirectoryExists(settings.DestinationPath, dFolder) AndAlso dFolder <> 0 Then

                                    syncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable

                                    FTLog.Error(String.Format(Texts.Errors.DestFldNotAvail2, settings.DestinationPath))

                                    My.Forms.FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Texts.Errors.DestFldNotAvail2, settings.DestinationPath), CType(settings, FTProfile).Name)

                                    Return Nothing

                                ElseIf Not FTStoreAgent.CheckStoreAvailable(syncItem.LeftStore, syncItem.LeftStorePath) Then
                                    _skipStore = True
                                    FTLog.Error(String.Format(Texts.Errors.StoreNotAvail, syncItem.LeftStorePath))
                                    Exit For
                                ElseIf Not FTStoreAgent.CheckStoreAvailable(syncItem.RightStore, syncItem.RightStorePath) Then
                                    _skipStore = True
                                    FTLog.Error(String.Format(Texts.Errors.StoreNotAvail, syncItem.RightStorePath))
                                    Exit For
                                End If
                            End Try
                        Next
                    End With


                    If _skipStore Then
                        Continue For
                    End If

                    ' Counted only when neither pass marked the store as skipped and no exception
                    ' escaped the pair.
                    _syncErrors.Succeed += 1

                    '######################################################################################################
                    ' After the successful process of stores, we update our FTSyncStore object with more information
                    UpdatePSTSQLInfo(syncDirection, _leftStoreGUID, _rightStoreGUID)

                    ' Store paths are written back to the database only when non-empty, so an
                    ' unreadable path never overwrites a stored one.
                    Dim syncStoreNameLeft = FTOutlookProvider.GetStorePath(syncItem.LeftStore, True)
                    Dim syncStoreNameRight = FTOutlookProvider.GetStorePath(syncItem.RightStore, True)

                    If Not String.IsNullOrEmpty(syncStoreNameLeft) Then
                        FTDbProvider.SetStorePath(_leftStoreGUID, syncStoreNameLeft)
                    End If

                    If Not String.IsNullOrEmpty(syncStoreNameRight) Then
                        FTDbProvider.SetStorePath(_rightStoreGUID, syncStoreNameRight)
                    End If
                    '######################################################################################################

                Catch diskSpaceEx As FTDiskSpaceException
                    Throw
                Catch errStore As Exception
                    'The only errors that we ever get here are those related to actual stores. If we used multiple try catch blocks, we could separatly see if a particular store is available

                    Try
                        ' The failure entry carries the database's error count for the source
                        ' store plus one. It is guarded by its own try so a failure while
                        ' recording it still lets the Failed count and the log line below run.
                        _syncErrors.FailedStores.Add(New FTFailedStore(syncItem.SRCGuid, FTOutlookProvider.GetStorePath(syncItem.LeftStore, False), errStore.Message, FTDbProvider.GetPstErrorCount(syncItem.SRCGuid) + 1))
                    Catch ex As Exception
                        FTLog.Error(ex)
                    End Try

                    ' So we failed here
                    _syncErrors.Failed += 1

                    FTLog.Error(String.Format(Texts.Errors.StoreFailed, FTOutlookProvider.GetStorePath(syncItem.LeftStore, False), errStore.Message), errStore)
                End Try


                ' A scheduled stop is honoured only between pairs; the pair in progress always
                ' finishes first.
                If ScheduledActions.ActionPending = FTScheduledAction.ActionStop Then
                    Exit For
                End If

            Next

            ' Blocks until queued indexing work is done, but only when the main form uses an
            ' indexing thread.
            If My.Forms.FormMain.UseIndexingThread Then
                _indexingWorker.WaitForFinish()
            End If

            ' Taken after all pairs, so it reflects every error logged during the run, including
            ' the ones that were swallowed.
            _syncErrors.Errors = FTLog.ErrorCount

        Catch diskSpaceEx As FTDiskSpaceException
            Throw
        Catch ex As Exception
            FTLog.Error(ex)
            FTLog.Debug(ex.ToString)
            ' Any other unexpected error marks the run failed, but the function still falls
            ' through to return _syncID.
            syncStatus = FTMainSync.FTSyncStatus.SyncFailed
        Finally

            ReleaseObj(fromFolder)
            ReleaseObj(toFolder)

            Try
                ' Forcing a collection and waiting for finalizers releases COM wrappers that are
                ' no longer referenced. The lock serialises this with other code that locks
                ' FinalizersWait, and NoGC turns it off entirely.
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try

        End Try

        Return _syncID

    End Function

    ''' <summary>
    ''' Depth-first walk of one folder's subfolders in the left store. Each child is either copied
    ''' with SyncFolder and then recursed into, or, when ignored, only recursed into. Exceptions are
    ''' rethrown, so one failing folder deep in the tree abandons the rest of that top-level subtree
    ''' and is handled by Sync's per-folder catch.
    ''' </summary>
    Private Sub SyncChildren(ByRef folder As Redemption.RDOFolder, ByRef beStore As FTSyncBEStore, ByVal swap As Boolean, ByVal allowedFolderCopyList As Generic.List(Of String), ByRef settings As IFTSettings)

        Dim fromFolder As Redemption.RDOFolder = Nothing
        Try

            'For each folder in this folder , recursively create a folder hierarchy in the right PST
            If CancellationPending Then Return

            Dim lCounter As Integer
            ' We are iterating from left to right
            For lCounter = 1 To CType(folder.Folders.Count, Integer) Step 1
                Try
                    fromFolder = folder.Folders.Item(lCounter)

                    ' Skips entries that come back as Nothing instead of failing on them.
                    If fromFolder Is Nothing Then Continue For

                    ' Always check for hidden folders and continue
                    If FTOutlookProvider.IsFolderHidden(fromFolder) Then Continue For


                    Try
                        ' Reads the item count and discards it; any failure while reading it is
                        ' ignored so it cannot stop this folder.
                        Dim j As Integer = fromFolder.Items.Count
                    Catch
                    End Try

                    ' Matches the full path without the root, so ignoring a folder never hides its
                    ' subfolders; each one is tested against the filters on its own.
                    If IsFolderIgnored(FTOutlookProvider.GetFolderPathNoRoot(fromFolder)) Then
                        ' Sync only children
                        If fromFolder.Folders.Count > 0 Then
                            SyncChildren(fromFolder, beStore, swap, allowedFolderCopyList, settings)
                        End If
                    Else

                        ' Sync folder and children (if partial filter is about children too)
                        ' Also fire keep the list of allowed children (BUG)
                        SyncFolder(fromFolder, beStore, swap, allowedFolderCopyList, settings)

                        'Perform a recursion to the current directory's children
                        If fromFolder.Folders.Count > 0 Then
                            ' The recursion runs only when there are subfolders, which avoids a
                            ' nested call that would have nothing to visit.
                            SyncChildren(fromFolder, beStore, swap, allowedFolderCopyList, settings)
                        End If
                    End If


                    'Exit the procedure in cases where a cancellationPending has been requested
                    If CancellationPending Then Return

                Catch ex As Exception
                    ' Errors are rethrown rather than logged here, so classification happens once,
                    ' in Sync, at the top-level folder.
                    Throw
                End Try
                ' Drops the reference before the next child; the Finally block releases only the
                ' folder still held when the loop ends.
                fromFolder = Nothing

                If CancellationPending Then Return
            Next

        Catch ex As Exception
            Throw
        Finally
            ReleaseObj(fromFolder)
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Resolves the backup folder that mirrors the source root, then copies its contents. Lookup
    ''' order: the database mapping for the source EntryID first, then the folder at the same path
    ''' in the right store, and finally the right store's IPM root. A mapping that points to a
    ''' folder that no longer exists is removed and nothing is copied on this run; the next run
    ''' finds no mapping and falls through to the path or root lookup.
    ''' </summary>
    Private Sub SyncRootFolder(ByRef sourceFolder As Redemption.RDOFolder, ByRef beStore As FTSyncBEStore, ByVal swap As Boolean, ByRef settings As IFTSettings)

        Dim targetFolderEntryID As String
        Dim targetFolder As Redemption.RDOFolder = Nothing
        Dim targetFolderLeftEntryId As String = String.Empty
        ' Always the right store; the swap flag is passed on to the metadata calls but does not
        ' change which store is written to.
        Dim targetStore As Redemption.RDOStore = beStore.RightStore

        Dim entryID As String

        'update statistics: new scanned folder
        Try
            ' Statistics are updated before anything else and any failure is ignored, so an
            ' unreadable item count never stops the root copy.
            FTStatistics.Totals.TotalFoldersCount += 1
            FTStatistics.Totals.TotalItemsFoundCount += CType(sourceFolder.Items.Count, Integer)
            FTStatistics.Store(beStore.SRCGuid).TotalFoldersCount += 1
            FTStatistics.Store(beStore.SRCGuid).TotalItemsFoundCount += CType(sourceFolder.Items.Count, Integer)
        Catch
        End Try

        Try
            'We've already considered if it is a default folder or not. Now we are going to clear that
            'get the folder path (tokenized) of the source folder so as to create a similar one in the destination pst
            entryID = FTOutlookProvider.GetFolderPath(sourceFolder)

            'check if folder already exists in the subfolder hierarchy in your right PST before attempting to create it!

            Try
                'Check for defaults here as well
                'Attempt to look for the folder in the hierarchy
                _newFolder = Nothing

                'Getting the folder path from the databse again
                targetFolderLeftEntryId = FTDbProvider.GetRightFolderEntryID(sourceFolder.EntryID, _leftStoreGUID, _rightStoreGUID)
                ' No mapping yet: look the folder up by path, and record a mapping only when the
                ' lookup succeeds.
                If String.IsNullOrEmpty(targetFolderLeftEntryId) Then
                    Try
                        _newFolder = FTOutlookProvider.GetFolderFromPath(targetStore, entryID)
                    Catch errFolder As FTDiskSpaceException
                        Throw
                    Catch
                    End Try

                    'check if folder entry metadata already exists. If not, insert to tblFolders
                    If _newFolder IsNot Nothing Then
                        FTDbProvider.AddFoldersMetadata(sourceFolder.EntryID, _newFolder.EntryID, _leftStoreGUID, _rightStoreGUID, _syncID, swap)
                    End If
                Else
                    Try
                        ' A mapped folder that is found is renamed to the source name, so a rename
                        ' on the left side carries over to the backup.
                        _newFolder = targetStore.GetFolderFromID(targetFolderLeftEntryId, System.Reflection.Missing.Value)
                    Catch
                    End Try

                    'update required metadata as needed if  the pst was changed before importing it to iStudy
                    If _newFolder IsNot Nothing Then
                        Try
                            _newFolder.Name = sourceFolder.Name
                        Catch
                        End Try
                    End If
                End If

            Catch errFolder As FTDiskSpaceException
                Throw
            Catch
            End Try

            'folder is not maped in our database. The root has no folder to create: it is backed up
            'to the destination's root.
            If _newFolder Is Nothing Then
                ' Example: the database maps the source root to a right EntryID, but that folder
                ' was removed. The mapping is deleted and the method returns without copying.
                ' Without a mapping and without a path match, the right store's IPM root becomes
                ' the target and a new mapping is recorded.
                If Not String.IsNullOrEmpty(targetFolderLeftEntryId) Then
                    'cleanup metadata 
                    FTDbProvider.RemoveFolderMetadata(targetFolderLeftEntryId, _leftStoreGUID, _rightStoreGUID, _syncID, swap)
                    Return
                Else
                    _newFolder = targetStore.IPMRootFolder
                    FTDbProvider.AddFoldersMetadata(sourceFolder.EntryID, _newFolder.EntryID, _leftStoreGUID, _rightStoreGUID, _syncID, swap)
                End If
            End If

            If _newFolder IsNot Nothing Then
                ' Copies the root's own items into the folder now held in _newFolder; subfolders
                ' are handled separately by the top-level loop in Sync.
                CopyToBackupFolder(sourceFolder, swap, settings)
            End If

        Catch errFolder As FTDiskSpaceException
            Throw
        Catch ex As Exception
            Throw
        Finally
            ReleaseObj(targetFolder)
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' Adds a folder's object count to _currentCount and raises ReportEvent on a 0 to 10 scale, but
    ''' only when that value changes. A count that would push the total past ItemsCount is dropped
    ''' entirely rather than capped: with ItemsCount 100 and a current total of 95, adding 10 leaves
    ''' it at 95.
    ''' </summary>
    Private Sub ProgressPlus(ByVal folderItemsCount As Long)
        Try
            If (_currentCount + folderItemsCount) <= ItemsCount Then
                _currentCount = _currentCount + folderItemsCount
            End If

            ' Guards the division below; with no counted objects no progress is reported.
            If ItemsCount = 0 Then
                Exit Sub
            End If

            ' Example: 55 of 200 gives 2.75, which rounds to 3. Math.Round rounds halves to even
            ' by default, so 25 of 100 gives 2.5 and reports 2.
            Dim progress As Integer = CInt(Math.Round(_currentCount / ItemsCount * 10))

            ' Raising the event only on change keeps listeners from receiving the same value for
            ' every folder.
            If _previousProgress <> progress Then
                _previousProgress = progress
                RaiseEvent ReportEvent(progress)
            End If

            Thread.Sleep(FTSystemTimeMonitor.Delay)
        Catch ex As Exception
            FTLog.Error(ex)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Last value sent through ReportEvent; compared against each new value so repeats are
    ''' suppressed.
    ''' </summary>
    Dim _previousProgress As Long = 0

    ''' <summary>
    ''' Grand total used as the denominator of progress; Sync builds it by passing this field ByRef
    ''' to GetFoldersCount for both stores of every pair.
    ''' </summary>
    Dim _itemsCount As Long
    Public Property ItemsCount() As Long
        Get
            Return _itemsCount
        End Get
        Set(ByVal value As Long)
            _itemsCount = value
        End Set
    End Property

    ''' <summary>
    ''' Used to find the total number of objects to move
    ''' </summary>
    ''' <param name="folders"></param>
    ''' <param name="count"></param>
    ''' <remarks></remarks>
    Private Sub GetFoldersCount(ByRef folders As Redemption.RDOFolders, ByRef count As Long)

        Dim folder As Redemption.RDOFolder

        Try
            ' A missing folders collection adds nothing, which also ends the recursion at leaf
            ' folders that expose no collection.
            If folders Is Nothing Then Exit Sub
            ' Each folder counts as one object, plus its item count added below. Example: two
            ' folders with 10 and 5 items, where the second has one subfolder with 3 items, add 2
            ' + 10 + 5 + 1 + 3 = 21.
            count += folders.Count

            For i As Integer = 1 To folders.Count
                Try

                    Dim folderItemsCount As Integer = 0
                    Try
                        ' An unreadable item count is taken as 0 so the folder still adds its own
                        ' 1 and its subfolders are still counted.
                        folderItemsCount = folders.Item(i).Items.Count
                    Catch
                    End Try
                    count += folderItemsCount

                    GetFoldersCount(folders.Item(i).Folders, count)
                Catch ex As Exception
                    ' A failing folder is logged and skipped; the loop continues with its
                    ' siblings.
                    FTLog.Error(ex)
                End Try
                ' Checked after each folder, so cancelling stops the count at every level of the
                ' recursion.
                If CancellationPending Then Exit Sub

                Thread.Sleep(FTSystemTimeMonitor.Delay)
            Next

        Catch ex As Exception
            FTLog.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Updates the necessary pst info after the sync process
    ''' </summary>
    ''' <param name="storeGUID1"></param>
    ''' <param name="storeGUID2"></param>
    ''' <remarks></remarks>
    Private Sub UpdatePSTSQLInfo(ByVal SyncDirection As Short, ByVal StoreGUID1 As Guid, ByVal StoreGUID2 As Guid)
        ' Writes the sync time and direction for the pair's existing tblSync row; if DefinePSTSQL
        ' never created the row, the UPDATE matches nothing and changes nothing.
        Try

            Dim dbConnection As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection
            ' All database access here runs under the shared provider lock, so no other code
            ' holding dbLock touches the database at the same time.
            SyncLock (FTDbProvider.dbLock)
                Using dbConnection
                    Using command As SQLite.SQLiteCommand = dbConnection.CreateCommand
                        Dim syncTime As Date = Now()
                        With command
                            'we are going to update the sync time
                            dbConnection.Open()
                            .CommandText = "UPDATE tblSync SET LastSyncTime = @lastSyncTime , SyncType =  @syncType WHERE Guid1 = @guid1 AND Guid2 = @guid2"
                            ' Stored as a Windows file time: 100-nanosecond ticks since 1601 UTC,
                            ' converted from the local time taken above.
                            .Parameters.AddWithValue("@lastSyncTime", syncTime.ToFileTime())
                            .Parameters.AddWithValue("@syncType", SyncDirection)
                            ' The GUID order is part of the key; a pair stored as (A, B) is a
                            ' different row from (B, A).
                            .Parameters.AddWithValue("@guid1", StoreGUID1.ToString())
                            .Parameters.AddWithValue("@guid2", StoreGUID2.ToString())
                            .ExecuteNonQuery()
                            .Dispose()
                        End With
                    End Using
                End Using
            End SyncLock

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Having the two stores GUID , check if the sync relationship is already defined in the DB. If not, insert a row for this sync process and get the unique ID
    ''' </summary>
    ''' <param name="storeGUID1"></param>
    ''' <param name="storeGUID2"></param>
    ''' <remarks></remarks>
    Private Sub DefinePSTSQL(ByVal storeGUID1 As Guid, ByVal storeGUID2 As Guid)

        ' Sets _syncID for the pair: it reads the existing tblSync row when there is one,
        ' otherwise inserts a row and reads back its new ID. A found row with a null or zero ID
        ' leaves _syncID unchanged.
        Try

            Dim dbConnection As SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection
            SyncLock (FTDbProvider.dbLock)
                Using dbConnection
                    Using command As SQLite.SQLiteCommand = dbConnection.CreateCommand
                        With command
                            .CommandText = "SELECT ID, SyncType, LastSyncTime FROM tblSync WHERE Guid1 = @guid1 AND Guid2 = @guid2"
                            .Parameters.AddWithValue("@guid1", storeGUID1.ToString())
                            .Parameters.AddWithValue("@guid2", storeGUID2.ToString())
                            ' Opened after the command is prepared and before the reader runs; the
                            ' insert below reuses this same connection.
                            dbConnection.Open()
                            Using dataReader As SQLite.SQLiteDataReader = .ExecuteReader()
                                With dataReader
                                    If .Read() Then
                                        If Not IsDBNull(.GetValue(0)) Then
                                            If .GetInt64(0) <> 0 Then
                                                _syncID = .GetInt64(0)
                                            End If
                                        End If
                                    Else
                                        ' Only the two GUIDs are inserted; SyncType and
                                        ' LastSyncTime are left to UpdatePSTSQLInfo after a
                                        ' successful pass.
                                        Using insertCommand As SQLite.SQLiteCommand = dbConnection.CreateCommand()
                                            insertCommand.CommandText = "INSERT INTO tblSync (Guid1, Guid2) VALUES (@guid1, @guid2)"
                                            insertCommand.Parameters.AddWithValue("@guid1", storeGUID1.ToString())
                                            insertCommand.Parameters.AddWithValue("@guid2", storeGUID2.ToString())
                                            With insertCommand
                                                .ExecuteNonQuery()
                                                .Parameters.Clear()
                                                ' last_insert_rowid() reports the row inserted on
                                                ' this connection, which is why the insert and this
                                                ' query share one connection inside the lock.
                                                .CommandText = "SELECT last_insert_rowid();"
                                                'whatever the value of lastsynctype field, don't touch it.
                                                'If we update it and for any reason a problem occurs during the sync process, synchronisation will restart from the
                                                'beggining of the pst instaed of being resumed
                                                Using insDataReader As SQLite.SQLiteDataReader = .ExecuteReader
                                                    If insDataReader.Read() Then
                                                        _syncID = insDataReader.GetInt64(0)
                                                    End If
                                                End Using
                                            End With
                                        End Using
                                    End If
                                End With
                            End Using
                        End With
                    End Using
                End Using
            End SyncLock

        Catch ex As Exception
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the EntryID-to-default-folder map for the left store. Each default folder is looked
    ''' up in its own try, so a store that lacks one, such as RSS Feeds, still gets the others. If
    ''' two kinds resolve to the same EntryID, Add throws, that inner catch swallows it, and the
    ''' first kind keeps the entry.
    ''' </summary>
    Private Sub CreateDefaulFolderCollectionLeft(ByRef store As Redemption.RDOStore)

        Dim folder As Redemption.RDOFolder = Nothing

        Try
            ' A new dictionary per pair, so entries from the previous store never remain.
            _defaulFolderCollectionLeft = New Generic.Dictionary(Of String, Redemption.rdoDefaultFolders)

            ' Default Calendar Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderCalendar)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderCalendar)
                    ' Clears the reference once recorded, so the Finally release only applies to a
                    ' folder that failed part-way.
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Contacts Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderContacts)
                    folder = Nothing
                End If
            Catch
            End Try

            'Inbox
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderInbox)
                    folder = Nothing
                End If
            Catch
            End Try

            'Journal Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderJournal)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderJournal)
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Notes Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderNotes)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderNotes)
                    folder = Nothing
                End If
            Catch
            End Try

            'Sent Items
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderSentMail)
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Tasks Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderTasks)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderTasks)
                    folder = Nothing
                End If
            Catch
            End Try

            'Drafts Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderDrafts)
                    folder = Nothing
                End If
            Catch
            End Try

            'Local Failures Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderLocalFailures)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderLocalFailures)
                    folder = Nothing
                End If
            Catch
            End Try

            'RSS Feeds Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderRssFeeds)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderRssFeeds)
                    folder = Nothing
                End If
            Catch
            End Try

            'Outbox
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderOutbox)
                    folder = Nothing
                End If
            Catch
            End Try

            'Deleted Items
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionLeft.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderDeletedItems)
                    folder = Nothing
                End If
            Catch
            End Try
        Catch ex As Exception
            FTLog.Error(ex)
        Finally
            ReleaseObj(folder)
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a backup folder when the database maps it to a source folder that can no longer be
    ''' found in the left store, unless it is one of the right store's default folders. A right
    ''' folder with no mapping is left alone; a mapped folder whose source still exists is also left
    ''' alone.
    ''' </summary>
    Private Sub SyncDeletedFolder(ByRef rightFolder As Redemption.RDOFolder, ByRef beStore As FTSyncBEStore)

        Dim leftFolder As Redemption.RDOFolder = Nothing
        Dim leftFolderEntryID As String
        Dim rightFolderEntryID As String

        Try
            rightFolderEntryID = rightFolder.EntryID
            leftFolderEntryID = FTDbProvider.GetLeftFolderEntryID(rightFolderEntryID, beStore.SRCGuid, beStore.DESTGuid)

            ' Unmapped backup folders, for example ones never created by this process, are kept.
            If leftFolderEntryID Is Nothing Then
                Exit Sub
            End If

            '*****************Making for deleted Defaults ********
            leftFolder = FTOutlookProvider.GetFolderFromID(leftFolderEntryID, beStore.LeftStore)

            ' Only the source folder's absence decides deletion; a source folder that was moved
            ' keeps its EntryID and is still found by ID.
            If leftFolder Is Nothing Then
                If Not _defaulFolderCollectionRight.ContainsKey(rightFolderEntryID) Then
                    ' The folder is deleted before its metadata is removed; if Delete throws, the
                    ' mappings stay and the error goes back to the caller's catch.
                    rightFolder.Delete()
                    ' Remove the mapping from the database
                    FTDbProvider.RemoveFolderMetadata(rightFolderEntryID, beStore.SRCGuid, beStore.DESTGuid, _syncID, False)
                    ' Remove the mapping from the database
                    FTDbProvider.RemoveFolderMetadata(leftFolderEntryID, beStore.SRCGuid, beStore.DESTGuid, _syncID, False)
                End If
            End If

        Catch ex As Exception
            Throw
        Finally
            FTComObjects.ReleaseComObject(leftFolder)
        End Try

    End Sub

    ''' <summary>
    ''' Walks a backup folder's subfolders from the highest index down to 1, so deletions made by
    ''' SyncDeletedFolder do not shift the indexes still to be visited. Unlike SyncChildren, an
    ''' error on one child is logged and the walk continues with its siblings.
    ''' </summary>
    Private Sub SyncDeletedFolderChildren(ByRef rightFolder As Redemption.RDOFolder, ByRef beStore As FTSyncBEStore)

        Dim fromFolder As Redemption.RDOFolder = Nothing
        Try

            If CancellationPending Then Return

            Dim lCounter As Integer
            ' We are iterating from left to right
            For lCounter = CType(rightFolder.Folders.Count, Integer) To 1 Step -1

                Try
                    fromFolder = rightFolder.Folders.Item(lCounter)

                    If fromFolder Is Nothing Then Continue For

                    ' Always check for hidden folders and continue
                    If FTOutlookProvider.IsFolderHidden(fromFolder) Then Continue For

                    ' An ignored child is kept, but its own subfolders are still checked for
                    ' deletion.
                    If IsFolderIgnored(FTOutlookProvider.GetFolderPathNoRoot(fromFolder)) Then
                        ' Sync only children
                        Try
                            If fromFolder.Folders.Count > 0 Then
                                SyncDeletedFolderChildren(fromFolder, beStore)
                            End If
                        Catch
                        End Try
                    Else

                        ' Sync deleted folder
                        SyncDeletedFolder(fromFolder, beStore)

                        ' Sync deleted folder children
                        Try
                            ' Any failure reading the child's subfolders, such as right after it
                            ' was deleted, is ignored and the walk moves on.
                            If fromFolder.Folders.Count > 0 Then
                                SyncDeletedFolderChildren(fromFolder, beStore)
                            End If
                        Catch
                        End Try
                    End If

                    ' Fire event for the cancel procedure
                    If Me.CancellationPending Then Return

                Catch ex As Exception
                    ' Per-child errors are only logged, so one bad folder does not abandon the
                    ' rest of the subtree.
                    FTLog.Error(String.Format(Texts.Errors.SyncDeletedFolderFailed, ex.Message), ex)
                End Try

                'Exit the procedure in cases where a cancellationPending has been requested
                If Me.CancellationPending Then Exit Sub

            Next

        Catch ex As Exception
            Throw
        Finally
            FTComObjects.ReleaseComObject(fromFolder)
            fromFolder = Nothing
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Builds the right store's EntryID-to-default-folder map in the same way as the left one;
    ''' SyncDeletedFolder uses it to keep default folders of the backup from being deleted.
    ''' </summary>
    Private Sub CreateDefaulFolderCollectionRight(ByRef store As Redemption.RDOStore)

        Dim folder As Redemption.RDOFolder = Nothing

        Try
            _defaulFolderCollectionRight = New Generic.Dictionary(Of String, Redemption.rdoDefaultFolders)

            ' Default Calendar Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderCalendar)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderCalendar)
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Contacts Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderContacts)
                    folder = Nothing
                End If
            Catch
            End Try

            'Inbox
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderInbox)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderInbox)
                    folder = Nothing
                End If
            Catch
            End Try

            'Journal Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderJournal)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderJournal)
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Notes Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderNotes)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderNotes)
                    folder = Nothing
                End If
            Catch
            End Try

            'Sent Items
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderSentMail)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderSentMail)
                    folder = Nothing
                End If
            Catch
            End Try

            ' Default Tasks Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderTasks)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderTasks)
                    folder = Nothing
                End If
            Catch
            End Try

            'Drafts Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDrafts)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderDrafts)
                    folder = Nothing
                End If
            Catch
            End Try

            'Local Failures Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderLocalFailures)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderLocalFailures)
                    folder = Nothing
                End If
            Catch
            End Try

            'RSS Feeds Folder
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderRssFeeds)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderRssFeeds)
                    folder = Nothing
                End If
            Catch
            End Try

            'Outbox
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderOutbox)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderOutbox)
                    folder = Nothing
                End If
            Catch
            End Try

            'Deleted Items
            Try
                folder = store.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderDeletedItems)
                If folder IsNot Nothing Then
                    _defaulFolderCollectionRight.Add(folder.EntryID, Redemption.rdoDefaultFolders.olFolderDeletedItems)
                    folder = Nothing
                End If
            Catch
            End Try
        Catch ex As Exception
            FTLog.Error(ex)
        Finally
            ReleaseObj(folder)
            Try
                If Not NoGC Then
                    SyncLock FinalizersWait
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End SyncLock
                End If
            Catch
            End Try
        End Try
    End Sub

    ' If we want to sync deleted folders - We need to exclude children from processing
    Private Function IsFolderIgnored(ByVal folderPath As String) As Boolean

        ' Exact match of the full path without the root against each filter value, so a filter for
        ' Projects\Archive does not match Projects\Archive\Old. FolderFilters must already have
        ' been assigned for the current pair.
        Dim result = FolderFilters.Find(Function(f) f.value IsNot Nothing And f.value = folderPath)

        Return result IsNot Nothing
    End Function

End Class
End Namespace
