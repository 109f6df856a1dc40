Imports System.Collections.Specialized
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Settings
Imports JaldaRel.StoreProvider
Imports Redemption

Public Class StoreProviderTests

    Private Shared Function TempFolder() As String
        ' Each call gets a new folder named with a fresh GUID, so tests do not share databases,
        ' PST files or settings.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "storeprovider-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A PST whose default Inbox holds a mail and a subfolder Projects, with a default Junk E-mail folder.
    ''' </summary>
    Private Shared Function NewPst(ByVal file As String, ByVal name As String) As RDOStore
        ' A new RDO session logs on to the PST at the given path under the display name, and the
        ' store stays open for the caller.
        Dim store As RDOStore = New RDOSessionClass().LogonPstStore(file, Nothing, name)
        Dim inbox As RDOFolder = store.IPMRootFolder.Folders.Add("Inbox", rdoDefaultFolders.olFolderInbox)
        ' Adding the folder does not make it the Inbox. SetAsDefaultFolder does, so that lookups
        ' of the default Inbox, as in IgnoredFoldersAreResolvedFromTheSkipList, find this folder.
        inbox.SetAsDefaultFolder(rdoDefaultFolders.olFolderInbox)
        inbox.Folders.Add("Projects")
        store.IPMRootFolder.Folders.Add("Junk E-mail").SetAsDefaultFolder(rdoDefaultFolders.olFolderJunk)
        Dim mail As RDOMail = inbox.Items.Add("IPM.Note")
        mail.Subject = "Hello"
        ' The mail is saved so that the Inbox holds an item when the store is loaded later.
        mail.Save()
        Return store
    End Function

    <Fact>
    Public Sub ProfileStoresArePairedWithBackupStoresInTheDestination()
        Dim folder As String = TempFolder()
        FTDbProvider.InitDB(Path.Combine(folder, "SafePSTBackup.db"))
        Dim work As String = Path.Combine(folder, "work.pst")
        Dim home As String = Path.Combine(folder, "home.pst")
        Dim destination As String = Path.Combine(folder, "backup")
        NewPst(work, "Work mail")
        NewPst(home, "Home mail")
        Directory.CreateDirectory(destination)
        ' GetAnyBackupableStores and LoadProfileStorages are expected below to find exactly these
        ' two files, so both paths are listed here, separated by a semicolon.
        Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", work & ";" & home)
        Dim settings As New FTSettings("SafePSTBackupTests", False)
        settings.Reload(Path.Combine(folder, "Settings.config"))
        Dim profile As New FTProfile(settings.GetSettings, False, "Work")
        Assert.True(FTOutlookProvider.GetAnyBackupableStores())

        Dim errors As New FTSyncErrors
        Dim pair As FTSyncBEStore
        Using agent As New FTStoreAgent(profile, errors, False, False, False, "")
            Dim stores = agent.LoadProfileStorages(destination, True, New List(Of String) From {"*"}, New List(Of String), True, False, False, False, False)
            ' The pattern list {"*"} takes every store, so the two files give two pairs, each
            ' keyed by its source GUID, and FoundFiles counts both.
            Assert.Equal(2, stores.Count)
            Assert.Equal(2, errors.FoundFiles)
            Assert.Equal(0, errors.Failed)
            ' The work pair is picked by its source path. Its backup side is the same file name
            ' inside destination and opens under the source's display name.
            pair = stores.Values.Single(Function(s) s.LeftStorePath = work)
            Assert.Same(pair, stores(pair.SRCGuid))
            Assert.Equal(Path.Combine(destination, "work.pst"), pair.RightStorePath)
            Assert.Equal("Work mail", pair.RightStore.Name)
            ' Both GUIDs are also stored in the database against their paths, which lets a later
            ' agent pair the same files again.
            Assert.Equal(pair.SRCGuid, FTDbProvider.GetStoreGUID(work))
            Assert.Equal(pair.DESTGuid, FTDbProvider.GetStoreGUID(pair.RightStorePath))
            Assert.Equal(work, FTOutlookProvider.GetStorePath(pair.LeftStore, True))
            Assert.True(FTStoreAgent.CheckStoreAvailable(pair.RightStore, pair.RightStorePath))
            Assert.False(pair.NothingChanged)
            ' Mapping the source root's folder path onto the backup store must resolve to the
            ' backup's own IPM root, so folder paths carry over from one store to the other.
            Dim backupRoot As RDOFolder = FTOutlookProvider.GetFolderFromPath(pair.RightStore, FTOutlookProvider.GetFolderPath(pair.LeftStore.IPMRootFolder))
            Assert.Equal(pair.RightStore.IPMRootFolder.EntryID, backupRoot.EntryID)
        End Using

        ' Once a complete run has kept the file's hash, the same pair loads again as unchanged.
        FTDbProvider.SetStoreHash(work, FileTimeUtils.GetFileTimeHash(work), "Work")
        Using agent As New FTStoreAgent(profile, New FTSyncErrors)
            ' This second agent loads only the work file, named by its full path. The GUIDs match
            ' the first run, and the hash stored just before makes NothingChanged true.
            Dim again As FTSyncBEStore = agent.LoadProfileStorages(destination, False, New List(Of String) From {work}, New List(Of String), True, False, False, False, False).Values.Single()
            Assert.Equal(pair.SRCGuid, again.SRCGuid)
            Assert.Equal(pair.DESTGuid, again.DESTGuid)
            Assert.True(again.NothingChanged)
        End Using
    End Sub

    <Fact>
    Public Sub FolderFiltersAreSavedAndReadBackByProfileAndStore()
        Dim folder As String = TempFolder()
        Dim manager As New FolderFilterManager(folder)
        Dim workFilter As New StoreFilters With {.StorageID = "C:\Mail\work.pst"}
        ' An empty path with True marks the store root as included, which ContainsRoot confirms
        ' after reloading.
        workFilter.Add("", True)
        workFilter.Add("\Inbox\Projects", False)
        ' This filter is nested: first by profile Work, then by store path. The home filter sits
        ' at top level, keyed by its store path alone.
        Dim profileFilter As New StoreFilters With {.StorageID = "Work"}
        profileFilter.StoreFilters.Add(workFilter)
        manager.Filters.StoreFilters.Add(profileFilter)
        Dim homeFilter As New StoreFilters With {.StorageID = "C:\Mail\home.pst"}
        homeFilter.Folders.Add(New Folder("\Sent Items", False))
        manager.Filters.StoreFilters.Add(homeFilter)
        manager.Save()

        Dim loaded As New FolderFilterManager(folder)
        Assert.True(loaded.Filters.Contains("Work") AndAlso loaded.Filters("Work").Contains("C:\Mail\work.pst"))
        Assert.Contains(New Folder("\Inbox\Projects", False), loaded.Filters("Work")("C:\Mail\work.pst").Folders)
        Assert.True(loaded.Filters("Work")("C:\Mail\work.pst").ContainsRoot)
        Assert.True(loaded.Filters("C:\Mail\home.pst").Contains("\Sent Items"))
        Dim paths As New List(Of String)
        ' Enumerating Folders yields the folder paths as strings, here just {"\Sent Items"}.
        For Each folderPath As String In loaded.Filters.Item("C:\Mail\home.pst").Folders
            paths.Add(folderPath)
        Next
        Assert.Equal({"\Sent Items"}, paths)
        ' A store ID with no filter gives Nothing rather than an exception.
        Assert.Null(loaded.Filters("C:\Mail\other.pst"))

        loaded.DeleteFilter("C:\Mail\home.pst")
        loaded.Save()
        ' The same check is made through a fresh manager, so the deletion must have reached the
        ' saved file.
        Assert.False(New FolderFilterManager(folder).Filters.Contains("C:\Mail\home.pst"))
    End Sub

    <Fact>
    Public Sub IgnoredFoldersAreResolvedFromTheSkipList()
        Dim store As RDOStore = NewPst(Path.Combine(TempFolder(), "skip.pst"), "Skip")
        ' Names in braces are default folders resolved through the store: {olFolderJunk} gives
        ' \Junk E-mail, while {olFolderRssFeeds} gives no entry because NewPst sets no such
        ' default. Inbox\Projects gains a leading backslash, and \\Other store\Archive loses its
        ' store part, giving \Archive.
        Dim skip As New List(Of String) From {"{olFolderJunk}", "Inbox\Projects", "{olFolderRssFeeds}", "\\Other store\Archive"}
        Dim expected As String() = {"\Junk E-mail", "\Inbox\Projects", "\Archive"}
        Assert.Equal(expected, FTOutlookProvider.GetIgnoredFolders(skip, store).Select(Function(f) f.Value))
        Dim collection As New StringCollection()
        collection.AddRange(skip.ToArray())
        ' The StringCollection overload must give the same three paths in the same order.
        Assert.Equal(expected, FTOutlookProvider.GetIgnoredFolders(collection, store).Select(Function(f) f.Value))

        Dim projects As RDOFolder = store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox).Folders("Projects")
        ' The path worked out from the real Projects folder, without its root, equals an entry of
        ' the resolved list, so skip entries take the same form as folder lookups.
        Assert.Contains(New Folder(FTOutlookProvider.GetFolderPathNoRoot(projects), False), FTOutlookProvider.GetIgnoredFolders(skip, store))
    End Sub

End Class
