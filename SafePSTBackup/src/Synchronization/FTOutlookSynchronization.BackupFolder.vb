Imports JaldaRel.Database
Imports JaldaRel.Settings
Imports JaldaRel.Stats
Imports JaldaRel.StoreProvider

Namespace Synchronization
Partial Public Class FTOutlookSynchronization

    ''' <summary>
    ''' Container classes of the Outlook item types 0 (mail) to 6 (post), for a new backup folder.
    ''' </summary>
    Private Shared ReadOnly _containerClasses As String() = {"IPF.Note", "IPF.Appointment", "IPF.Contact", "IPF.Task", "IPF.Journal", "IPF.StickyNote", "IPF.Post"}

    ''' <summary>
    ''' Copies the items of a source folder below the root to its backup folder, which is found by
    ''' the stored mapping, as the default folder of the same kind or by its path, and created when
    ''' it is missing. The folder's path joins allowedFolderCopyList.
    ''' </summary>
    Private Sub SyncFolder(ByRef sourceFolder As Redemption.RDOFolder, ByRef beStore As FTSyncBEStore, ByVal swap As Boolean, ByVal allowedFolderCopyList As Generic.List(Of String), ByRef settings As IFTSettings)

        Try
            FTStatistics.Totals.TotalFoldersCount += 1
            FTStatistics.Totals.TotalItemsFoundCount += CType(sourceFolder.Items.Count, Integer)
            FTStatistics.Store(beStore.SRCGuid).TotalFoldersCount += 1
            FTStatistics.Store(beStore.SRCGuid).TotalItemsFoundCount += CType(sourceFolder.Items.Count, Integer)
        Catch
        End Try

        _newFolder = GetBackupFolder(sourceFolder, beStore.RightStore, swap)
        allowedFolderCopyList.Add(FTOutlookProvider.GetFolderPathNoRoot(sourceFolder))

        CopyToBackupFolder(sourceFolder, swap, settings)
    End Sub

    ''' <summary>
    ''' Copies the items of sourceFolder to _newFolder, its backup folder. With swap set, source and
    ''' destination change places in the copy call; the store GUIDs and the sync ID stay in
    ''' left/right order. With the indexing thread on, the folder is queued and copied later;
    ''' otherwise it is copied before this returns.
    ''' </summary>
    Private Sub CopyToBackupFolder(ByVal sourceFolder As Redemption.RDOFolder, ByVal swap As Boolean, ByRef settings As IFTSettings)
        Dim mirrorSyncID = FTDbProvider.GetSyncID(_leftStoreGUID, _rightStoreGUID)
        Dim fromFolder As Redemption.RDOFolder = If(swap, _newFolder, sourceFolder)
        Dim toFolder As Redemption.RDOFolder = If(swap, sourceFolder, _newFolder)
        If My.Forms.FormMain.UseIndexingThread Then
            _indexingWorker.AddToIndex(1, fromFolder, toFolder, mirrorSyncID, _leftStoreGUID, settings)
        Else
            FTOutlookFoldersSync.SyncOutlookFolders(1, fromFolder, toFolder, mirrorSyncID, _leftStoreGUID, settings)
        End If
    End Sub

    ''' <summary>
    ''' The backup folder of a source folder. A mapped folder follows the source's name, so a
    ''' renamed source folder keeps its backup folder; a folder without one is created below the
    ''' backup folder of the source's parent, which is made the same way when a filter left it out.
    ''' </summary>
    Private Function GetBackupFolder(ByVal sourceFolder As Redemption.RDOFolder, ByVal targetStore As Redemption.RDOStore, ByVal swap As Boolean) As Redemption.RDOFolder
        If FTOutlookProvider.GetFolderPathNoRoot(sourceFolder).Length = 0 Then
            Return targetStore.IPMRootFolder
        End If

        Dim folder As Redemption.RDOFolder = Nothing
        Dim mappedEntryID As String = FTDbProvider.GetRightFolderEntryID(sourceFolder.EntryID, _leftStoreGUID, _rightStoreGUID)
        If Not String.IsNullOrEmpty(mappedEntryID) Then
            folder = FTOutlookProvider.GetFolderFromID(mappedEntryID, targetStore)
            If folder IsNot Nothing Then
                If folder.Name <> sourceFolder.Name Then folder.Name = sourceFolder.Name
                Return folder
            End If
            FTDbProvider.RemoveFolderMetadata(mappedEntryID, _leftStoreGUID, _rightStoreGUID, _syncID, swap)
        End If

        If _defaulFolderCollectionLeft.ContainsKey(sourceFolder.EntryID) Then
            Try
                folder = targetStore.GetDefaultFolder(_defaulFolderCollectionLeft(sourceFolder.EntryID))
            Catch
            End Try
        End If
        If folder Is Nothing Then
            folder = FTOutlookProvider.GetFolderFromPath(targetStore, FTOutlookProvider.GetFolderPath(sourceFolder))
        End If
        If folder Is Nothing Then
            Dim itemType As Integer = CType(sourceFolder.DefaultItemType, Integer)
            folder = GetBackupFolder(sourceFolder.Parent, targetStore, swap).Folders.Add(sourceFolder.Name, _containerClasses(If(itemType >= 0 AndAlso itemType < _containerClasses.Length, itemType, 0)))
        End If

        FTDbProvider.AddFoldersMetadata(sourceFolder.EntryID, folder.EntryID, _leftStoreGUID, _rightStoreGUID, _syncID, swap)
        Return folder
    End Function

End Class
End Namespace
