' Applies a precomputed set of synchronization changes between paired message stores opened
' through Redemption, and keeps a SQLite table of item pairs in step with them. Apply drives one
' run: it adds counts to the global statistics, builds a per-folder tally of pending changes, and
' then runs the stages in order: new pairs, deletions propagated to the right-hand store, new left
' items copied to the right, and left-side modifications. CancellationPending is checked between
' stages. Each stage opens its own connection and transaction and resolves store pairs from
' syncBeStores by GUID. As a stage handles items it decrements the folder tallies, and when a
' folder's tally reaches zero it recomputes that folder's stored hashes. After repeated errors a
' stage checks the destination and the stores, adding unavailable stores to skipStores so that
' later items from them are passed over.
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils.SystemMonitor
Imports Redemption
Imports System.Data.SQLite
Imports SafePSTBackup.Forms
Imports SafePSTBackup.Settings
Imports SafePSTBackup.Synchronization

''' <summary>
''' Hidden from COM, so the class and its events are used only from .NET code; it holds the change
''' collections for one run, plus the per-run state (store map, skip list, folder tallies, progress)
''' that its stages share.
''' </summary>
<System.Runtime.InteropServices.ComVisibleAttribute(False)> _
Public Class FTApplySyncChanges

  ''' <summary>
  ''' Progress counters read by ProgressPlus: Apply resets CurrentCount to zero and sets MainCount
  ''' from its argument, and ProgressPlus never lets CurrentCount pass MainCount.
  ''' </summary>
  Private CurrentCount As Long = 0
  Private MainCount As Long = 0
  ''' <summary>
  ''' Number of SyncNewItem workers still outstanding; ProcessNewItems primes it and each worker
  ''' decrements it with Interlocked, so the last one to finish can signal the waiting caller.
  ''' </summary>
  Private numBusy As Integer = 0

  ''' <summary>
  ''' These empty collections are replaced in the constructor by the caller's own collections, so
  ''' every change made here (such as removals in ProcessDeletes) is visible to the caller.
  ''' </summary>
  Private NewItemsLeftCollection As New Collection()
  Private NewItemsRightCollection As New Collection()
  Private ModifiedItemsLeftCollection As New Collection()
  Private ModifiedItemsRightCollection As New Collection()
  ''' <summary>
  ''' Holds ClassPair objects, while the delete collections hold ClassItemDelete and the new and
  ''' modified collections hold ClassItem, as the For Each loops below cast them.
  ''' </summary>
  Private NewPairsCollection As New Collection()
  Private DeletesLeftCollection As New Collection()
  Private DeletesRightCollection As New Collection()

  ''' <summary>
  ''' GUIDs of stores found unavailable after consecutive errors; Apply creates it anew each run,
  ''' and every stage skips items whose store GUID is listed.
  ''' </summary>
  Private skipStores As List(Of Guid)
  ''' <summary>
  ''' In ProcessNewItems, CleanMemory runs once the per-stage item counter reaches this value, i.e.
  ''' on item 1001, 2001 and so on.
  ''' </summary>
  Private Const GarbageInterval As Integer = 1000
  ''' <summary>
  ''' Map from store GUID to the left/right store pair and their paths, handed in by Apply and
  ''' shared by all stages.
  ''' </summary>
  Private syncBeStores As Dictionary(Of Guid, FTSyncBEStore)
  ''' <summary>
  ''' Set to DestinationNotAvailable when consecutive errors coincide with a missing destination
  ''' folder; callers read this field after the run.
  ''' </summary>
  Public SyncStatus As Synchronization.FTMainSync.FTSyncStatus
  ''' <summary>
  ''' Settings provider indexed by key; only "DestinationPath" is read here, for the availability
  ''' check.
  ''' </summary>
  Private Settings As FTSettingsProvider

  ''' <summary>
  ''' Raised by ProgressPlus with a percentage between 20 and 100, and only when the value differs
  ''' from the last one reported.
  ''' </summary>
  Public Event ReportEvent(ByVal Value As Long)

  ''' <summary>
  ''' Selects which side ProcessDeletes acts on: FromSource looks up the left entry ID and deletes
  ''' from the left store, while FromDestination looks up the right entry ID and deletes from the
  ''' right store.
  ''' </summary>
  Private Enum CollectionFromTypes
    FromSource = 1
    FromDestination = 2
  End Enum
  ''' <summary>
  ''' Delegate shape for a per-item copy that takes the source store, the target folder and the item
  ''' by reference.
  ''' </summary>
  Private Delegate Sub SyncNewItemDelegate(ByRef leftStore As RDOStore, ByRef rightFolder As RDOFolder, ByRef currentItem As ClassItem)

  ''' <summary>
  ''' The arguments are reference types, so the fields receive the same collection objects rather
  ''' than copies; the ByRef modifiers would only matter if the parameters were reassigned here.
  ''' </summary>
  Public Sub New(ByRef Settings As FTSettingsProvider, ByRef NewItemsLeftCollection As Collection, ByRef NewItemsRightCollection As Collection, ByRef NewPairsCollection As Collection, ByRef ModifiedItemsLeftCollection As Collection, ByRef ModifiedItemsRightCollection As Collection, ByRef DeletesLeftCollection As Collection, ByRef DeletesRightCollection As Collection)
    Me.Settings = Settings
    Me.NewItemsLeftCollection = NewItemsLeftCollection
    Me.NewItemsRightCollection = NewItemsRightCollection
    Me.NewPairsCollection = NewPairsCollection
    Me.ModifiedItemsLeftCollection = ModifiedItemsLeftCollection
    Me.ModifiedItemsRightCollection = ModifiedItemsRightCollection
    Me.DeletesLeftCollection = DeletesLeftCollection
    Me.DeletesRightCollection = DeletesRightCollection
  End Sub

  ''' <summary>
  ''' Per-folder tallies keyed by integer folder ID; each FTFoldersPair carries the store GUID, both
  ''' folder entry IDs and a pending-item count.
  ''' </summary>
  Private _FolderPairs As Dictionary(Of Integer, FTFoldersPair)

  ''' <summary>
  ''' Lazily creates an empty dictionary on first read, so callers never get Nothing;
  ''' ConstructFoldersCollection replaces it at the start of each Apply.
  ''' </summary>
  Public Property FolderPairs As Dictionary(Of Integer, FTFoldersPair)
    Get
      If _FolderPairs Is Nothing Then
        _FolderPairs = New Dictionary(Of Integer, FTFoldersPair)
      End If
      Return _FolderPairs
    End Get
    Set(ByVal value As Dictionary(Of Integer, FTFoldersPair))
      _FolderPairs = value
    End Set
  End Property

  ''' <summary>
  ''' Polled between stages and inside the loops; an exit while a stage's transaction is open leaves
  ''' that transaction uncommitted when its Using block disposes it.
  ''' </summary>
  Public Property CancellationPending As Boolean
  ''' <summary>
  ''' -1 marks "not yet computed"; the total is calculated on the first read and cached for the
  ''' lifetime of the object.
  ''' </summary>
  Private _ItemCount As Long = -1

  Public ReadOnly Property ItemCount As Long
    Get
      If _ItemCount < 0 Then
        ' Sum of the six item collections, not counting NewPairsCollection; for example 3 left
        ' deletes plus 2 new left items and nothing else gives 5, and later removals from the
        ' collections don't change the cached value.
        _ItemCount = DeletesLeftCollection.Count + DeletesRightCollection.Count + ModifiedItemsLeftCollection.Count + ModifiedItemsRightCollection.Count + NewItemsLeftCollection.Count + NewItemsRightCollection.Count
      End If

      Return _ItemCount
    End Get
  End Property

  ''' <summary>
  ''' Last percentage raised by ReportEvent, compared so that the same value isn't reported twice in
  ''' a row.
  ''' </summary>
  Private PreviousProgress As Long = 0

  ''' <summary>
  ''' Runs the full sequence of stages; only FTDiskSpaceException escapes to the caller, while any
  ''' other failure is logged and Apply returns normally.
  ''' </summary>
  Public Sub Apply(ByVal MainCount As Long, ByRef syncBeStores As Dictionary(Of Guid, FTSyncBEStore), ByRef SyncStatus As FTMainSync.FTSyncStatus)
    Try
      Me.syncBeStores = syncBeStores
      Me.SyncStatus = SyncStatus

      ' The skip list is reset on every run, so a store found unavailable in an earlier run is
      ' tried again.
      skipStores = New List(Of Guid)

      Me.CurrentCount = 0
      Me.MainCount = MainCount

      'add statistic information
      Try
        ' Only the left-side collections feed the global totals; a failure here is ignored so that
        ' statistics can't stop the sync.
        FTStatistics.Totals.ChangedItemsCount += Me.ModifiedItemsLeftCollection.Count
        FTStatistics.Totals.DeletedItemsCount += Me.DeletesLeftCollection.Count
        FTStatistics.Totals.NewItemsCount += Me.NewItemsLeftCollection.Count
      Catch
      End Try

      ' Reading ItemCount here also fixes its cached value; with no pairs and no items the run
      ' ends before any database work.
      If (Me.NewPairsCollection.Count + Me.ItemCount) <= 0 Then Exit Sub
      If Me.CancellationPending Then Exit Sub

      ' Must run before the stages, because each stage decrements the tallies built here and
      ' flushes folder hashes when a tally reaches zero.
      ConstructFoldersCollection()

      If Me.CancellationPending Then Exit Sub

      ProcessNewPairs()

      ' After the pairs, DeletesLeftCollection is processed against the right-hand store
      ' (FromDestination) with moving to the deleted folder turned off.
      If Me.CancellationPending Then Exit Sub

      'Deletes Left
      ProcessDeletes(Me.DeletesLeftCollection, CollectionFromTypes.FromDestination, False)

      If Me.CancellationPending Then Exit Sub

      ' Copies the new left items into their right-hand folders and records a pair row for each
      ' copy.
      ProcessNewItems()

      If Me.CancellationPending Then Exit Sub

      ' Chose 0 treats each modified item as living in the left store and its counterpart in the
      ' right store.
      ProcessModifiedItems(Me.ModifiedItemsLeftCollection, 0)

      If Me.CancellationPending Then Exit Sub

    Catch ex As FTDiskSpaceException
      ' Disk-space failures are the only errors passed up, so the caller can react to a full
      ' destination.
      Throw
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' Search for directories and and load all changed items count
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ConstructFoldersCollection()
    Try
      ' A fresh dictionary keeps tallies from an earlier run from mixing with this one.
      FolderPairs = New Dictionary(Of Integer, FTFoldersPair)
      'process new list
      Me.SearchDeletedItemsCount(Me.DeletesLeftCollection, 0)
      Me.SearchDeletedItemsCount(Me.DeletesRightCollection, 1)

      ' Whichever collection first names a folder ID creates its FTFoldersPair with that
      ' collection's entry IDs; later collections only add to its count.
      Me.SearchPairItemsCount(Me.NewPairsCollection)

      ' New and modified items all count toward the same folder tallies, so a folder is flushed
      ' only after every kind of change in it has been handled.
      Me.SearchItemsCount(Me.NewItemsLeftCollection)
      Me.SearchItemsCount(Me.NewItemsRightCollection)

      Me.SearchItemsCount(Me.ModifiedItemsLeftCollection)
      Me.SearchItemsCount(Me.ModifiedItemsRightCollection)
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' search the folderID and load items count
  ''' </summary>
  ''' <param name="itemsCollection">item collection</param>
  ''' <remarks></remarks>
  Private Sub SearchItemsCount(ByRef itemsCollection As Collection)
    ' Counts one pending change per item against its folder; for example three items in folder 7
    ' leave FolderPairs(7).ItemsCount at 3.
    Try
      If Not itemsCollection Is Nothing Then
        For Each tmpItem As ClassItem In itemsCollection
          With tmpItem
            ' FolderID is converted with CInt to match the dictionary key; a value outside the
            ' Integer range throws, and the error is caught and logged below, which ends the
            ' counting for this collection.
            If Not FolderPairs.ContainsKey(CInt(.FolderID)) Then
              FolderPairs.Add(CInt(.FolderID), New FTFoldersPair(.StoreGuid, .FolderLeftEntryID, .FolderRightEntryID, .FolderID))
            End If
            Dim tmpSyncFolderPair = FolderPairs.Item(CInt(.FolderID))
            tmpSyncFolderPair.ItemsCount += 1
          End With

          ' Cancelling stops the count partway through, so some folders get smaller tallies than
          ' their real number of items.
          If Me.CancellationPending Then
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' search the folderID and load items count
  ''' </summary>
  ''' <param name="itemsCollection">item collection</param>
  ''' <remarks></remarks>
  Private Sub SearchPairItemsCount(ByRef itemsCollection As Collection)
    ' Same tallying as SearchItemsCount, but for ClassPair entries, whose FolderID is used as the
    ' key without conversion.
    Try
      If Not itemsCollection Is Nothing Then
        For Each tmpItem As ClassPair In itemsCollection
          With tmpItem
            If Not FolderPairs.ContainsKey(.FolderID) Then
              FolderPairs.Add(.FolderID, New FTFoldersPair(.StoreGuid, .FolderLeftEntryID, .FolderRightEntryID, .FolderID))
            End If

            Dim tmpSyncFolderPair = FolderPairs.Item(.FolderID)
            tmpSyncFolderPair.ItemsCount += 1
          End With

          If Me.CancellationPending Then
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Tallies deleted items per folder; chose 0 stores FolderEntryID as the left folder, and any
  ''' other value stores PairFolderEntryID as the left folder.
  ''' </summary>
  Private Sub SearchDeletedItemsCount(ByRef itemsCollection As Collection, ByVal chose As Short)
    Try
      If Not itemsCollection Is Nothing Then
        For Each tmpItem As ClassItemDelete In itemsCollection
          With tmpItem
            If Not FolderPairs.ContainsKey(CInt(.FolderID)) Then
              If (chose = 0) Then
                FolderPairs.Add(CInt(.FolderID), New FTFoldersPair(.StoreGUID, .FolderEntryID, .PairFolderEntryID, .FolderID))
              Else
                FolderPairs.Add(CInt(.FolderID), New FTFoldersPair(.StoreGUID, .PairFolderEntryID, .FolderEntryID, .FolderID))
              End If
            End If
            Dim tmpSyncFolderPair = FolderPairs.Item(CInt(.FolderID))
            tmpSyncFolderPair.ItemsCount += 1
          End With

          If Me.CancellationPending Then
            Exit For
          End If
        Next
      End If
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Runs only the new-pairs stage; it relies on syncBeStores, skipStores and FolderPairs being set
  ''' by an earlier Apply, and failures are logged rather than thrown.
  ''' </summary>
  Public Sub ApplyNewPairsOnly()
    Try

      ProcessNewPairs()


    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub


  ''' <summary>
  ''' increment and report progress 
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub ProgressPlus()
    ' Advances the counter by one and maps CurrentCount/MainCount onto 20..100; MainCount must be
    ' positive for a percentage to be produced.
    Try
      If Me.CurrentCount < Me.MainCount Then

        Me.CurrentCount += 1
      End If

      Const FinishPartValue = 20
      ' For example MainCount 200 and CurrentCount 50 give round(0.25 × 80) + 20 = 40, and when
      ' the counters are equal the result is 100.
      Dim NewPercent As Long = Math.Round((CurrentCount / MainCount) * (100 - FinishPartValue)) + FinishPartValue
      If NewPercent <> PreviousProgress Then
        PreviousProgress = NewPercent
        RaiseEvent ReportEvent(NewPercent)
      End If

      ' Sleeps for the system monitor's delay after each step to throttle the work.
      Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try
  End Sub

  ''' <summary>
  ''' Records each new pair as a tblItems row: the rows collect in an in-memory DataTable and are
  ''' written by one adapter Update inside a single transaction, then committed.
  ''' </summary>
  Public Sub ProcessNewPairs()
    Dim sqliteFactory As New System.Data.SQLite.SQLiteFactory()
    Dim lastStore As Guid = Guid.Empty
    Dim syncBEStore As FTSyncBEStore = Nothing
    Dim tmpItem As ClassPair
    Try
      Try
        Using sqlconn = FTDbProvider.GetSQLConnection()
          sqlconn.Open()
          Using transaction = sqlconn.BeginTransaction()
            Using dataAdapter = DirectCast(sqliteFactory.CreateDataAdapter(), SQLiteDataAdapter)
              Using selectCommand = sqlconn.CreateCommand()
                selectCommand.Transaction = transaction
                ' A condition that is never true returns no rows but gives Fill the table's
                ' columns, and it lets the command builder derive a matching INSERT.
                selectCommand.CommandText = "SELECT * FROM tblItems WHERE 1=2"
                dataAdapter.SelectCommand = selectCommand

                Using commandBuilder = DirectCast(sqliteFactory.CreateCommandBuilder(), SQLiteCommandBuilder)

                  commandBuilder.DataAdapter = dataAdapter

                  ' The generated INSERT is cloned and the builder detached, so the adapter keeps
                  ' using a standalone insert command after the builder is disposed.
                  dataAdapter.InsertCommand = DirectCast(commandBuilder.GetInsertCommand().Clone(), SQLiteCommand)

                  Using insertCommand = dataAdapter.InsertCommand
                    commandBuilder.DataAdapter = Nothing

                    Using dataTable = New DataTable()
                      ' Fill creates the tblItems columns with zero rows; the rows added below are
                      ' all new, so Update will send them through the insert command.
                      dataAdapter.Fill(dataTable)

                      For Each tmpItem In NewPairsCollection
                        Dim syncFolderPair As FTFoldersPair = Nothing
                        If Not tmpItem Is Nothing Then
                          'decrement items count
                          Try
                            ' The folder tally is decremented first; a folder ID missing from
                            ' FolderPairs is ignored, and syncFolderPair then stays Nothing so no
                            ' flush happens.
                            syncFolderPair = FolderPairs.Item(tmpItem.FolderID)
                            syncFolderPair.ItemsCount -= 1
                          Catch
                          End Try

                          ' Store pairs are resolved only when the GUID changes, so consecutive
                          ' items in one store reuse syncBEStore; an item whose store is unknown
                          ' or skipped gets no row.
                          If lastStore <> tmpItem.StoreGuid Then
                            'get new data
                            Try
                              If Not syncBeStores.ContainsKey(tmpItem.StoreGuid) Then Continue For
                              If skipStores.Contains(tmpItem.StoreGuid) Then Continue For
                              syncBEStore = syncBeStores(tmpItem.StoreGuid)
                              ' lastStore is updated only after the lookups pass, so after a
                              ' skipped item the next item from the same store repeats the checks.
                              lastStore = tmpItem.StoreGuid

                            Catch
                              Continue For
                            End Try
                          End If

                          Dim TmpSQLRow As DataRow

                          Try
                            ' Each failing step is rethrown with its own message; any throw inside
                            ' the loop leaves the loop for the outer catch, and none of the rows
                            ' are written.
                            TmpSQLRow = dataTable.NewRow()
                          Catch ex As Exception
                            Throw New Exception("Error creating new Database Table Row: " & ex.Message)
                          End Try

                          Try
                            ' Columns 1 to 5 hold the left side (entry ID, subject, company name,
                            ' modification time as a UTC FILETIME, null), columns 6 to 10 the
                            ' right side in the same order, column 11 the folder ID and column 12
                            ' the unread flag; column 0 isn't set here.
                            TmpSQLRow(1) = tmpItem.LeftEntryID
                            TmpSQLRow(2) = tmpItem.LeftSubject
                            TmpSQLRow(3) = tmpItem.LeftCompanyName
                            TmpSQLRow(4) = tmpItem.LeftLastModified.ToFileTimeUtc
                            TmpSQLRow(5) = DBNull.Value 'GAL

                            TmpSQLRow(6) = tmpItem.RightEntryID
                            TmpSQLRow(7) = tmpItem.RightSubject
                            TmpSQLRow(8) = tmpItem.RightCompanyName
                            TmpSQLRow(9) = tmpItem.RightLastModified.ToFileTimeUtc
                            TmpSQLRow(10) = DBNull.Value 'GAL

                            TmpSQLRow(11) = tmpItem.FolderID
                            TmpSQLRow(12) = tmpItem.UnRead
                          Catch ex As Exception
                            Throw New Exception("Error setting database table row fields: " & ex.Message)
                          End Try


                          Try
                            dataTable.Rows.Add(TmpSQLRow)
                          Catch ex As Exception
                            Throw New Exception("Error adding item metadata to Database: " & ex.Message)
                          End Try
                        Else
                          ' A Nothing entry in the collection aborts the whole stage rather than
                          ' skipping just that entry.
                          Throw New Exception("tmpItem Is Nothing")
                        End If

                        ' Once the last pending change for a folder is handled, both folders'
                        ' hashes are recomputed and saved over this same connection.
                        If Not syncFolderPair Is Nothing AndAlso syncFolderPair.ItemsCount <= 0 AndAlso Not syncBEStore Is Nothing Then
                          FlushHashCodes(syncFolderPair, syncBEStore.LeftStore, syncBEStore.RightStore, tmpItem.FilterHash, sqlconn)
                        End If

                        Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
                        tmpItem = Nothing

                        ' Cancelling here returns before Update and Commit, so none of this
                        ' stage's rows are saved.
                        If CancellationPending Then Exit Sub
                      Next

                      Try
                        ' Writes every row added in the loop with the cloned insert command; a
                        ' failure is rethrown with a localized message and reaches the outer
                        ' catch.
                        dataAdapter.Update(dataTable)
                      Catch ex As Exception
                        Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DbErr1"), ex.Message))
                      End Try


                      Try
                        ' A failed commit is only logged, so the method returns without the rows
                        ' being stored.
                        transaction.Commit()
                      Catch ex As Exception
                        FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "DbErr2"), ex.Message))
                      End Try
                    End Using
                  End Using
                End Using
              End Using
            End Using
          End Using
        End Using

      Catch ex As Exception
        ' Any failure in the stage ends up here; the checks below run only once FTLog reports that
        ' its consecutive-error threshold has been reached.
        FTLog.Error(ex.Message)

        If FTLog.ConsecutiveErrCountReached Then
          Dim errs As JaldaRel.FileSystem.PathHelper.PathErrors
          ' A missing destination folder sets the status, increments the form's error counter and
          ' throws out of the method; Apply then logs that exception.
          If Not JaldaRel.FileSystem.PathHelper.DirectoryExists(Settings("DestinationPath").Value, errs) AndAlso errs <> Nothing Then
            SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable
            With FTErrorCounter.Default
              FormMain.IncreaseErrorCounter(.DestinationFolder, String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail"), Settings("DestinationPath").Value))
            End With
            Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail2"), Settings("DestinationPath").Value))
          End If

          ' Unavailable stores have lastStore added to skipStores, so later stages (and later
          ' calls) skip that store's items.
          If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.LeftStore, syncBEStore.LeftStorePath) Then
            If Not skipStores.Contains(lastStore) Then skipStores.Add(lastStore)
            FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.LeftStorePath))
          End If

          If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.RightStore, syncBEStore.RightStorePath) Then
            If Not skipStores.Contains(lastStore) Then skipStores.Add(lastStore)
            FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.RightStorePath))
          End If
        End If
      End Try
    Finally
      ' Drops the loop variable's reference whether the stage ends normally or through an
      ' exception.
      tmpItem = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Copies each checked new left item into its right-hand folder and records the left/right pair
  ''' as a tblItems row; the rows are written by one adapter Update and committed at the end.
  ''' </summary>
  Private Sub ProcessNewItems()
    Dim startTime = Environment.TickCount
    Dim i As Integer = 0

    Dim tmpRdoFolder As RDOFolder = Nothing
    Dim tmpNewRdoItem As RDOMail = Nothing
    ' Accumulates the milliseconds spent creating and filling new items across the loop.
    Dim tmpAddRdoItemTime As Integer = 0
    Dim tmpCopyRdoItemTime As Integer = 0
    Dim sqliteFactory As New System.Data.SQLite.SQLiteFactory()
    Dim tmpRdoItem As RDOMail = Nothing
    Dim tmpRdoFolderEntryID As String = ""

    Dim tmpRdoFolder2 As RDOFolder = Nothing
    ' Right-hand folders opened during the loop, keyed by FolderRightEntryID, so each folder is
    ' fetched from the store only once.
    Dim tmpRdoFoldersDictionary As New Dictionary(Of String, RDOFolder)
    Try

      Using sqlconn = FTDbProvider.GetSQLConnection()
        sqlconn.Open()
        Dim rightStore As RDOStore = Nothing
        Dim leftStore As RDOStore = Nothing
        Dim itemCount As Long = 0
        Dim lastStore As Guid = Guid.Empty
        Dim syncBEStore As FTSyncBEStore = Nothing
        Using transaction = sqlconn.BeginTransaction()
          Using dataAdapter = DirectCast(sqliteFactory.CreateDataAdapter(), SQLiteDataAdapter)
            Using selectCommand = sqlconn.CreateCommand()
              selectCommand.Transaction = transaction
              ' As in ProcessNewPairs, the empty query gives Fill the column layout and the
              ' builder the INSERT, which is then cloned and detached.
              selectCommand.CommandText = "SELECT * FROM tblItems WHERE 1=2"
              dataAdapter.SelectCommand = selectCommand

              Using commandBuilder = DirectCast(sqliteFactory.CreateCommandBuilder(), SQLiteCommandBuilder)

                commandBuilder.DataAdapter = dataAdapter

                dataAdapter.InsertCommand = DirectCast(commandBuilder.GetInsertCommand().Clone(), SQLiteCommand)

                Using insertCommand = dataAdapter.InsertCommand
                  commandBuilder.DataAdapter = Nothing
                  Using dataTable = New DataTable()

                    dataAdapter.Fill(dataTable)

                    itemCount = 0
                    lastStore = Guid.Empty
                    syncBEStore = Nothing
                    tmpRdoFoldersDictionary.Clear()

                    Dim counter As Integer = 0

                    ' Primes the worker counter that SyncNewItem decrements.
                    numBusy = NewItemsRightCollection.Count

                    ' Only NewItemsLeftCollection is walked here; copies always go from the left
                    ' store into the right store.
                    For Each tmpItem As ClassItem In NewItemsLeftCollection

                      If CancellationPending Then Exit Sub

                      Dim syncFolderPair As FTFoldersPair = Nothing

                      Dim TmpSQLRow As DataRow
                      Try
                        If Not tmpItem Is Nothing Then
                          ' On a change of store GUID the pair is looked up again and both stores
                          ' are refreshed; an item with an unknown store is skipped without a row
                          ' or a statistics update.
                          If lastStore <> tmpItem.StoreGuid Then
                            'get new data
                            Try
                              If Not syncBeStores.ContainsKey(tmpItem.StoreGuid) Then Continue For
                              syncBEStore = syncBeStores(tmpItem.StoreGuid)
                            Catch
                              Continue For
                            End Try
                            leftStore = syncBEStore.LeftStore
                            rightStore = syncBEStore.RightStore
                            lastStore = syncBEStore.SRCGuid
                          End If

                          ' The item is skipped if either side of its store pair has been marked
                          ' unavailable.
                          If skipStores.Contains(syncBEStore.SRCGuid) Or skipStores.Contains(syncBEStore.DESTGuid) Then Continue For

                          'decrement items count
                          With tmpItem
                            ' Unchecked items are neither copied nor recorded, but they still pass
                            ' through the statistics and garbage-interval steps below.
                            If .Checked Then

                              Try
                                syncFolderPair = FolderPairs.Item(.FolderID)
                                syncFolderPair.ItemsCount -= 1
                              Catch
                              End Try

                              'account for every millisecond using system clock and not the CPU clock
                              'unlike the stopwatch class which uses CPU clock
                              Dim copyTime = Environment.TickCount
                              Try
                                ' The first item for a folder opens it and caches it; later items
                                ' in that folder reuse the same RDOFolder.
                                If Not tmpRdoFoldersDictionary.ContainsKey(.FolderRightEntryID) Then
                                  tmpRdoFolder = rightStore.GetFolderFromID(.FolderRightEntryID)
                                  tmpRdoFolderEntryID = tmpRdoFolder.EntryID
                                  tmpRdoFoldersDictionary.Add(.FolderRightEntryID, tmpRdoFolder)
                                Else
                                  tmpRdoFolder = tmpRdoFoldersDictionary(.FolderRightEntryID)
                                End If
                                ' The source message is re-read from the left store by its entry
                                ' ID, so an item that no longer exists fails here and is counted
                                ' as an error item.
                                tmpRdoItem = leftStore.GetMessageFromID(.EntryID)
                              Catch ex As Exception
                                Throw New Exception("Error retrieving folder/item: " & ex.Message)
                              End Try
                              If Not (tmpRdoFolder Is Nothing Or tmpRdoItem Is Nothing) Then
                                Dim addTime = Environment.TickCount
                                Try
                                  ' The item is created with a generic class and then given the
                                  ' source's MessageClass before CopyTo, so the copy ends up with
                                  ' the source's class.
                                  tmpNewRdoItem = tmpRdoFolder.Items.Add("IPM.Note")
                                Catch ex As Exception
                                  Throw New Exception("Error creating new item: " & ex.Message)
                                End Try
                                If Not tmpNewRdoItem Is Nothing Then
                                  Try
                                    tmpNewRdoItem.MessageClass = tmpRdoItem.MessageClass

                                    tmpRdoItem.CopyTo(tmpNewRdoItem)

                                    With tmpNewRdoItem
                                      ' The same field is set to False in every copy path of this
                                      ' class: here, in SyncNewItem and in both directions of
                                      ' ProcessModifiedItems.
                                      .Fields(&HE1F000B) = False
                                      ' Sent, SentOn and UnRead are set explicitly after CopyTo,
                                      ' and SentOn only when the source was sent.
                                      .Sent = tmpRdoItem.Sent
                                      If tmpRdoItem.Sent Then
                                        .SentOn = tmpRdoItem.SentOn
                                      End If
                                      .UnRead = tmpRdoItem.UnRead
                                      .Save() 'fix to escape redemption exception on loop item in weekly meetings
                                    End With

                                  Catch ex As Exception
                                    ' A full disk is reported as FTDiskSpaceException, which
                                    ' passes through the per-item catch and the method's catch up
                                    ' to Apply; any other copy error counts only against this
                                    ' item.
                                    Const MAPI_E_NOT_ENOUGH_DISK = &H8004010D

                                    Select Case Runtime.InteropServices.Marshal.GetHRForException(ex)
                                      Case MAPI_E_NOT_ENOUGH_DISK
                                        Throw New FTDiskSpaceException(
                                          LanguageHelper.GetString("Errors", "NewItemCopyDiskSpace"),
                                          ex)
                                      Case Else
                                        Throw New Exception("Error copying the item: " & ex.Message)
                                    End Select

                                  End Try

                                  ' A cancel here leaves the new item in the right store without a
                                  ' pair row, because the table is never written.
                                  If CancellationPending Then
                                    Exit Sub
                                  End If

                                  ' Add time is measured from just before Items.Add to the end of
                                  ' the copy.
                                  tmpAddRdoItemTime = CInt(tmpAddRdoItemTime + (Environment.TickCount - addTime))
                                Else
                                  Throw New Exception("tmpNewRdoItem Is Nothing 2")
                                End If
                              Else
                                Throw New Exception("(TmpRdoFolder Is Nothing) Or (tmpRdoItem Is Nothing) 2")
                              End If

                              Try
                                ' The row pairs the source's metadata (from the ClassItem) with
                                ' the new copy's metadata (read back from the saved item).
                                TmpSQLRow = dataTable.NewRow()
                              Catch ex As Exception
                                Throw New Exception("Error creating new Database Table Row: " & ex.Message)
                              End Try

                              Try
                                TmpSQLRow(1) = tmpItem.EntryID
                                TmpSQLRow(2) = tmpItem.LeftSubject
                                TmpSQLRow(3) = tmpItem.LeftCompanyName
                                TmpSQLRow(4) = tmpItem.LastModified.ToFileTimeUtc
                                TmpSQLRow(5) = DBNull.Value 'GAL

                                ' The copy's entry ID is read after Save, and it links the row to
                                ' the right-hand item.
                                TmpSQLRow(6) = tmpNewRdoItem.EntryID
                                If Not tmpNewRdoItem Is Nothing Then
                                  If tmpNewRdoItem.Subject Is Nothing Then
                                    TmpSQLRow(7) = ""
                                  Else
                                    TmpSQLRow(7) = tmpNewRdoItem.Subject
                                  End If
                                End If

                                If Not tmpNewRdoItem Is Nothing Then
                                  ' Column 8 is filled only for IPM.Contact copies, from the field
                                  ' read through the MAPITags cast; every other class stores an
                                  ' empty string.
                                  If tmpNewRdoItem.MessageClass <> "IPM.Contact" Then
                                    TmpSQLRow(8) = ""
                                  Else
                                    If tmpNewRdoItem.Fields(CType(974520351, MAPITags)) Is Nothing Then
                                      TmpSQLRow(8) = ""
                                    Else
                                      TmpSQLRow(8) = tmpNewRdoItem.Fields(CType(974520351, MAPITags))
                                    End If
                                  End If
                                End If

                                ' The right-side time comes from the saved copy, while column 4
                                ' uses the ClassItem's LastModified for the left side.
                                TmpSQLRow(9) = tmpNewRdoItem.LastModificationTime.ToFileTimeUtc
                                TmpSQLRow(10) = DBNull.Value 'GAL

                                TmpSQLRow(11) = tmpItem.FolderID
                                TmpSQLRow(12) = tmpRdoItem.UnRead
                              Catch ex As Exception
                                Throw New Exception("Error setting database table row fields: " & ex.Message)
                              End Try

                              Try
                                dataTable.Rows.Add(TmpSQLRow)
                              Catch ex As Exception
                                Throw New Exception("Error adding item metadata to Database: " & ex.Message)
                              End Try
                              Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)

                              ' Counts the items actually copied in this call.
                              counter += 1
                            End If
                          End With
                        Else
                          Throw New Exception("tmpItem Is Nothing")

                        End If

                        If CancellationPending Then Exit Sub

                        ' Counted for every non-Nothing item whose store passed the checks,
                        ' whether checked or not.
                        With FTStatistics.Store(lastStore)
                          .NewItemsCount += 1
                        End With

                        ' Flushes the folder hashes as soon as this folder's pending count reaches
                        ' zero, while the rows are still unsaved in the DataTable.
                        If Not syncFolderPair Is Nothing AndAlso syncFolderPair.ItemsCount <= 0 AndAlso Not syncBEStore Is Nothing Then
                          FlushHashCodes(syncFolderPair, syncBEStore.LeftStore, syncBEStore.RightStore, tmpItem.FilterHash, sqlconn)
                        End If

                        ' Checked before the increment, so with an interval of 1000 the collection
                        ' runs on items 1001, 2001 and so on; skipped and failed items don't
                        ' advance the counter.
                        If itemCount >= GarbageInterval Then
                          itemCount = 0
                          CleanMemory()
                        End If
                        itemCount += 1

                      Catch ex As FTDiskSpaceException
                        ' Disk-space errors end the loop at once, so the rows collected so far are
                        ' not written.
                        Throw ex

                      Catch ex As Exception
                        ' Other per-item failures are counted against the store and the totals,
                        ' logged, and the loop moves on to the next item.
                        With FTStatistics.Store(lastStore)
                          .ErrItemsCount += 1
                        End With
                        With FTStatistics.Totals
                          .ErrItemsCount += 1
                        End With

                        FTLog.Error(ex.Message)

                        ' After too many consecutive errors, a missing destination aborts the
                        ' stage, while unavailable stores only add their GUIDs to skipStores.
                        If FTLog.ConsecutiveErrCountReached Then
                          Dim errs As JaldaRel.FileSystem.PathHelper.PathErrors
                          If Not JaldaRel.FileSystem.PathHelper.DirectoryExists(Settings("DestinationPath").Value, errs) AndAlso errs <> Nothing Then
                            SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable
                            With FTErrorCounter.Default
                              FormMain.IncreaseErrorCounter(.DestinationFolder, String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail"), Settings("DestinationPath").Value))
                            End With
                            Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail2"), Settings("DestinationPath").Value))

                          End If

                          If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.LeftStore, syncBEStore.LeftStorePath) Then
                            If Not skipStores.Contains(syncBEStore.SRCGuid) Then skipStores.Add(syncBEStore.SRCGuid)
                            FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.LeftStorePath))
                          End If

                          If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.RightStore, syncBEStore.RightStorePath) Then
                            If Not skipStores.Contains(syncBEStore.DESTGuid) Then skipStores.Add(syncBEStore.DESTGuid)
                            FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.RightStorePath))
                          End If

                        End If
                      End Try

                    Next

                    Try
                      ' Writes all the collected rows in one batch before the commit.
                      dataAdapter.Update(dataTable)
                    Catch ex As Exception
                      Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DbErr1"), ex.Message))
                    End Try

                    Try
                      transaction.Commit()
                    Catch ex As Exception
                      FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "DbErr2"), ex.Message))
                    End Try
                  End Using
                End Using
              End Using
            End Using
          End Using
        End Using
      End Using

    Catch ex As FTDiskSpaceException
      ' Disk-space errors keep their type; any other exception is rethrown as a plain Exception
      ' carrying only the message.
      Throw ex

    Catch ex As Exception
      Throw New Exception(ex.Message)

    Finally
      ' Releases the COM objects still referenced by the local variables, then optionally forces a
      ' collection so their wrappers are finalized.
      ReleaseComObject(tmpRdoFolder)
      ReleaseComObject(tmpRdoItem)
      ReleaseComObject(tmpNewRdoItem)
      ReleaseComObject(tmpRdoFolder2)
      tmpRdoFolder = Nothing
      tmpRdoItem = Nothing
      tmpNewRdoItem = Nothing
      tmpRdoFolder2 = Nothing
      Try
        ' NoGC turns off the forced collection.
        If Not NoGC Then
          GC.Collect()
          GC.WaitForPendingFinalizers()
        End If
      Catch
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Worker form of the new-item copy: the single Object parameter packs the left store, target
  ''' folder, item, completion event and shared DataTable, in that order.
  ''' </summary>
  Private Sub SyncNewItem(ByVal params As Object)
    Dim ti() As Object = CType(params, Object())
    Dim leftStore As RDOStore = DirectCast(ti(0), RDOStore)
    Dim rightFolder As RDOFolder = DirectCast(ti(1), RDOFolder)
    Dim currentItem As ClassItem = DirectCast(ti(2), ClassItem)
    Dim notifier As System.Threading.AutoResetEvent = DirectCast(ti(3), System.Threading.AutoResetEvent)

    Dim rightTable As DataTable = ti(4)
    Dim rightRow As DataRow

    Dim rightStoreItem As RDOMail
    Dim TmpRdoItem As RDOMail
    ' The DataTable is shared between workers, so creating, filling and adding rows all happen
    ' under a lock on it.
    SyncLock rightTable
      rightRow = rightTable.NewRow()
    End SyncLock

    Try
      ' Store access is serialized on the left store object, so only one worker fetches a message
      ' from it at a time.
      SyncLock leftStore
        rightStoreItem = leftStore.GetMessageFromID(currentItem.EntryID)
      End SyncLock
      If Not (rightFolder Is Nothing Or rightStoreItem Is Nothing) Then
        SyncLock rightFolder.Items
          TmpRdoItem = rightFolder.Items.Add("IPM.Note")
        End SyncLock
        ' Pauses for ThreadSleepTime between store operations to space out work across workers.
        Threading.Thread.Sleep(ThreadSleepTime)
        SyncLock TmpRdoItem
          If Not TmpRdoItem Is Nothing Then
            ' The copy follows the same steps as ProcessNewItems: class first, then CopyTo, the
            ' field reset, Sent/SentOn, UnRead, and Save.
            TmpRdoItem.MessageClass = rightStoreItem.MessageClass
            rightStoreItem.CopyTo(TmpRdoItem)
            With TmpRdoItem
              .Fields(&HE1F000B) = False
              .Sent = rightStoreItem.Sent
              If rightStoreItem.Sent Then
                .SentOn = rightStoreItem.SentOn
              End If
              .UnRead = rightStoreItem.UnRead
              .Save()
            End With
            Threading.Thread.Sleep(ThreadSleepTime)
          Else
            Throw New Exception("tmpNewRdoItem Is Nothing 2")

          End If
        End SyncLock
      Else
        Throw New Exception("(TmpRdoFolder Is Nothing) Or (tmpRdoItem Is Nothing) 2")

      End If

      SyncLock rightTable
        With rightRow
          ' Row columns follow the same layout as in ProcessNewItems; column 6 takes the new
          ' item's entry ID after its Save.
          .Item(1) = currentItem.EntryID
          .Item(2) = currentItem.LeftSubject
          .Item(3) = currentItem.LeftCompanyName
          .Item(4) = currentItem.LastModified.ToFileTimeUtc

          .Item(5) = DBNull.Value 'GAL

          .Item(6) = TmpRdoItem.EntryID

          If Not TmpRdoItem Is Nothing Then
            If TmpRdoItem.Subject Is Nothing Then
              .Item(7) = ""
            Else
              .Item(7) = TmpRdoItem.Subject
            End If
          End If

          If Not TmpRdoItem Is Nothing Then
            If TmpRdoItem.MessageClass <> "IPM.Contact" Then
              .Item(8) = ""
            Else
              If TmpRdoItem.Fields(CType(974520351, MAPITags)) Is Nothing Then
                .Item(8) = ""
              Else
                .Item(8) = TmpRdoItem.Fields(CType(974520351, MAPITags))
              End If
            End If
          End If


          .Item(9) = TmpRdoItem.LastModificationTime.ToFileTimeUtc

          .Item(10) = DBNull.Value 'GAL

          .Item(11) = currentItem.FolderID
          .Item(12) = rightStoreItem.UnRead

        End With
      End SyncLock

      SyncLock rightTable
        rightTable.Rows.Add(rightRow)
      End SyncLock
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try

    Threading.Thread.Sleep(ThreadSleepTime)
    ' Each worker decrements once, so with numBusy at 3 the third worker to finish brings it to
    ' zero and sets the event.
    If System.Threading.Interlocked.Decrement(numBusy) = 0 Then
      notifier.Set()
    End If

  End Sub

  ''' <summary>
  ''' processing deletes
  ''' </summary>
  ''' <param name="DeletedItems">collection of Items</param>
  ''' <param name="collectionFrom">which collection from</param>
  ''' <remarks></remarks>
  Private Sub ProcessDeletes(ByRef DeletedItems As Collection, ByVal collectionFrom As CollectionFromTypes, ByVal moveToDeletedFolder As Boolean)
    ' Propagates deletions: each checked deleted item is matched to its pair row, its counterpart
    ' is removed from the opposite store and dropped from the matching modified collection, and
    ' the row is deleted; all the row deletions share one transaction committed after the loop.
    Dim tmpItem As ClassItemDelete
    Dim tmpItemEntryID As String = ""
    Dim tmpLeftItemID As Long = -1
    Dim tmpSQLiteTableParam1 As New SQLiteParameter
    Dim tmpSQLiteTableParam2 As New SQLiteParameter
    Dim tmpStorePath As String = String.Empty
    Dim tmpRdoItem As RDOMail = Nothing

    Dim tmpRdoFolder As RDOFolder = Nothing
    Dim tmpRdoFolderEntryID As String = "-1"
    Try
      Using sqlconn = FTDbProvider.GetSQLConnection()
        sqlconn.Open()
        Using transaction = sqlconn.BeginTransaction()
          Using command = sqlconn.CreateCommand()
            Dim currentStore As RDOStore = Nothing
            Dim lastStore As Guid = Guid.Empty
            Dim itemCount As Long = 0
            Dim syncBEStore As FTSyncBEStore = Nothing
            For Each tmpItem In DeletedItems
              With tmpItem
                Dim syncFolderPair As FTFoldersPair = Nothing
                Try
                  ' When the store changes, the side is chosen from collectionFrom, and lastStore
                  ' becomes that side's GUID (SRCGuid or DESTGuid), which is also the GUID checked
                  ' against skipStores.
                  If lastStore <> .StoreGUID Then
                    'lets get new data
                    Try
                      If Not syncBeStores.ContainsKey(.StoreGUID) Then Continue For
                      syncBEStore = syncBeStores(.StoreGUID)
                    Catch ex As Exception
                      Continue For
                    End Try
                    If collectionFrom = CollectionFromTypes.FromSource Then
                      currentStore = syncBEStore.LeftStore
                      lastStore = syncBEStore.SRCGuid
                      tmpStorePath = syncBEStore.LeftStorePath
                    Else
                      currentStore = syncBEStore.RightStore
                      lastStore = syncBEStore.DESTGuid
                      tmpStorePath = syncBEStore.RightStorePath
                    End If
                  End If
                  If skipStores.Contains(lastStore) Then Continue For
                  ' Exchange stores never get deleteMode 1, whatever moveToDeletedFolder says.
                  Dim isExchangeFromFolder As Boolean = FTOutlookProvider.GetIsExchange(currentStore)
                  If .Checked Then
                    'decrement items count
                    Try
                      ' The folder tally is decremented only for checked items; a folder missing
                      ' from FolderPairs is ignored.
                      syncFolderPair = FolderPairs.Item(.FolderID)
                      syncFolderPair.ItemsCount -= 1
                    Catch
                    End Try
                    'lets find the old entryid ID
                    With command
                      .Parameters.Clear()
                      If collectionFrom = CollectionFromTypes.FromSource Then
                        ' FromSource looks up the row by the right-side entry ID and returns the
                        ' left one; FromDestination does the reverse, so the counterpart is always
                        ' on the opposite side from the deletion.
                        .CommandText = "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @EntryID AND FolderID = @FolderID"
                      Else
                        .CommandText = "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @EntryID AND FolderID = @FolderID"
                      End If
                      .Parameters.AddWithValue("@EntryID", tmpItem.DeletedItemEntryID)
                      .Parameters.AddWithValue("@FolderID", tmpItem.FolderID)

                      ' Both values are reset before the query, so when no row matches,
                      ' tmpItemEntryID stays empty (no store delete) and the DELETE below targets
                      ' ID -1.
                      tmpLeftItemID = -1
                      tmpItemEntryID = ""
                      Using TmpSQLiteReader = command.ExecuteReader
                        With TmpSQLiteReader
                          If .Read() Then
                            tmpLeftItemID = CLng(.GetInt64(0))
                            tmpItemEntryID = CStr(.GetString(1))
                          End If
                        End With
                      End Using
                      If collectionFrom = CollectionFromTypes.FromSource Then
                        'lets try to remove the Item from the ModifiedItemsLeftCollection (if Exists)
                        If Not ModifiedItemsLeftCollection Is Nothing Then
                          Try
                            ' Removal is by key, so the counterpart won't be processed later as a
                            ' modification; a missing key or a failed removal is ignored.
                            If ModifiedItemsLeftCollection.Contains(tmpItemEntryID) Then
                              ModifiedItemsLeftCollection.Remove(tmpItemEntryID)
                            End If
                          Catch
                          End Try
                        Else
                          Throw New Exception("ModifiedItemsLeftCollection Is Nothing")
                        End If
                      Else
                        'lets try to remove the Item from the ModifiedItemsRightCollection (if Exists)
                        If Not ModifiedItemsRightCollection Is Nothing Then
                          Try
                            If ModifiedItemsRightCollection.Contains(tmpItemEntryID) Then
                              ModifiedItemsRightCollection.Remove(tmpItemEntryID)
                            End If
                          Catch
                          End Try
                        Else
                          Throw New Exception("ModifiedItemsRightCollection Is Nothing")
                        End If
                      End If
                      ' A cancel here exits before the store delete and before the commit.
                      If CancellationPending Then
                        Exit Sub
                      End If

                      'we delete the item
                      If tmpItemEntryID <> "" Then
                        'delete the Item form the store.
                        Try
                          ' A failed lookup is ignored, leaving tmpRdoItem Nothing and skipping
                          ' the delete.
                          tmpRdoItem = currentStore.GetMessageFromID(tmpItemEntryID)
                        Catch
                        End Try
                        If CancellationPending Then
                          Exit Sub
                        End If


                        If Not tmpRdoItem Is Nothing Then

                          Try
                            ' deleteMode is 0 unless moving to the deleted folder was asked for
                            ' and the store isn't Exchange; Apply passes False, so it is always 0
                            ' there.
                            Dim deleteMode As Long = 0
                            If moveToDeletedFolder Then deleteMode = 1
                            If isExchangeFromFolder And deleteMode = 1 Then deleteMode = 0
                            tmpRdoItem.Delete(deleteMode)
                          Catch ex As Exception
                            FTLog.Error(ex.Message)
                          End Try

                          ' Clearing the reference after each delete means a failed lookup for the
                          ' next item can't reuse this message.
                          tmpRdoItem = Nothing
                        End If
                      End If

                    End With

                    With command
                      Try
                        .Parameters.Clear()
                        ' The row is removed by its numeric ID; a failure is ignored, so the store
                        ' delete still stands.
                        .CommandText = "DELETE FROM tblItems WHERE ID = " & tmpLeftItemID
                        .ExecuteNonQuery()
                      Catch
                      End Try
                    End With
                  End If
                  ' Deletions are counted under the pair's source GUID whichever side was deleted
                  ' from, and unchecked items are counted too.
                  With FTStatistics.Store(syncBEStore.SRCGuid)
                    .DeletedItemsCount += 1
                  End With

                  If CancellationPending Then
                    Exit Sub
                  End If
                Catch ex As Exception
                  ' Per-item failures are counted and logged, and the loop continues unless the
                  ' destination check below throws.
                  With FTStatistics.Store(syncBEStore.SRCGuid)
                    .ErrItemsCount += 1
                  End With
                  With FTStatistics.Totals
                    .ErrItemsCount += 1
                  End With

                  FTLog.Error(ex.Message)

                  If FTLog.ConsecutiveErrCountReached Then
                    Dim errs As JaldaRel.FileSystem.PathHelper.PathErrors
                    If Not JaldaRel.FileSystem.PathHelper.DirectoryExists(Settings("DestinationPath").Value, errs) AndAlso errs <> Nothing Then
                      SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable
                      With FTErrorCounter.Default
                        FormMain.IncreaseErrorCounter(.DestinationFolder, String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail"), Settings("DestinationPath").Value))
                      End With
                      Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail2"), Settings("DestinationPath").Value))
                    End If

                    ' Only the store on the side being processed is checked, and its GUID is added
                    ' to skipStores.
                    If Not FTStoreAgent.CheckStoreAvailable(currentStore, tmpStorePath) Then
                      If Not skipStores.Contains(lastStore) Then skipStores.Add(lastStore)
                      FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), tmpStorePath))
                    End If
                  End If
                End Try
                ' Once the folder's last pending change is handled, the hashes of both folders are
                ' refreshed over this connection.
                If Not syncFolderPair Is Nothing AndAlso syncFolderPair.ItemsCount <= 0 AndAlso Not syncBEStore Is Nothing Then
                  FlushHashCodes(syncFolderPair, syncBEStore.LeftStore, syncBEStore.RightStore, tmpItem.FilterHash, sqlconn)
                End If
                Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)
              End With

              If itemCount >= GarbageInterval Then
                itemCount = 0
                CleanMemory()
              End If
            Next
          End Using
          ' Commits every row deletion at once; a cancel exits before this line, and disposing the
          ' transaction then discards those row deletions while the store deletions remain.
          transaction.Commit()
        End Using
      End Using
    Catch ex As Exception
      ' Any failure, including a disk-space error, leaves as a plain Exception with only the
      ' message, which Apply logs.
      Throw New Exception(ex.Message)

    Finally
      ReleaseComObject(tmpRdoFolder)
      ReleaseComObject(tmpRdoItem)
      tmpRdoFolder = Nothing
      tmpRdoItem = Nothing
      tmpSQLiteTableParam1 = Nothing
      tmpSQLiteTableParam2 = Nothing
      tmpItem = Nothing
      Try
        If Not NoGC Then
          GC.Collect()
          GC.WaitForPendingFinalizers()
        End If
      Catch
      End Try

    End Try
  End Sub


  ''' <summary>
  ''' processing changes
  ''' </summary>
  ''' <param name="ModifiedItems">collection of changed items</param>
  ''' <param name="Chose">from collection</param>
  ''' <remarks></remarks>
  Private Sub ProcessModifiedItems(ByRef ModifiedItems As Collection, ByVal Chose As Integer)

    'select entryid from changed item
    Dim tmpSQLiteTableParam1 As New SQLiteParameter
    ' Modified items are synchronized in both directions by Tag: Chose 0 takes the item from the
    ' left store and its counterpart from the right store, while other values swap the stores; the
    ' row for each pair is then updated with both sides' times, subjects, contact field and unread
    ' flag.
    Dim tmpSQLiteTableParam2 As New SQLiteParameter

    Dim tmpItem As ClassItem
    Dim tmpNewRdoItem As RDOMail = Nothing
    Dim tmpRdoItem As RDOMail = Nothing
    ' MAPIUtils is used only to convert local modification times to GMT before they are stored as
    ' UTC FILETIME values.
    Dim tmpMaipUtils As MAPIUtils = New MAPIUtilsClass()
    Dim tmpLeftFolderEntryID As String = ""
    Dim tmpLeftItemID As Long = -1
    Dim tmpModifiedItemFolderEntryID As String = ""

    Dim tmpRdoFolder As RDOFolder = Nothing

    Dim tmpRdoFolderItemType As Integer = -1
    Dim tmpRdoFolderSensitivity As Integer = -1
    Dim tmpRdoItemCategories() As Object
    Dim tmpRdoItemStatus As Integer = -1
    Dim tmpRdoItemLastModified As DateTime
    Dim tmpLeftFolderHash1 As String = ""
    Dim tmpRightFolderHash1 As String = ""
    Dim tmpItemCompanyLeft As String = ""
    Dim tmpItemCompanyRight As String = ""
    Try
      Using sqlconn = FTDbProvider.GetSQLConnection()
        sqlconn.Open()
        Using transaction = sqlconn.BeginTransaction()
          Using command = sqlconn.CreateCommand()
            ' Folders opened in this stage, keyed by their entry IDs, so each counterpart folder
            ' is fetched once.
            Dim tmpRDOFoldersCollection As New Collection
            Dim currentStore As RDOStore = Nothing
            Dim currentStore2 As RDOStore = Nothing
            Dim storeGuid As Guid = Guid.Empty
            Dim itemCount As Long = 0
            Dim syncBEStore As FTSyncBEStore = Nothing

            For Each tmpItem In ModifiedItems
              Dim syncFolderPair As FTFoldersPair = Nothing
              Try
                Try
                  With tmpItem
                    If .Checked Then
                      'decrement items count
                      Try
                        syncFolderPair = FolderPairs.Item(.FolderID)
                        syncFolderPair.ItemsCount -= 1
                      Catch
                      End Try
                      ' Store pairs are looked up again only when the item's GUID differs from the
                      ' previous one; an unknown store skips the item without counting it.
                      If storeGuid <> .StoreGuid Then
                        'get document data
                        Try
                          If Not syncBeStores.ContainsKey(.StoreGuid) Then Continue For
                          syncBEStore = syncBeStores(.StoreGuid)
                        Catch
                          Continue For
                        End Try
                        If Chose = 0 Then
                          currentStore2 = syncBEStore.RightStore
                          currentStore = syncBEStore.LeftStore
                        Else
                          currentStore2 = syncBEStore.LeftStore
                          currentStore = syncBEStore.RightStore
                        End If
                        storeGuid = .StoreGuid
                      End If
                      If skipStores.Contains(syncBEStore.SRCGuid) Or skipStores.Contains(syncBEStore.DESTGuid) Then Continue For
                      ' Chose 0 keys the cache by the right folder ID and Chose -1 by the left
                      ' one; any other Chose value always opens the folder from the store.
                      If ((tmpRDOFoldersCollection.Contains((.FolderRightEntryID)) And Chose = 0) Or
                          (tmpRDOFoldersCollection.Contains((.FolderLeftEntryID)) And Chose = -1)) Then
                        If Chose = 0 Then
                          tmpRdoFolder = CType(tmpRDOFoldersCollection.Item(.FolderRightEntryID), RDOFolder)
                        Else
                          tmpRdoFolder = CType(tmpRDOFoldersCollection.Item(.FolderLeftEntryID), RDOFolder)
                        End If
                      Else
                        If Chose = 0 Then
                          tmpRdoFolder = currentStore2.GetFolderFromID(.FolderRightEntryID)
                        Else
                          tmpRdoFolder = currentStore2.GetFolderFromID(.FolderLeftEntryID)
                        End If
                        With tmpRdoFolder
                          tmpRDOFoldersCollection.Add(tmpRdoFolder, .EntryID)
                          tmpModifiedItemFolderEntryID = CStr(tmpRdoFolder.EntryID)
                          ' DefaultItemType is recorded when a folder is first opened, and the
                          ' task check below compares it with 3.
                          tmpRdoFolderItemType = .DefaultItemType
                        End With
                      End If

                      If CancellationPending Then
                        Exit Sub
                      End If

                      With command
                        .Parameters.Clear()
                        If Chose = 0 Then
                          ' The lookup is the reverse of the one in ProcessDeletes: Chose 0 finds
                          ' the row by the left entry ID and returns the right one.
                          .CommandText = "SELECT ID, EntryID2 FROM tblItems WHERE EntryID1 = @EntryID AND FolderID = @FolderID"
                        Else
                          .CommandText = "SELECT ID, EntryID1 FROM tblItems WHERE EntryID2 = @EntryID AND FolderID = @FolderID"
                        End If
                        .Parameters.AddWithValue("@EntryID", tmpItem.EntryID)
                        .Parameters.AddWithValue("@FolderID", tmpItem.FolderID)
                        tmpLeftItemID = -1
                        tmpLeftFolderEntryID = ""
                        Using TmpSQLiteReader = command.ExecuteReader
                          With TmpSQLiteReader
                            If .Read() Then
                              tmpLeftItemID = .GetInt64(0)
                              tmpLeftFolderEntryID = CStr(.GetString(1))
                            End If
                          End With
                        End Using
                      End With

                      'Left DB items
                      Try
                        ' tmpRdoItem is the changed item in currentStore; tmpNewRdoItem, fetched
                        ' next by the entry ID from the row, is its counterpart in currentStore2;
                        ' a lookup failure leaves either one Nothing.
                        tmpRdoItem = currentStore.GetMessageFromID(tmpItem.EntryID)
                      Catch
                        tmpRdoItem = Nothing
                      End Try

                      If CancellationPending Then
                        Exit Sub
                      End If

                      Try
                        tmpNewRdoItem = currentStore2.GetMessageFromID(tmpLeftFolderEntryID)
                      Catch
                        tmpNewRdoItem = Nothing
                      End Try

                      If CancellationPending Then
                        Exit Sub
                      End If

                      ' If either item is missing, nothing is copied and no row is updated, but
                      ' the item still counts as changed in the statistics.
                      If Not (tmpRdoItem Is Nothing Or tmpNewRdoItem Is Nothing) Then
                        ' Items of different classes aren't copied over each other; the throw
                        ' makes this a per-item error.
                        If tmpRdoItem.MessageClass.Equals(tmpNewRdoItem.MessageClass) Then
                          ' The direction comes from Tag plus Chose: with Chose 0, Tag 2 copies
                          ' the counterpart over the changed item, and any other Tag copies the
                          ' changed item over the counterpart.
                          If (tmpItem.Tag + Chose) = 2 Then
                            'lets copy the paired item over the current item
                            tmpNewRdoItem.CopyTo(tmpRdoItem)

                            With tmpNewRdoItem
                              tmpRdoItem.Fields(&HE1F000B) = False
                              tmpRdoItem.UnRead = .UnRead

                              tmpRdoItem.Save()
                              ' For task folders, Status is read late-bound through Object.
                              tmpRdoFolderSensitivity = .Sensitivity
                              If tmpRdoFolderItemType = 3 Then
                                'tmpRdoFolderStatus must be variant(TASK) !!!!
                                tmpRdoItemStatus = CType(tmpNewRdoItem, Object).Status
                              End If
                              tmpRdoItemLastModified = .LastModificationTime
                            End With

                          Else
                            'lets copy the current item over the paired item
                            tmpRdoItem.CopyTo(tmpNewRdoItem)

                            With tmpRdoItem
                              tmpNewRdoItem.Fields(&HE1F000B) = False
                              tmpNewRdoItem.UnRead = .UnRead

                              tmpNewRdoItem.Save()
                              tmpRdoFolderSensitivity = .Sensitivity
                              If tmpRdoFolderItemType = 3 Then
                                'tmpRdoFolderStatus must be variant(TASK) !!!!
                                tmpRdoItemStatus = CType(tmpRdoItem, Object).Status
                              End If
                              tmpRdoItemLastModified = .LastModificationTime
                            End With
                          End If
                        Else
                          Throw New Exception("(tmpRdoItemLeft Is Nothing) Or (tmpRdoItemRight Is Nothing) Is Nothing")
                        End If
                        tmpRdoItemCategories = tmpItem.Categories
                        With command
                          tmpRightFolderHash1 = ""
                          tmpLeftFolderHash1 = ""
                          ' The CompanyName columns get the contact field read through the
                          ' MAPITags cast, and only for IPM.Contact items; the Company variables
                          ' actually hold subjects, with Nothing turned into an empty string.
                          If tmpRdoItem.MessageClass = "IPM.Contact" Then
                            If tmpRdoItem.Fields(CType(974520351, MAPITags)) Is Nothing Then
                              tmpRightFolderHash1 = ""
                            Else
                              tmpRightFolderHash1 = tmpRdoItem.Fields(CType(974520351, MAPITags))
                            End If
                          End If
                          If tmpNewRdoItem.MessageClass = "IPM.Contact" Then
                            If tmpNewRdoItem.Fields(CType(974520351, MAPITags)) Is Nothing Then
                              tmpLeftFolderHash1 = ""
                            Else
                              tmpLeftFolderHash1 = tmpNewRdoItem.Fields(CType(974520351, MAPITags))
                            End If
                          End If
                          If tmpRdoItem.Subject Is Nothing Then
                            tmpItemCompanyRight = ""
                          Else
                            tmpItemCompanyRight = tmpRdoItem.Subject
                          End If
                          If tmpNewRdoItem.Subject Is Nothing Then
                            tmpItemCompanyLeft = ""
                          Else
                            tmpItemCompanyLeft = tmpNewRdoItem.Subject
                          End If

                          .Parameters.Clear()
                          ' With Chose 0, tmpRdoItem fills side 1 and the counterpart fills side
                          ' 2, and the other branch swaps them; the UnRead column always comes
                          ' from tmpRdoItem, after the copy.
                          If Chose = 0 Then
                            .CommandText = "UPDATE tblItems SET LastModificationTime2 = " & tmpMaipUtils.HrLocalToGMT(tmpNewRdoItem.LastModificationTime).ToFileTimeUtc & _
                                                                                    ", LastModificationTime1 = " & tmpMaipUtils.HrLocalToGMT(tmpRdoItem.LastModificationTime).ToFileTimeUtc & _
                                                                                    ", Subject1 = @Subject1, Subject2 = @Subject2" & _
                                                                                    ", CompanyName1 = @CompanyName1, CompanyName2 = @CompanyName2, UnRead = " & IIf(tmpRdoItem.UnRead, 1, 0) & " WHERE ID = " & tmpLeftItemID
                            .Parameters.AddWithValue("@Subject1", tmpItemCompanyRight)
                            .Parameters.AddWithValue("@Subject2", tmpItemCompanyLeft)
                            .Parameters.AddWithValue("@CompanyName1", tmpRightFolderHash1)
                            .Parameters.AddWithValue("@CompanyName2", tmpLeftFolderHash1)
                          Else
                            .CommandText = "UPDATE tblItems SET LastModificationTime2 = " & tmpMaipUtils.HrLocalToGMT(tmpRdoItem.LastModificationTime).ToFileTimeUtc & _
                                                                                    ", LastModificationTime1 = " & tmpMaipUtils.HrLocalToGMT(tmpNewRdoItem.LastModificationTime).ToFileTimeUtc & _
                                                                                    ", Subject1 = @Subject1, Subject2 = @Subject2" & _
                                                                                    ", CompanyName1 = @CompanyName1, CompanyName2 = @CompanyName2, UnRead = " & IIf(tmpRdoItem.UnRead, 1, 0) & " WHERE ID = " & tmpLeftItemID
                            .Parameters.AddWithValue("@Subject1", tmpItemCompanyLeft)
                            .Parameters.AddWithValue("@Subject2", tmpItemCompanyRight)
                            .Parameters.AddWithValue("@CompanyName1", tmpLeftFolderHash1)
                            .Parameters.AddWithValue("@CompanyName2", tmpRightFolderHash1)
                          End If
                          .ExecuteNonQuery()
                        End With
                      End If

                    End If

                    ' References are cleared per item so the next item starts without stale
                    ' objects.
                    tmpRdoFolder = Nothing
                    tmpRdoItem = Nothing
                    tmpNewRdoItem = Nothing
                    If CancellationPending Then
                      Exit Sub
                    End If

                    If itemCount >= GarbageInterval Then
                      itemCount = 0
                      'lets clean up the garbage which accumolates.

                      CleanMemory()
                    End If
                    ' Incremented for every item that reaches this point, checked or not, under
                    ' the GUID of the last store looked up.
                    With FTStatistics.Store(storeGuid)
                      .ChangedItemsCount += 1
                    End With
                  End With

                Catch ex As Exception
                  ' A full disk during the copy or save is reported as FTDiskSpaceException and
                  ' ends the stage; other errors count against this item only.
                  Const MAPI_E_NOT_ENOUGH_DISK = &H8004010D
                  Select Case Runtime.InteropServices.Marshal.GetHRForException(ex)
                    Case MAPI_E_NOT_ENOUGH_DISK
                      Throw New FTDiskSpaceException(
                        LanguageHelper.GetString("Errors", "ModifiedItemCopyDiskSpace"),
                        ex)
                    Case Else
                      With FTStatistics.Store(storeGuid)
                        .ErrItemsCount += 1
                      End With
                      With FTStatistics.Totals
                        .ErrItemsCount += 1
                      End With

                      FTLog.Error(ex.Message)

                      If FTLog.ConsecutiveErrCountReached Then
                        Dim errs As JaldaRel.FileSystem.PathHelper.PathErrors
                        If Not JaldaRel.FileSystem.PathHelper.DirectoryExists(Settings("DestinationPath").Value, errs) AndAlso errs <> Nothing Then
                          SyncStatus = Synchronization.FTMainSync.FTSyncStatus.DestinationNotAvailable
                          With FTErrorCounter.Default
                            FormMain.IncreaseErrorCounter(.DestinationFolder, String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail"), Settings("DestinationPath").Value))
                          End With
                          Throw New Exception(String.Format(LanguageHelper.GetString("Errors", "DestFldNotAvail2"), Settings("DestinationPath").Value))
                        End If

                        ' Unavailable stores have their GUIDs added to skipStores so the rest of
                        ' the loop skips their items.
                        If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.LeftStore, syncBEStore.LeftStorePath) AndAlso Not skipStores.Contains(syncBEStore.SRCGuid) Then
                          skipStores.Add(syncBEStore.SRCGuid)
                          FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.LeftStorePath))
                        End If

                        If Not FTStoreAgent.CheckStoreAvailable(syncBEStore.RightStore, syncBEStore.RightStorePath) Then
                          If Not skipStores.Contains(syncBEStore.DESTGuid) Then skipStores.Add(syncBEStore.DESTGuid)
                          FTLog.Error(String.Format(LanguageHelper.GetString("Errors", "StoreNotAvail"), syncBEStore.RightStorePath))
                        End If
                      End If
                  End Select
                End Try
              Finally
                tmpRdoFolder = Nothing
              End Try

              ' Runs after the Try, so the folder is flushed even if the item failed once its
              ' tally reached zero.
              If Not syncFolderPair Is Nothing AndAlso syncFolderPair.ItemsCount <= 0 AndAlso Not syncBEStore Is Nothing Then
                FlushHashCodes(syncFolderPair, syncBEStore.LeftStore, syncBEStore.RightStore, tmpItem.FilterHash, sqlconn)
              End If
              tmpItem = Nothing
              Threading.Thread.Sleep(FTSystemTimeMonitor.Delay)

            Next

          End Using
          ' The row updates become permanent only here; a cancel or a thrown error before this
          ' point leaves them uncommitted.
          transaction.Commit()
        End Using
      End Using
    Catch ex As FTDiskSpaceException
      ' Disk-space errors pass up unchanged; any other error becomes a plain Exception with only
      ' its message.
      Throw ex

    Catch ex As Exception
      Throw New Exception(ex.Message)


    Finally
      ReleaseComObject(tmpRdoFolder)
      ReleaseComObject(tmpRdoItem)
      ReleaseComObject(tmpNewRdoItem)
      ' The MAPIUtils COM object is released along with the last items and folder still
      ' referenced.
      ReleaseComObject(tmpMaipUtils)
      tmpRdoFolder = Nothing
      tmpSQLiteTableParam1 = Nothing
      tmpSQLiteTableParam2 = Nothing
      tmpItem = Nothing
      tmpRdoItem = Nothing
      tmpNewRdoItem = Nothing
      tmpMaipUtils = Nothing
      tmpRdoItemCategories = Nothing
      Try
        If Not NoGC Then
          GC.Collect()
          GC.WaitForPendingFinalizers()
        End If
      Catch
      End Try
    End Try
  End Sub


  ''' <summary>
  ''' Opens both folders of the pair by their entry IDs, computes a hash of each with the filter,
  ''' and saves both through UpdateFolderHash, using the caller's open connection when one is given;
  ''' failures are only logged.
  ''' </summary>
  Private Sub FlushHashCodes(ByRef SyncFolderPair As FTFoldersPair, ByRef LeftStore As RDOStore, ByRef RightStore As RDOStore, ByVal FilterHash As String, Optional ByRef sqliteConnection As SQLiteConnection = Nothing)
    Dim tmpRdoFolderLeft As RDOFolder = Nothing
    Dim tmpRdoFolderRight As RDOFolder = Nothing
    Try
      With SyncFolderPair
        tmpRdoFolderLeft = LeftStore.GetFolderFromID(.EntryIDLeft)
        tmpRdoFolderRight = RightStore.GetFolderFromID(.EntryIDRight)

        FTDbProvider.UpdateFolderHash(.FolderID, FTOutlookProvider.GetFolderHash(tmpRdoFolderLeft, FilterHash), FTOutlookProvider.GetFolderHash(tmpRdoFolderRight, FilterHash), sqliteConnection)
      End With
    Catch ex As Exception
      FTLog.Error(ex.Message)
    Finally
      ' Both folders are released in Finally so a failed hash computation doesn't keep them
      ' referenced.
      FTComObjects.ReleaseComObject(tmpRdoFolderLeft)
      FTComObjects.ReleaseComObject(tmpRdoFolderRight)
      tmpRdoFolderLeft = Nothing
      tmpRdoFolderRight = Nothing
    End Try
  End Sub

  ''' <summary>
  ''' Forces a full collection and waits for finalizers, so COM wrappers that are no longer
  ''' referenced release their objects during long loops; NoGC turns this off.
  ''' </summary>
  Private Sub CleanMemory()

    Try
      If Not NoGC Then
        GC.Collect()
        GC.WaitForPendingFinalizers()
      End If
    Catch ex As Exception
      FTLog.Error(ex.Message)
    End Try

  End Sub

End Class
