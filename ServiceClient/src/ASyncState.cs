/*
 * Holds the state carried with an asynchronous call: admin and client ids, a client callback and a
 * list of profile names.
 */
namespace ServiceClient.ServiceClient
{
	#region Using Directives

	using System;
	using System.Collections.Generic;
	using SafePSTMonitor.Common.Providers;

	#endregion

	internal class ASyncState
	{
		#region Fields

		internal Guid AdminId;

		internal IClientCallback ClientCallback;

		internal Guid ClientId;

		internal List<string> ClientProfileNameList;

		#endregion
	}
}
