/*
 * Wraps a logger so that only one message gets through each time CanLogErrors is turned on. Each
 * Log overload writes one message and then clears the flag, and later calls are dropped until a
 * caller sets it again. The flag starts false, so nothing is written until it is first enabled.
 */
namespace ServiceClient.ServiceClient
{
	#region Using Directives

	using System;
	using SafePSTMonitor.Common.Enums;
	using SafePSTMonitor.Common.Interfaces;

	#endregion

	internal class CommunicationErrorsLog
	{
		#region Constructors

		public CommunicationErrorsLog(ILogger logger)
		{
			this.logger = logger;
		}
		#endregion

		#region Properties

		private ILogger logger { get; set; }

		public bool CanLogErrors { get; set; }

		#endregion

		#region Methods

		public void Log(Exception e, LogErrorTypes type)
		{
			if (!this.CanLogErrors)
			{
				return;
			}

			this.logger.Log(e, type);

			this.CanLogErrors = false;
		}

		public void Log(string e, LogErrorTypes type)
		{
			if (!this.CanLogErrors)
			{
				return;
			}

			this.logger.Log(e, type);

			this.CanLogErrors = false;
		}
		#endregion
	}
}
