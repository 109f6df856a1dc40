/*
 * Carries one operation's state back to the client: whether it finished, the snapshot file path,
 * and any failure.
 */
using System;
using System.Runtime.Serialization;

namespace ValraTia.ShadowCopySvcLib
{
    [DataContract]
    public class ShadowResult
    {
        [DataMember]
        public bool IsComplete { get; set; }

        [DataMember]
        public string CopiedFilePath { get; set; }

        [DataMember]
        public Exception Error { get; set; }
    }
}
