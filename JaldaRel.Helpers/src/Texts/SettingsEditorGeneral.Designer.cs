namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class SettingsEditorGeneral {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal SettingsEditorGeneral() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.SettingsEditorGeneral", typeof(SettingsEditorGeneral).Assembly);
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

            public static string btnCancel {
                get {
                    return ResourceManager.GetString("btnCancel", resourceCulture);
                }
            }

            public static string btnOkay {
                get {
                    return ResourceManager.GetString("btnOkay", resourceCulture);
                }
            }

            public static string msgSetDefaultValue {
                get {
                    return ResourceManager.GetString("msgSetDefaultValue", resourceCulture);
                }
            }

            public static string Title {
                get {
                    return ResourceManager.GetString("Title", resourceCulture);
                }
            }
        }
    }
}
