namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class FormSettings {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal FormSettings() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormSettings", typeof(FormSettings).Assembly);
                        resourceMan = temp;
                    }
                    return resourceMan;
                }
            }

            /// <summary>
            ///   Overrides the current thread's CurrentUICulture property for all
            ///   resource lookups using this strongly typed resource class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Globalization.CultureInfo Culture {
                get {
                    return resourceCulture;
                }
                set {
                    resourceCulture = value;
                }
            }

            public static string ActivateHyperlink {
                get {
                    return ResourceManager.GetString("ActivateHyperlink", resourceCulture);
                }
            }

            public static string AdCloseTooltip {
                get {
                    return ResourceManager.GetString("AdCloseTooltip", resourceCulture);
                }
            }

            public static string BackupFailedConnectionSlow {
                get {
                    return ResourceManager.GetString("BackupFailedConnectionSlow", resourceCulture);
                }
            }

            public static string BackupStartFailedConnectionSlow {
                get {
                    return ResourceManager.GetString("BackupStartFailedConnectionSlow", resourceCulture);
                }
            }

            public static string BackupStartFailedUnsuitableConnection {
                get {
                    return ResourceManager.GetString("BackupStartFailedUnsuitableConnection", resourceCulture);
                }
            }

            public static string ButtonCloseText {
                get {
                    return ResourceManager.GetString("ButtonCloseText", resourceCulture);
                }
            }

            public static string ButtonHelpText {
                get {
                    return ResourceManager.GetString("ButtonHelpText", resourceCulture);
                }
            }

            public static string ButtonOptionsText {
                get {
                    return ResourceManager.GetString("ButtonOptionsText", resourceCulture);
                }
            }

            public static string ButtonStartBackupText {
                get {
                    return ResourceManager.GetString("ButtonStartBackupText", resourceCulture);
                }
            }

            public static string ButtonStopBackupText {
                get {
                    return ResourceManager.GetString("ButtonStopBackupText", resourceCulture);
                }
            }

            public static string DestinationChange {
                get {
                    return ResourceManager.GetString("DestinationChange", resourceCulture);
                }
            }

            public static string DestinationCopy {
                get {
                    return ResourceManager.GetString("DestinationCopy", resourceCulture);
                }
            }

            public static string DestinationExplore {
                get {
                    return ResourceManager.GetString("DestinationExplore", resourceCulture);
                }
            }

            public static string DestinationLabelText {
                get {
                    return ResourceManager.GetString("DestinationLabelText", resourceCulture);
                }
            }

            public static string DestinationPathClickHereToEnterPath {
                get {
                    return ResourceManager.GetString("DestinationPathClickHereToEnterPath", resourceCulture);
                }
            }

            public static string DestinationPathDialogDescription {
                get {
                    return ResourceManager.GetString("DestinationPathDialogDescription", resourceCulture);
                }
            }

            public static string LastBackupLabelText {
                get {
                    return ResourceManager.GetString("LastBackupLabelText", resourceCulture);
                }
            }

            public static string MeText {
                get {
                    return ResourceManager.GetString("MeText", resourceCulture);
                }
            }

            public static string MoreInfoText {
                get {
                    return ResourceManager.GetString("MoreInfoText", resourceCulture);
                }
            }

            public static string NextBackupTimeLabel {
                get {
                    return ResourceManager.GetString("NextBackupTimeLabel", resourceCulture);
                }
            }

            public static string NoFilesToBackup {
                get {
                    return ResourceManager.GetString("NoFilesToBackup", resourceCulture);
                }
            }

            public static string NoLastBackupTime {
                get {
                    return ResourceManager.GetString("NoLastBackupTime", resourceCulture);
                }
            }

            public static string NoNextBackupTime {
                get {
                    return ResourceManager.GetString("NoNextBackupTime", resourceCulture);
                }
            }

            public static string NotActivatedWarning {
                get {
                    return ResourceManager.GetString("NotActivatedWarning", resourceCulture);
                }
            }

            public static string RetryHyperlink {
                get {
                    return ResourceManager.GetString("RetryHyperlink", resourceCulture);
                }
            }

            public static string StatusLabelText {
                get {
                    return ResourceManager.GetString("StatusLabelText", resourceCulture);
                }
            }

            public static string TitleText {
                get {
                    return ResourceManager.GetString("TitleText", resourceCulture);
                }
            }
        }
    }
}
