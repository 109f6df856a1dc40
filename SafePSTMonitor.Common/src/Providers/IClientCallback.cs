/*
 * Callback contract of the monitoring service: the service calls these operations on a connected
 * client over the duplex channel that IClientProvider declares. Except for the one-way
 * StartBackup, each operation uses the asynchronous Begin/End pattern, so the client starts the
 * work in Begin and hands the answer back from the matching End call. Profile-based requests take
 * a list of profile names, and four of them return a dictionary keyed by those names.
 */
using System;
using System.Collections.Generic;
using System.ServiceModel;
using SafePSTMonitor.Common.Data;
using SafePSTMonitor.Common.SpbClient.Data;

namespace SafePSTMonitor.Common.Providers
{
    /// <summary>
    /// What the monitoring service asks of a connected client. The answers are built on the
    /// client's side asynchronously.
    /// </summary>
    public interface IClientCallback
    {
        /// <summary>
        /// One-way, so the service gets no reply and does not wait for the backup; requestStatus
        /// carries the admin values for starts the service orders.
        /// </summary>
        [OperationContract(IsOneWay = true)]
        void StartBackup(string profileName, BackupRequestStatus requestStatus);

        /// <summary>
        /// With AsyncPattern each Begin and End pair forms one service operation, and End must
        /// receive the IAsyncResult that its Begin returned.
        /// </summary>
        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginGetLogReport(List<string> profileNameList, AsyncCallback callback, object asyncState);

        Dictionary<string, List<LogReport>> EndGetLogReport(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginGetStatus(List<string> profileNameList, AsyncCallback callback, object asyncState);

        Dictionary<string, ClientStatus> EndGetStatus(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginGetReportData(List<string> profileNameList, AsyncCallback callback, object asyncState);

        Dictionary<string, MonitorData> EndGetReportData(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginGetLogFile(AsyncCallback callback, object asyncState);

        string EndGetLogFile(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginActivateClient(Guid activationGuid, AsyncCallback callback, object asyncState);

        bool EndActivateClient(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginDeactivateClient(AsyncCallback callback, object asyncState);

        bool EndDeactivateClient(IAsyncResult result);

        /// <summary>
        /// Per profile name: its schedule values, and True when a central config path is set.
        /// </summary>
        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginGetSpbSettings(List<string> profileNameList, AsyncCallback callback, object asyncState);

        Dictionary<string, KeyValuePair<Profile, bool>> EndGetSpbSettings(IAsyncResult result);

        [OperationContract(AsyncPattern = true)]
        IAsyncResult BeginSetSpbSettings(List<string> profileNameList, Profile newSettings, AsyncCallback callback, object asyncState);

        /// <summary>
        /// SetSpbResult carries the saved flag and an Error that holds only an exception's message.
        /// </summary>
        SetSpbResult EndSetSpbSettings(IAsyncResult result);
    }
}
