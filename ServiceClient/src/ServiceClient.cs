/*
 * Keeps a duplex net.tcp connection to a monitoring service and relays the service's requests to
 * delegates that the host application supplies. Open starts a background worker that builds a
 * channel, pings it, asks whether the connection is allowed and subscribes for a client id,
 * prompting for Windows credentials when security negotiation fails. The completion handler stores
 * the channel, checks it, wires its state events and raises ClientIdChanged and Connected. A
 * 30-second timer keeps the session alive or reopens it. _duplexClient, ClientId and
 * _reportToService are shared by callers, the worker and the timer thread.
 */
namespace ServiceClient.ServiceClient
{
	#region Using Directives

	using System;
	using System.Collections.Generic;
	using System.ComponentModel;
	using System.Globalization;
	using System.Net;
	using System.ServiceModel;
	using System.ServiceModel.Security;
	using System.Timers;
	using JaldaRel.CredentialsUI;
	using JaldaRel.Helpers;
	using SafePSTMonitor.Common.Data;
	using SafePSTMonitor.Common.Data.Enums;
	using SafePSTMonitor.Common.Enums;
	using SafePSTMonitor.Common.Interfaces;
	using SafePSTMonitor.Common.Providers;
	using SafePSTMonitor.Common.SpbClient.Data;

	#endregion

	public class ServiceClient : IClientCallback, IDisposable
	{
		#region Constructors

		/// <summary>
		/// Throws when logger is null. An empty host leaves the client inert: the constructor
		/// returns before the port check and before the timer and credential dialog exist, and Open
		/// later returns at once because _host is empty. With a host set, a port of zero or below
		/// throws. The timer interval is 30000 ms, i.e. 30 seconds, and the timer is first started
		/// when a connection attempt completes.
		/// </summary>
		public ServiceClient(string host, int port, ILogger logger, bool offlineServiceClient)
		{
			this._offlineServiceClient = offlineServiceClient;
			if (logger != null)
			{
				this.Logger = logger;
				// errorsLog shares this logger but drops messages until CanLogErrors is turned on,
				// which happens only after a connection passes the completion checks.
				errorsLog = new CommunicationErrorsLog(this.Logger);
			}
            else
            {
                throw new ArgumentNullException("logger");
            }

			if (string.IsNullOrEmpty(host))
			{
				return;
			}

			this._host = host;
			if (port <= 0)
			{
				throw new ArgumentException(Texts.Errors.PortNotPossitiveNumber, "port");
			}

			this._port = port;

			// Shown by the connection worker only after an attempt without credentials throws
			// SecurityNegotiationException; the save box starts checked and its state is later
			// passed to ConfirmCredentials.
			this._credDialog = new CredentialDialog
				{
					Content = string.Format(Texts.CredentialDialog.Content, this._host),
					IsSaveChecked = true,
					MainInstruction = Texts.CredentialDialog.MainInstruction,
					ShowSaveCheckBox = true,
					Target = "SafePSTMonitoringService",
					UseApplicationInstanceCredentialCache = true
				};

			this._timer = new Timer(30000);
			this._timer.Elapsed += new ElapsedEventHandler(this.TimerElapsed);
        }

		#endregion

        #region Events

        /// <summary>
        /// Raised from the worker's completion handler with the id the service returned from
        /// Subscribe.
        /// </summary>
        public event ClientIdChangedHandler ClientIdChanged;

		/// <summary>
		/// Raised at the end of a completed connection attempt, and only when IsConnected holds at
		/// that point.
		/// </summary>
		public event ConnectedHandler Connected;

		/// <summary>
		/// Raised from the channel's Opening, Opened, Faulted, Closing and Closed events; handlers
		/// are attached to each new channel that passes the completion checks.
		/// </summary>
		public event ConnectionStateChangedHandler ConnectionStateChanged;

		#endregion

		#region Delegates

		public delegate void ClientIdChangedHandler(Guid clientId);

		public delegate void ConnectedHandler();

		public delegate void ConnectionStateChangedHandler(CommunicationState state);

		#endregion

		#region Properties

		/// <summary>
		/// Set by Open when it is given a non-empty id and by the completion handler from the
		/// Subscribe result. Reconnects reuse it through Open(ClientId), and IsConnected requires
		/// it to be non-empty.
		/// </summary>
		public Guid ClientId;

		#region Callback functions

