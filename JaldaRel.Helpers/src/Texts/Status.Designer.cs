namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class Status {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal Status() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.Status", typeof(Status).Assembly);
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

            public static string BackupFailed {
                get {
                    return ResourceManager.GetString("BackupFailed", resourceCulture);
                }
            }

            public static string BackupInProgress {
                get {
                    return ResourceManager.GetString("BackupInProgress", resourceCulture);
                }
            }

            public static string DestinationPathNotAvailable {
                get {
                    return ResourceManager.GetString("DestinationPathNotAvailable", resourceCulture);
                }
            }

            public static string FailedToStartBackup {
                get {
                    return ResourceManager.GetString("FailedToStartBackup", resourceCulture);
                }
            }

            public static string Idle {
                get {
                    return ResourceManager.GetString("Idle", resourceCulture);
                }
            }

            public static string LastBackup {
                get {
                    return ResourceManager.GetString("LastBackup", resourceCulture);
                }
            }

            public static string None {
                get {
                    return ResourceManager.GetString("None", resourceCulture);
                }
            }

            public static string Suspended {
                get {
                    return ResourceManager.GetString("Suspended", resourceCulture);
                }
            }
        }
    }
}
