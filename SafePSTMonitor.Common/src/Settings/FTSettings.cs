using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using SafePSTMonitor.Common.SpbClient.Data;

namespace JaldaRel.Settings
{
    public delegate void SettingsChangedEventHandler();

    /// <summary>
    /// The general settings and the profiles, kept in the XML file Settings.config in the
    /// program's settings folder (%APPDATA%\braveBex\(product)\Settings). A missing or unreadable
    /// file gives the defaults. Values the general settings don't set are read from the defaults
    /// of DefaultsManager (Default).
    /// </summary>
    public class FTSettings : FTSettingsBase
    {
        private const string SettingsFileName = "Settings.config";

        /// <summary>
        /// The values a user sets for his own machine. The settings hold nothing but these when
        /// nobody has configured them centrally.
        /// </summary>
        private static readonly string[] FreeParameters =
        {
            "DestinationPath", "CreateDestinationPath", "SyncInterval", "PSTToBackup", "ActivationCode", "SyncStartTime", "SkipNonLocalPSTs"
        };

        private static readonly XmlSerializer Serializer = new XmlSerializer(typeof(SpbSettings));

        private string settingsFilePath;

        public event SettingsChangedEventHandler SettingsChanged;

        /// <summary>
        /// Reads the settings of the product. With createFile a missing file is written at once
        /// with the defaults.
        /// </summary>
        public FTSettings(string productShortName, bool createFile)
            : base(null)
        {
            settingsFilePath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                "braveBex", productShortName, "Settings", SettingsFileName);
            Reload();
            if (createFile && !File.Exists(settingsFilePath))
                Save();
        }

        /// <summary>
        /// The general settings of the given file content, not bound to a file.
        /// </summary>
        internal FTSettings(SpbSettings root)
            : base(root)
        {
        }

        internal override Profile Data => Root.General;

        public override FTSettings Default => DefaultsManager.Defaults;

        /// <summary>
        /// The stored content of the file; its Profiles are the profiles.
        /// </summary>
        public SpbSettings GetSettings => Root;

        public List<FTProfile> Profiles => Root.Profiles.Select(x => new FTProfile(Root, x)).ToList();

        public string ActivationCode { get => Root.ActivationCode ?? Default.ActivationCode; set => Root.ActivationCode = value; }

        public bool ActivationIn14Days => Root.ActivationIn14Days ?? Default.ActivationIn14Days;

        public bool AllowProfileManagement { get => Root.AllowProfileManagement ?? Default.AllowProfileManagement; set => Root.AllowProfileManagement = value; }

        /// <summary>
        /// The central config this client's settings come from; empty when there is none.
        /// </summary>
        public string ConfigPath { get => Root.ConfigPath ?? Default.ConfigPath; set => Root.ConfigPath = value; }

        /// <summary>Minutes.</summary>
        public int DelayWhenStartedWithWindows { get => Root.DelayWhenStartedWithWindows ?? Default.DelayWhenStartedWithWindows; set => Root.DelayWhenStartedWithWindows = value; }

        public string DetailLogPath { get => Root.DetailLogPath ?? Default.DetailLogPath; set => Root.DetailLogPath = value; }

        public bool HideGUI { get => Root.HideGUI ?? Default.HideGUI; set => Root.HideGUI = value; }

        public string ServiceHost { get => Root.ServiceHost ?? Default.ServiceHost; set => Root.ServiceHost = value; }

        public int ServicePort { get => Root.ServicePort ?? Default.ServicePort; set => Root.ServicePort = value; }

        public bool StartWithWindows { get => Root.StartWithWindows ?? Default.StartWithWindows; set => Root.StartWithWindows = value; }

        public bool UseMonitoringServiceActivation { get => Root.UseMonitoringServiceActivation ?? Default.UseMonitoringServiceActivation; set => Root.UseMonitoringServiceActivation = value; }

        /// <summary>
        /// Legacy schedule in hours, 0 for none; setting 0 removes it.
        /// </summary>
        public int SyncInterval { get => Root.SyncInterval ?? 0; set => Root.SyncInterval = value == 0 ? (int?)null : value; }

        /// <summary>
        /// Legacy schedule in minutes, 0 for none; setting 0 removes it.
        /// </summary>
        public int SyncIntervalMinutes { get => Root.SyncIntervalMinutes ?? 0; set => Root.SyncIntervalMinutes = value == 0 ? (int?)null : value; }

        /// <summary>
        /// Legacy schedule start time.
        /// </summary>
        public DateTime? SyncStartTime
        {
            get
            {
                DateTime start;
                return DateTime.TryParse(Root.SyncStartTime, out start) ? start : (DateTime?)null;
            }
            set { Root.SyncStartTime = value?.ToString("HH:mm:ss", CultureInfo.InvariantCulture); }
        }

        /// <summary>
        /// True when the general settings set no value but the ones a user sets for himself.
        /// </summary>
        public bool FreeParametersOnly => !SetNames(Root).Concat(SetNames(Root.General))
            .Except(new[] { "General", "Profiles", "Other", "Name", "Disabled" }).Except(FreeParameters).Any();

        public override bool IsDefault(string name)
        {
            PropertyInfo property = typeof(SpbSettings).GetProperty(name);
            return property != null ? property.GetValue(Root) == null : base.IsDefault(name);
        }