		/// <summary>
		/// Unless the client was created as offline, the completion handler throws
		/// InvalidOperationException when GetLogReport, GetClientStatus, GetMonitorData,
		/// StartBackup, GetLogFile, ActivateClient or GetSpbSettings is still null.
		/// </summary>
		public Func<List<string>, Dictionary<string, List<LogReport>>> GetLogReportCallback; //Get back LOGS

		public Func<List<string>, Dictionary<string, MonitorData>> GetMonitorDataCallback; //Get back MONITOR DATA

		public Func<List<string>, Dictionary<string, ClientStatus>> GetClientStatusCallback;  //Get back STATUS

		public Func<string> GetLogFileCallback;

		public Action<string, BackupRequestStatus> StartBackupCallback;

		public Func<List<string>, Dictionary<string, KeyValuePair<Profile, bool>>> GetSpbSettingsCallback; //Get back SPB SETTINGS

		public Func<Guid, bool> ActivateClientCallback; //Client activation

		public Func<bool> DeactivateClientCallback; //Client deactivation

		public Func<List<string>, Profile, SetSpbResult> SetSpbSettingsCallback; //Set SPB settings

		public ILogger Logger { get; private set; }

		public string InstanceName { get; set; }

		/// <summary>
		/// Reading this can start a reconnect. When reporting is allowed, a client exists and
		/// ClientId is set, Reconnect(true) returns true at once for an Opened channel; otherwise
		/// it aborts the channel and calls Open. Returns false whenever the last permission check
		/// disabled reporting.
		/// </summary>
		public bool IsConnected
		{
			get
			{
				if (!this._reportToService)
				{
					return false;
				}

				return (this._duplexClient != null) && (this.ClientId != Guid.Empty) && this.Reconnect(true);
			}
		}

		/// <summary>
		/// Must hold a Windows Forms Form with a created handle before StartBackup is called,
		/// because StartBackup casts it to marshal the callback onto that form's thread.
		/// </summary>
		public object ParentForm = null;

		#endregion

		#endregion

		#region Fields

		/// <summary>
		/// Serialises Reconnect, which the timer thread and IsConnected readers on other threads
		/// can reach at the same time.
		/// </summary>
		private readonly object _lock = new object();

		/// <summary>
		/// A new worker is created on every Open; an earlier worker that is still running is
		/// neither cancelled nor awaited.
		/// </summary>
		private BackgroundWorker _connectionThread;

		private readonly System.Timers.Timer _timer;

		private readonly CredentialDialog _credDialog;

		private readonly bool _offlineServiceClient;

		private CommunicationErrorsLog errorsLog;

		/// <summary>
		/// Set by the private IsConnectionAllowed. It becomes true when the service allows the
		/// connection without activation or when the permission call throws, and false otherwise.
		/// </summary>
		private bool _reportToService; 

		/// <summary>
		/// Replaced only in the completion handler, with whatever channel the worker built, even a
		/// failed one. Close sets it to null when closing throws.
		/// </summary>
		private IClientProvider _duplexClient;

		private DuplexChannelFactory<IClientProvider> _channel;

		private readonly string _host;

		private readonly int _port;

		#endregion

		#region Public Methods

		public void Open()
		{
			this.Open(Guid.Empty, null);
		}

		public void Open(Guid clientId)
		{
			this.Open(clientId, null);
		}

		/// <summary>
		/// Does nothing when no host or valid port was configured. The timer is stopped so no tick
		/// reconnects while the worker runs; the completion handler starts it again. The parameters
		/// carry the clientId argument, not the stored ClientId, so Open() with no id asks the
		/// service with Guid.Empty even when an id is already known.
		/// </summary>
		public void Open(Guid clientId, string instanceName)
		{
			try
			{
				if ((!string.IsNullOrEmpty(instanceName)))
				{
					this.InstanceName = instanceName;
				}

				if (string.IsNullOrEmpty(this._host) || (this._port <= 0))
				{
					return;
				}

				this._timer.Stop();
				this._timer.Enabled = false;

				if (clientId != Guid.Empty)
				{
					this.ClientId = clientId;
				}

				// The current client and channel are copied in, but CreateConnection overwrites
				// both before the worker uses them.
				ConnectionParams connectionParams = new ConnectionParams
					{
						ClientId = clientId,
						DuplexClient = this._duplexClient,
						Channel = this._channel,
						InstanceName = this.InstanceName
					};

				this._connectionThread = new BackgroundWorker();
				this._connectionThread.WorkerSupportsCancellation = true;
				this._connectionThread.DoWork += new DoWorkEventHandler(this.ConnectionThreadDoWork);
				this._connectionThread.RunWorkerCompleted +=
					new RunWorkerCompletedEventHandler(this.ConnectionThreadRunWorkerCompleted);
				this._connectionThread.RunWorkerAsync(connectionParams);
			}
			catch (Exception e)
			{
				// Failures here go to Logger directly rather than through errorsLog, so they are
				// written regardless of CanLogErrors.
				this.Logger.Log(e, LogErrorTypes.Error);
			}
		}

