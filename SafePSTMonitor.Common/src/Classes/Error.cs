using System;
using System.Runtime.Serialization;

namespace SafePSTMonitor.Common.Classes
{
    /// <summary>
    /// An exception as it is passed to the monitoring service.
    /// </summary>
    [DataContract]
    public class Error
    {
        public Error(Exception exception)
        {
            Message = exception.Message;
        }

        [DataMember]
        public string Message { get; set; }
    }
}
