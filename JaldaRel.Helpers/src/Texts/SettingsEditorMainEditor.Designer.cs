namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class SettingsEditorMainEditor {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal SettingsEditorMainEditor() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.SettingsEditorMainEditor", typeof(SettingsEditorMainEditor).Assembly);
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

            public static string btnAdd {
                get {
                    return ResourceManager.GetString("btnAdd", resourceCulture);
                }
            }

            public static string btnClone {
                get {
                    return ResourceManager.GetString("btnClone", resourceCulture);
                }
            }

            public static string btnOpenConfig {
                get {
                    return ResourceManager.GetString("btnOpenConfig", resourceCulture);
                }
            }

            public static string btnRemove {
                get {
                    return ResourceManager.GetString("btnRemove", resourceCulture);
                }
            }

            public static string btnSave {
                get {
                    return ResourceManager.GetString("btnSave", resourceCulture);
                }
            }

            public static string btnShowGlobalParameters {
                get {
                    return ResourceManager.GetString("btnShowGlobalParameters", resourceCulture);
                }
            }

            public static string btnShowProfileParameters {
                get {
                    return ResourceManager.GetString("btnShowProfileParameters", resourceCulture);
                }
            }

            public static string clmValueText {
                get {
                    return ResourceManager.GetString("clmValueText", resourceCulture);
                }
            }

            public static string lblLoadedConfig {
                get {
                    return ResourceManager.GetString("lblLoadedConfig", resourceCulture);
                }
            }

            public static string lblParametersShown {
                get {
                    return ResourceManager.GetString("lblParametersShown", resourceCulture);
                }
            }

            public static string lblProfileList {
                get {
                    return ResourceManager.GetString("lblProfileList", resourceCulture);
                }
            }

            public static string msgCloneProfile {
                get {
                    return ResourceManager.GetString("msgCloneProfile", resourceCulture);
                }
            }

            public static string msgConfigFileNotFound {
                get {
                    return ResourceManager.GetString("msgConfigFileNotFound", resourceCulture);
                }
            }

            public static string msgNotaConfigFile {
                get {
                    return ResourceManager.GetString("msgNotaConfigFile", resourceCulture);
                }
            }

            public static string msgRemoveProfile {
                get {
                    return ResourceManager.GetString("msgRemoveProfile", resourceCulture);
                }
            }

            public static string msgSavedSuccessfully {
                get {
                    return ResourceManager.GetString("msgSavedSuccessfully", resourceCulture);
                }
            }

            public static string msgSelectConfigFile {
                get {
                    return ResourceManager.GetString("msgSelectConfigFile", resourceCulture);
                }
            }

            public static string ShownGlobalParameters {
                get {
                    return ResourceManager.GetString("ShownGlobalParameters", resourceCulture);
                }
            }

            public static string ShownSelectedProfile {
                get {
                    return ResourceManager.GetString("ShownSelectedProfile", resourceCulture);
                }
            }
        }
    }
}