		/// <summary>
		/// Close connection to service
		/// </summary>
		public void Close()
		{
			try
			{
				if (this._duplexClient != null)
				{
					// A faulted channel is aborted because Close on a faulted WCF channel throws;
					// channels in any other state get an orderly Close.
					if (((ICommunicationObject)this._duplexClient).State == CommunicationState.Faulted)
					{
						((ICommunicationObject)this._duplexClient).Abort();
					}
					else
					{
						((ICommunicationObject)this._duplexClient).Close();
					}
				}
			}
			catch (Exception e)
			{
				// After a failed close the reference is dropped, so a later timer tick takes the
				// Open path instead of reusing this channel.
				this._duplexClient = null;
				this.Logger.Log(e, LogErrorTypes.Error);
			}
		}

		#region Service methods

		/// <summary>
		/// Assigns a new id to a client.
		/// </summary>
		/// <param name="clientId">The client id (empty for none).</param>
		public Guid Subscribe(Guid clientId)
		{
			try
			{
				// Any failure, including a null _duplexClient before the first connection, yields
				// Guid.Empty. The error is written only if errorsLog is currently enabled.
				return this._duplexClient.Subscribe(clientId);
			}
			catch (Exception e)
			{
				this.errorsLog.Log(e, LogErrorTypes.Error);
				return Guid.Empty;
			}
		}

		public AllowConnectionResult IsConnectionAllowed(Guid clientId, string instanceName)
		{
			try
			{
				// On failure the caller gets TrialExpired, the same answer as a refused trial, and
				// the error is written only if errorsLog is enabled.
				return this._duplexClient.IsConnectionAllowed(clientId, instanceName);
			}
			catch (Exception e)
			{
				this.errorsLog.Log(e, LogErrorTypes.Error);
				return new AllowConnectionResult(ServiceConnectionResult.TrialExpired);
			}
		}

		/// <summary>
		/// Send client's current monitor data
		/// </summary>
		/// <param name="clientId">The client's unique id</param>
		/// <param name="data">monitor data</param>
		public void SubmitClientInstance(Guid clientId, Dictionary<string, MonitorData> data)
		{
			try
			{
				// IsConnected may start a reconnect; when it is false the data is dropped without
				// any error. The two Submit methods below behave the same way.
				if (this.IsConnected)
				{
					this._duplexClient.SubmitClientInstance(clientId, data);
				}
			}
			catch (Exception e)
			{
				this.errorsLog.Log(e, LogErrorTypes.Error);
			}
		}

		/// <summary>
		/// Send client's log report
		/// </summary>
		/// <param name="clientId">The client's unique id</param>
		/// <param name="report">log report instance</param>
		public void SubmitLogReport(Guid clientId, Dictionary<string, List<LogReport>> report)
		{
			try
			{
				if (this.IsConnected)
				{
					this._duplexClient.SubmitLogReport(clientId, report);
				}
			}
			catch (Exception e)
			{
				this.errorsLog.Log(e, LogErrorTypes.Error);
			}
		}

		/// <summary>
		/// Send client's status
		/// </summary>
		/// <param name="clientId">The client's unique id</param>
		/// <param name="status">client status instance</param>
		public void SubmitClientStatus(Guid clientId, Dictionary<string, ClientStatus> status)
		{
			try
			{
				if (this.IsConnected)
				{
					this._duplexClient.SubmitClientStatus(clientId, status);
				}
			}
			catch (Exception e)
			{
				this.errorsLog.Log(e, LogErrorTypes.Error);
			}
		}

