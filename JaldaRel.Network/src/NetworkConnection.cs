/*
 * Holds one network interface's details as read by NetworkType.FindAvailableConnections. Status
 * and the other values are those seen at discovery, and GetCanonicalName derives a
 * performance-counter instance name from Description.
 */
using System;
using System.Net;
using System.Net.NetworkInformation;
using System.Text;

namespace JaldaRel.Network
{
    public class NetworkConnection
    {
        public Guid GUID { get; set; }
        public String Name { get; set; }
        public String Description { get; set; }
        public ConnectionType Type { get; set; }
        public IPAddress Address { get; set; }
        public Int64 Speed { get; set; }
        public Boolean IsPrimary { get; set; }
        public OperationalStatus Status { get; set; }

        /// <summary>
        /// Replaces '#', '/' and '\\' with '_' and round brackets with square ones, so Description
        /// can serve as the instance name of the Network Interface counters read by
        /// BandwidthMonitor. Example: "Adapter (2) #3" becomes "Adapter [2] _3". A null Description
        /// gives an empty string.
        /// </summary>
        public String GetCanonicalName()
        {
            StringBuilder canonicalName = new StringBuilder(Description);
            for (int i = 0; i < canonicalName.Length; i++)
            {
                char c = canonicalName[i];
                switch (c)
                {
                    case '#':
                    case '/':
                    case '\\':
                        canonicalName[i] = '_';
                        break;
                    case '(':
                        canonicalName[i] = '[';
                        break;
                    case ')':
                        canonicalName[i] = ']';
                        break;
                }
            }
            return canonicalName.ToString();
        }
    }
}
