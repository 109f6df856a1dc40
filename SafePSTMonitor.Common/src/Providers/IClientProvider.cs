using System;
using System.Collections.Generic;
using System.ServiceModel;
using SafePSTMonitor.Common.Data;
using SafePSTMonitor.Common.Enums;

namespace SafePSTMonitor.Common.Providers
{
    /// <summary>
    /// The monitoring service as a client calls it; the service calls back through
    /// IClientCallback.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(IClientCallback))]
    public interface IClientProvider
    {
        /// <summary>
        /// Gives the client its id; an empty clientId asks for a new one.
        /// </summary>
        [OperationContract]
        Guid Subscribe(Guid clientId);

        [OperationContract]
        AllowConnectionResult IsConnectionAllowed(Guid clientId, string instanceName);

        [OperationContract]
        void SubmitClientInstance(Guid clientId, Dictionary<string, MonitorData> data);

        [OperationContract]
        void SubmitLogReport(Guid clientId, Dictionary<string, List<LogReport>> report);

        [OperationContract]
        void SubmitClientStatus(Guid clientId, Dictionary<string, ClientStatus> status);

        [OperationContract]
        void KeepConnection();

        [OperationContract]
        bool IsSupported(string name, MemberType type);

        [OperationContract]
        Version GetServiceVersion();
    }
}
