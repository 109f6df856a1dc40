' Applies the changes found by a sync comparison to the paired mail stores and to the SQLite table
' tblItems. The caller hands over the new items, new pairs, modified items and deletes. Apply then
' counts pending entries per folder into FolderPairs and runs the phases in order: record new
' pairs, delete items, copy new items, update modified items. The pair, delete and modify loops
' decrement the folder's count and, once it reaches zero, store fresh folder hashes through
' FlushHashCodes. The phases share _syncBeStores, _skipStores (stores found unavailable after
' repeated errors), SyncStatus and the polled CancellationPending flag.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Threading
Imports System.Runtime.InteropServices
Imports SafePSTBackup.Forms
Imports FormMain = SafePSTBackup.Forms.FormMain
Imports SafePSTBackup.Synchronization.Items
Imports JaldaRel.Stats
Imports JaldaRel.FileSystem
Imports JaldaRel.Log
Imports JaldaRel.Utils.SystemMonitor
Imports JaldaRel.Helpers
Imports JaldaRel.Helpers.Texts
Imports JaldaRel.Database
Imports JaldaRel.Settings
Imports JaldaRel.StoreProvider


#End Region
Namespace Synchronization
''' <summary>
''' ComVisible(False) keeps this class out of COM exposure. An instance carries the state of one
''' Apply run: the change lists from the constructor, plus the store map, sync ID and status given
''' to Apply.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> Public Class FTApplySyncChanges

#Region "Enums"

    ''' <summary>
    ''' Tells ProcessDeletes which side a delete list points at. With FromSource the deleted entry
    ''' ID is looked up in EntryID2, and its EntryID1 counterpart is deleted from the left store.
    ''' With FromDestination it is looked up in EntryID1, and the EntryID2 counterpart is deleted
    ''' from the right store.
    ''' </summary>
    Private Enum CollectionFromTypes
        FromSource = 1
        FromDestination = 2
    End Enum

#End Region

#Region "Events Declaration"

    ''' <summary>
    ''' Carries a percentage from 20 to 100, raised by ProgressPlus only when the rounded value
    ''' changes.
    ''' </summary>
    Public Event ReportEvent(ByVal value As Integer)

#End Region

#Region "Declarations"


    'Used to force the Garbage Collector after a number of items.
    Private Const GarbageInterval As Integer = 1000

    ''' <summary>
    ''' Passed to FTOutlookFoldersSync.SearchNewPairs when new pairs are searched after copying; the
    ''' constructor sets 1 and Apply replaces it with the caller's value.
    ''' </summary>
    Private _syncDirection As Short
    ''' <summary>
    ''' Sync run identifier, only forwarded to SearchNewPairs.
    ''' </summary>
    Private _syncID As Long
    ''' <summary>
    ''' Progress numerator for ProgressPlus; Apply resets it to 0 and ProgressPlus never lets it
    ''' pass _mainCount.
    ''' </summary>
    Private _currentCount As Long
    ''' <summary>
    ''' Progress denominator supplied by the caller of Apply.
    ''' </summary>
    Private _mainCount As Long
    ''' <summary>
    ''' Maps a store GUID to its left/right store pair. Items whose StoreGuid is not a key are
    ''' skipped by every phase's store lookup.
    ''' </summary>
    Private _syncBeStores As Dictionary(Of System.Guid, FTSyncBEStore)
    ''' <summary>
    ''' Outcome of the run, read by the caller. The phases set SyncFailed or
    ''' DestinationNotAvailable, and Apply's catch keeps DestinationNotAvailable rather than
    ''' overwriting it.
    ''' </summary>
    Public SyncStatus As FTMainSync.FTSyncStatus
    Private ReadOnly _settings As IFTSettings
    ''' <summary>
    ''' Keyed by FolderID; each FTFoldersPair holds the folder's left and right entry IDs and a
    ''' count of pending entries that the phases decrement.
    ''' </summary>
    Private _folderPairs As Dictionary(Of Integer, FTFoldersPair)

    ''' <summary>
    ''' The change lists themselves, not copies, so removals made in ProcessDeletes are seen by the
    ''' caller. In the new-item dictionaries the outer key is the source folder entry ID and the
    ''' inner key is each item's entry ID.
    ''' </summary>
    Private _newItemsLeftCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), _newItemsRightCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), _modifiedItemsLeftCollection As Collection, _modifiedItemsRightCollection As Collection, _newPairsCollection As Collection, _deletesLeftCollection As Collection, _deletesRightCollection As Collection
    ''' <summary>
    ''' Set from outside while a run is in progress; each phase polls it and leaves at the next
    ''' check.
    ''' </summary>
    Private _cancellationPending As Boolean
    ''' <summary>
    ''' -1 means not yet computed; ItemCount fills it on first read and keeps that value afterwards.
    ''' </summary>
    Private _itemCount As Long
    ''' <summary>
    ''' Last percentage raised, so ReportEvent fires only on a change.
    ''' </summary>
    Private _previousProgress As Long
    ''' <summary>
    ''' GUIDs of stores that failed an availability check; later entries for those stores are
    ''' skipped. Apply starts each run with an empty list.
    ''' </summary>
    Private _skipStores As List(Of Guid)

#End Region

#Region "Properties"

    ''' <summary>
    ''' The getter creates an empty dictionary when none exists, so readers never get Nothing;
    ''' ConstructFoldersCollection replaces it at the start of each Apply.
    ''' </summary>
    Public Property FolderPairs() As Dictionary(Of Integer, FTFoldersPair)
        Get
            ' Lazy creation also covers ApplyNewPairsOnly being called before Apply; a missing
            ' FolderID then only makes the decrement in ProcessNewPairs fail inside its empty
            ' catch.
            If _folderPairs Is Nothing Then
                _folderPairs = New Dictionary(Of Integer, FTFoldersPair)
            End If
            Return _folderPairs
        End Get
        Set(value As Dictionary(Of Integer, FTFoldersPair))
            _folderPairs = value
        End Set
    End Property

    ''' <summary>
    ''' Plain flag with no locking; phases read it between items, so a set value takes effect at the
    ''' next check.
    ''' </summary>
    Public Property CancellationPending() As Boolean
        Get
            Return _cancellationPending
        End Get
        Set(ByVal value As Boolean)
            _cancellationPending = value
        End Set
    End Property

    ''' <summary>
    ''' Sums the six change lists once and caches the result; _newPairsCollection is not part of it.
    ''' The new-item dictionaries count folders, not items: two folders with five new items each add
    ''' 2.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Long
        Get
            ' The constructor's -1 makes the first read compute the total; later list changes,
            ' such as removals in ProcessDeletes, do not change the cached value.
            If _itemCount < 0 Then
                _itemCount = _deletesLeftCollection.Count + _deletesRightCollection.Count + _modifiedItemsLeftCollection.Count + _modifiedItemsRightCollection.Count + _newItemsLeftCollection.Count + _newItemsRightCollection.Count
            End If
            Return _itemCount
        End Get
    End Property

#End Region

