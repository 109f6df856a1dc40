using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace SafePSTMonitor.Common.SpbClient.Data
{
    /// <summary>
    /// The content of Settings.config: the values only the general settings have, the general
    /// values a profile falls back to, and the profiles. A value left empty (null) takes the
    /// default.
    /// </summary>
    [XmlRoot("Settings")]
    public class SpbSettings
    {
        public SpbSettings()
        {
            General = new Profile();
            Profiles = new List<Profile>();
        }

        public string ActivationCode { get; set; }

        public bool? ActivationIn14Days { get; set; }

        public bool? AllowProfileManagement { get; set; }

        public string ConfigPath { get; set; }

        public int? DelayWhenStartedWithWindows { get; set; }

        public string DetailLogPath { get; set; }

        public bool? HideGUI { get; set; }

        public string ServiceHost { get; set; }

        public int? ServicePort { get; set; }

        public bool? StartWithWindows { get; set; }

        public bool? UseMonitoringServiceActivation { get; set; }

        /// <summary>Legacy schedule: hours.</summary>
        public int? SyncInterval { get; set; }

        /// <summary>Legacy schedule: minutes.</summary>
        public int? SyncIntervalMinutes { get; set; }

        /// <summary>Legacy schedule: start time.</summary>
        public string SyncStartTime { get; set; }

        public Profile General { get; set; }

        public List<Profile> Profiles { get; set; }

        /// <summary>
        /// Elements this form doesn't know, e.g. the MainSettings of the older form of the file;
        /// they are written back as they were read.
        /// </summary>
        [XmlAnyElement]
        public XmlElement[] Other { get; set; }
    }
}