		public void KeepConnection()
		{
			try
			{
				// Unlike the Submit methods, this calls the service without checking IsConnected.
				// A failure is always logged and the channel aborted, so the next timer tick sees
				// a non-Opened state and reconnects.
				this._duplexClient.KeepConnection();
			}
			catch (Exception e)
			{
				this.Logger.Log(e, LogErrorTypes.Error);
				if (this._duplexClient != null)
				{
					((ICommunicationObject)this._duplexClient).Abort();
				}
			}
		}

		public bool IsSupported(string name, MemberType type)
		{
			try
			{
				// Returns false on any failure, after aborting the channel as KeepConnection does.
				return this._duplexClient.IsSupported(name, type);
			}
			catch (Exception e)
			{
				this.Logger.Log(e, LogErrorTypes.Error);
				if (this._duplexClient != null)
				{
					((ICommunicationObject)this._duplexClient).Abort();
				}

				return false;
			}
		}

		/// <summary>
		/// Returns the service version
		/// </summary>
		public Version GetServiceVersion()
		{
			try
			{
				return this._duplexClient.GetServiceVersion();
			}
			catch (Exception e)
			{
				this.Logger.Log(e, LogErrorTypes.Error);
				if (this._duplexClient != null)
				{
					((ICommunicationObject)this._duplexClient).Abort();
				}

				return new Version(0, 0, 0, 0);
			}
		}

		#endregion

		#region Async calls before AdminConsole UI open

		/// <summary>
		/// The BeingAsynchronous call for getting client's log report
		/// </summary>
		/// <param name="profileNameList">The profiles to get the report for</param>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginGetLogReport(List<string> profileNameList, AsyncCallback callback, object asyncState)
		{
			// Runs GetLogReportCallback on a thread-pool thread through delegate BeginInvoke. The
			// delegate must be set, and the matching End method must receive this IAsyncResult to
			// get the result or rethrow the handler's exception. The other Begin/End pairs below
			// follow the same pattern.
			return this.GetLogReportCallback.BeginInvoke(profileNameList, callback, asyncState);
		}

		public Dictionary<string, List<LogReport>> EndGetLogReport(IAsyncResult result)
		{
			return this.GetLogReportCallback.EndInvoke(result);
		}

		/// <summary>
		/// The BeingAsynchronous call for getting client's status report
		/// </summary>
		/// <param name="profileNameList">The profiles to get the status for</param>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginGetStatus(List<string> profileNameList, AsyncCallback callback, object asyncState)
		{
			return this.GetClientStatusCallback.BeginInvoke(profileNameList, callback, asyncState);
		}

		public Dictionary<string, ClientStatus> EndGetStatus(IAsyncResult result)
		{
			return this.GetClientStatusCallback.EndInvoke(result);
		}

		/// <summary>
		/// The BeingAsynchronous call for getting client's monitor report
		/// </summary>
		/// <param name="profileNameList">The profiles to get the monitor data for</param>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginGetReportData(List<string> profileNameList, AsyncCallback callback, object asyncState)
		{
			return this.GetMonitorDataCallback.BeginInvoke(profileNameList, callback, asyncState);
		}

		public Dictionary<string, MonitorData> EndGetReportData(IAsyncResult result)
		{
			return this.GetMonitorDataCallback.EndInvoke(result);
		}

		/// <summary>
		/// The BeingAsynchronous call for getting client's log file path
		/// </summary>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginGetLogFile(AsyncCallback callback, object asyncState)
		{
			return this.GetLogFileCallback.BeginInvoke(callback, asyncState);
		}

		public string EndGetLogFile(IAsyncResult result)
		{
			return this.GetLogFileCallback.EndInvoke(result);
		}

		public IAsyncResult BeginActivateClient(Guid activationGuid, AsyncCallback callback, object asyncState)
		{
			return this.ActivateClientCallback.BeginInvoke(activationGuid, callback, asyncState);
		}

		public bool EndActivateClient(IAsyncResult result)
		{
			return this.ActivateClientCallback.EndInvoke(result);
		}

		/// <summary>
		/// The BeingAsynchronous call for deactivating client
		/// </summary>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginDeactivateClient(AsyncCallback callback, object asyncState)
		{
			// DeactivateClientCallback is not among the callbacks checked after connecting, so it
			// can still be null when this is called.
			return this.DeactivateClientCallback.BeginInvoke(callback, asyncState);
		}

