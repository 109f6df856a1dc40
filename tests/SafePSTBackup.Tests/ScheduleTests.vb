Imports System.Reflection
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
End Class
