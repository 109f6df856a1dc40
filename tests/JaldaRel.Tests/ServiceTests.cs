using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.ServiceModel;
using System.Threading;
using System.Windows.Forms;
using JaldaRel.ShadowCopyClient;
using MonitoringServer;
using SafePSTMonitor.Common.Data;
using SafePSTMonitor.Common.Enums;
using SafePSTMonitor.Common.Interfaces;
using SafePSTMonitor.Common.SpbClient.Data;
using ShadowCopyService;
using ValraTia.ShadowCopySvcLib;
using ValraTia.ShadowCopySvcLib.Contract;
using Xunit;

namespace JaldaRel.Tests
{
    /// <summary>
    /// The monitoring client connected to the stand-in server, both in this process on a loopback
    /// port, with a form pumping messages on its own thread as the client's ParentForm.
    /// </summary>
    public class MonitoringConnection : IDisposable
    {
        public readonly MonitoringService Server = new MonitoringService(TextWriter.Null);
        public readonly ServiceHost Host;
        public readonly ServiceClient.ServiceClient.ServiceClient Client;
        public Form Form;
        public readonly List<string> Log = new List<string>();
        public readonly ManualResetEvent Connected = new ManualResetEvent(false);
        public readonly ManualResetEvent BackupStarted = new ManualResetEvent(false);
        public Guid ChangedClientId;
        public string BackupProfile;
        public BackupRequestStatus BackupStatus;
        public bool BackupOnFormThread;

        private class Logger : ILogger
        {
            private readonly List<string> log;
            public Logger(List<string> log) { this.log = log; }
            public string ApplicationName { get { return "Tests"; } }
            public bool DebugModeEnabled { get { return true; } }
            public void Log(Exception exception, LogErrorTypes type) { Log(exception.Message, type); }
            public void Log(string message, LogErrorTypes type) { lock (log) log.Add(type + ": " + message); }
            public void LogEvent(Exception exception, LogErrorTypes type) { Log(exception, type); }
            public void LogEvent(string message, LogErrorTypes type) { Log(message, type); }
            public void Debug(string message) { Log(message, LogErrorTypes.None); }
        }

