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

    Friend Shared Sub PstTool(ParamArray args As String())
        Assert.Equal(0, AppDomain.CurrentDomain.ExecuteAssembly(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PstTool.exe"), args))
    End Sub

    ''' <summary>
    ''' A profile "Work" backing up the given PST into folder\backup, with the database and log in folder.
    ''' </summary>
    Friend Shared Function NewProfile(ByVal folder As String, ByVal pst As String) As FTProfile
        FTDbProvider.InitDB(Path.Combine(folder, "SafePSTBackup.db"))
        FTLog.Configure(Path.Combine(folder, "Logs"), "SafePSTBackup_Free", 10, 5)
        Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", pst)
        Dim settings As New FTSettings("SafePSTBackupTests", False)
        settings.Reload(Path.Combine(folder, "Settings.config"))
        Dim profile As New FTProfile(settings.GetSettings, False, "Work")
        profile.DestinationPath = Path.Combine(folder, "backup")
        Return profile
    End Function

    Friend Shared Function RunBackup(ByVal profile As FTProfile) As FTMainSync.FTSyncStatus
        Dim done As New ManualResetEvent(False)
        Dim result As FTMainSync.FTSyncStatus
        Dim sync As New FTMainSync()
        AddHandler sync.SyncComplete, Sub(status, errors, scheduled, connectionType, results, settings)
                                          result = status
                                          done.Set()
                                      End Sub
        sync.Synchronize(profile, False, profile, False, BackupRequestStatus.Empty)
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

    <Fact>
    Public Sub ABackupCopiesTheStoresAndASecondRunFollowsTheChanges()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "backup-" & Guid.NewGuid().ToString())
        Directory.CreateDirectory(folder)
        Dim pst As String = Path.Combine(folder, "Outlook.pst")
        PstTool("create", pst, "Personal Folders")
        Dim profile As FTProfile = NewProfile(folder, pst)
        Dim backup As String = Path.Combine(profile.DestinationPath, "Outlook.pst")

        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))
        Assert.Equal(Contents(pst), Contents(backup))
        Dim start, finish As DateTime
        FTDbProvider.GetSyncInformation(False, "Work", False, start, finish)
        Assert.True(finish >= start AndAlso finish > DateTime.MinValue)

        PstTool("change", pst)
        Assert.Equal(FTMainSync.FTSyncStatus.SyncComplete, RunBackup(profile))
        Assert.Equal(Contents(pst), Contents(backup))
    End Sub
End Class
