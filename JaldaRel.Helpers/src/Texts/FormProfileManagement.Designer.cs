namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class FormProfileManagement {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal FormProfileManagement() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormProfileManagement", typeof(FormProfileManagement).Assembly);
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

            public static string ButtonClose {
                get {
                    return ResourceManager.GetString("ButtonClose", resourceCulture);
                }
            }

            public static string ButtonHelp {
                get {
                    return ResourceManager.GetString("ButtonHelp", resourceCulture);
                }
            }

            public static string Description {
                get {
                    return ResourceManager.GetString("Description", resourceCulture);
                }
            }

            public static string ItemStatusDisabled {
                get {
                    return ResourceManager.GetString("ItemStatusDisabled", resourceCulture);
                }
            }

            public static string ItemStatusEnabled {
                get {
                    return ResourceManager.GetString("ItemStatusEnabled", resourceCulture);
                }
            }

            public static string ListColumnName {
                get {
                    return ResourceManager.GetString("ListColumnName", resourceCulture);
                }
            }

            public static string ListColumnStatus {
                get {
                    return ResourceManager.GetString("ListColumnStatus", resourceCulture);
                }
            }

            public static string MessageProfileRemove {
                get {
                    return ResourceManager.GetString("MessageProfileRemove", resourceCulture);
                }
            }

            public static string Title {
                get {
                    return ResourceManager.GetString("Title", resourceCulture);
                }
            }

            public static string ToolStripAdd {
                get {
                    return ResourceManager.GetString("ToolStripAdd", resourceCulture);
                }
            }

            public static string ToolStripBrowse {
                get {
                    return ResourceManager.GetString("ToolStripBrowse", resourceCulture);
                }
            }

            public static string ToolStripDelete {
                get {
                    return ResourceManager.GetString("ToolStripDelete", resourceCulture);
                }
            }

            public static string ToolStripDisable {
                get {
                    return ResourceManager.GetString("ToolStripDisable", resourceCulture);
                }
            }

            public static string ToolStripEnable {
                get {
                    return ResourceManager.GetString("ToolStripEnable", resourceCulture);
                }
            }

            public static string ToolStripSettings {
                get {
                    return ResourceManager.GetString("ToolStripSettings", resourceCulture);
                }
            }
        }
    }
}
