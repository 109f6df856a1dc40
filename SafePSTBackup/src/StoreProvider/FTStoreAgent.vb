Imports System.IO
Imports JaldaRel.Database
Imports JaldaRel.FileSystem
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports JaldaRel.ShadowCopyClient
Imports Redemption

Namespace Global.JaldaRel.StoreProvider

    ''' <summary>
    ''' Opens the PST files of the Outlook profile with their backup PST files, for a run whose counts
    ''' go into syncErrors. The password and account options are taken but not needed for PST files
    ''' without a password.
    ''' </summary>
    Public Class FTStoreAgent
        Implements IDisposable

        ''' <summary>
        ''' A PST file of the settings and the name it shows.
        ''' </summary>
        Public Structure PstStore
            Public Path As String
            Public Name As String
        End Structure

        Private ReadOnly _settings As IFTSettings
        Private ReadOnly _syncErrors As FTSyncErrors
        Private ReadOnly _loaded As New List(Of FTSyncBEStore)

        Public Sub New(ByVal settings As IFTSettings, ByVal syncErrors As FTSyncErrors, Optional ByVal savePassword As Boolean = False, Optional ByVal skipPassworded As Boolean = False, Optional ByVal allFiltersOff As Boolean = False, Optional ByVal accountName As String = "")
            _settings = settings
            _syncErrors = syncErrors
        End Sub

        Public Sub New(ByVal savePassword As Boolean, ByVal loginUI As Boolean, ByVal allFiltersOff As Boolean, ByVal accountName As String)
            Me.New(Nothing, New FTSyncErrors, savePassword, loginUI, allFiltersOff, accountName)
        End Sub

        ''' <summary>
        ''' Pairs each PST file of the default profile that pstPaths names ("*" for all) and that
        ''' matches one of fileNameFilters (when there are any) with the backup file of its name in
        ''' destPath, keyed by the source store's GUID. Files that fail are counted in Failed and left
        ''' out; every file found is counted in FoundFiles.
        ''' </summary>
        Public Function LoadProfileStorages(ByVal destPath As String, ByVal createPst As Boolean, ByVal pstPaths As List(Of String), ByVal fileNameFilters As List(Of String),
                                            ByVal openBackupStores As Boolean, ByVal skipNonLocalPSTs As Boolean, ByVal useShadowCopy As Boolean,
                                            ByVal forceFullBackup As Boolean, ByVal skipUnchanged As Boolean) As Dictionary(Of Guid, FTSyncBEStore)
            Dim stores As New Dictionary(Of Guid, FTSyncBEStore)
            Dim profile As FTProfile = TryCast(_settings, FTProfile)
            For Each leftPath As String In FTOutlookProvider.GetProfilePstPaths()
                Dim fileName As String = Path.GetFileName(leftPath)
                If Not pstPaths.Contains("*") AndAlso Not pstPaths.Contains(leftPath, StringComparer.OrdinalIgnoreCase) Then Continue For
                If fileNameFilters IsNot Nothing AndAlso fileNameFilters.Count > 0 AndAlso Not fileNameFilters.Any(Function(f) fileName.ToLowerInvariant() Like f.ToLowerInvariant()) Then Continue For
                If skipNonLocalPSTs AndAlso (JaldaRel.FileSystem.Network.IsUNCPath(leftPath) OrElse New DriveInfo(Path.GetPathRoot(leftPath)).DriveType = DriveType.Network) Then
                    FTLog.Debug("Skipping the PST file on a network drive: " & leftPath)
                    Continue For
                End If
                _syncErrors.FoundFiles += 1

                Dim pair As New FTSyncBEStore With {.LeftStorePath = leftPath, .RightStorePath = Path.Combine(destPath, fileName)}
                _loaded.Add(pair)
                Try
                    Dim backupFound As Boolean = File.Exists(pair.RightStorePath)
                    If Not backupFound AndAlso Not createPst Then Throw New FileNotFoundException("The backup file does not exist.", pair.RightStorePath)
                    FileTimeUtils.SaveFileTimes(leftPath)
                    pair.NothingChanged = backupFound AndAlso Not forceFullBackup AndAlso profile IsNot Nothing AndAlso
                        FTDbProvider.GetStoreHash(leftPath, profile.Name) = FileTimeUtils.GetFileTimeHash(leftPath)

                    Dim sourcePath As String = leftPath
                    If useShadowCopy Then
                        pair.ShadowCopyPath = Path.Combine(destPath, "ShadowCopy", fileName)
                        Call New ShadowClient().MakeShadowCopy(leftPath, pair.ShadowCopyPath)
                        sourcePath = pair.ShadowCopyPath
                        SyncLock FTOutlookProvider.ShadowCopies
                            FTOutlookProvider.ShadowCopies(sourcePath) = leftPath
                        End SyncLock
                    End If

                    pair.Session = New RDOSessionClass
                    pair.LeftStore = pair.Session.LogonPstStore(sourcePath)
                    If openBackupStores Then pair.RightStore = pair.Session.Stores.AddPSTStore(pair.RightStorePath, System.Reflection.Missing.Value, pair.LeftStore.Name)
                    pair.SRCGuid = GetStoreGuid(leftPath)
                    pair.DESTGuid = GetStoreGuid(pair.RightStorePath)
                    If skipUnchanged AndAlso pair.NothingChanged Then Continue For
                    stores.Add(pair.SRCGuid, pair)
                    _syncErrors.BackupFiles.Add(pair.RightStorePath)
                Catch ex As Exception
                    _syncErrors.Failed += 1
                    _syncErrors.FailedStores.Add(New FTFailedStore(pair.SRCGuid, leftPath, ex.Message, 1))
                    FTLog.Error(String.Format(Texts.Errors.StoreFailed, leftPath, ex.Message), ex)
                End Try
            Next
            Return stores
        End Function

        ''' <summary>
        ''' The GUID the database keeps for a PST file, given to it on first sight.
        ''' </summary>
        Private Shared Function GetStoreGuid(ByVal path As String) As Guid
            Dim storeGuid As Guid = FTDbProvider.GetStoreGUID(path)
            If storeGuid = Guid.Empty Then
                storeGuid = Guid.NewGuid()
                FTDbProvider.SetStorePath(storeGuid, path)
            End If
            Return storeGuid
        End Function

        ''' <summary>
        ''' Logs the session on to the PST file and returns its store; Nothing when the file does not
        ''' exist and create is not set.
        ''' </summary>
        Public Function GetStore(ByVal session As RDOSession, ByVal pstPath As String, ByVal create As Boolean) As RDOStore
            If Not create AndAlso Not File.Exists(pstPath) Then Return Nothing
            Return session.LogonPstStore(pstPath)
        End Function

        ''' <summary>
        ''' False when the PST file is gone or the store can no longer be read.
        ''' </summary>
        Public Shared Function CheckStoreAvailable(ByVal store As RDOStore, ByVal path As String) As Boolean
            Try
                Return File.Exists(path) AndAlso Not String.IsNullOrEmpty(store.IPMRootFolder.EntryID)
            Catch
                Return False
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each pair As FTSyncBEStore In _loaded
                pair.Release()
            Next
            _loaded.Clear()
        End Sub

    End Class

End Namespace
