Imports System.Reflection
Imports JaldaRel.Settings
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.Data
Imports SafePSTMonitor.Common.SpbClient.Data
Imports SafePSTMonitor.Common.SpbClient.Data.Enums

Public Class ScheduleTests

    Private Shared Function Invoke(ByVal form As Forms.FormMain, ByVal name As String, ByVal args As Object()) As Object
        Dim method As MethodInfo = GetType(Forms.FormMain).GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length AndAlso (args.Length = 0 OrElse m.GetParameters()(0).ParameterType Is GetType(String)))
        Return method.Invoke(form, args)
    End Function

    <Fact>
    Public Sub ALegacyIntervalIsConvertedIntoADailyScheduleThatTheSchedulerRuns()
        Dim config As String = Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString())
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        Try
            Dim form As New Forms.FormMain()
            form.GeneralSettings.SyncInterval = 48
            form.GeneralSettings.SyncStartTime = New DateTime(2026, 1, 1, 9, 0, 0)
            Invoke(form, "ConvertScheduling", New Object() {})

            Dim scheduling As Scheduling = form.BackupSettings.Scheduling
            Assert.Equal(ScheduleType.Daily, scheduling.Type)
            Assert.Equal(2, scheduling.Every)
            Assert.Equal(0, form.GeneralSettings.SyncInterval)

            ' An interval given in minutes alone converts too: 1440 minutes is every day.
            form.GeneralSettings.SyncIntervalMinutes = 1440
            Invoke(form, "ConvertScheduling", New Object() {})
            Assert.Equal(ScheduleType.Daily, form.BackupSettings.Scheduling.Type)
            Assert.Equal(1, form.BackupSettings.Scheduling.Every)

            ' Last run two days ago at 9:00: at 9:00 today the scheduler starts the backup.
            Dim now As New DateTime(2026, 3, 10, 9, 0, 30)
            Dim nextScheduled, nextBackup As DateTime
            Dim interval As Integer
            Dim due = CBool(Invoke(form, "GetNextBackupTime", New Object() {"Work", scheduling, now.AddDays(-2).AddSeconds(-30), nextScheduled, now, nextBackup, interval, False}))
            Assert.True(due)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub

    Private Shared Function Slot(ByVal type As ScheduleType, ByVal every As Integer) As Scheduling
        Dim scheduling As New Scheduling With {.Type = type, .Every = every, .MonthDay = DateTime.Today.Day, .Days = DateTime.Today.DayOfWeek.ToString().ToUpperInvariant()}
        scheduling.SetMonthlyTime(DateTime.Today)
        Return scheduling
    End Function

    ''' <summary>
    ''' Whether the profile is due, after its last scheduled run; nextBackup gets the next backup time.
    ''' </summary>
    Private Shared Function Due(ByVal form As Forms.FormMain, ByVal scheduling As Scheduling, ByVal lastRun As DateTime, ByRef nextBackup As DateTime,
                                Optional ByVal scheduled As DateTime = Nothing, Optional ByVal now As DateTime = Nothing) As Boolean
        Dim args As Object() = {"Work", scheduling, lastRun, scheduled, If(now = DateTime.MinValue, DateTime.Now, now), nextBackup, 0, False}
        Dim result = CBool(Invoke(form, "GetNextBackupTime", args))
        nextBackup = CDate(args(5))
        Return result
    End Function

    Private Shared Function NewForm(ByVal config As String) As Forms.FormMain
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", config)
        JaldaRel.Database.FTDbProvider.InitDB(Path.Combine(config, "SafePSTBackup.db"))
        Return New Forms.FormMain()
    End Function

    <Fact>
    Public Sub EachScheduleTypeGivesItsNextBackupTimeAndAMissedBackupIsCaughtUp()
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            Dim form = NewForm(Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString()))
            Dim nextBackup As DateTime

            ' Every two hours: due two hours after the last run.
            Dim hourly = Slot(ScheduleType.Hourly, 120)
            Dim lastRun = DateTime.Now.AddMinutes(-1)
            Assert.False(Due(form, hourly, lastRun, nextBackup))
            Assert.Equal(lastRun.AddHours(2), nextBackup)
            Assert.True(Due(form, hourly, DateTime.Now.AddHours(-3), nextBackup))

            ' Daily, weekly and monthly at midnight, run today: next tomorrow, in a week, in a month.
            Dim daily = Slot(ScheduleType.Daily, 1)
            form.BackupSettings.Scheduling = daily
            Assert.False(Due(form, daily, DateTime.Today, nextBackup))
            Assert.Equal(DateTime.Today.AddDays(1), nextBackup)
            Assert.False(Due(form, Slot(ScheduleType.Weekly, 1), DateTime.Today, nextBackup))
            Assert.Equal(DateTime.Today.AddDays(7), nextBackup)
            Assert.False(Due(form, Slot(ScheduleType.Monthly, 1), DateTime.Today, nextBackup))
            Assert.Equal(DateTime.Today.AddMonths(1), nextBackup)

            ' Last run yesterday: today's midnight backup was missed and is caught up, unless turned off.
            Assert.True(Due(form, daily, DateTime.Today.AddDays(-1), nextBackup))
            daily.AttemptBackupWhenMissed = False
            Assert.False(Due(form, daily, DateTime.Today.AddDays(-1), nextBackup))

            ' A profile's own day interval counts, not the main schedule's: every two days, run
            ' yesterday, is next due tomorrow.
            Assert.False(Due(form, Slot(ScheduleType.Daily, 2), DateTime.Today.AddDays(-1), nextBackup))
            Assert.Equal(DateTime.Today.AddDays(1), nextBackup)

            ' Monthly on the 31st at 8:00, its stored time passed today: next on the last day of April.
            Dim monthly As New Scheduling With {.Type = ScheduleType.Monthly, .Every = 1, .MonthDay = 31}
            monthly.SetMonthlyTime(New DateTime(2026, 3, 10, 8, 0, 0))
            Due(form, monthly, DateTime.MinValue, nextBackup, New DateTime(2026, 3, 10, 8, 0, 0), New DateTime(2026, 3, 10, 9, 0, 30))
            Assert.Equal(New DateTime(2026, 4, 30, 8, 0, 0), nextBackup)
            ' First scheduled in the last hour of a day: at the next midnight.
            Due(form, monthly, DateTime.MinValue, nextBackup, DateTime.MinValue, New DateTime(2026, 3, 10, 23, 30, 0))
            Assert.Equal(New DateTime(2026, 3, 11), nextBackup)

            ' Every two weeks on Sunday at 8:00, run on a Wednesday at 10:00: due on the Sunday
            ' that starts the week two weeks on, at 8:00.
            Dim weekly As New Scheduling With {.Type = ScheduleType.Weekly, .Every = 2, .Days = "SUNDAY", .AttemptBackupWhenMissed = False}
            weekly.SetMonthlyTime(New DateTime(2026, 3, 4, 8, 0, 0))
            Assert.True(Due(form, weekly, New DateTime(2026, 3, 4, 10, 0, 0), nextBackup, DateTime.MinValue, New DateTime(2026, 3, 15, 8, 0, 30)))
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub

    ''' <summary>
    ''' One tick of the form's schedule timer. The tick re-arms the timer, which is stopped again so
    ''' that this form's timer does not go on ticking in later tests.
    ''' </summary>
    Private Shared Sub Tick(ByVal form As Forms.FormMain)
        GetType(Forms.FormMain).GetMethod("SyncTimerTick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, {Nothing, EventArgs.Empty})
        form.SyncTimer.Stop()
    End Sub

    ''' <summary>
    ''' A daily profile that never ran is due at once: the timer queues it and starts it, which the
    ''' refused licence stops, or only marks it skipped while backups are suspended. Either way the
    ''' next tick waits for the schedule instead of following a millisecond later.
    ''' </summary>
    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub TheTimerQueuesADueProfileAndStartsItUnlessSuspended(ByVal suspended As Boolean)
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            Dim form = NewForm(Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString()))
            Dim profile As New FTProfile(form.GeneralSettings.GetSettings, False, "Work")
            profile.BackupType = BackupType.Daily
            profile.Scheduling = Slot(ScheduleType.Daily, 1)
            profile.DestinationPath = Path.GetTempPath()
            form.NotActivated = True
            form.IsBackupSuspended = suspended

            Tick(form)

            Assert.Equal("Work", form.BackupItemQueue.Single().Profile.Name)
            Dim skipped = CBool(GetType(Forms.FormMain).GetField("BackupSkippedOnSuspend", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form))
            Assert.Equal(suspended, skipped)
            Assert.True(form.SyncTimer.Interval >= 5000)
            If suspended Then
                Assert.NotEqual(FTMainSync.FTSyncStatus.SyncStartFailed, form.SyncStatus)
            Else
                Assert.Equal(FTMainSync.FTSyncStatus.SyncStartFailed, form.SyncStatus)
            End If
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub

    ''' <summary>
    ''' With no daily profile the general daily schedule queues a backup of the general settings; a
    ''' general history backup due with no profile's does not keep the daily profile from its turn.
    ''' </summary>
    <Fact>
    Public Sub TheGeneralSchedulesAreRunBesideTheProfiles()
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            Dim form = NewForm(Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString()))
            form.GeneralSettings.BackupType = BackupType.Daily
            form.GeneralSettings.Scheduling = Slot(ScheduleType.Daily, 1)
            form.NotActivated = True

            Tick(form)
            Assert.Null(form.BackupItemQueue.Single().Profile)

            form = NewForm(Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString()))
            form.GeneralSettings.EnableHistoryBackup = True
            form.GeneralSettings.HistoryScheduling = Slot(ScheduleType.Daily, 1)
            form.NotActivated = True
            Dim profile As New FTProfile(form.GeneralSettings.GetSettings, False, "Work")
            profile.EnableHistoryBackup = False
            profile.BackupType = BackupType.Daily
            profile.Scheduling = Slot(ScheduleType.Daily, 1)
            profile.DestinationPath = Path.GetTempPath()
            Tick(form)
            Assert.Equal("Work", form.BackupItemQueue.Single().Profile.Name)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub

    ''' <summary>
    ''' With no daily profile nothing is scheduled: the tick leaves the timer at a valid interval.
    ''' </summary>
    <Fact>
    Public Sub WithNothingScheduledTheTimerWaitsAValidInterval()
        Dim previous As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Try
            Dim form = NewForm(Path.Combine(Path.GetTempPath(), "schedule-" & Guid.NewGuid().ToString()))
            Dim profile As New FTProfile(form.GeneralSettings.GetSettings, False, "Work")
            profile.BackupType = BackupType.Backup
            profile.DestinationPath = Path.GetTempPath()
            form.SyncTimer.Interval = 1

            Tick(form)

            Assert.Equal(3600000, form.SyncTimer.Interval)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", previous)
        End Try
    End Sub
End Class
