Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Windows.Forms
Imports JaldaRel.Helpers
Imports JaldaRel.Settings
Imports JaldaRel.StoreProvider
Imports JaldaRel.Utils.SystemMonitor
Imports Microsoft.Win32
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.Data

''' <summary>
''' The program's main form as the program starts it (the licence refused), its tray menu, command
''' line, Run value and action queue, and the windows it opens.
''' </summary>
Public Class FormMainTests
    Implements IDisposable

    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    Private Const RunName As String = "Safe PST Backup"

    Private ReadOnly _config As String = Path.Combine(Path.GetTempPath(), "formmain-" & Guid.NewGuid().ToString())
    Private ReadOnly _previousConfig As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
    Private ReadOnly _previousRun As Object = RunValue()

    ''' <summary>
    ''' Each test has its own app-data folder (settings, log, database) and main form (one that
    ''' other code made may have read other settings), and the Run value, which every start
    ''' writes, is put back as it was.
    ''' </summary>
    Shared Sub New()
        ' Mono saves a registry write three seconds later on a timer; the test domain is unloaded
        ' only after those have run.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub(sender, e) Threading.Thread.Sleep(3500)
    End Sub

    Public Sub New()
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _config)
        Global.SafePSTBackup.My.MyProject.Forms.FormMain = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Global.SafePSTBackup.My.MyProject.Forms.FormMain = Nothing
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _previousConfig)
        If Object.Equals(RunValue(), _previousRun) Then Return
        Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(RunKey)
            If _previousRun Is Nothing Then
                key.DeleteValue(RunName, False)
            Else
                key.SetValue(RunName, _previousRun)
            End If
        End Using
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' The program's main form (the default instance, as the program makes it) after its Load, with
    ''' the Outlook stand-in registered and the named profiles in the settings, each backing up into
    ''' a folder of its own. The news download (to the web) and the CPU monitor are stopped.
    ''' </summary>
    Private Function StartedForm(ParamArray profiles As String()) As Forms.FormMain
        BackupTests.PostToThisThread()
        If Not RegistryHelper.OutlookFound Then BackupTests.PstTool("setup")
        Dim settings As New FTSettings(ModuleMains.ProductShortname, False)
        For Each name As String In profiles
            Dim profile As New FTProfile(settings.GetSettings, False, name)
            profile.DestinationPath = Path.Combine(_config, name)
        Next
        settings.Save()
        Dim form As Forms.FormMain = Global.SafePSTBackup.My.MyProject.Forms.FormMain
        Invoke(form, "OnLoad", EventArgs.Empty)
        form.NewsTimer.Stop()
        FTSystemTimeMonitor.StopMonitoring()
        Return form
    End Function

    Private Shared Function Invoke(ByVal target As Object, ByVal name As String, ParamArray args As Object()) As Object
        Return target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(target, args)
    End Function

    Private Shared Function RunValue() As Object
        Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey)
            Return key?.GetValue(RunName)
        End Using
    End Function

    Private Shared Function Queued(ByVal form As Forms.FormMain) As String()
        Return form.BackupItemQueue.Select(Function(x) x.ProfileName).ToArray()
    End Function

    Private Shared Function Args(ParamArray values As String()) As ObjectModel.ReadOnlyCollection(Of String)
        Return New ObjectModel.ReadOnlyCollection(Of String)(values)
    End Function

    Friend Shared Function [Step](ByVal window As String, ByVal action As Action(Of Form)) As Tuple(Of String, Action(Of Form))
        Return Tuple.Create(window, action)
    End Function

    Private Shared Sub Press(ByVal window As Control, ByVal text As String)
        Dim buttons As New List(Of Button)
        Dim collect As Action(Of Control) = Nothing
        collect = Sub(parent)
                      buttons.AddRange(parent.Controls.OfType(Of Button)())
                      For Each child As Control In parent.Controls
                          collect(child)
                      Next
                  End Sub
        collect(window)
        buttons.First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>
    ''' Runs action, which opens modal windows, while timers answer them: each step waits until a
    ''' window of its type is the last one shown, then acts on it. A step may open the next window
    ''' and wait in it, so every step has a timer of its own. A window still open after 30 s is
    ''' closed. Returns how many steps ran; an error in a step is thrown when the action returns.
    ''' </summary>
    Friend Shared Function Drive(ByVal action As Action, ParamArray steps As Tuple(Of String, Action(Of Form))()) As Integer
        Dim done As Integer = 0
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim timers As New List(Of Timer)
        Dim started As Stopwatch = Stopwatch.StartNew()
        Dim arm As Action = Nothing
        arm = Sub()
                  If done >= steps.Length Then Return
                  Dim current As Tuple(Of String, Action(Of Form)) = steps(done)
                  Dim timer As New Timer With {.Interval = 50}
                  timers.Add(timer)
                  AddHandler timer.Tick, Sub()
                                             Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible)
                                             If top Is Nothing OrElse top.GetType().Name <> current.Item1 Then Return
                                             timer.Stop()
                                             done += 1
                                             arm()
                                             Try
                                                 current.Item2.Invoke(top)
                                             Catch ex As Exception
                                                 failure = ExceptionDispatchInfo.Capture(ex)
                                             End Try
                                         End Sub
                  timer.Start()
              End Sub
        Dim watchdog As New Timer With {.Interval = 1000}
        timers.Add(watchdog)
        AddHandler watchdog.Tick, Sub()
                                      If started.Elapsed.TotalSeconds < 30 Then Return
                                      Dim top As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not TypeOf f Is Forms.FormMain)
                                      If top IsNot Nothing Then top.Close()
                                  End Sub
        watchdog.Start()
        arm()
        Try
            action()
        Finally
            timers.ForEach(Sub(t) t.Dispose())
        End Try
        If failure IsNot Nothing Then failure.Throw()
        Return done
    End Function

#End Region

    <Fact>
    Public Sub ARefusedLicenceLeavesTheProgramNotActivatedAndABackupIsRefused()
        Dim form As Forms.FormMain = StartedForm("Work")
        Assert.True(form.NotActivated)
        Assert.True(form.ActivateMenuItem.Available)
        Assert.False(form.StartBackupMenuItem.Enabled)
        Assert.StartsWith(form.NotifyIconTray.Text, Texts.FormSettings.NotActivatedWarning)
        Assert.Equal(Texts.FormSettings.ActivateHyperlink, form.FormSettings.WarningLink.Text)

        FTErrorCounter.Default.Activation = 0
        form.EnqueueBackupProfiles(Forms.FormMain.EnqueueProfileType.AnyFirst, False, False, BackupRequestStatus.None)
        form.StartSynchronization()
        Assert.Equal(FTMainSync.FTSyncStatus.SyncStartFailed, form.SyncStatus)
        Assert.Equal(1, FTErrorCounter.Default.Activation)
        Assert.Null(GetType(Forms.FormMain).GetField("_syncStarterThread", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form))
        Assert.Equal({"Work"}, Queued(form))
        Assert.False(form.IsBusy)
    End Sub

    <Fact>
    Public Sub StartBackupQueuesTheOnlyProfileTheChosenOneOrAll()
        Dim form As Forms.FormMain = StartedForm("Work")
        Dim menu As ToolStripMenuItem = form.StartBackupMenuItem
        Dim click As Action(Of ToolStripItem) = Sub(item) Invoke(form, "StartBackupMenuItemClick", item, EventArgs.Empty)

        ' One profile: the item itself starts it.
        Assert.False(menu.HasDropDownItems)
        Assert.True(menu.HasEventHandler(ControlExtensions.EventName.Click))
        click(menu)
        Assert.Equal({"Work"}, Queued(form))

        ' Several: an item per profile, greyed when disabled, then "Start all"; the item itself
        ' only opens them.
        form.BackupItemQueue.Clear()
        Dim home As New FTProfile(form.GeneralSettings.GetSettings, False, "Home")
        home.DestinationPath = Path.Combine(_config, "Home")
        Dim old As New FTProfile(form.GeneralSettings.GetSettings, False, "Old")
        old.DestinationPath = Path.Combine(_config, "Old")
        old.Disabled = True
        form.RefreshStartBackupProfiles()
        Dim items As List(Of ToolStripMenuItem) = menu.DropDownItems.OfType(Of ToolStripMenuItem)().ToList()
        Assert.Equal({"Work", "Home", "Old", "Start all"}, items.Select(Function(x) x.Text))
        Assert.Equal({True, True, False, True}, items.Select(Function(x) x.Enabled))
        Assert.False(menu.HasEventHandler(ControlExtensions.EventName.Click))

        click(items(1))
        Assert.Equal({"Home"}, Queued(form))
        click(items(3))
        Assert.Equal({"Home", "Work"}, Queued(form))
    End Sub

    <Fact>
    Public Sub AutostartCountsInTheFirstInstanceAndASecondStartOpensTheSettings()
        Dim form As Forms.FormMain = StartedForm("Work")
        Dim autoStart As FieldInfo = GetType(Forms.FormMain).GetField("_autoStart", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim closeSettings As Tuple(Of String, Action(Of Form)) = [Step]("FormSettings", Sub(f) f.Close())
        form.GeneralSettings.DelayWhenStartedWithWindows = 0

        ' A second start hands its arguments over: /autostart there changes nothing, no arguments
        ' open the settings window.
        Assert.Equal(0, Drive(Sub() form.HandleCommandLineParams(Args("/autostart"), False), closeSettings))
        Assert.False(CBool(autoStart.GetValue(form)))
        Assert.Equal(1, Drive(Sub() form.HandleCommandLineParams(Args(), False), closeSettings))

        ' In the first instance it waits the configured delay, then marks the start as automatic,
        ' which keeps a second start from opening the settings.
        Dim waited As Stopwatch = Stopwatch.StartNew()
        form.HandleCommandLineParams(Args(" /AutoStart "), True)
        Assert.True(waited.Elapsed.TotalSeconds < 30)
        Assert.True(CBool(autoStart.GetValue(form)))
        Assert.Equal(0, Drive(Sub() form.HandleCommandLineParams(Args(), False), closeSettings))
    End Sub

    <Fact>
    Public Sub StartWithWindowsWritesAndRemovesTheRunValue()
        Dim form As Forms.FormMain = StartedForm("Work")
        Assert.Equal("""" & GetType(Forms.FormMain).Assembly.Location & """ /autostart", RunValue())
        Invoke(form, "ChangeStartWithWindowsStatus", False)
        Assert.Null(RunValue())
    End Sub

    <Fact>
    Public Sub ScheduledActionsRunInTheOrderQueuedAndWaitForTheRunningStart()
        Dim form As Forms.FormMain = StartedForm("Work")
        ' The settings change behind the program: Work disabled, Home added.
        Dim changed As New FTSettings(ModuleMains.ProductShortname, False)
        changed.Profiles(0).Disabled = True
        Dim home As New FTProfile(changed.GetSettings, False, "Home")
        home.DestinationPath = Path.Combine(_config, "Home")
        changed.Save()
        Try
            Assert.True(ScheduledActions.AddAction(FTScheduledAction.ActionReloadConfig))
            Assert.False(ScheduledActions.AddAction(FTScheduledAction.ActionReloadConfig))
            Assert.True(ScheduledActions.AddAction(FTScheduledAction.ActionStart))
            ScheduledActions.DoCurrentAction()
            ' The reload ran first, so the start queued the profile only the new settings hold; the
            ' start stays pending until the backup ends.
            Assert.Equal({"Home"}, Queued(form))
            Assert.True(ScheduledActions.CommandPending)
            Assert.Equal(FTScheduledAction.ActionStart, ScheduledActions.ActionPending)

            ' A reload asked for while it runs leaves it running.
            ScheduledActions.DoIfEquals(FTScheduledAction.ActionReloadConfig)
            Assert.Equal(FTScheduledAction.ActionStart, ScheduledActions.ActionPending)

            ' A reload waits for it, and runs when the backup ends.
            ScheduledActions.AddAction(FTScheduledAction.ActionReloadConfig)
            ScheduledActions.DoCurrentAction()
            Assert.Equal(1, ScheduledActions.ActionsPendingCount)
            ScheduledActions.ActionCompleted()
            Assert.Equal(0, ScheduledActions.ActionsPendingCount)
            Assert.False(ScheduledActions.CommandPending)

            ' Shutting down at the end replaces exiting at the end, and "nothing" cancels both.
            ScheduledActions.AddAction(FTScheduledAction.ActionUnloadOnFinish)
            ScheduledActions.AddAction(FTScheduledAction.ActionShutdownOnFinish)
            Assert.Equal(FTScheduledAction.ActionShutdownOnFinish, ScheduledActions.GetCurrentAction())
            Assert.Equal(1, ScheduledActions.ActionsPendingCount)
            ScheduledActions.AddAction(FTScheduledAction.ActionNothing)
            Assert.Equal(0, ScheduledActions.ActionsPendingCount)

            ' An action queued again after another one runs in its own turn both times.
            Dim actions As FTScheduledAction?() = {FTScheduledAction.ActionReloadConfig, FTScheduledAction.ActionStop, FTScheduledAction.ActionReloadConfig}
            For Each action As FTScheduledAction? In actions
                ScheduledActions.AddAction(action.Value)
            Next
            Assert.Equal(actions, actions.Select(Function(x) ScheduledActions.DeqeueItem()).ToArray())
        Finally
            Do While ScheduledActions.DeqeueItem() IsNot Nothing
            Loop
            ScheduledActions.CancelItem(FTScheduledAction.ActionNothing)
        End Try
    End Sub

    <Fact>
    Public Sub ProfileManagementAddsRemovesAndReordersProfilesAndSavesThem()
        ' The unnamed profile first is a template: the list leaves it out, and the next profile
        ' added takes its place.
        Dim form As Forms.FormMain = StartedForm("", "Work", "Home", "Travel")
        Dim archive As String = Path.Combine(_config, "Archive")
        Directory.CreateDirectory(archive)
        Dim manager As Forms.FormProfileManagement = Nothing
        Dim selectProfile As Action(Of Integer) = Sub(index) manager.lvProfiles.Items(index).Selected = True

        ' Options... of the settings window opens it (the button is disabled while not activated,
        ' so its handler is called).
        Assert.Equal(6, Drive(Sub() Invoke(form.FormSettings, "OptionsClick", form.FormSettings.ButtonOptions, EventArgs.Empty),
            [Step]("FormProfileManagement", Sub(f)
                                                manager = DirectCast(f, Forms.FormProfileManagement)
                                                selectProfile(2)
                                                manager.tsBtnMoveUp.PerformClick()
                                                selectProfile(0)
                                                manager.tsBtnMoveDown.PerformClick()
                                                manager.tsBtnAdd.PerformClick()
                                            End Sub),
            [Step]("DialogForm", Sub(f)
                                     manager.DestinationDialog.SelectedPath = archive
                                     Press(f, "OK")
                                 End Sub),
            [Step]("FormOptions", Sub(f) DirectCast(f, Forms.FormOptions).ButtonOK.PerformClick()),
            [Step]("FormProfileManagement", Sub(f)
                                                selectProfile(2)
                                                manager.tsBtnRemove.PerformClick()
                                            End Sub),
            [Step]("MessageBoxForm", Sub(f) Press(f, "Yes")),
            [Step]("FormProfileManagement", Sub(f) manager.btnClose.PerformClick())))

        ' Work, Home, Travel -> Work, Travel, Home -> Travel, Work, Home -> + Archive -> - Home; the
        ' tray menu follows.
        Dim saved As List(Of FTProfile) = New FTSettings(ModuleMains.ProductShortname, False).Profiles
        Assert.Equal({Path.Combine(_config, "Travel"), Path.Combine(_config, "Work"), archive}, saved.Select(Function(x) x.DestinationPath))
        Assert.Equal(saved.Select(Function(x) x.Name).Concat({"Start all"}), form.StartBackupMenuItem.DropDownItems.OfType(Of ToolStripMenuItem)().Select(Function(x) x.Text))
    End Sub

    <Fact>
    Public Sub TheFolderListMarksTheFoldersTheProfileSkips()
        Dim pst As String = BackupTests.NewPst(_config)
        Environment.SetEnvironmentVariable("REDEMPTION_STUB_PSTS", pst)
        Dim form As Forms.FormMain = StartedForm("Work")
        ' Where the backup reads them: Filters(profile)(store).
        Dim filters As New FolderFilterManager(GetSettingsFolder())
        Dim storeFilter As New StoreFilters With {.StorageID = pst}
        storeFilter.Add("\Inbox\Projects", False)
        Dim profileFilter As New StoreFilters With {.StorageID = "Work"}
        profileFilter.StoreFilters.Add(storeFilter)
        filters.Filters.StoreFilters.Add(profileFilter)
        filters.Save()

        ' The profile's options (as the profile management opens them), Skip Folders... of its PST.
        Dim checks As New Dictionary(Of String, Boolean)
        Dim collect As Action(Of TreeNodeCollection) = Nothing
        collect = Sub(nodes)
                      For Each node As TreeNode In nodes
                          checks(node.Text) = node.Checked
                          collect(node.Nodes)
                      Next
                  End Sub
        Assert.Equal(3, Drive(Sub() Call New Forms.FormOptions().ShowForm(form.GeneralSettings, form.GeneralSettings.Profiles(0), form.FormSettings, False),
            [Step]("FormOptions", Sub(f)
                                      Dim options As Forms.FormOptions = DirectCast(f, Forms.FormOptions)
                                      options.TabControlOptions.SelectedTab = options.TabPageOutlook
                                      options.ButtonFolders.PerformClick()
                                  End Sub),
            [Step]("FormOutlookFolderList", Sub(f)
                                                Dim list As Forms.FormOutlookFolderList = DirectCast(f, Forms.FormOutlookFolderList)
                                                Dim waited As Stopwatch = Stopwatch.StartNew()
                                                Do Until list.ButtonOK.Enabled OrElse waited.Elapsed.TotalSeconds > 20
                                                    Application.DoEvents()
                                                Loop
                                                collect(list.TreeViewOutlookFolders.Nodes)
                                                list.ButtonCancel.PerformClick()
                                            End Sub),
            [Step]("FormOptions", Sub(f) DirectCast(f, Forms.FormOptions).ButtonCancel.PerformClick())))
        Assert.True(checks("Inbox"))
        Assert.False(checks("Projects"))
    End Sub
End Class