		public bool EndDeactivateClient(IAsyncResult result)
		{
			return this.DeactivateClientCallback.EndInvoke(result);
		}
		/// <summary>
		/// The BeingAsynchronous call for getting client's SpbClient
		/// settings
		/// </summary>
		/// <param name="profileNameList">The profiles to get the settings for</param>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginGetSpbSettings(
			List<string> profileNameList,
			AsyncCallback callback,
			object asyncState)
		{
			return this.GetSpbSettingsCallback.BeginInvoke(profileNameList, callback, asyncState);
		}

		public Dictionary<string, KeyValuePair<Profile, bool>> EndGetSpbSettings(IAsyncResult result)
		{
			return this.GetSpbSettingsCallback.EndInvoke(result);
		}

		/// <summary>
		/// The BeingAsynchronous call for setting client's SpbClient
		/// settings
		/// </summary>
		/// <param name="profileNameList">The profiles to apply the settings to</param>
		/// <param name="newSettings">The new settings</param>
		/// <param name="callback">AsyncCallback function</param>
		/// <param name="asyncState">AsyncState</param>
		/// <returns>IAsyncResult</returns>
		public IAsyncResult BeginSetSpbSettings(
			List<string> profileNameList,
			Profile newSettings,
			AsyncCallback callback,
			object asyncState)
		{
			// SetSpbSettingsCallback is also left out of the post-connection check; if it is null,
			// this call throws NullReferenceException.
			return this.SetSpbSettingsCallback.BeginInvoke(profileNameList, newSettings, callback, asyncState);
		}

		public SetSpbResult EndSetSpbSettings(IAsyncResult result)
		{
			return this.SetSpbSettingsCallback.EndInvoke(result);
		}
		
		#endregion

		#region Callback Methods

		/// <summary>
		/// Control.Invoke runs StartBackupCallback on the form's UI thread and blocks the calling
		/// thread until the handler returns.
		/// </summary>
		public void StartBackup(string profileName, BackupRequestStatus requestStatus)
		{
			((System.Windows.Forms.Form)this.ParentForm).Invoke(this.StartBackupCallback, profileName, requestStatus);
		}

		#endregion

		#endregion

		#region Internal methods

		private void CreateConnection(ref ConnectionParams pConnectionParams, NetworkCredential creds)
		{
			EndpointAddress endpointAddress =
				new EndpointAddress(
					string.Format(
						@"net.tcp://{0}:{1}/SafePSTMonSvcLib/Client",
						this._host,
						this._port.ToString(CultureInfo.InvariantCulture)));

			// The second argument enables a reliable session. Open and send time out after 10
			// seconds, while receive and inactivity timeouts of 20 hours keep an idle duplex
			// session alive between the 30-second keep-alive calls.
			NetTcpBinding binding = new NetTcpBinding(SecurityMode.None, true);

			binding.OpenTimeout = TimeSpan.FromSeconds(10);
			binding.MaxConnections = 100;
			binding.ListenBacklog = 100;
			binding.ReceiveTimeout = TimeSpan.FromHours(20);
			if (binding.ReliableSession != null) // null under Mono, which has no reliable sessions
			{
				binding.ReliableSession.InactivityTimeout = TimeSpan.FromHours(20);
				binding.ReliableSession.Enabled = true;
			}
			binding.SendTimeout = TimeSpan.FromSeconds(10);

			// The factory receives this instance as its callback object, so calls from the service
			// arrive on this class's IClientCallback members.
			pConnectionParams.Channel =
				new DuplexChannelFactory<IClientProvider>(this, binding, endpointAddress);

			// Windows credentials are applied only on the retry that follows the user entering
			// them.
			if (creds != null && pConnectionParams.Channel.Credentials != null)
			{
				pConnectionParams.Channel.Credentials.Windows.ClientCredential = creds;
			}

			// CreateChannel does not open the channel; the worker's first KeepConnection call
			// opens it.
			pConnectionParams.DuplexClient = pConnectionParams.Channel.CreateChannel();
		}