        /// <summary>
        /// True when the file can be read as settings.
        /// </summary>
        public static bool ValidSettingsFile(string path)
        {
            try
            {
                using (FileStream stream = File.OpenRead(path))
                    Serializer.Deserialize(stream);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        public void Reload()
        {
            Reload(settingsFilePath);
        }

        /// <summary>
        /// Reads the given file, which from now on is the one Save writes.
        /// </summary>
        public void Reload(string path)
        {
            settingsFilePath = path;
            Root = null;
            if (File.Exists(path))
            {
                try
                {
                    XmlDocument document = new XmlDocument();
                    document.Load(path);
                    Root = (SpbSettings)Serializer.Deserialize(new XmlNodeReader(document));
                    ClearAbsentLists(document.DocumentElement["General"], Root.General);
                    List<XmlElement> profiles = document.DocumentElement["Profiles"]?.ChildNodes.OfType<XmlElement>().ToList();
                    for (int i = 0; i < Root.Profiles.Count; i++)
                        ClearAbsentLists(profiles[i], Root.Profiles[i]);
                }
                catch (Exception ex) when (ex is XmlException || ex is InvalidOperationException)
                {
                    Root = null;
                }
            }
            Root = Root ?? new SpbSettings();
            if (DefaultsManager.OldConfig)
                TakeOldConfig(Root);
        }

        public void Save()
        {
            Save(string.Empty, null);
        }

        /// <summary>
        /// Writes data (the current settings when Nothing) to path (the current file when empty).
        /// Only the values that are set are written.
        /// </summary>
        public void Save(string path, SpbSettings data)
        {
            if (!string.IsNullOrEmpty(path))
                settingsFilePath = path;
            if (data != null)
                Root = data;

            XmlDocument document = ToXml(Serializer, Root);
            document.InsertBefore(document.CreateXmlDeclaration("1.0", "utf-8", null), document.DocumentElement);
            Directory.CreateDirectory(Path.GetDirectoryName(settingsFilePath));
            document.Save(settingsFilePath);
            SettingsChanged?.Invoke();
        }

        /// <summary>
        /// A copy of a profile with the same values set.
        /// </summary>
        internal static Profile Copy(Profile profile)
        {
            XmlSerializer serializer = new XmlSerializer(typeof(Profile));
            XmlDocument document = ToXml(serializer, profile);
            Profile copy = (Profile)serializer.Deserialize(new XmlNodeReader(document));
            ClearAbsentLists(document.DocumentElement, copy);
            return copy;
        }

        /// <summary>
        /// The XML of data without the values that are not set.
        /// </summary>
        private static XmlDocument ToXml(XmlSerializer serializer, object data)
        {
            XmlDocument document = new XmlDocument();
            using (XmlWriter writer = document.CreateNavigator().AppendChild())
                serializer.Serialize(writer, data);
            XmlNamespaceManager namespaces = new XmlNamespaceManager(document.NameTable);
            namespaces.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance");
            foreach (XmlNode node in document.SelectNodes("//*[@xsi:nil='true']", namespaces))
                node.ParentNode.RemoveChild(node);
            return document;
        }

        /// <summary>
        /// XmlSerializer gives a list the file doesn't hold as an empty list; it is not set.
        /// </summary>
        private static void ClearAbsentLists(XmlElement element, Profile profile)
        {
            foreach (PropertyInfo property in typeof(Profile).GetProperties().Where(x => x.PropertyType.IsGenericType && x.PropertyType.GetGenericTypeDefinition() == typeof(List<>)))
            {
                if (element?[property.Name] == null)
                    property.SetValue(profile, null);
            }
        }

        private static IEnumerable<string> SetNames(object data)
        {
            return data.GetType().GetProperties().Where(x => x.GetValue(data) != null).Select(x => x.Name);
        }

        /// <summary>
        /// Takes the values of the older form of the file (Settings/MainSettings, as
        /// FTSettingsProvider wrote it) that the settings don't set, then drops that form.
        /// </summary>
        private static void TakeOldConfig(SpbSettings root)
        {
            XmlElement oldConfig = root.Other?.FirstOrDefault(x => x.Name == "MainSettings");
            if (oldConfig == null)
                return;

            foreach (XmlElement element in oldConfig.ChildNodes.OfType<XmlElement>())
            {
                string name = element.Name == "FileNameFilter" ? "FileNameFilters" : element.Name;
                object target = root;
                PropertyInfo property = typeof(SpbSettings).GetProperty(name);
                if (property == null)
                {
                    target = root.General;
                    property = typeof(Profile).GetProperty(name);
                }
                if (property == null || property.GetValue(target) != null)
                    continue;

                Type type = Nullable.GetUnderlyingType(property.PropertyType) ?? property.PropertyType;
                string text = element.InnerText.Trim();
                try
                {
                    if (type == typeof(List<string>))
                        property.SetValue(target, element.ChildNodes.OfType<XmlElement>().Any()
                            ? element.ChildNodes.OfType<XmlElement>().Select(x => x.InnerText.Trim()).Distinct().ToList()
                            : text.Length > 0 ? new List<string> { text } : new List<string>());
                    else if (type.IsEnum)
                        property.SetValue(target, Enum.Parse(type, text, true));
                    else
                        property.SetValue(target, Convert.ChangeType(text, type, CultureInfo.InvariantCulture));
                }
                catch (Exception)
                {
                    // A value the old reader could not convert either keeps the default.
                }
            }
            root.Other = root.Other.Where(x => x != oldConfig).ToArray();
        }
    }
}
