Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports JaldaRel.Database
Imports JaldaRel.Helpers
Imports JaldaRel.Log
Imports JaldaRel.Settings
Imports SafePSTBackup.Synchronization
Imports SafePSTMonitor.Common.Data

''' <summary>
''' FormMain, not activated, connected as the program connects it to the stand-in monitoring server,
''' which runs as its own process on a loopback port; the lines it prints are what it received.
''' </summary>
Public Class MonitoringTests
    Implements IDisposable

    Private ReadOnly server As New Process()
    Private ReadOnly printed As New List(Of String)
    Private form As Forms.FormMain

    ''' <summary>
    ''' Pumps the form's messages until the condition holds, for at most 30 seconds.
    ''' </summary>
    Private Shared Function WaitUntil(ByVal condition As Func(Of Boolean)) As Boolean
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do Until condition() OrElse waited.Elapsed.TotalSeconds > 30
            System.Windows.Forms.Application.DoEvents()
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    Private Function HasPrinted(ByVal line As String) As Boolean
        SyncLock printed
            Return printed.Contains(line)
        End SyncLock
    End Function

    ''' <summary>
    ''' Starts the server on a free port, points the settings of a new FormMain with a profile "Mail"
    ''' at it and connects as the program's start does: licence first, then the service.
    ''' </summary>
    Private Function Connect() As Forms.FormMain
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        server.StartInfo = New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MonitoringServer.exe") & """ " & port) With
            {.UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        AddHandler server.OutputDataReceived, Sub(sender, e)
                                                  SyncLock printed
                                                      printed.Add(e.Data)
                                                  End SyncLock
                                              End Sub
        server.Start()
        server.BeginOutputReadLine()
        Assert.True(WaitUntil(Function() HasPrinted("listening at net.tcp://127.0.0.1:" & port & "/SafePSTMonSvcLib/Client")))

        Dim folder As String = Path.Combine(Path.GetTempPath(), "monitoring-" & Guid.NewGuid().ToString())
        FTDbProvider.InitDB(Path.Combine(folder, "SafePSTBackup.db"))
        FTLog.Configure(Path.Combine(folder, "Logs"), "SafePSTBackup_Free", 10, 5)
        BackupTests.PostToThisThread()
        form = New Forms.FormMain()
        form.GeneralSettings.Reload(Path.Combine(folder, "Settings.config"))
        form.GeneralSettings.ServiceHost = "127.0.0.1"
        form.GeneralSettings.ServicePort = port
        Dim profile As New FTProfile(form.GeneralSettings.GetSettings, False, "Mail")
        profile.DestinationPath = Path.Combine(folder, "backup")
        Dim handle As IntPtr = form.Handle
        For Each name As String In {"InitProductLicensing", "ConnectToService"}
            GetType(Forms.FormMain).GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(form, Nothing)
        Next
        Assert.True(WaitUntil(Function() HasPrinted("client " & form.Client.ClientId.ToString() & " instance:")))
        Return form
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The client is left open: under Mono closing its channel waits out a one-minute timeout.
        ' Its keep-alive timer is stopped, so it does not reconnect while later tests run.
        If form IsNot Nothing AndAlso form.Client IsNot Nothing Then
            CType(form.Client.GetType().GetField("_timer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(form.Client), Timers.Timer).Stop()
        End If
        If Not server.HasExited Then server.Kill()
    End Sub

    <Fact>
    Public Sub TheProgramIsSubscribedKeepsItsIdAndSubmitsItsInstance()
        Connect()

        Dim id As String = form.Client.ClientId.ToString()
        Assert.True(HasPrinted("client " & id & " subscribed"))
        Dim stored As Object = ""
        Assert.True(RegistryHelper.ReadRegistryValue(1, "Software\braveBex\" & ProductShortname, "ClientID_" & Environment.MachineName, stored))
        Assert.Equal(id, stored)
        SyncLock printed
            Assert.Contains(printed, Function(line) line.StartsWith("  Mail: Mail on " & Environment.MachineName & "\") AndAlso line.Contains("status NotActivated"))
        End SyncLock
    End Sub

    <Fact>
    Public Sub ASubmittedStatusArrivesAtTheServer()
        Connect()

        form.SendClientStatus("Mail", ClientStatus.Removed)
        Assert.True(WaitUntil(Function() HasPrinted("  Mail: Removed")))
    End Sub

    <Fact>
    Public Sub AStartBackupFromTheServerIsQueuedButRefusedWhileNotActivated()
        Connect()

        server.StandardInput.WriteLine("start Mail")
        Assert.True(WaitUntil(Function() form.BackupItemQueue.Count > 0 AndAlso form.SyncStatus = FTMainSync.FTSyncStatus.SyncStartFailed))
        Dim item As SyncItem = Assert.Single(form.BackupItemQueue)
        Assert.Equal("Mail", item.ProfileName)
        Assert.Equal(BackupRequestStatus.AdminBackup, item.BackupRequestStatus)
        Assert.False(form.IsBusy)
    End Sub
End Class