		/// <summary>
		/// Turns the service's permission answer into the id to subscribe with. Only
		/// AllowedNoActivation enables reporting and returns TrustedGuid, which may itself be
		/// empty. Every other answer, listed or not, disables reporting and returns Guid.Empty. If
		/// the call throws, the service is treated as lacking this check: reporting is enabled and
		/// the caller's ClientId is returned. For example, Open() passes Guid.Empty, and that makes
		/// the worker abort the channel.
		/// </summary>
		private Guid IsConnectionAllowed(ConnectionParams pConnectionParams)
		{
			try
			{
				AllowConnectionResult allowConnectionResult =
					pConnectionParams.DuplexClient.IsConnectionAllowed(
						pConnectionParams.ClientId,
						pConnectionParams.InstanceName);

				switch (allowConnectionResult.Access)
				{
					case ServiceConnectionResult.AllowedNoActivation:
						{
							this._reportToService = true;
							if (allowConnectionResult.TrustedGuid == Guid.Empty)
							{
								this.Logger.Log(Texts.Errors.ServiceNoActivationModule, LogErrorTypes.Information);
							}

							return allowConnectionResult.TrustedGuid;
						}

					case ServiceConnectionResult.TrialExpired:
						{
							this.Logger.Log(Texts.Errors.ServiceConnectionTrialOver, LogErrorTypes.Error);
							break;
						}

					case ServiceConnectionResult.LicensesExceeded:
						{
							this.Logger.Log(Texts.Errors.ServiceConnectionLicensesExceeded, LogErrorTypes.Error);
							break;
						}

					case ServiceConnectionResult.LicenseError:
						{
							this.Logger.Log(Texts.Errors.ServiceConnectionLicenseError, LogErrorTypes.Error);
							break;
						}
				}

				this._reportToService = false;
				return Guid.Empty;
			}
			catch (Exception)
			{
				// This goes through errorsLog, so on a first connection, while errorsLog is still
				// disabled, the message is dropped.
				this.errorsLog.Log(Texts.Errors.ServiceNoActivationModule, LogErrorTypes.Information);
				this._reportToService = true;
				return pConnectionParams.ClientId;
			}
		}

		#endregion
		#region Private methods

		/// <summary>
		/// Runs on the worker thread. Each pass first tries without credentials;
		/// SecurityNegotiationException shows the credential dialog, and cancelling the dialog ends
		/// the loop. A credentialed retry that fails negotiation again continues the loop, which
		/// starts over without credentials and prompts again. Any other exception is logged and
		/// ends the loop. In every case the parameters become the result, possibly with a failed
		/// channel or an empty ClientId.
		/// </summary>
		private void ConnectionThreadDoWork(object sender, DoWorkEventArgs e)
		{
			ConnectionParams connectionParams = e.Argument as ConnectionParams;
			while (true)
			{
				bool askForCredentials = false;
				try
				{
					// create the connection
					this.CreateConnection(ref connectionParams, null);
					// Forces the channel open, so negotiation failures surface here before the
					// permission check.
					connectionParams.DuplexClient.KeepConnection();

					Guid isConnectionAllowed = this.IsConnectionAllowed(connectionParams);
					// An empty id means the service refused, so the new channel is aborted and the
					// completion handler will report ClientId = Guid.Empty.
					if (isConnectionAllowed != Guid.Empty)
					{
						connectionParams.ClientId = connectionParams.DuplexClient.Subscribe(isConnectionAllowed);
					}
					else
					{
						connectionParams.ClientId = Guid.Empty;
						if (connectionParams.DuplexClient != null)
						{
							((ICommunicationObject)connectionParams.DuplexClient).Abort();
						}
					}
                }
                catch (SecurityNegotiationException)
				{
					askForCredentials = true;
				}
				catch (Exception ne)
				{
					this.errorsLog.Log(ne, LogErrorTypes.Error);
					break;
				}

				if (!askForCredentials)
				{
					break;
				}

				// The dialog is shown from this worker thread, not from the UI thread.
				if (this._credDialog.ShowDialog() != System.Windows.Forms.DialogResult.OK)
                {
					break;
				}

				try
				{
					//need to re-create channel factory with credentials
					NetworkCredential creds = this._credDialog.GetParsedNetworkCredential();

					this.CreateConnection(ref connectionParams, creds);

					connectionParams.DuplexClient.KeepConnection();

					// ConfirmCredentials is reached only after KeepConnection succeeded with these
					// credentials, and it receives the current state of the save box.
					this._credDialog.ConfirmCredentials(this._credDialog.IsSaveChecked);

					Guid isConnectionAllowed = this.IsConnectionAllowed(connectionParams);
					if (isConnectionAllowed != Guid.Empty)
					{
						connectionParams.ClientId = connectionParams.DuplexClient.Subscribe(isConnectionAllowed);
					}
					else
					{
						connectionParams.ClientId = Guid.Empty;
						if (connectionParams.DuplexClient != null)
						{
							((ICommunicationObject)connectionParams.DuplexClient).Abort();
						}
					}
                }
                catch (SecurityNegotiationException)
				{
					continue;
				}
				catch (Exception ne)
				{
					this.errorsLog.Log(ne, LogErrorTypes.Error);
					break;
				}

				// Reached after a completed credentialed attempt, whether or not the service
				// allowed the connection.
				break;
			}

			// Mono's net.tcp channel factory leaves the transaction scope it opens as this pool
			// thread's ambient transaction, which later database work on the thread would join.
			System.Transactions.Transaction.Current = null;
			e.Result = connectionParams;
		}

