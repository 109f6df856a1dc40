namespace ServiceClient.ServiceClient
{
	#region Using Directives

	using System;
	using System.ServiceModel;
	using SafePSTMonitor.Common.Providers;

	#endregion

	/// <summary>
	/// Data structure for passing connection parameters between the connection thread and the service client
	/// </summary>
	internal class ConnectionParams
	{
		#region Properties

		public Guid ClientId { get; set; }

		public IClientProvider DuplexClient;

		public DuplexChannelFactory<IClientProvider> Channel { get; set; }

		public string InstanceName { get; set; }
		#endregion
	}
}
