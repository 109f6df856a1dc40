/*
 * Keeps a list of the machine's usable IPv4 network interfaces and marks one as primary. The
 * constructor builds the list with FindAvailableConnections and starts three WMI event watchers in
 * root\wmi, for adapter removal, media disconnect and media connect. Each event rebuilds the whole
 * list under _lock, which GetDefaultConnection also takes, so reading and replacing the list never
 * overlap. The primary is the Up connection with the lowest IP connection metric from
 * Win32_NetworkAdapterConfiguration, or the only connection when just one is found. Dispose stops
 * and releases the watchers.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Management;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using JaldaRel.Log;

namespace JaldaRel.Network
{
    public class NetworkType : IDisposable
    {
        /// <summary>
        /// Replaced as a whole rather than modified in place; null when no network is available.
        /// </summary>
        private List<NetworkConnection> _connections;
        private readonly ManagementEventWatcher _msNdisNotifyAdapterRemovalWatch;
        private readonly ManagementEventWatcher _msNdisStatusMediaDisconnectWatch;
        private readonly ManagementEventWatcher _msNdisStatusMediaConnectWatch;
        /// <summary>
        /// Guards _connections between the WMI event threads and GetDefaultConnection.
        /// </summary>
        private readonly Object _lock = new Object();

        public NetworkType()
        {
            _connections = new List<NetworkConnection>();
            _connections = FindAvailableConnections();

            _msNdisNotifyAdapterRemovalWatch = new ManagementEventWatcher(@"root\wmi", @"SELECT * FROM MSNdis_NotifyAdapterRemoval");
            _msNdisNotifyAdapterRemovalWatch.EventArrived += MsNdisNotifyAdapterRemovalWatchEventArrived;

            _msNdisStatusMediaDisconnectWatch = new ManagementEventWatcher(@"root\wmi", @"SELECT * FROM MSNdis_StatusMediaDisconnect");
            _msNdisStatusMediaDisconnectWatch.EventArrived += MsNdisStatusMediaDisconnectWatchEventArrived;

            _msNdisStatusMediaConnectWatch = new ManagementEventWatcher(@"root\wmi", @"SELECT * FROM MSNdis_StatusMediaConnect");
            _msNdisStatusMediaConnectWatch.EventArrived += MsNdisStatusMediaConnectWatchEventArrived;

            // The watchers start only after their handlers are attached.
            _msNdisNotifyAdapterRemovalWatch.Start();
            _msNdisStatusMediaDisconnectWatch.Start();
            _msNdisStatusMediaConnectWatch.Start();
        }

        public NetworkConnection GetDefaultConnection()
        {
            lock (_lock)
            {
                // Returns null when the list is null, or when no connection was marked primary,
                // which happens when several were found but none was Up with a known metric.
                return _connections != null ? _connections.FirstOrDefault(c => c.IsPrimary) : null;
            }
        }

        /// <summary>
        /// Builds a new list on each call and does not store it; the constructor and the event
        /// handlers assign the result. Returns null, not an empty list, when Windows reports no
        /// network available.
        /// </summary>
        public List<NetworkConnection> FindAvailableConnections()
        {
            //If there's no network available return null
            if (NetworkInterface.GetIsNetworkAvailable() == false)
                return null;

            List<NetworkConnection> availableNetworkConnections = new List<NetworkConnection>();

            //Pull the network description into an array
            NetworkInterface[] networkInterfaces = NetworkInterface.GetAllNetworkInterfaces();

            // The virtual and bluetooth checks are case-insensitive text matches on both Name and
            // Description, not checks of the interface type.
            foreach (NetworkInterface connection in networkInterfaces)
            {
                //Is the network connection... supports IPv4 and not a loopback, tunnel, virtual or bluetooth one
                if (connection.Supports(NetworkInterfaceComponent.IPv4) &&
                connection.NetworkInterfaceType != NetworkInterfaceType.Loopback
                && connection.NetworkInterfaceType != NetworkInterfaceType.Tunnel &&
                connection.Description.IndexOf("virtual", StringComparison.OrdinalIgnoreCase) < 0 &&
                connection.Description.IndexOf("bluetooth", StringComparison.OrdinalIgnoreCase) < 0 &&
                    connection.Name.IndexOf("virtual", StringComparison.OrdinalIgnoreCase) < 0 &&
                    connection.Name.IndexOf("bluetooth", StringComparison.OrdinalIgnoreCase) < 0)
                {
                    IPInterfaceProperties properties = connection.GetIPProperties();
                    IPAddress connectionAddress = new IPAddress(new Byte[] { 0, 0, 0, 0 });

                    // When an interface has several IPv4 addresses the last one listed is kept;
                    // with none, the address stays 0.0.0.0.
                    foreach (UnicastIPAddressInformation ipAddressInfo in properties.UnicastAddresses)
                    {
                        if (ipAddressInfo.Address.AddressFamily == AddressFamily.InterNetwork)
                        {
                            connectionAddress = ipAddressInfo.Address;
                        }                        
                    }
                    // Only Ethernet and Wireless80211 map to their own values; every other
                    // interface type becomes Other.
                    ConnectionType type = (connection.NetworkInterfaceType == NetworkInterfaceType.Ethernet) ?
                        ConnectionType.Ethernet :
                        (connection.NetworkInterfaceType == NetworkInterfaceType.Wireless80211) ?
                            ConnectionType.Wireless :
                            ConnectionType.Other;
                    // Status is a snapshot of the interface at this call.
                    availableNetworkConnections.Add(new NetworkConnection
                    {
                        GUID = new Guid(connection.Id),
                        Description = connection.Description,
                        Name = connection.Name,
                        Address = connectionAddress, 
                        Speed = connection.Speed,
                        Type = type,
                        Status = connection.OperationalStatus
                    });
                    FTLog.Debug(String.Format("Found connection - {0} - description - {1} - type - {2} - status - {3}", connection.Name, connection.Description, type, connection.OperationalStatus.ToString()));
                }
            }

            // A metric lookup is only needed to choose among several connections.
            if (availableNetworkConnections.Count > 1)
            {
                Dictionary<Guid, UInt32> metrics = new Dictionary<Guid, UInt32>();

                foreach (NetworkConnection connection in availableNetworkConnections)
                {
                    // Errors are caught per connection, so a WMI failure or a missing SettingID
                    // skips only that connection's metric.
                    try
                    {
                        // The same query runs once per connection. The results are sorted by
                        // metric, but the match below is by SettingID, parsed as a GUID and
                        // compared with the interface Id.
                        ManagementObjectSearcher searcher =
                            new ManagementObjectSearcher(@"SELECT IPConnectionMetric, SettingID 
                                     FROM Win32_NetworkAdapterConfiguration");

                        IList<ManagementObject> configurations = searcher.Get()
                                                                         .Cast<ManagementObject>()
                                                                         .OrderBy(p =>
                                                                                     Convert.ToUInt32(
                                                                                         p.Properties[
                                                                                             "IPConnectionMetric"]
                                                                                          .Value)).ToList();
                        if (configurations.Count > 0)
                        {
                            var selectedConfiguration = configurations.FirstOrDefault(i =>
                                                                                        new Guid(
                                                                                            i.GetPropertyValue(
                                                                                                "SettingID").ToString())
                                                                                         .Equals(connection.GUID));

                            if (selectedConfiguration != null)
                            {
                                UInt32 metric = Convert.ToUInt32(selectedConfiguration.GetPropertyValue("IPConnectionMetric"));
                                // Only Up connections get a metric, so a down adapter cannot
                                // become primary in this branch.
                                if (connection.Status == OperationalStatus.Up)
                                {
                                    metrics.Add(connection.GUID, metric);
                                    FTLog.Debug(String.Format(
                                        "Connection - {0} - is up and its metric is: {1}",
                                        connection.Name, metric));
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }

                if (metrics.Count > 0)
                {
                    // Picks the lowest metric, which Windows treats as the preferred route.
                    // Example: metrics 25 and 50 make the connection with 25 primary.
                    var primaryConnection = availableNetworkConnections.Find(c =>
                                                                    c.GUID ==
                                                                    metrics.OrderBy(
                                                                        kvp => kvp.Value)
                                                                            .First().Key);
                    primaryConnection.IsPrimary = true;
                    FTLog.Debug(String.Format("Primary connection name: {0}", primaryConnection.Name));
                    FTLog.Debug(String.Format("Primary connection description: {0}", primaryConnection.Description));
                    FTLog.Debug(String.Format("Primary connection type: {0}", primaryConnection.Type.ToString()));
                    FTLog.Debug(String.Format("Primary connection status: {0}", primaryConnection.Status.ToString()));
                }
            }

            // With a single connection it becomes primary whatever its status; with none, the list
            // is returned empty.
            if (availableNetworkConnections.Count == 1)
            {
                availableNetworkConnections.First().IsPrimary = true;
                FTLog.Debug("Only one connection found. Using it as primary.");
            }

            return availableNetworkConnections;
        }

        /// <summary>
        /// Runs on a WMI event thread. The whole rebuild happens inside the lock, so
        /// GetDefaultConnection waits until the new list is in place.
        /// </summary>
        private void MsNdisNotifyAdapterRemovalWatchEventArrived(object sender, EventArrivedEventArgs e)
        {
            lock (_lock)
            {
                _connections = FindAvailableConnections();
            }
        }

        private void MsNdisStatusMediaDisconnectWatchEventArrived(object sender, EventArrivedEventArgs e)
        {
            lock (_lock)
            {
                _connections = FindAvailableConnections();
            }
        }

        private void MsNdisStatusMediaConnectWatchEventArrived(object sender, EventArrivedEventArgs e)
        {
            lock (_lock)
            {
                _connections = FindAvailableConnections();
            }
        }

        /// <summary>
        /// Each watcher is stopped and its handler detached before any of them is disposed.
        /// </summary>
        public void Dispose()
        {
            _msNdisNotifyAdapterRemovalWatch.Stop();
            _msNdisNotifyAdapterRemovalWatch.EventArrived -= MsNdisNotifyAdapterRemovalWatchEventArrived;

            _msNdisStatusMediaDisconnectWatch.Stop();
            _msNdisStatusMediaDisconnectWatch.EventArrived -= MsNdisStatusMediaDisconnectWatchEventArrived;

            _msNdisStatusMediaConnectWatch.Stop();
            _msNdisStatusMediaConnectWatch.EventArrived -= MsNdisStatusMediaConnectWatchEventArrived;

            _msNdisNotifyAdapterRemovalWatch.Dispose();
            _msNdisStatusMediaDisconnectWatch.Dispose();
            _msNdisStatusMediaConnectWatch.Dispose();
        }
    }
}