		/// <summary>
		/// Runs when the worker finishes. The timer restarts first, so even a failed attempt is
		/// retried by TimerElapsed 30 seconds later. The channel and client are stored before any
		/// check, and the handler returns early on an empty id or a channel that is not Opened.
		/// Only a connection that passes these checks re-enables errorsLog, attaches state
		/// handlers, updates ClientId, checks the required callbacks and raises Connected.
		/// </summary>
		private void ConnectionThreadRunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
		{
			// get the connection parameters
			ConnectionParams connectionParams = e.Result as ConnectionParams;
			//start the keeping service connection alive
			this._timer.Start();
			this._timer.Enabled = true;

			this._channel = connectionParams.Channel;
			this._duplexClient = connectionParams.DuplexClient;

			#region Verification

			#region ClientId

			if (connectionParams.ClientId == Guid.Empty)
			{
				this.Logger.Log(string.Format(Texts.Errors.CouldNotConnectToService, "ClientId = Guid.Empty"), LogErrorTypes.Error);
				return;
			}

			#endregion

			#region Client

			if (this._duplexClient != null)
			{
				if (((ICommunicationObject)this._duplexClient).State != CommunicationState.Opened)
				{
					this.errorsLog.Log(string.Format(Texts.Errors.CouldNotConnectToService, "State <> CommunicationState.Opened"), LogErrorTypes.Error);
					return;
				}
			}
			else
			{
				this.errorsLog.Log(string.Format(Texts.Errors.CouldNotConnectToService, "DuplexClient is null"), LogErrorTypes.Error);
				return;
			}

			#endregion

			#endregion

			// Each Log call clears CanLogErrors, so the flag is set before each message that must
			// appear. When IsConnected holds, it is set once more at the end and left on for the
			// first communication error of this session.
			this.errorsLog.CanLogErrors = true;
			this.errorsLog.Log(Texts.Errors.ConnectedToService, LogErrorTypes.Information);

			// register event handdlers
			((ICommunicationObject)this._duplexClient).Opening += new EventHandler(this.ChannelOpening);
			((ICommunicationObject)this._duplexClient).Opened += new EventHandler(this.ChannelOpened);
			((ICommunicationObject)this._duplexClient).Faulted += new EventHandler(this.ChannelFaulted);
			((ICommunicationObject)this._duplexClient).Closing += new EventHandler(this.ChannelClosing);
			((ICommunicationObject)this._duplexClient).Closed += new EventHandler(this.ChannelClosed);

			// get the new client id
			Guid id = connectionParams.ClientId;
			if (id != Guid.Empty)
			{
				this.errorsLog.CanLogErrors = true;
				this.errorsLog.Log(string.Format(Texts.Errors.RetrievedID, id.ToString()), LogErrorTypes.Information);

				this.ClientId = id;

				// raise the client id changed event
				if (this.ClientIdChanged != null)
				{
					this.ClientIdChanged(this.ClientId);
				}
			}

			// The exception is thrown on the thread that completes the worker, after the
			// connection is already stored and ClientIdChanged has been raised. Offline clients
			// skip this check.
			if (!this._offlineServiceClient)
			{
				if ((this.GetLogReportCallback == null) || (this.GetClientStatusCallback == null)
					|| (this.GetMonitorDataCallback == null) || (this.StartBackupCallback == null) || (this.GetLogFileCallback == null)
					|| (this.ActivateClientCallback == null) || (this.GetSpbSettingsCallback == null))
				{
					throw new InvalidOperationException(
						"GetLogReportCallback, GetClientStatusCallback, GetMonitorDataCallback, StartBackupCallback, GetLogFileCallback, ActivateClientCallback, GetSpbSettingsCallback must be set.");
				}
			}


			// The channel state is read again here; if it has left Opened, Reconnect starts
			// another Open and Connected is not raised.
			if (this.IsConnected)
			{
				this.errorsLog.CanLogErrors = true;

				if (this.Connected != null)
				{
					this.Connected();
				}
			}
		}