#Region "Subs"

    ''' <summary>
    ''' ByRef parameters here are only read; the constructor keeps references to the caller's
    ''' objects. Settings are kept for DeleteDeletedItems and DestinationPath and are cast to
    ''' FTProfile when an error is counted.
    ''' </summary>
    Public Sub New(ByRef settings As IFTSettings, ByRef newItemsLeftCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), ByRef newItemsRightCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)), ByRef newPairsCollection As Collection, ByRef modifiedItemsLeftCollection As Collection, ByRef modifiedItemsRightCollection As Collection, ByRef deletesLeftCollection As Collection, ByRef deletesRightCollection As Collection)
        _syncDirection = 1
        _currentCount = 0
        _mainCount = 0
        ' These empty collections are replaced a few lines below by the caller's arguments.
        _newItemsLeftCollection = New Dictionary(Of String, Dictionary(Of String, ClassItem))
        _newItemsRightCollection = New Dictionary(Of String, Dictionary(Of String, ClassItem))
        _modifiedItemsLeftCollection = New Collection
        _modifiedItemsRightCollection = New Collection
        _newPairsCollection = New Collection
        _deletesLeftCollection = New Collection
        _deletesRightCollection = New Collection
        ' Starts the ItemCount cache as not computed.
        _itemCount = -1
        _previousProgress = 0
        _settings = settings

        ' From here the fields point at the caller's collections, so a Nothing argument reaches
        ' the phases as Nothing.
        _newItemsLeftCollection = newItemsLeftCollection
        _newItemsRightCollection = newItemsRightCollection
        _newPairsCollection = newPairsCollection
        _modifiedItemsLeftCollection = modifiedItemsLeftCollection
        _modifiedItemsRightCollection = modifiedItemsRightCollection
        _deletesLeftCollection = deletesLeftCollection
        _deletesRightCollection = deletesRightCollection
    End Sub

    ''' <summary>
    ''' The parameters shadow the fields of the same name, hence the Me. prefixes. Phases run in a
    ''' fixed order, and cancellation is checked between them, ending the call without an error.
    ''' FTDiskSpaceException is rethrown to the caller; any other exception is logged and fails the
    ''' sync unless the destination was found unavailable.
    ''' </summary>
    Public Sub Apply(ByVal _syncDirection As Short, ByVal _syncID As Long, ByVal _mainCount As Long, ByRef _syncBeStores As Dictionary(Of Guid, FTSyncBEStore), ByRef _syncStatus As FTMainSync.FTSyncStatus)

        Try
            Me._syncDirection = _syncDirection
            Me._syncBeStores = _syncBeStores
            Me.SyncStatus = _syncStatus
            Me._syncID = _syncID
            ' A fresh skip list per run means stores that were unavailable in an earlier run are
            ' tried again.
            _skipStores = New List(Of Guid)
            _currentCount = 0
            Me._mainCount = _mainCount

            Try
                ' New pairs are added to the total new-item statistic before they are written. Any
                ' failure here, including a Nothing pair collection, is swallowed so the run can
                ' go on.
                FTLog.Debug("FTApplySyncChanges.Apply: Counter before=" & FTStatistics.Totals.NewItemsCount.ToString & " Plus new pairs=" & _newPairsCollection.Count.ToString)
                FTStatistics.Totals.NewItemsCount += _newPairsCollection.Count
            Catch
            End Try

            ' First read of ItemCount happens here. With no pairs and all six lists empty, Apply
            ' returns before FolderPairs is rebuilt and before any database connection is opened.
            If _newPairsCollection.Count + ItemCount <= 0 Then Return

            If CancellationPending Then
                Exit Sub
            End If
            ' Counts must exist before the phases run, because every phase decrements them to
            ' decide when a folder's hash is flushed.
            ConstructFoldersCollection()
            If CancellationPending Then
                Exit Sub
            End If
            ' Passing Nothing makes ProcessNewPairs use _newPairsCollection.
            ProcessNewPairs(Nothing)
            If CancellationPending Then
                Exit Sub
            End If
            ' Items deleted from the source leave the backup only when the settings say so.
            If _settings.Default.DeleteDeletedItems Then ProcessDeletes(_deletesLeftCollection, CollectionFromTypes.FromDestination, False)
            If CancellationPending Then
                Exit Sub
            End If
            ' New items are copied after deletes have run. The pairs found for the copies are
            ' written by a nested ProcessNewPairs call per folder.
            ProcessNewItems()
            If CancellationPending Then
                Exit Sub
            End If
            ' Only the left modified list is applied, with chose 0, so each left item's
            ' counterpart is looked up in EntryID2 and the copy direction then depends on the
            ' item's Tag.
            ProcessModifiedItems(_modifiedItemsLeftCollection, 0)
            If CancellationPending Then
                Exit Sub
            End If

        Catch ex As FTDiskSpaceException
            ' Disk-space failures propagate unchanged so the caller can tell them from other
            ' errors.
            Throw
        Catch ex As Exception
            FTLog.Error(ex)
            ' DestinationNotAvailable is set inside a phase before it throws, and is kept here
            ' instead of the generic failure.
            If SyncStatus <> FTMainSync.FTSyncStatus.DestinationNotAvailable Then
                SyncStatus = FTMainSync.FTSyncStatus.SyncFailed
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds FolderPairs from all change lists, one entry per FolderID whose ItemsCount is the
    ''' number of pending entries for that folder. Example: folder 7 with two left deletes, one new
    ''' pair and three modified items ends with ItemsCount 6. The first list that mentions a folder
    ''' fixes its entry IDs. An exception is logged and leaves the counts built so far.
    ''' </summary>
    Private Sub ConstructFoldersCollection()

        Try

            ' Assigning a new dictionary drops counts left from any earlier run.
            FolderPairs = New Dictionary(Of Integer, FTFoldersPair)
            ' The chose argument says which entry ID of a delete record is the left folder: 0 for
            ' the left list, 1 for the right list.
            SearchDeletedItemsCount(_deletesLeftCollection, 0)
            SearchDeletedItemsCount(_deletesRightCollection, 1)
            SearchPairItemsCount(_newPairsCollection)
            ' The grouped new items are counted per item, not per folder, so every copied item is
            ' matched by one decrement when its pair is written.
            SearchItemsCount(Nothing, _newItemsLeftCollection)
            SearchItemsCount(Nothing, _newItemsRightCollection)
            SearchItemsCount(_modifiedItemsLeftCollection, Nothing)
            SearchItemsCount(_modifiedItemsRightCollection, Nothing)

        Catch ex As Exception
            FTLog.Error(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Counts either a flat collection, a grouped dictionary, or both if both are given. Every item
    ''' adds one to its folder's ItemsCount, creating the FTFoldersPair from that item's store GUID
    ''' and entry IDs on first sight.
    ''' </summary>
    Private Sub SearchItemsCount(ByRef itemsCollection As Collection, ByRef groupedItemsCollection As Dictionary(Of String, Dictionary(Of String, ClassItem)))

        Try
            Dim item As ClassItem
            If itemsCollection IsNot Nothing Then
                For Each item In itemsCollection
                    ' Only the first item of a folder supplies the store GUID and entry IDs; later
                    ' items of the same FolderID only raise the count.
                    If Not FolderPairs.ContainsKey(item.FolderID) Then
                        FolderPairs.Add(item.FolderID, New FTFoldersPair(item.StoreGuid, item.FolderLeftEntryID, item.FolderRightEntryID, item.FolderID))
                    End If
                    Dim TmpFtFolder As FTFoldersPair = FolderPairs(item.FolderID)
                    TmpFtFolder.ItemsCount += 1
                    item = Nothing
                    If CancellationPending = True Then Exit For
                Next
            End If
            ' Nested loop walks folder groups, then the items inside each group.
            If groupedItemsCollection IsNot Nothing Then
                For Each groupedItems As KeyValuePair(Of String, Dictionary(Of String, ClassItem)) In groupedItemsCollection
                    For Each subItem As KeyValuePair(Of String, ClassItem) In groupedItems.Value
                        Dim newItem As ClassItem = subItem.Value
                        If Not FolderPairs.ContainsKey(newItem.FolderID) Then
                            FolderPairs.Add(newItem.FolderID, New FTFoldersPair(newItem.StoreGuid, newItem.FolderLeftEntryID, newItem.FolderRightEntryID, newItem.FolderID))
                        End If
                        Dim TmpFtFolder As FTFoldersPair = FolderPairs(newItem.FolderID)
                        TmpFtFolder.ItemsCount += 1
                        newItem = Nothing
                        If CancellationPending = True Then Exit For
                    Next
                Next
            End If

        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same counting as SearchItemsCount for ClassPair entries, whose left and right folder entry
    ''' IDs are used as given.
    ''' </summary>
    Private Sub SearchPairItemsCount(ByRef itemsCollection As Collection)

        Try
            If itemsCollection IsNot Nothing Then
                ' The loop variable is typed, so a collection entry that is not a ClassPair fails
                ' the cast and ends the count through the catch.
                For Each item As ClassPair In itemsCollection
                    If Not FolderPairs.ContainsKey(item.FolderID) Then
                        FolderPairs.Add(item.FolderID, New FTFoldersPair(item.StoreGuid, item.FolderLeftEntryID, item.FolderRightEntryID, item.FolderID))
                    End If
                    Dim TmpFtFolder As FTFoldersPair = FolderPairs(item.FolderID)
                    TmpFtFolder.ItemsCount += 1
                    item = Nothing
                    If CancellationPending = True Then Exit For
                Next
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Counts delete records. A ClassItemDelete carries FolderEntryID for its own side and
    ''' PairFolderEntryID for the other side, and chose says which one is the left folder.
    ''' </summary>
    Private Sub SearchDeletedItemsCount(ByRef itemsCollection As Collection, ByVal chose As Short)

        Try
            If itemsCollection IsNot Nothing Then
                For Each tmpItem As ClassItemDelete In itemsCollection
                    If Not FolderPairs.ContainsKey(tmpItem.FolderID) Then
                        ' chose 0 keeps FolderEntryID as left; any other value swaps the two so
                        ' the FTFoldersPair is always ordered left, right.
                        If chose = 0 Then
                            FolderPairs.Add(tmpItem.FolderID, New FTFoldersPair(tmpItem.StoreGUID, tmpItem.FolderEntryID, tmpItem.PairFolderEntryID, tmpItem.FolderID))
                        Else
                            FolderPairs.Add(tmpItem.FolderID, New FTFoldersPair(tmpItem.StoreGUID, tmpItem.PairFolderEntryID, tmpItem.FolderEntryID, tmpItem.FolderID))
                        End If
                    End If
                    Dim TmpFtFolder As FTFoldersPair = FolderPairs(tmpItem.FolderID)
                    TmpFtFolder.ItemsCount += 1
                    tmpItem = Nothing
                    If CancellationPending = True Then Exit For
                Next
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes only _newPairsCollection to tblItems without the other phases. It relies on
    ''' _syncBeStores from an earlier Apply; with none set, each store lookup throws, the catch
    ''' skips the pair and no row is written.
    ''' </summary>
    Public Sub ApplyNewPairsOnly()
        Try
            ProcessNewPairs(Nothing)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Advances the progress counter and maps it to 20..100, raising ReportEvent only on change,
    ''' then sleeps FTSystemTimeMonitor.Delay to throttle the work.
    ''' </summary>
    Private Sub ProgressPlus()
        Try
            ' Caps the counter so the percentage never passes 100.
            If _currentCount < _mainCount Then
                _currentCount += 1
            End If

            ' The first 20 percent is treated as already done and the rest scales with progress.
            ' Example: 50 of 200 gives 50/200*80 = 20, plus 20 = 40.
            Dim percentCompleted As Integer = CInt(Math.Round(_currentCount / _mainCount * 80) + 20)
            If _previousProgress <> percentCompleted Then
                _previousProgress = percentCompleted
                RaiseEvent ReportEvent(percentCompleted)
            End If
            ' The same delay is applied per item in the phase loops, pacing the work by
            ' FTSystemTimeMonitor.
            Thread.Sleep(FTSystemTimeMonitor.Delay)
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one tblItems row per pair inside one transaction while holding FTDbProvider.dbLock.
    ''' Rows are collected in a DataTable whose schema comes from an empty query, then written
    ''' together by the adapter's insert command and committed. Each pair decrements its folder's
    ''' count and triggers FlushHashCodes when it reaches zero. Unknown or skipped stores are passed
    ''' over. Repeated errors lead to destination and store availability checks.
    ''' </summary>
    Public Sub ProcessNewPairs(ByRef pairsCollection As Collection)
        FTLog.Debug("Processing new pairs")
        Dim sourceCollection As Collection
        Dim fact As New System.Data.SQLite.SQLiteFactory
        Dim pair As ClassPair
        Dim tmpStoreGuid As Guid = Guid.Empty
        Dim tmpStore As FTSyncBEStore = Nothing

        Try
            'Use the pairs collection when available.
            If pairsCollection Is Nothing Then
                ' Nothing selects the pairs from the comparison; ProcessNewItems passes the pairs
                ' found for a freshly copied folder.
                sourceCollection = _newPairsCollection
            Else
                sourceCollection = pairsCollection
            End If

            ' The connection is taken before the lock but opened only inside it; the Using block
            ' closes and disposes it when the lock is released.
            Dim sqliteConnection As System.Data.SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection
            ' dbLock serializes all tblItems work through FTDbProvider, so the nested call from
            ' ProcessNewItems waits only if another thread holds it.
            SyncLock FTDbProvider.dbLock
                Using sqliteConnection
                    sqliteConnection.Open()
                    Using trans As System.Data.SQLite.SQLiteTransaction = sqliteConnection.BeginTransaction

                        Using dbAdapter As System.Data.SQLite.SQLiteDataAdapter = fact.CreateDataAdapter
                            Using command As System.Data.SQLite.SQLiteCommand = sqliteConnection.CreateCommand
                                command.Transaction = trans
                                ' WHERE 1=2 matches no row, so Fill yields the column layout with
                                ' an empty table and Update later inserts only the rows added
                                ' here.
                                command.CommandText = "SELECT * FROM tblItems WHERE 1=2"
                                dbAdapter.SelectCommand = command

                                Using cmdBuilder As System.Data.SQLite.SQLiteCommandBuilder = fact.CreateCommandBuilder()
                                    cmdBuilder.DataAdapter = dbAdapter

                                    ' The generated insert command is cloned so it stays usable on
                                    ' its own for this adapter.
                                    dbAdapter.InsertCommand = cmdBuilder.GetInsertCommand.Clone
                                    Using dbAdapter.InsertCommand
                                        ' Detaching the builder keeps it from handling the
                                        ' adapter's updates, leaving the cloned command to do the
                                        ' inserts.
                                        cmdBuilder.DataAdapter = Nothing

                                        Using dtTable As New DataTable

                                            ' Loads only the schema, which gives NewRow its
                                            ' columns.
                                            dbAdapter.Fill(dtTable)

                                            ' The loop variable is typed ClassPair, so each entry
                                            ' is cast as it is read.
                                            For Each pair In sourceCollection
                                                Dim tmpSyncPair As FTFoldersPair = Nothing
                                                If pair IsNot Nothing Then
                                                    Try
                                                        ' A pair whose folder is not in FolderPairs throws
                                                        ' here, the empty catch swallows it, and tmpSyncPair
                                                        ' stays Nothing, so no hash flush follows for that
                                                        ' pair.
                                                        tmpSyncPair = FolderPairs(pair.FolderID)
                                                        tmpSyncPair.ItemsCount -= 1
                                                    Catch
                                                    End Try

                                                    'ItemsCounts per Store + per SyncLib
                                                    If tmpStoreGuid <> pair.StoreGuid Then
                                                        ' The store is looked up only when the GUID differs
                                                        ' from the previous pair's, so runs of pairs from
                                                        ' one store reuse tmpStore. Pairs of a store missing
                                                        ' from _syncBeStores or listed in _skipStores are
                                                        ' skipped without a row.
                                                        Try
                                                            If Not _syncBeStores.ContainsKey(pair.StoreGuid) Then
                                                                Continue For
                                                            End If
                                                            If _skipStores.Contains(pair.StoreGuid) Then
                                                                Continue For
                                                            End If
                                                            tmpStore = _syncBeStores(pair.StoreGuid)
                                                            ' The remembered GUID changes only after a
                                                            ' successful lookup, so a skipped store is checked
                                                            ' again on its next pair.
                                                            tmpStoreGuid = pair.StoreGuid
                                                        Catch
                                                            Continue For
                                                        End Try

                                                    End If

                                                    Dim row As DataRow
                                                    Try
                                                        ' A failure anywhere in row building is rethrown
                                                        ' with context into the method's outer catch, which
                                                        ' abandons all rows of this call.
                                                        row = dtTable.NewRow
                                                    Catch eX As Exception
                                                        Throw New Exception("Error creating new Database Table Row.", eX)
                                                    End Try

                                                    FTLog.Debug("Processing items in Storage: " & tmpStore.LeftStorePath & " Item: " & pair.LeftSubject)
                                                    Try
                                                        ' Positions follow tblItems' column order as
                                                        ' returned by SELECT *: 1 to 5 describe the left
                                                        ' item, 6 to 10 the right item, 11 the folder and 12
                                                        ' the unread flag; position 0 is not set.
                                                        row(1) = pair.LeftEntryID
                                                        row(2) = pair.LeftSubject
                                                        row(3) = pair.LeftCompanyName
                                                        ' Times are stored as UTC Windows file times, the
                                                        ' same form ProcessModifiedItems writes when it
                                                        ' updates a row.
                                                        row(4) = pair.LeftLastModified.ToFileTimeUtc
                                                        row(5) = System.DBNull.Value
                                                        row(6) = pair.RightEntryID
                                                        row(7) = pair.RightSubject
                                                        row(8) = pair.RightCompanyName
                                                        row(9) = pair.RightLastModified.ToFileTimeUtc
                                                        row(10) = System.DBNull.Value
                                                        row(11) = pair.FolderID
                                                        row(12) = pair.UnRead
                                                    Catch ex As Exception
                                                        Throw New Exception("Error setting database table row fields.", ex)
                                                    End Try

                                                    Try
                                                        dtTable.Rows.Add(row)
                                                    Catch eX As Exception
                                                        Throw New Exception("Error adding item metadata to Database.", eX)
                                                    End Try

                                                Else
                                                    ' A Nothing entry stops the whole call through the
                                                    ' outer catch. The transaction is then disposed
                                                    ' without a commit, so no row of this call is saved.
                                                    Throw New Exception("tmpItem Is Nothing")
                                                End If

                                                ' Flushes once the folder's last pending entry has
                                                ' passed, handing over the open connection so the
                                                ' hash update can use it while dbLock is held.
                                                If tmpSyncPair IsNot Nothing AndAlso tmpSyncPair.ItemsCount <= 0 AndAlso tmpStore IsNot Nothing Then
                                                    FlushHashCodes(tmpSyncPair, tmpStore.LeftStore, tmpStore.RightStore, pair.FilterHash, sqliteConnection)
                                                End If
                                                Thread.Sleep(FTSystemTimeMonitor.Delay)
                                                pair = Nothing
                                                ' Leaving on cancellation skips Update and Commit;
                                                ' disposing the uncommitted transaction rolls back,
                                                ' so none of the rows of this call are saved.
                                                If CancellationPending = True Then Exit Sub
                                            Next

                                            Try
                                                ' Writes every added row through the cloned insert
                                                ' command. On failure the run is marked failed and
                                                ' the method returns without committing.
                                                dbAdapter.Update(dtTable)
                                            Catch ex As Exception
                                                FTLog.Error(String.Format(Errors.DbErr1, ex.Message), ex)
                                                SyncStatus = FTMainSync.FTSyncStatus.SyncFailed
                                                Exit Sub
                                            End Try

                                            Try
                                                ' A commit failure is only logged; the run status is
                                                ' left as it is.
                                                trans.Commit()
                                            Catch ex As Exception
                                                FTLog.Error(String.Format(Errors.DbErr2, ex.Message), ex)
                                            End Try

                                        End Using

                                    End Using

                                End Using

                            End Using

                        End Using

                    End Using

                End Using
            End SyncLock

        Catch ex As Exception
            ' Once FTLog reports its consecutive-error limit, the destination path is checked
            ' first and then both stores of the current pair. An unreachable destination ends the
            ' run by throwing; an unavailable store goes into _skipStores under the shared
            ' tmpStoreGuid.
            FTLog.Error(ex)
            If FTLog.ConsecutiveErrCountReached Then
                Dim DestinationAccess As PathHelper.PathErrors
                ' Counts as unreachable only when the directory check fails and reports a non-zero
                ' PathErrors value.
                If Not PathHelper.DirectoryExists(_settings.DestinationPath, DestinationAccess) AndAlso DestinationAccess <> 0 Then
                    SyncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable
                    ' Records the error for the profile; this cast requires the settings object to
                    ' be an FTProfile.
                    FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Errors.DestFldNotAvail, _settings.DestinationPath), CType(_settings, FTProfile).Name)
                    Throw New Exception((String.Format(Errors.DestFldNotAvail2, _settings.DestinationPath)))
                End If
                ' tmpStore is the last store resolved in the loop, so this check covers the pair
                ' that was being processed.
                If Not FTStoreAgent.CheckStoreAvailable(tmpStore.LeftStore, tmpStore.LeftStorePath) Then
                    If Not _skipStores.Contains(tmpStoreGuid) Then
                        _skipStores.Add(tmpStoreGuid)
                    End If
                    FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.LeftStorePath))
                End If
                If Not FTStoreAgent.CheckStoreAvailable(tmpStore.RightStore, tmpStore.RightStorePath) Then
                    If Not _skipStores.Contains(tmpStoreGuid) Then
                        _skipStores.Add(tmpStoreGuid)
                    End If
                    FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.RightStorePath))
                End If
            End If
        Finally
            pair = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies new items folder by folder from the left store into the matching right folder. A
    ''' folder's items go in one CopyMultiple call, or one by one when MAPI rejects that call's
    ''' flags. Statistics are then updated and FTOutlookFoldersSync.SearchNewPairs matches the
    ''' copies, which ProcessNewPairs writes to tblItems. Failures inside a folder group are counted
    ''' and the loop moves on; disk-space errors propagate.
    ''' </summary>
    Private Sub ProcessNewItems()
        FTLog.Debug("[ApplyChanges] Processing new items")

        Dim tmpRdoFolderRight As Redemption.RDOFolder = Nothing
        Dim tmpRdoFolder As Redemption.RDOFolder = Nothing
        Dim tmpRdoItemLeft As Redemption.RDOMail = Nothing
        Dim tmpRdoItemRight As Redemption.RDOMail = Nothing
        Dim tmpRdoStoreDestFolder As Redemption.RDOFolder = Nothing
        ' Caches destination folders by their right entry ID, so groups that copy into the same
        ' folder open it once. The Finally block releases them.
        Dim tmpFoldersDic As New Dictionary(Of String, Redemption.RDOFolder)

        Try

            Dim tmpRdoStoreLeft As Redemption.RDOStore = Nothing
            Dim tmpRdoStoreRight As Redemption.RDOStore = Nothing
            Dim tmpStoreEntryId As Guid = Guid.Empty
            Dim tmpStore As FTSyncBEStore = Nothing
            tmpFoldersDic.Clear()

            ' Each entry is one source folder: the key is its entry ID in the left store and the
            ' value holds its new items keyed by entry ID.
            For Each pairs As KeyValuePair(Of String, Dictionary(Of String, ClassItem)) In _newItemsLeftCollection

                If CancellationPending Then
                    Exit Sub
                End If

                Dim tmpObject As ClassItem = Nothing
                ' Only the first item of the group is read, to learn the store GUID and
                ' destination folder ID for the whole group.
                Try
                    For Each entry As KeyValuePair(Of String, ClassItem) In pairs.Value
                        tmpObject = entry.Value
                        Exit For
                    Next

                    ' The store pair is resolved when the GUID changes; a GUID missing from
                    ' _syncBeStores skips the group without counting an error.
                    If tmpStoreEntryId <> tmpObject.StoreGuid Then
                        Try
                            If Not _syncBeStores.ContainsKey(tmpObject.StoreGuid) Then
                                Continue For
                            End If
                            tmpStore = _syncBeStores.Item(tmpObject.StoreGuid)
                        Catch
                            Continue For
                        End Try


                        tmpRdoStoreLeft = tmpStore.LeftStore
                        tmpRdoStoreRight = tmpStore.RightStore
                        ' tmpStoreEntryId becomes the store's SRCGuid, which also keys the
                        ' per-store statistics below.
                        tmpStoreEntryId = tmpStore.SRCGuid

                    End If

                    ' Groups are skipped when either side of their store pair has been marked
                    ' unavailable.
                    If tmpStore Is Nothing OrElse (_skipStores.Contains(tmpStore.SRCGuid) Or _skipStores.Contains(tmpStore.DESTGuid)) Then Continue For

                    Try
                        ' The previous group's source folder is released before the next is
                        ' opened, so only one source folder is held at a time.
                        ReleaseObj(tmpRdoFolder)
                        tmpRdoFolder = Nothing
                        ' Reflection.Missing.Value fills the optional COM parameter.
                        tmpRdoFolder = tmpRdoStoreLeft.GetFolderFromID(pairs.Key, Reflection.Missing.Value)
                    Catch ex As Exception
                        FTLog.Error(String.Format(Errors.ErrorRetrievingSourceFolder, ex.Message), ex)
                        ' An unreadable source folder is logged and the group skipped, without
                        ' adding to the error statistics or changing SyncStatus.
                        Continue For
                    End Try


                    ' A failure to open the destination folder is rethrown as a new exception into
                    ' the group catch, which counts the whole group as failed.
                    Try
                        If Not tmpFoldersDic.ContainsKey(tmpObject.FolderRightEntryID) Then
                            tmpRdoFolderRight = tmpRdoStoreRight.GetFolderFromID(tmpObject.FolderRightEntryID, Reflection.Missing.Value)
                            tmpFoldersDic.Add(tmpObject.FolderRightEntryID, tmpRdoFolderRight)
                        Else
                            tmpRdoFolderRight = tmpFoldersDic(tmpObject.FolderRightEntryID)
                        End If
                    Catch ex As Exception
                        Throw New Exception("[ApplyChanges] Error retrieving folder/item: " & ex.Message)
                    End Try

                    Dim itemsFailedToCopy As Integer = 0
                    If tmpRdoFolderRight IsNot Nothing Then
                        FTLog.Debug("[ApplyChanges] Processing items in Storage: " & tmpStore.LeftStorePath & " Folder: " & tmpRdoFolder.Name)

                        ' The dictionary keys become the entry ID array; a group of n items gives
                        ' indexes 0 to n-1.
                        Dim entryIds(0 To pairs.Value.Count - 1) As String
                        pairs.Value.Keys.CopyTo(entryIds, 0)

                        Try
                            FTLog.Debug(String.Format("[ApplyChanges] Trying to use CopyMultiple for {0} items.", pairs.Value.Count))
                            ' One call copies every message of the group into the destination
                            ' folder.
                            tmpRdoFolder.Items.CopyMultiple(entryIds, tmpRdoFolderRight)
                        Catch exCopy As Exception
                            ' The fallback depends on this exact text in the exception message.
                            ' Any other copy error is rethrown to the group catch.
                            If exCopy.Message.Contains("IMAPIFolder.CopyMessages: MAPI_E_UNKNOWN_FLAGS") Then
                                FTLog.Debug(String.Format("[ApplyChanges] CopyMultiple failed. Trying to copy items one by one. {0} items to copy.", pairs.Value.Count))
                                For i As Integer = 0 To entryIds.Count - 1
                                    If CancellationPending Then
                                        Exit Sub
                                    End If

                                    Dim tmpMailItem As Redemption.RDOMail = Nothing
                                    Try
                                        ' Each message is opened in the left store by entry ID and
                                        ' copied on its own. A failure adds one to
                                        ' itemsFailedToCopy and the loop goes on.
                                        tmpMailItem = tmpRdoStoreLeft.GetMessageFromID(entryIds(i), Reflection.Missing.Value)
                                        tmpMailItem.CopyTo(tmpRdoFolderRight)
                                    Catch ex2 As Exception
                                        ' Only failures from the fallback path are counted here.
                                        ' After a successful CopyMultiple the count stays 0.
                                        itemsFailedToCopy += 1
                                        FTLog.Error("[ApplyChanges] Failed to create new item.", ex2)
                                    Finally
                                        ReleaseObj(tmpMailItem)
                                    End Try
                                Next
                                FTLog.Debug(String.Format("[ApplyChanges] {0} items failed to copy.", itemsFailedToCopy))
                            Else
                                Throw
                            End If
                        End Try


                        FTLog.Debug("[ApplyChanges] Completed processing folder items.")
                    Else
                        Throw New Exception("TmpRdoFolder Is Nothing")
                    End If

                    If CancellationPending Then
                        Exit Sub
                    End If

                    ' The run is marked failed only when every item of the group failed. Example:
                    ' 10 items with 3 failures add 3 errors and 7 new items and leave SyncStatus
                    ' unchanged.
                    If itemsFailedToCopy = pairs.Value.Count Then
                        SyncStatus = FTMainSync.FTSyncStatus.SyncFailed
                    End If

                    ' Per-store statistics are keyed by the source store GUID taken from the store
                    ' pair.
                    FTStatistics.Store(tmpStoreEntryId).ErrItemsCount += itemsFailedToCopy
                    FTStatistics.Store(tmpStoreEntryId).NewItemsCount += pairs.Value.Count - itemsFailedToCopy
                    FTStatistics.Totals.NewItemsCount += pairs.Value.Count - itemsFailedToCopy

                    FTLog.Debug("[ApplyChanges] ProcessNewItems: Folder (" & tmpRdoFolder.Name & ") items=" & (pairs.Value.Count - itemsFailedToCopy).ToString)

                    ' Forces a collection, unless NoGC is set, before the folders are scanned
                    ' again.
                    CleanMemory()

                    Dim newPairsCollection As New Collection
                    ' Compares the source and destination folders to find the new pairs created by
                    ' the copy, using the sync direction and sync ID from Apply.
                    newPairsCollection = FTOutlookFoldersSync.SearchNewPairs(_syncDirection, tmpRdoFolder, tmpRdoFolderRight, _syncID, tmpStoreEntryId, _settings)

                    FTLog.Debug("[ApplyChanges] ProcessNewItems: Folder (" & tmpRdoFolder.Name & ") reported " & newPairsCollection.Count.ToString & " new pairs.")

                    ' Writes the found pairs and decrements their folders' counts. This method
                    ' holds no database lock at this point, so ProcessNewPairs takes dbLock
                    ' itself.
                    ProcessNewPairs(newPairsCollection)

                Catch ex As FTDiskSpaceException
                    ' Disk-space errors leave the loop and, through the outer catch, the method.
                    Throw
                Catch ex As Exception
                    ' The whole group size is added to the error statistic and the run is marked
                    ' failed, whichever step threw.
                    FTStatistics.Store(tmpStoreEntryId).ErrItemsCount += pairs.Value.Count
                    SyncStatus = FTMainSync.FTSyncStatus.SyncFailed
                    FTLog.Error(ex)
                    ' Same availability checks as in ProcessNewPairs, except that the source and
                    ' destination GUIDs are added to _skipStores separately.
                    If FTLog.ConsecutiveErrCountReached Then
                        Dim DestinationAccess As PathHelper.PathErrors
                        If Not PathHelper.DirectoryExists(_settings.DestinationPath, DestinationAccess) AndAlso DestinationAccess <> 0 Then
                            SyncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable
                            FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Errors.DestFldNotAvail, _settings.DestinationPath), CType(_settings, FTProfile).Name)
                            Throw New Exception((String.Format(Errors.DestFldNotAvail2, _settings.DestinationPath)))
                        End If
                        If Not FTStoreAgent.CheckStoreAvailable(tmpStore.LeftStore, tmpStore.LeftStorePath) Then
                            If Not _skipStores.Contains(tmpStore.SRCGuid) Then
                                _skipStores.Add(tmpStore.SRCGuid)
                            End If
                            FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.LeftStorePath))
                        End If
                        If Not FTStoreAgent.CheckStoreAvailable(tmpStore.RightStore, tmpStore.RightStorePath) Then
                            If Not _skipStores.Contains(tmpStore.DESTGuid) Then
                                _skipStores.Add(tmpStore.DESTGuid)
                            End If
                            FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.RightStorePath))
                        End If
                    End If
                End Try

            Next

        Catch ex As FTDiskSpaceException
            Throw
        Catch ex As Exception
            ' Other errors are rethrown as a plain Exception carrying only the message, which
            ' Apply's catch logs.
            Throw New Exception(ex.Message)
        Finally
            ' The folder still held in tmpRdoFolderRight is also in the cache; it is skipped here
            ' and released once on the next line.
            For Each cachedFolder As Redemption.RDOFolder In tmpFoldersDic.Values
                If cachedFolder IsNot tmpRdoFolderRight Then ReleaseObj(cachedFolder)
            Next
            ReleaseObj(tmpRdoFolderRight)
            ReleaseObj(tmpRdoItemLeft)
            ReleaseObj(tmpRdoItemRight)
            ReleaseObj(tmpRdoStoreDestFolder)
            ReleaseObj(tmpRdoFolder)

            Try
                ' Collecting and waiting for finalizers lets the released COM wrappers go before
                ' the next phase, unless NoGC is set; errors here are ignored.
                If NoGC = False Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' For each checked delete record, finds the counterpart in tblItems and drops it from the same
    ''' side's modified list. It then deletes the counterpart message from the chosen store and
    ''' deletes the row. All row deletions share one transaction under dbLock, committed after the
    ''' loop. Per-entry errors are counted and logged; after repeated errors the destination and the
    ''' current store are checked.
    ''' </summary>
    Private Sub ProcessDeletes(ByRef deletedItems As Collection, ByVal collectionFrom As CollectionFromTypes, ByVal moveToDeletedFolder As Boolean)
        FTLog.Debug("Processing deletes")

        Dim ewsItemId As String = ""
        Dim cacheID As Long = -1
        Dim tmpRdoMailItemDeleted As Redemption.RDOMail = Nothing
        Dim tmpDeletedItems As ClassItemDelete
        Dim tmpRdoFolderDeleted As Redemption.RDOFolder = Nothing
        Dim collFromType As String = String.Empty

        Try
            Dim sqliteConnection As System.Data.SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection
            SyncLock FTDbProvider.dbLock
                Using sqliteConnection
                    sqliteConnection.Open()
                    Using trans As System.Data.SQLite.SQLiteTransaction = sqliteConnection.BeginTransaction
                        Using command As System.Data.SQLite.SQLiteCommand = sqliteConnection.CreateCommand
                            Dim tmpRdoStore As Redemption.RDOStore = Nothing
                            Dim tmpStoreEntryId As Guid = Guid.Empty
                            Dim imported As Long = 0

                            Dim tmpStore As FTSyncBEStore = Nothing

                            For Each tmpDeletedItems In deletedItems

                                Dim tmpSyncPair As FTFoldersPair = Nothing

                                Try
                                    ' The store pair is resolved when the record's GUID differs
                                    ' from the remembered one, and collectionFrom picks which
                                    ' store, GUID and path are used.
                                    If tmpStoreEntryId <> tmpDeletedItems.StoreGUID Then
                                        Try
                                            If Not _syncBeStores.ContainsKey(tmpDeletedItems.StoreGUID) Then
                                                Continue For
                                            End If
                                            tmpStore = _syncBeStores.Item(tmpDeletedItems.StoreGUID)
                                        Catch
                                            Continue For
                                        End Try

                                        ' The remembered GUID becomes SRCGuid or DESTGuid. If that
                                        ' differs from the record's StoreGUID, the lookup repeats
                                        ' on every record.
                                        If collectionFrom = CollectionFromTypes.FromSource Then
                                            tmpRdoStore = tmpStore.LeftStore
                                            tmpStoreEntryId = tmpStore.SRCGuid
                                            collFromType = tmpStore.LeftStorePath
                                        Else
                                            tmpRdoStore = tmpStore.RightStore
                                            tmpStoreEntryId = tmpStore.DESTGuid
                                            collFromType = tmpStore.RightStorePath
                                        End If

                                    End If

                                    ' The check uses the GUID of the chosen side only.
                                    If _skipStores.Contains(tmpStoreEntryId) Then Continue For

                                    ' An Exchange store always gets delete flag 0 further down,
                                    ' even when moving to the deleted folder was asked for.
                                    Dim isInboxDeleted As Boolean = FTOutlookProvider.GetIsExchange(tmpRdoStore)
                                    ' Unchecked records are not deleted, but they still reach the
                                    ' statistics below.
                                    If tmpDeletedItems.Checked Then

                                        'ItemsCounts per Store + per SyncLib
                                        Try
                                            tmpSyncPair = FolderPairs(tmpDeletedItems.FolderID)
                                            tmpSyncPair.ItemsCount -= 1
                                        Catch
                                        End Try

                                        'Find item in tblItems DB
                                        With command
                                            ' One command object serves every query in the loop,
                                            ' so its parameters are cleared each time.
                                            .Parameters.Clear()
                                            If collectionFrom = CollectionFromTypes.FromSource Then
                                                ' The direction of the lookup follows the
                                                ' CollectionFromTypes rule; the second selected
                                                ' column is the counterpart's entry ID.
                                                .CommandText = "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @entryId AND FolderID = @folderId"
                                            Else
                                                .CommandText = "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @entryId AND FolderID = @folderId"
                                            End If
                                            .Parameters.AddWithValue("@entryId", tmpDeletedItems.DeletedItemEntryID)
                                            .Parameters.AddWithValue("@folderId", tmpDeletedItems.FolderID)
                                            ' Reset before each lookup, so a record with no row
                                            ' leaves cacheID -1 and an empty ewsItemId, which
                                            ' skips the message delete below.
                                            cacheID = -1
                                            ewsItemId = ""
                                            Using dbReader As System.Data.SQLite.SQLiteDataReader = command.ExecuteReader()
                                                With dbReader
                                                    If dbReader.Read Then
                                                        cacheID = .GetInt64(0)
                                                        ewsItemId = .GetString(1)
                                                    End If
                                                End With
                                            End Using
                                        End With


                                        ' Removing the counterpart, keyed by entry ID, keeps the
                                        ' later modified-items phase from working on a message
                                        ' deleted here. A missing key is ignored; a Nothing list
                                        ' throws into the record's catch.
                                        If collectionFrom = CollectionFromTypes.FromSource Then
                                            If _modifiedItemsLeftCollection IsNot Nothing Then
                                                Try
                                                    If _modifiedItemsLeftCollection.Contains(ewsItemId) Then
                                                        _modifiedItemsLeftCollection.Remove(ewsItemId)
                                                    End If
                                                Catch
                                                End Try
                                            Else
                                                Throw New Exception("modifiedItemsLeftCollection Is Nothing")
                                            End If
                                        Else
                                            If _modifiedItemsRightCollection IsNot Nothing Then
                                                Try
                                                    If _modifiedItemsRightCollection.Contains(ewsItemId) Then
                                                        _modifiedItemsRightCollection.Remove(ewsItemId)
                                                    End If
                                                Catch
                                                End Try
                                            Else
                                                Throw New Exception("modifiedItemsRightCollection Is Nothing")
                                            End If

                                        End If

                                        If CancellationPending Then Exit Sub
                                        'Delete

                                        If ewsItemId <> "" Then
                                            Try
                                                ' If the message cannot be opened it stays Nothing,
                                                ' the store delete is skipped and the row is still
                                                ' removed.
                                                tmpRdoMailItemDeleted = tmpRdoStore.GetMessageFromID(ewsItemId, Reflection.Missing.Value)
                                            Catch
                                            End Try

                                            If CancellationPending Then Exit Sub

                                            If tmpRdoMailItemDeleted IsNot Nothing Then
                                                Try
                                                    ' moveToDeletedFolder selects flag 1, otherwise 0;
                                                    ' Apply passes False, so its deletes use 0.
                                                    Dim tmpMove As Long = 0
                                                    If moveToDeletedFolder = True Then
                                                        tmpMove = 1
                                                    End If
                                                    ' Exchange stores are forced back to flag 0.
                                                    If isInboxDeleted And tmpMove = 1 Then
                                                        tmpMove = 0
                                                    End If
                                                    tmpRdoMailItemDeleted.Delete(tmpMove)
                                                Catch ex As Exception
                                                    FTLog.Error(ex)
                                                End Try

                                                ReleaseObj(tmpRdoMailItemDeleted)
                                                tmpRdoMailItemDeleted = Nothing
                                            End If

                                        End If

                                        'Delete on tblItems DB

                                        With command
                                            Try
                                                ' The row goes even if the message was not found;
                                                ' with cacheID -1 no row matches. Errors here are
                                                ' swallowed.
                                                .CommandText = "DELETE FROM tblItems WHERE ID = @id"
                                                .Parameters.Clear()
                                                .Parameters.AddWithValue("@id", cacheID)
                                                .ExecuteNonQuery()
                                            Catch
                                            End Try

                                        End With

                                    End If
                                    ' Counted for every record that reaches this point, checked or
                                    ' not, keyed by the store pair's SRCGuid.
                                    FTStatistics.Store(tmpStore.SRCGuid).DeletedItemsCount += 1
                                    FTStatistics.Totals.DeletedItemsCount += 1

                                    If CancellationPending = True Then Exit Sub

                                Catch ex As Exception
                                    FTStatistics.Store(tmpStore.SRCGuid).ErrItemsCount += 1
                                    FTStatistics.Totals.ErrItemsCount += 1
                                    FTLog.Error(ex)
                                    If FTLog.ConsecutiveErrCountReached Then
                                        Dim DestinationAccess As PathHelper.PathErrors
                                        If Not PathHelper.DirectoryExists(_settings.DestinationPath, DestinationAccess) AndAlso DestinationAccess <> 0 Then
                                            SyncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable
                                            FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Errors.DestFldNotAvail, _settings.DestinationPath), CType(_settings, FTProfile).Name)
                                            Throw New Exception((String.Format(Errors.DestFldNotAvail2, _settings.DestinationPath)))
                                        End If
                                        If Not FTStoreAgent.CheckStoreAvailable(tmpRdoStore, collFromType) Then
                                            If Not _skipStores.Contains(tmpStoreEntryId) Then
                                                _skipStores.Add(tmpStoreEntryId)
                                            End If
                                            FTLog.Error(String.Format(Errors.StoreNotAvail, collFromType))
                                        End If
                                    End If
                                End Try

                                ' Hash flush for the folder once its last pending entry has
                                ' passed, run on the open connection.
                                If tmpSyncPair IsNot Nothing AndAlso tmpSyncPair.ItemsCount <= 0 AndAlso tmpStore IsNot Nothing Then
                                    FlushHashCodes(tmpSyncPair, tmpStore.LeftStore, tmpStore.RightStore, tmpDeletedItems.FilterHash, sqliteConnection)
                                End If
                                Thread.Sleep(FTSystemTimeMonitor.Delay)
                                tmpDeletedItems = Nothing

                                If imported >= GarbageInterval Then
                                    imported = 0
                                    CleanMemory()
                                End If
                            Next

                        End Using

                        ' A cancellation Exit Sub leaves before this commit, so the transaction's
                        ' row deletions roll back on dispose, while messages already deleted from
                        ' the store stay deleted.
                        trans.Commit()

                    End Using

                End Using
            End SyncLock


        Catch ex As Exception
            ' Errors that escape the loop, including the destination-unavailable throw, are
            ' rethrown with only their message.
            Throw New Exception(ex.Message)
        Finally
            ReleaseObj(tmpRdoFolderDeleted)
            ReleaseObj(tmpRdoMailItemDeleted)
            tmpDeletedItems = Nothing

            Try
                If NoGC = False Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            Catch
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' For each checked modified item, finds its counterpart in tblItems and opens both messages.
    ''' It copies one message over the other in the direction set by Tag plus chose, and saves the
    ''' target's unread state. It then updates the row's times, subjects, company names and unread
    ''' flag. All updates share one transaction under dbLock. A specific HRESULT becomes
    ''' FTDiskSpaceException and aborts the phase; other errors are counted per item.
    ''' </summary>
    Private Sub ProcessModifiedItems(ByRef modifiedItems As Collection, ByVal chose As Integer)

        FTLog.Debug("Processing modified items")

        Dim tmpItem As ClassItem
        Dim tmpRdoItemLeft As Redemption.RDOMail = Nothing
        Dim tmpRdoItemRight As Redemption.RDOMail = Nothing
        Dim mapiUtils As New Redemption.MAPIUtils
        Dim ewsItemId As String = ""
        Dim cacheID As Long = -1
        Dim tmpRdoFolder As Redemption.RDOFolder = Nothing
        Dim tmpContact1 As String = ""
        Dim tmpContact2 As String = ""
        Dim tmpSubject1 As String = ""
        Dim tmpSubject2 As String = ""
        Dim tmpFoldersDic As Dictionary(Of String, Redemption.RDOFolder) = Nothing
        Try

            Dim sqliteConnection As System.Data.SQLite.SQLiteConnection = FTDbProvider.GetSqlConnection
            SyncLock FTDbProvider.dbLock
                Using sqliteConnection
                    sqliteConnection.Open()

                    Using trans As System.Data.SQLite.SQLiteTransaction = sqliteConnection.BeginTransaction
                        Using command As System.Data.SQLite.SQLiteCommand = sqliteConnection.CreateCommand()

                            ' Caches the folders opened on the counterpart side, keyed by entry
                            ' ID; they are released in the Finally block.
                            tmpFoldersDic = New Dictionary(Of String, Redemption.RDOFolder)
                            Dim tmpRdoStoreLeft As Redemption.RDOStore = Nothing
                            Dim tmpRdoStoreRight As Redemption.RDOStore = Nothing
                            Dim tmpStoreEntryId As Guid = Guid.Empty
                            Dim imported As Long = 0
                            Dim tmpStore As FTSyncBEStore = Nothing
                            For Each tmpItem In modifiedItems
                                Dim tmpSyncPair As FTFoldersPair = Nothing
                                Dim itemUpdated As Boolean = False
                                Try
                                    ' Unchecked items are only released and paced; they neither
                                    ' decrement folder counts nor touch the stores.
                                    If tmpItem.Checked Then

                                        'ItemsCounts per Store + per SyncLib
                                        Try
                                            tmpSyncPair = FolderPairs.Item(tmpItem.FolderID)
                                            tmpSyncPair.ItemsCount -= 1
                                        Catch
                                        End Try

                                        ' With chose 0, tmpRdoStoreLeft holds the right store and
                                        ' tmpRdoStoreRight the left store, so the variable names
                                        ' are reversed relative to the stores.
                                        If tmpStoreEntryId <> tmpItem.StoreGuid Then
                                            Try
                                                If Not _syncBeStores.ContainsKey(tmpItem.StoreGuid) Then
                                                    Continue For
                                                End If
                                                tmpStore = _syncBeStores.Item(tmpItem.StoreGuid)
                                            Catch
                                                Continue For
                                            End Try

                                            ' chose 0 sets up the case where the item is a
                                            ' left-store message and its counterpart lives in the
                                            ' right store.
                                            If chose = 0 Then
                                                tmpRdoStoreLeft = tmpStore.RightStore
                                                tmpRdoStoreRight = tmpStore.LeftStore
                                            Else
                                                tmpRdoStoreLeft = tmpStore.LeftStore
                                                tmpRdoStoreRight = tmpStore.RightStore
                                            End If

                                            tmpStoreEntryId = tmpItem.StoreGuid
                                        End If

                                        ' Either side being marked unavailable skips the item.
                                        If _skipStores.Contains(tmpStore.SRCGuid) Or _skipStores.Contains(tmpStore.DESTGuid) Then Continue For

                                        ' chose 0 looks the folder up by FolderRightEntryID and
                                        ' chose -1 by FolderLeftEntryID; Apply passes 0.
                                        If ((tmpFoldersDic.ContainsKey(tmpItem.FolderRightEntryID)) And chose = 0) Or ((tmpFoldersDic.ContainsKey(tmpItem.FolderLeftEntryID)) And chose = -1) Then
                                            If chose = 0 Then
                                                tmpRdoFolder = tmpFoldersDic(tmpItem.FolderRightEntryID)
                                            Else
                                                tmpRdoFolder = tmpFoldersDic(tmpItem.FolderLeftEntryID)
                                            End If
                                        Else
                                            If chose = 0 Then
                                                tmpRdoFolder = tmpRdoStoreLeft.GetFolderFromID(tmpItem.FolderRightEntryID, Reflection.Missing.Value)
                                            Else
                                                tmpRdoFolder = tmpRdoStoreLeft.GetFolderFromID(tmpItem.FolderLeftEntryID, Reflection.Missing.Value)
                                            End If

                                            With tmpRdoFolder
                                                ' The folder is cached under the entry ID it
                                                ' reports, which the lookup above expects to equal
                                                ' the requested ID.
                                                tmpFoldersDic.Add(.EntryID, tmpRdoFolder)
                                            End With
                                        End If

                                        If CancellationPending Then Exit Sub

                                        FTLog.Debug("Processing items in Storage: " & tmpStore.LeftStorePath & " Folder: " & tmpRdoFolder.Name & " Item: " & tmpItem.LeftSubject)

                                        ' With chose 0 the item's entry ID is matched in EntryID1
                                        ' and the counterpart ID comes from EntryID2.
                                        With command
                                            .Parameters.Clear()
                                            If chose = 0 Then
                                                .CommandText = "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @entryId AND FolderID = @folderId"
                                            Else
                                                .CommandText = "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @entryId AND FolderID = @folderId"
                                            End If
                                            .Parameters.AddWithValue("@entryId", tmpItem.EntryID)
                                            .Parameters.AddWithValue("@folderId", tmpItem.FolderID)
                                            cacheID = -1
                                            ewsItemId = ""

                                            Using dbReader As System.Data.SQLite.SQLiteDataReader = command.ExecuteReader()
                                                With dbReader
                                                    If dbReader.Read Then
                                                        cacheID = .GetInt64(0)
                                                        ewsItemId = .GetString(1)
                                                    End If
                                                End With
                                            End Using

                                        End With

                                        ' With chose 0 this opens the item in the left store,
                                        ' since tmpRdoStoreRight holds the left store; a failure
                                        ' leaves it Nothing.
                                        Try
                                            tmpRdoItemLeft = tmpRdoStoreRight.GetMessageFromID(tmpItem.EntryID, Reflection.Missing.Value)
                                        Catch
                                            tmpRdoItemLeft = Nothing
                                        End Try
                                        If CancellationPending Then Exit Sub

                                        Try
                                            ' Opens the counterpart by the ID read from tblItems;
                                            ' an empty ID or a lookup failure leaves it Nothing.
                                            tmpRdoItemRight = tmpRdoStoreLeft.GetMessageFromID(ewsItemId, Reflection.Missing.Value)
                                        Catch
                                            tmpRdoItemRight = Nothing
                                        End Try

                                        If CancellationPending Then Exit Sub

                                        ' If either message is missing, the item is released
                                        ' without an update and without an error count.
                                        If Not (tmpRdoItemLeft Is Nothing Or tmpRdoItemRight Is Nothing) Then
                                            If tmpRdoItemLeft.MessageClass.Equals(tmpRdoItemRight.MessageClass) Then
                                                ' The sum picks the direction: with chose 0, Tag 2
                                                ' copies the counterpart over the item; any other
                                                ' Tag, for example 1 giving 1, copies the item over
                                                ' the counterpart.
                                                If tmpItem.Tag + chose = 2 Then
                                                    tmpRdoItemRight.CopyTo(tmpRdoItemLeft)

                                                    With tmpRdoItemRight
                                                        tmpRdoItemLeft.Fields(&HE1F000B) = False 'this prevents from MAPI_E_NO_ACCESS error
                                                        tmpRdoItemLeft.UnRead = .UnRead
                                                        tmpRdoItemLeft.Save()
                                                    End With
                                                Else
                                                    ' For tasks, one named property on the target is
                                                    ' cleared before the copy; its tag is computed from
                                                    ' the property set GUID and ID as written.
                                                    If tmpRdoItemLeft.MessageClass = "IPM.Task" Then
                                                        tmpRdoItemRight.Fields(tmpRdoStoreLeft.GetIDsFromNames("{00062003-0000-0000-C000-000000000046}", 33029) + 64) = Nothing
                                                    End If
                                                    tmpRdoItemLeft.CopyTo(tmpRdoItemRight)

                                                    With tmpRdoItemLeft
                                                        tmpRdoItemRight.Fields(&HE1F000B) = False 'this prevents from MAPI_E_NO_ACCESS error
                                                        tmpRdoItemRight.UnRead = .UnRead
                                                        tmpRdoItemRight.Save()
                                                    End With
                                                End If
                                            Else
                                                ' Messages of different classes are not copied; the
                                                ' throw sends the item to the catch, where it counts
                                                ' as an error.
                                                Throw New Exception("(tmpRdoItemLeft Is Nothing) Or (tmpRdoItemRight Is Nothing) Is Nothing")
                                            End If
                                            With command
                                                ' For contacts the value of the tagged field is
                                                ' stored in the company name columns; a missing
                                                ' field gives an empty string.
                                                If tmpRdoItemLeft.MessageClass = "IPM.Contact" Then
                                                    If tmpRdoItemLeft.Fields(CType(&H3A16001F, Redemption.MAPITags)) Is Nothing Then
                                                        tmpContact1 = ""
                                                    Else
                                                        tmpContact1 = tmpRdoItemLeft.Fields(CType(&H3A16001F, Redemption.MAPITags)).ToString
                                                    End If
                                                End If
                                                If tmpRdoItemRight.MessageClass = "IPM.Contact" Then
                                                    If tmpRdoItemRight.Fields(CType(&H3A16001F, Redemption.MAPITags)) Is Nothing Then
                                                        tmpContact2 = ""
                                                    Else
                                                        tmpContact2 = tmpRdoItemRight.Fields(CType(&H3A16001F, Redemption.MAPITags)).ToString
                                                    End If
                                                End If
                                                If tmpRdoItemLeft.Subject Is Nothing Then
                                                    tmpSubject1 = ""
                                                Else
                                                    tmpSubject1 = tmpRdoItemLeft.Subject
                                                End If
                                                If tmpRdoItemRight.Subject Is Nothing Then
                                                    tmpSubject2 = ""
                                                Else
                                                    tmpSubject2 = tmpRdoItemRight.Subject
                                                End If
                                                ' One UPDATE rewrites both sides of the row
                                                ' identified by cacheID; with cacheID -1 no row
                                                ' matches.
                                                .Parameters.Clear()
                                                .CommandText = "UPDATE tblItems SET LastModificationTime2 = @modified2, LastModificationTime1 = @modified1, Subject1 = @subject1, Subject2 = @subject2, CompanyName1 = @company1, CompanyName2 = @company2, UnRead = @unRead WHERE ID = @id"
                                                ' With chose 0 the left message fills the columns
                                                ' ending in 1 and the counterpart those ending in 2;
                                                ' any other chose swaps them. Times are converted
                                                ' from local to GMT and stored as UTC file times.
                                                If chose = 0 Then
                                                    .Parameters.AddWithValue("@modified2", mapiUtils.HrLocalToGMT(tmpRdoItemRight.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@modified1", mapiUtils.HrLocalToGMT(tmpRdoItemLeft.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@subject1", tmpSubject1)
                                                    .Parameters.AddWithValue("@subject2", tmpSubject2)
                                                    .Parameters.AddWithValue("@company1", tmpContact1)
                                                    .Parameters.AddWithValue("@company2", tmpContact2)
                                                Else
                                                    .Parameters.AddWithValue("@modified2", mapiUtils.HrLocalToGMT(tmpRdoItemLeft.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@modified1", mapiUtils.HrLocalToGMT(tmpRdoItemRight.LastModificationTime).ToFileTimeUtc)
                                                    .Parameters.AddWithValue("@subject1", tmpSubject2)
                                                    .Parameters.AddWithValue("@subject2", tmpSubject1)
                                                    .Parameters.AddWithValue("@company1", tmpContact2)
                                                    .Parameters.AddWithValue("@company2", tmpContact1)
                                                End If
                                                ' The stored unread flag is the left message's value
                                                ' after the copy, as 1 or 0.
                                                .Parameters.AddWithValue("@unRead", CInt(IIf(tmpRdoItemLeft.UnRead, 1, 0)))
                                                .Parameters.AddWithValue("@id", cacheID)
                                                .ExecuteNonQuery()
                                                itemUpdated = True
                                            End With
                                        End If
                                    End If

                                    ' The messages are released after each item, while folders
                                    ' stay in the cache until the method ends.
                                    tmpRdoFolder = Nothing
                                    ReleaseObj(tmpRdoItemLeft)
                                    ReleaseObj(tmpRdoItemRight)
                                    tmpRdoItemLeft = Nothing
                                    tmpRdoItemRight = Nothing

                                    'processing done

                                    'Progress indicator 
                                    If CancellationPending Then Exit Sub

                                    If imported >= GarbageInterval Then
                                        imported = 0
                                        CleanMemory()
                                    End If

                                    ' Only items whose row update ran count as changed.
                                    If itemUpdated Then
                                        FTStatistics.Store(tmpStoreEntryId).ChangedItemsCount += 1
                                        FTStatistics.Totals.ChangedItemsCount += 1
                                    End If
                                Catch ex As Exception
                                    ' This HRESULT is turned into FTDiskSpaceException, which
                                    ' leaves the loop without the commit and is rethrown by the
                                    ' outer catch and by Apply.
                                    If Marshal.GetHRForException(ex) = -2147221235 Then
                                        Throw New FTDiskSpaceException(Errors.ModifiedItemCopyDiskSpace, ex)
                                    End If

                                    ' Other failures add one error per item, and after the
                                    ' consecutive-error limit the destination and both stores are
                                    ' checked.
                                    FTStatistics.Store(tmpStoreEntryId).ErrItemsCount += 1
                                    FTStatistics.Totals.ErrItemsCount += 1
                                    FTLog.Error(ex)
                                    If FTLog.ConsecutiveErrCountReached Then
                                        Dim DestinationAccess As PathHelper.PathErrors
                                        If Not PathHelper.DirectoryExists(_settings.DestinationPath, DestinationAccess) AndAlso DestinationAccess <> 0 Then
                                            SyncStatus = FTMainSync.FTSyncStatus.DestinationNotAvailable
                                            FormMain.IncreaseErrorCounter(FTErrorCounter.Default.DestinationFolder, String.Format(Errors.DestFldNotAvail, _settings.DestinationPath), CType(_settings, FTProfile).Name)
                                            Throw New Exception((String.Format(Errors.DestFldNotAvail2, _settings.DestinationPath)))
                                        End If
                                        ' The left store is added to _skipStores and logged only
                                        ' when it is unavailable and not yet listed.
                                        If Not FTStoreAgent.CheckStoreAvailable(tmpStore.LeftStore, tmpStore.LeftStorePath) AndAlso Not _skipStores.Contains(tmpStore.SRCGuid) Then
                                            _skipStores.Add(tmpStore.SRCGuid)
                                            FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.LeftStorePath))
                                        End If
                                        If Not FTStoreAgent.CheckStoreAvailable(tmpStore.RightStore, tmpStore.RightStorePath) Then
                                            If Not _skipStores.Contains(tmpStore.DESTGuid) Then
                                                _skipStores.Add(tmpStore.DESTGuid)
                                            End If
                                            FTLog.Error(String.Format(Errors.StoreNotAvail, tmpStore.RightStorePath))
                                        End If
                                    End If

                                Finally
                                    ' Clearing the reference keeps the Finally below from
                                    ' releasing a folder that the cache still owns.
                                    tmpRdoFolder = Nothing
                                End Try

                                ' Hash flush for the folder once its last pending item has passed.
                                If tmpSyncPair IsNot Nothing AndAlso tmpSyncPair.ItemsCount <= 0 AndAlso tmpStore IsNot Nothing Then
                                    FlushHashCodes(tmpSyncPair, tmpStore.LeftStore, tmpStore.RightStore, tmpItem.FilterHash, sqliteConnection)
                                End If
                                tmpItem = Nothing
                                Thread.Sleep(FTSystemTimeMonitor.Delay)
                            Next

                        End Using

                        ' Cancellation exits before this point, so the row updates of an
                        ' interrupted run roll back while message copies already saved remain.
                        trans.Commit()
                    End Using

                End Using
            End SyncLock

        Catch ex As FTDiskSpaceException
            ' Disk-space errors keep their type; all others are rethrown with only their message.
            Throw
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ReleaseObj(tmpRdoFolder)
            ReleaseObj(tmpRdoItemLeft)
            ReleaseObj(tmpRdoItemRight)
            ReleaseObj(mapiUtils)
            If tmpFoldersDic IsNot Nothing Then
                ' Releases every folder opened during the run, each stored once in the cache.
                For Each cachedFolder As Redemption.RDOFolder In tmpFoldersDic.Values
                    ReleaseObj(cachedFolder)
                Next
            End If

            Try
                If NoGC = False Then
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                End If
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Opens both folders of the pair by entry ID, computes each folder's hash with
    ''' FTOutlookProvider.GetFolderHash and the given filter hash, and stores both under the
    ''' FolderID through FTDbProvider.UpdateFolderHash on the passed connection. Errors are logged,
    ''' not raised, so one folder's failure does not stop the calling phase.
    ''' </summary>
    Private Sub FlushHashCodes(ByRef syncFolderPair As FTFoldersPair, ByRef leftStore As Redemption.RDOStore, ByRef rightStore As Redemption.RDOStore, ByVal filterHash As String, Optional ByRef sqliteConnection As System.Data.SQLite.SQLiteConnection = Nothing)
        Dim leftFolder As Redemption.RDOFolder = Nothing
        Dim rightFolder As Redemption.RDOFolder = Nothing
        Try

            With syncFolderPair
                ' The entry IDs come from the FTFoldersPair built by ConstructFoldersCollection.
                leftFolder = leftStore.GetFolderFromID(.EntryIDLeft, Reflection.Missing.Value)
                rightFolder = rightStore.GetFolderFromID(.EntryIDRight, Reflection.Missing.Value)

                FTDbProvider.UpdateFolderHash(.FolderID, FTOutlookProvider.GetFolderHash(leftFolder, filterHash), FTOutlookProvider.GetFolderHash(rightFolder, filterHash), sqliteConnection)
            End With
        Catch ex As Exception
            FTLog.Error(ex)
        Finally
            ' Both folders are released in Finally, so they are freed even when opening or hashing
            ' failed.
            FTComObjects.ReleaseComObject(leftFolder)
            FTComObjects.ReleaseComObject(rightFolder)
            leftFolder = Nothing
            rightFolder = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Forces a garbage collection and waits for finalizers so released COM wrappers are freed,
    ''' unless NoGC is set; failures are only logged.
    ''' </summary>
    Private Sub CleanMemory()
        Try
            If NoGC = False Then
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If
        Catch ex As Exception
            FTLog.Error(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
