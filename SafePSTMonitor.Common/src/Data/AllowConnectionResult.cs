using System;
using System.Runtime.Serialization;
using SafePSTMonitor.Common.Data.Enums;

namespace SafePSTMonitor.Common.Data
{
    /// <summary>
    /// The monitoring service's answer to a client that asks to connect.
    /// </summary>
    [DataContract]
    public class AllowConnectionResult
    {
        public AllowConnectionResult(ServiceConnectionResult access)
        {
            Access = access;
        }

        [DataMember]
        public ServiceConnectionResult Access { get; set; }

        /// <summary>
        /// The id the client is known by from now on; empty when the service has no activation
        /// module.
        /// </summary>
        [DataMember]
        public Guid TrustedGuid { get; set; }
    }
}