		private void ChannelClosing(object sender, EventArgs e)
		{
			// The five Channel handlers map the channel's lifecycle events one to one onto
			// ConnectionStateChanged with the matching state.
			if (this.ConnectionStateChanged != null)
			{
				this.ConnectionStateChanged(CommunicationState.Closing);
			}
		}

		private void ChannelOpened(object sender, EventArgs e)
		{
			if (this.ConnectionStateChanged != null)
			{
				this.ConnectionStateChanged(CommunicationState.Opened);
			}
		}

		private void ChannelOpening(object sender, EventArgs e)
		{
			if (this.ConnectionStateChanged != null)
			{
				this.ConnectionStateChanged(CommunicationState.Opening);
			}
		}

		private void ChannelClosed(object sender, EventArgs e)
		{
			if (this.ConnectionStateChanged != null)
			{
				this.ConnectionStateChanged(CommunicationState.Closed);
			}
		}

		private void ChannelFaulted(object sender, EventArgs e)
		{
			if (this.ConnectionStateChanged != null)
			{
				this.ConnectionStateChanged(CommunicationState.Faulted);
			}
		}

		// Re-connect to the service
		private bool Reconnect(bool checkConnectionState)
		{
			// Callers must ensure _duplexClient is non-null. With checkConnectionState true, an
			// Opened channel returns true at once; otherwise the channel is aborted and Open
			// restarts the worker with the stored ClientId. Open only starts the worker, so the
			// final check reads whichever channel is stored at that moment, which is the aborted
			// one until the worker completes.
			lock (this._lock)
			{
				if (checkConnectionState && (((ICommunicationObject)this._duplexClient).State == CommunicationState.Opened))
				{
					return true;
				}

				((ICommunicationObject)this._duplexClient).Abort();

				try
				{
					this.Open(this.ClientId);
				}
				catch
				{
					return false;
				}
			}

			return ((ICommunicationObject)this._duplexClient).State == CommunicationState.Opened;
		}

		/// <summary>
		/// Runs on a thread-pool thread every 30 seconds while the timer is enabled. With no
		/// channel it opens one, and with a channel that is not Opened it logs and reconnects. With
		/// an Opened channel it sends KeepConnection with the timer paused, so a slow call cannot
		/// overlap the next tick, and reconnects if the call fails. Any other failure aborts the
		/// current channel, which leaves the next tick to take the reconnect path.
		/// </summary>
		private void TimerElapsed(object sender, ElapsedEventArgs e)
		{
			//try connecting back to the service (used for autoconnection)
			try
			{
				if (this._duplexClient != null)
				{
					if (((ICommunicationObject)this._duplexClient).State != CommunicationState.Opened)
					{
						this.errorsLog.Log(Texts.Errors.LostConnectionToService, LogErrorTypes.Error);
						this.Reconnect(false);
					}
					else
					{
						try
						{
							this._timer.Enabled = false;
							this._timer.Stop();

							this._duplexClient.KeepConnection();
						}
						catch (Exception ne)
						{
							this.errorsLog.Log(ne, LogErrorTypes.Error);
							this.Reconnect(false);
						}
						finally
						{
							this._timer.Enabled = true;
							this._timer.Start();
						}
					}
				}
				else
				{
					// no duplex client exists, try opening one
					this.errorsLog.Log(Texts.Errors.NoConnectionToService, LogErrorTypes.Error);
					// Open(this.ClientId) resubscribes under the known id when one has been
					// stored.
					this.Open(this.ClientId);
				}
			}
			catch (Exception ne)
			{
				this.errorsLog.Log(ne, LogErrorTypes.Error);
				if (this._duplexClient != null)
				{
					((ICommunicationObject)this._duplexClient).Abort();
				}
			}
		}

		#endregion

		/// <summary>
		/// Closes connection with service
		/// </summary>
		public void Dispose()
		{
			// The timer is disposed first so no further tick starts a reconnect while or after the
			// channel is closed.
			this._timer.Dispose();
			this.Close();
		}
	}
}
