using System.Collections.Generic;
using SafePSTMonitor.Common.SpbClient.Data;
using SafePSTMonitor.Common.SpbClient.Data.Enums;

namespace JaldaRel.Settings
{
    /// <summary>
    /// The connection settings of one connection type, read and written in the entry of that type
    /// in a list of connection entries.
    /// </summary>
    public class FTConnection
    {
        /// <summary>
        /// A list without an entry of the type gets one: a copy of the general settings' entry
        /// when copyDefaults is set, else an empty one.
        /// </summary>
        public FTConnection(SpbSettings root, List<Connection> connectionList, bool copyDefaults, ConnectionType type)
        {
            ConnectionList = connectionList;
            Type = type;
            if (!connectionList.Exists(x => x.Type == type))
                connectionList.Add(copyDefaults ? new FTSettings(root).GetConnection(type).Item.DeepClone() : new Connection { Type = type });
        }

        public List<Connection> ConnectionList { get; }

        public ConnectionType Type { get; }

        internal Connection Item => ConnectionList.Find(x => x.Type == Type);

        public bool RunConnectionTest { get => Item.RunConnectionTest; set => Item.RunConnectionTest = value; }

        public SkipBackup SkipBackup { get => Item.SkipBackup; set => Item.SkipBackup = value; }

        public int PingMaxValue { get => Item.PingMaxValue; set => Item.PingMaxValue = value; }

        public int UsagePercentMaxValue { get => Item.UsagePercentMaxValue; set => Item.UsagePercentMaxValue = value; }

        public int BackupSizeThreshold { get => Item.BackupSizeThreshold; set => Item.BackupSizeThreshold = value; }

        public int EstTimeMaxValueBelowThreshold { get => Item.EstTimeMaxValueBelowThreshold; set => Item.EstTimeMaxValueBelowThreshold = value; }

        public int EstTimeMaxValueOverThreshold { get => Item.EstTimeMaxValueOverThreshold; set => Item.EstTimeMaxValueOverThreshold = value; }

        public int RetryInterval { get => Item.RetryInterval; set => Item.RetryInterval = value; }

        public int RetryTimes { get => Item.RetryTimes; set => Item.RetryTimes = value; }

        public List<string> IPRange { get => Item.IPRange; set => Item.IPRange = value; }
    }
}