        public MonitoringConnection()
        {
            TcpListener free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            int port = ((IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            Host = Server.Open(port);

            ManualResetEvent formReady = new ManualResetEvent(false);
            Thread ui = new Thread(() => { Form = new Form(); IntPtr handle = Form.Handle; formReady.Set(); Application.Run(); }) { IsBackground = true };
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            formReady.WaitOne(10000);

            Client = new ServiceClient.ServiceClient.ServiceClient("127.0.0.1", port, new Logger(Log), false) { ParentForm = Form };
            Client.ClientIdChanged += id => ChangedClientId = id;
            Client.Connected += () => Connected.Set();
            Client.StartBackupCallback = (profile, status) =>
            {
                BackupProfile = profile;
                BackupStatus = status;
                BackupOnFormThread = !Form.InvokeRequired;
                BackupStarted.Set();
            };
            Client.GetLogReportCallback = names => names.ToDictionary(x => x, x => new List<LogReport>());
            Client.GetClientStatusCallback = names => names.ToDictionary(x => x, x => ClientStatus.Unknown);
            Client.GetMonitorDataCallback = names => names.ToDictionary(x => x, x => new MonitorData { ProfileName = x });
            Client.GetLogFileCallback = () => string.Empty;
            Client.ActivateClientCallback = code => false;
            Client.DeactivateClientCallback = () => false;
            Client.GetSpbSettingsCallback = names => names.ToDictionary(x => x, x => new KeyValuePair<Profile, bool>(new Profile { Name = x }, false));
            Client.SetSpbSettingsCallback = (names, profile) => new SetSpbResult { SavedSuccessfully = true };
            // Opened on the form's thread, as the program does: the connection completes there.
            Form.Invoke(new Action(() => Client.Open(Guid.Empty, "TESTS\\user")));
            Connected.WaitOne(15000);
        }

        /// <summary>
        /// The client is left open: under Mono closing its channel waits out the one-minute close
        /// timeout. Aborting the host ends the session.
        /// </summary>
        public void Dispose()
        {
            Host.Abort();
            Form.BeginInvoke(new Action(Application.ExitThread));
        }
    }

    public class MonitoringServiceTests : IClassFixture<MonitoringConnection>
    {
        private readonly MonitoringConnection connection;

        public MonitoringServiceTests(MonitoringConnection connection)
        {
            this.connection = connection;
        }

        [Fact]
        public void ClientConnectsAndIsSubscribedWithTheIdTheServerGave()
        {
            Assert.True(connection.Connected.WaitOne(0), string.Join("; ", connection.Log));
            Assert.True(connection.Client.IsConnected);
            Assert.NotEqual(Guid.Empty, connection.Client.ClientId);
            Assert.Equal(connection.Server.ClientId, connection.Client.ClientId);
            Assert.Equal(connection.Client.ClientId, connection.ChangedClientId);
        }

        [Fact]
        public void SubmittedStatusAndInstanceArriveAtTheServer()
        {
            Guid id = connection.Client.ClientId;
            connection.Client.SubmitClientStatus(id, new Dictionary<string, ClientStatus> { { "Mail", ClientStatus.BackupCompleted } });
            connection.Client.SubmitClientInstance(id, new Dictionary<string, MonitorData> { { "Mail", new MonitorData { ProfileName = "Mail", InstanceName = "TESTS\\user", BackupStorageUsed = 42 } } });

            Assert.Equal(ClientStatus.BackupCompleted, connection.Server.Statuses[id]["Mail"]);
            Assert.Equal("TESTS\\user", connection.Server.Instances[id]["Mail"].InstanceName);
            Assert.Equal(42, connection.Server.Instances[id]["Mail"].BackupStorageUsed);
        }

        [Fact]
        public void ServerStartBackupReachesTheClientCallbackOnTheFormThread()
        {
            connection.Server.Execute("start Mail");

            Assert.True(connection.BackupStarted.WaitOne(10000));
            Assert.Equal("Mail", connection.BackupProfile);
            Assert.Equal(BackupRequestStatus.AdminBackup, connection.BackupStatus);
            Assert.True(connection.BackupOnFormThread);
        }
    }

    public class ShadowCopyTests
    {
        /// <summary>
        /// The stand-in service in this process, as the channel ShadowClient would have opened.
        /// </summary>
        private class InProcessChannel : IShadowCopySvc, ICommunicationObject
        {
            private readonly ShadowCopySvc service;
            public InProcessChannel(ShadowCopySvc service) { this.service = service; }
            public CommunicationState State { get; private set; } = CommunicationState.Opened;
            public void MakeShadowCopy(string pstFilePath, Guid ID) { service.MakeShadowCopy(pstFilePath, ID); }
            public void ReleaseShadowCopy(Guid ID) { service.ReleaseShadowCopy(ID); }
            public ShadowResult GetResult(Guid ID) { return service.GetResult(ID); }
            public void Close() { State = CommunicationState.Closed; }
            public void Abort() { State = CommunicationState.Closed; }
            public void Close(TimeSpan timeout) { Close(); }
            public void Open() { }
            public void Open(TimeSpan timeout) { }
            public IAsyncResult BeginClose(AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginClose(TimeSpan timeout, AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginOpen(AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public IAsyncResult BeginOpen(TimeSpan timeout, AsyncCallback callback, object state) { throw new NotSupportedException(); }
            public void EndClose(IAsyncResult result) { }
            public void EndOpen(IAsyncResult result) { }
#pragma warning disable 67
            public event EventHandler Closed, Closing, Faulted, Opened, Opening;
#pragma warning restore 67
        }

        /// <summary>
        /// Mono has no named-pipe client channel, so the client is handed the stand-in service in
        /// process as its open channel; the rest of its flow runs as it is.
        /// </summary>
        [Fact]
        public void ClientCopiesTheSnapshotToTheDestinationAndReleasesIt()
        {
            string folder = Path.Combine(Path.GetTempPath(), "ShadowCopyTests", Guid.NewGuid().ToString());
            string source = Path.Combine(folder, "Outlook.pst");
            string destination = Path.Combine(folder, "Backup", "ShadowCopy", "Outlook.pst");
            string snapshots = Path.Combine(folder, "Snapshots");
            Directory.CreateDirectory(folder);
            File.WriteAllText(source, "store contents");
            try
            {
                ShadowClient client = new ShadowClient();
                InProcessChannel channel = new InProcessChannel(new ShadowCopySvc(snapshots));
                typeof(ShadowClient).GetField("_serviceClient", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(client, channel);

                ShadowResult result = client.MakeShadowCopy(source, destination);

                Assert.True(result.IsComplete);
                Assert.Null(result.Error);
                Assert.StartsWith(snapshots, result.CopiedFilePath);
                Assert.Equal("store contents", File.ReadAllText(destination));
                Assert.False(File.Exists(result.CopiedFilePath));
                Assert.Equal(CommunicationState.Closed, channel.State);
            }
            finally
            {
                Directory.Delete(folder, true);
            }
        }
    }
}
