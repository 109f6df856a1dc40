Imports System.Threading
Imports JaldaRel.Database
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports Redemption
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.Data

' The database, the log and the Outlook profile are one per process, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Backups of PSTs made by the Outlook stand-in's own command, run through FTMainSync as the program
''' starts them past the licence check.
''' </summary>
Public Class BackupTests

    ''' <summary>
    ''' A worker started after this on this thread reports its end through this thread's message
    ''' loop, as on the program's one window thread. Mono's form context would hand it to the thread
    ''' that made the process's first control, which need not be the thread a later test runs on.
    ''' </summary>
    Friend Shared Sub PostToThisThread()
        System.Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        SynchronizationContext.SetSynchronizationContext(New ThreadContext())
    End Sub

    Private Class ThreadContext
        Inherits SynchronizationContext

        Private ReadOnly _control As New System.Windows.Forms.Control()

        Public Sub New()
            _control.CreateControl()
        End Sub

        Public Overrides Sub Post(ByVal d As SendOrPostCallback, ByVal state As Object)
            _control.BeginInvoke(d, state)
        End Sub
    End Class

    Friend Shared Sub PstTool(ParamArray args As String())
        Assert.Equal(0, AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PstTool.exe"), args))
    End Sub

    ''' <summary>
    ''' A PST made by the Outlook stand-in's command in a new folder.
    ''' </summary>
    Friend Shared Function NewPst(ByVal folder As String, Optional ByVal name As String = "Outlook") As String
        Directory.CreateDirectory(folder)
        Dim pst As String = Path.Combine(folder, name & ".pst")
        PstTool("create", pst, name)
        Return pst
    End Function

    ''' <summary>
    ''' A profile "Work" backing up the given PST into folder\backup, with the database and log in folder.
    ''' </summary>
    Friend Shared Function NewProfile(ByVal folder As String, ByVal pst As String) As FTProfile
        If Not JaldaRel.Helpers.RegistryHelper.OutlookFound Then PstTool("setup")
        FTDbProvider.InitDB(Path.Combine(folder, "SafePSTBackup.db"))
        FTLog.Configure(Path.Combine(folder, "Logs"), "SafePSTBackup_Free", 10, 5)
        Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", pst)
        Dim settings As New FTSettings("SafePSTBackupTests", False)
        settings.Reload(Path.Combine(folder, "Settings.config"))
        Dim profile As New FTProfile(settings.GetSettings, False, "Work")
        profile.DestinationPath = Path.Combine(folder, "backup")
        Return profile
    End Function

    Friend Shared Function RunBackup(ByVal profile As FTProfile, Optional ByVal history As Boolean = False, Optional ByVal break As Boolean = False) As FTMainSync.FTSyncStatus
        PostToThisThread()
        Dim done As New ManualResetEvent(False)
        Dim result As FTMainSync.FTSyncStatus
        Dim sync As New FTMainSync()
        AddHandler sync.SyncComplete, Sub(status, errors, scheduled, connectionType, results, settings)
                                          result = status
                                          done.Set()
                                      End Sub
        sync.Synchronize(profile, False, profile, history, BackupRequestStatus.Empty)
        If break Then sync.StopSynchronization()
        Dim waited As Stopwatch = Stopwatch.StartNew()
        ' The worker reports its end through the form's message loop on this thread.
        Do Until done.WaitOne(20) OrElse waited.Elapsed.TotalSeconds > 120
            System.Windows.Forms.Application.DoEvents()
        Loop
        Assert.True(done.WaitOne(0))
        sync.Dispose()
        Return result
    End Function

    ''' <summary>
    ''' Each folder's path with the subjects of its items, sorted.
    ''' </summary>
    Friend Shared Function Contents(ByVal file As String) As List(Of String)
        Dim session As New RDOSessionClass()
        Dim result As New List(Of String)
        Walk(session.LogonPstStore(file).IPMRootFolder, "", result)
        session.Logoff()
        result.Sort()
        Return result
    End Function

    Private Shared Sub Walk(ByVal folder As RDOFolder, ByVal path As String, ByVal result As List(Of String))
        For Each item As RDOMail In folder.Items
            result.Add(path & ": " & item.Subject)
        Next
        For Each child As RDOFolder In folder.Folders
            If JaldaRel.StoreProvider.FTOutlookProvider.IsFolderHidden(child) Then Continue For
            result.Add(path & "\" & child.Name)
            Walk(child, path & "\" & child.Name, result)
        Next
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ABackupCopiesTheStoresAndASecondRunFollowsTheChanges(ByVal deleteDeleted As Boolean)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Dim pst As String = NewPst(folder)
        Dim profile As FTProfile = NewProfile(folder, pst)
        ' The options' "Delete from the backup the items deleted in Outlook", as its OK saves it.
        Assert.Equal(1, FormMainTests.Drive(Sub() Call New Forms.FormOptions().ShowForm(profile.Default, profile, Nothing, True),
            FormMainTests.[Step]("FormOptions", Sub(f)
                                                    DirectCast(f, Forms.FormOptions).CheckBoxDeleteDeletedItems.Checked = deleteDeleted
                                                    DirectCast(f, Forms.FormOptions).CheckBoxDeleteDeletedFolders.Checked = deleteDeleted
                                                    DirectCast(f, Forms.FormOptions).ButtonOK.PerformClick()
                                                End Sub)))
        Dim backup As String = Path.Combine(profile.DestinationPath, "Outlook.pst")
        ' Two sibling folders at the top and two in the Inbox, deleted from the source after the first run.
        Dim oldFolders As Action(Of Boolean) = Sub(add)
                                                   Dim session As New RDOSessionClass()
                                                   Dim store As RDOStore = session.LogonPstStore(pst)
                                                   For Each parent As RDOFolder In {store.IPMRootFolder, store.GetDefaultFolder(rdoDefaultFolders.olFolderInbox)}
                                                       For Each name As String In {"Old 1", "Old 2"}
                                                           If add Then parent.Folders.Add(name) Else parent.Folders.Item(name).Delete()
                                                       Next
                                                   Next
                                                   session.Logoff()
                                               End Sub
        oldFolders(True)

        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))
        Assert.Equal(Contents(pst), Contents(backup))
        Dim start, finish As DateTime
        FTDbProvider.GetSyncInformation(False, "Work", False, start, finish)
        Assert.True(finish >= start AndAlso finish > DateTime.MinValue)

        Dim deleted = Contents(backup).Where(Function(x) x.EndsWith(": Order supplies") OrElse x.EndsWith(": Wi-Fi password is on the fridge") OrElse x.Contains("\Old ")).ToList()
        PstTool("change", pst)
        oldFolders(False)
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))
        ' Without deleting, the backup keeps the items deleted from the source.
        Assert.Equal(Contents(pst).Concat(If(deleteDeleted, New List(Of String), deleted)).OrderBy(Function(x) x), Contents(backup).OrderBy(Function(x) x))
    End Sub

    ''' <summary>
    ''' A profile of several PSTs, the changed one first, and one more PST before the second run.
    ''' </summary>
    <Fact>
    Public Sub EachStoreIsBackedUpUnderTheSyncIDOfItsOwnPair()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Dim psts As New List(Of String) From {NewPst(folder, "Mail"), NewPst(folder, "Archive")}
        Dim profile As FTProfile = NewProfile(folder, String.Join(";", psts))
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))

        PstTool("change", psts(0))
        psts.Add(NewPst(folder, "Extra"))
        Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", String.Join(";", psts))
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))
        For Each pst As String In psts
            Assert.Equal(Contents(pst), Contents(Path.Combine(profile.DestinationPath, Path.GetFileName(pst))))
            ' Its folders are filed under its own pair's sync ID alone.
            Dim session As New RDOSessionClass()
            Using connection = FTDbProvider.GetSqlConnection(), command = connection.CreateCommand()
                connection.Open()
                command.CommandText = "SELECT DISTINCT SyncID FROM tblFolders WHERE EntryID1 = @inbox"
                command.Parameters.AddWithValue("@inbox", session.LogonPstStore(pst).GetDefaultFolder(rdoDefaultFolders.olFolderInbox).EntryID)
                Assert.Equal({CLng(FTDbProvider.GetSyncID(FTDbProvider.GetStoreGUID(pst)))}, command.ExecuteReader().Cast(Of Data.IDataRecord)().Select(Function(x) x.GetInt64(0)))
            End Using
            session.Logoff()
        Next
    End Sub

    <Fact>
    Public Sub BreakStopsARunningBackup()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Dim pst As String = NewPst(folder)
        Assert.Equal(FTMainSync.FTSyncStatus.SyncStopped, RunBackup(NewProfile(folder, pst), break:=True))
    End Sub

    <Fact>
    Public Sub EachHistoryBackupIsANewFullSetAndTheOldestPastTheCountLimitIsDropped()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Dim pst As String = NewPst(folder)
        Dim profile As FTProfile = NewProfile(folder, pst)
        profile.LimitBackupCount = New SafePSTMonitor.Common.SpbClient.Data.EnabledValue With {.Enabled = True, .Value = 2}

        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile, history:=True))
        Dim first As String = Directory.GetDirectories(Path.Combine(profile.DestinationPath, "History")).Single()
        PstTool("change", pst)
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile, history:=True))
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile, history:=True))

        Dim sets As String() = Directory.GetDirectories(Path.Combine(profile.DestinationPath, "History"))
        Assert.Equal(2, sets.Length)
        Assert.DoesNotContain(first, sets)
        For Each backupSet In sets
            Assert.Equal(Contents(pst), Contents(Path.Combine(backupSet, "Outlook.pst")))
        Next
    End Sub

    ''' <summary>
    ''' The form's per-item routine runs a queued profile whose destination is missing or too small:
    ''' a missing one starts the path checker on the profile, too little space is the required-space error.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub AMissingDestinationStartsThePathCheckerAndTooLittleSpaceFailsTheStart(ByVal destinationExists As Boolean)
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Dim pst As String = NewPst(folder)
        NewProfile(folder, pst)
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        Try
            PostToThisThread()
            Dim form As New Forms.FormMain()
            Dim profile As New FTProfile(form.GeneralSettings.GetSettings, False, "Work")
            profile.DestinationPath = Path.Combine(folder, "backup")
            profile.CreateDestinationPath = False
            If destinationExists Then Directory.CreateDirectory(profile.DestinationPath)
            profile.DestinationFolderRequiredSpace = Integer.MaxValue
            form.EnqueueBackupProfiles(Forms.FormMain.EnqueueProfileType.ExactProfile, False, False, BackupRequestStatus.Empty, profile)

            GetType(Forms.FormMain).GetMethod("StartNextSynchronization", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(form, Nothing)
            Dim waited As Stopwatch = Stopwatch.StartNew()
            Do While form.IsBusy AndAlso waited.Elapsed.TotalSeconds < 60
                System.Windows.Forms.Application.DoEvents()
            Loop

            ' The run's end re-arms the schedule timer; this form's timer must not go on ticking in later tests.
            form.SyncTimer.Stop()
            If destinationExists Then
                Assert.Equal(FTMainSync.FTSyncStatus.SyncStartFailedDestinationFolderRequiredSpace, form.SyncStatus)
                Assert.False(form.PathChecker.Enabled)
            Else
                Assert.Equal(FTMainSync.FTSyncStatus.DestinationNotAvailable, form.SyncStatus)
                Assert.True(form.PathChecker.Enabled)
                Assert.Equal(profile, form.PathChecker.Tag)
                form.PathChecker.Stop()
            End If
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub
End Class
