// Stands in for the SafePST monitoring server (SafePSTMonSvcLib): the IClientProvider service that
// clients connect to over net.tcp. It lets every client in, subscribes it, keeps and prints what
// the client submits, and calls the last subscribed client back on commands.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using SafePSTMonitor.Common.Data;
using SafePSTMonitor.Common.Data.Enums;
using SafePSTMonitor.Common.Enums;
using SafePSTMonitor.Common.Providers;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace MonitoringServer
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class MonitoringService : IClientProvider
    {
        private readonly TextWriter output;

        public MonitoringService(TextWriter output)
        {
            this.output = output;
        }

        /// <summary>The id a client without one is let in with.</summary>
        public Guid TrustedGuid = Guid.NewGuid();

        public Guid ClientId;

        public IClientCallback Client;

        public readonly Dictionary<Guid, Dictionary<string, MonitorData>> Instances = new Dictionary<Guid, Dictionary<string, MonitorData>>();

        public readonly Dictionary<Guid, Dictionary<string, ClientStatus>> Statuses = new Dictionary<Guid, Dictionary<string, ClientStatus>>();

        public readonly List<LogReport> LogReports = new List<LogReport>();

        /// <summary>The settings each profile last sent back, the base of a "set" command.</summary>
        public readonly Dictionary<string, Profile> Settings = new Dictionary<string, Profile>();

        /// <summary>
        /// Hosts the service at net.tcp://127.0.0.1:port/SafePSTMonSvcLib/Client, with the binding
        /// the client uses but for its timeouts: a callback waits 30 s for its answer.
        /// </summary>
        public ServiceHost Open(int port)
        {
            NetTcpBinding binding = new NetTcpBinding(SecurityMode.None, true);
            binding.ReceiveTimeout = TimeSpan.FromHours(20);
            binding.SendTimeout = TimeSpan.FromSeconds(30);
            ServiceHost host = new ServiceHost(this);
            host.AddServiceEndpoint(typeof(IClientProvider), binding, string.Format("net.tcp://127.0.0.1:{0}/SafePSTMonSvcLib/Client", port));
            host.Open();
            Print("listening at {0}", host.Description.Endpoints[0].Address);
            return host;
        }

        public Guid Subscribe(Guid clientId)
        {
            lock (this)
            {
                ClientId = clientId == Guid.Empty ? Guid.NewGuid() : clientId;
                Client = OperationContext.Current.GetCallbackChannel<IClientCallback>();
            }
            Print("client {0} subscribed", ClientId);
            return ClientId;
        }

        public AllowConnectionResult IsConnectionAllowed(Guid clientId, string instanceName)
        {
            Print("client {0} ({1}) asks to connect: allowed", clientId, instanceName);
            return new AllowConnectionResult(ServiceConnectionResult.AllowedNoActivation) { TrustedGuid = clientId == Guid.Empty ? TrustedGuid : clientId };
        }

        public void SubmitClientInstance(Guid clientId, Dictionary<string, MonitorData> data)
        {
            lock (this)
            {
                Instances[clientId] = data;
            }
            Print("client {0} instance:", clientId);
            foreach (KeyValuePair<string, MonitorData> item in data ?? new Dictionary<string, MonitorData>())
            {
                PrintMonitorData(item.Key, item.Value);
            }
        }

        public void SubmitLogReport(Guid clientId, Dictionary<string, List<LogReport>> report)
        {
            Print("client {0} log reports:", clientId);
            foreach (KeyValuePair<string, List<LogReport>> item in report ?? new Dictionary<string, List<LogReport>>())
            {
                lock (this)
                {
                    LogReports.AddRange(item.Value ?? new List<LogReport>());
                }
                PrintLogReports(item.Key, item.Value);
            }
        }

        public void SubmitClientStatus(Guid clientId, Dictionary<string, ClientStatus> status)
        {
            lock (this)
            {
                Statuses[clientId] = status;
            }
            Print("client {0} status:", clientId);
            foreach (KeyValuePair<string, ClientStatus> item in status ?? new Dictionary<string, ClientStatus>())
            {
                Print("  {0}: {1}", item.Key, item.Value);
            }
        }

        public void KeepConnection()
        {
        }

        public bool IsSupported(string name, MemberType type)
        {
            return true;
        }

        public Version GetServiceVersion()
        {
            return typeof(MonitoringService).Assembly.GetName().Version;
        }

        /// <summary>
        /// Runs one command line against the last subscribed client:
        ///   start PROFILE                     starts a backup of the profile (as an admin backup)
        ///   status|logreport|data PROFILE...  asks for the profiles' status, log reports, monitor data
        ///   logfile                           asks for the client's log file
        ///   settings PROFILE...               asks for the profiles' schedule settings
        ///   set PROFILE TYPE EVERY            sends the profile's schedule with type (Hourly, Daily,
        ///                                     Weekly, Monthly) and interval changed
        ///   activate [GUID]                   asks the client to activate with the code
        ///   deactivate                        asks the client to deactivate
        /// </summary>
        public void Execute(string line)
        {
            List<string> words = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).ToList();
            if (words.Count == 0)
            {
                return;
            }
            List<string> profiles = words.Skip(1).ToList();
            IClientCallback client = Client;
            if (client == null)
            {
                Print("no client subscribed");
                return;
            }
            try
            {
                switch (words[0].ToLowerInvariant())
                {
                    case "start":
                        client.StartBackup(profiles[0], BackupRequestStatus.AdminBackup);
                        Print("start backup of {0} sent", profiles[0]);
                        break;
                    case "status":
                        foreach (KeyValuePair<string, ClientStatus> item in client.EndGetStatus(client.BeginGetStatus(profiles, null, null)) ?? new Dictionary<string, ClientStatus>())
                        {
                            Print("  {0}: {1}", item.Key, item.Value);
                        }
                        break;
                    case "logreport":
                        foreach (KeyValuePair<string, List<LogReport>> item in client.EndGetLogReport(client.BeginGetLogReport(profiles, null, null)) ?? new Dictionary<string, List<LogReport>>())
                        {
                            PrintLogReports(item.Key, item.Value);
                        }
                        break;
                    case "data":
                        foreach (KeyValuePair<string, MonitorData> item in client.EndGetReportData(client.BeginGetReportData(profiles, null, null)) ?? new Dictionary<string, MonitorData>())
                        {
                            PrintMonitorData(item.Key, item.Value);
                        }
                        break;
                    case "logfile":
                        Print("{0}", client.EndGetLogFile(client.BeginGetLogFile(null, null)) ?? "(no log file)");
                        break;
                    case "settings":
                        foreach (KeyValuePair<string, KeyValuePair<Profile, bool>> item in client.EndGetSpbSettings(client.BeginGetSpbSettings(profiles, null, null)) ?? new Dictionary<string, KeyValuePair<Profile, bool>>())
                        {
                            lock (this)
                            {
                                Settings[item.Key] = item.Value.Key;
                            }
                            Scheduling scheduling = item.Value.Key.Scheduling;
                            Print("  {0}: {1}, schedule {2} every {3}, config path set: {4}", item.Key, item.Value.Key.BackupType,
                                scheduling == null ? null : (object)scheduling.Type, scheduling == null ? null : scheduling.Every, item.Value.Value);
                        }
                        break;
                    case "set":
                        Profile changed = new Profile { Name = profiles[0] };
                        Profile known;
                        changed.Scheduling = Settings.TryGetValue(profiles[0], out known) && known.Scheduling != null ? new Scheduling(known.Scheduling) : new Scheduling();
                        changed.Scheduling.Type = (ScheduleType)Enum.Parse(typeof(ScheduleType), profiles[1], true);
                        changed.Scheduling.Every = int.Parse(profiles[2]);
                        SetSpbResult result = client.EndSetSpbSettings(client.BeginSetSpbSettings(profiles.Take(1).ToList(), changed, null, null));
                        Print("saved: {0}{1}", result.SavedSuccessfully, result.Exception == null ? string.Empty : " (" + result.Exception.Message + ")");
                        break;
                    case "activate":
                        Print("activated: {0}", client.EndActivateClient(client.BeginActivateClient(profiles.Count > 0 ? new Guid(profiles[0]) : Guid.NewGuid(), null, null)));
                        break;
                    case "deactivate":
                        Print("deactivated: {0}", client.EndDeactivateClient(client.BeginDeactivateClient(null, null)));
                        break;
                    default:
                        Print("unknown command {0}", words[0]);
                        break;
                }
            }
            catch (Exception e)
            {
                Print("{0} failed: {1}", words[0], e.Message);
            }
        }

        private void PrintMonitorData(string profileName, MonitorData data)
        {
            if (data == null)
            {
                Print("  {0}: (none)", profileName);
                return;
            }
            Print("  {0}: {1} on {2}, status {3}, location {4}, {5} KiB used, {6} PST files, last start {7}, last success {8}, next {9}",
                profileName, data.ProfileName, data.InstanceName, data.ClientStatus, data.BackupLocation, data.BackupStorageUsed,
                data.PSTFilesBackedUp, data.LastBackupStart, data.LastSuccessfulBackup, data.NextScheduledBackup);
        }

        private void PrintLogReports(string profileName, List<LogReport> reports)
        {
            foreach (LogReport report in reports ?? new List<LogReport>())
            {
                Print("  {0}: {1} {2}, {3} bytes in {4}, {5} files, {6} new, {7} modified, {8} deleted", profileName,
                    report.ReportTime, report.BackupStatus, report.BackupSize, report.Duration, report.FilesTotal,
                    report.NewItems, report.ModifiedItems, report.DeletedItems);
            }
        }

        private void Print(string format, params object[] args)
        {
            lock (output)
            {
                output.WriteLine(format, args);
                output.Flush();
            }
        }
    }
}
