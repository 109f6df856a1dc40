namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class SettingsEditorColumnNames {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal SettingsEditorColumnNames() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.SettingsEditorColumnNames", typeof(SettingsEditorColumnNames).Assembly);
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

            public static string clmDefaultValue {
                get {
                    return ResourceManager.GetString("clmDefaultValue", resourceCulture);
                }
            }

            public static string clmParameterName {
                get {
                    return ResourceManager.GetString("clmParameterName", resourceCulture);
                }
            }

            public static string clmProfileDisabled {
                get {
                    return ResourceManager.GetString("clmProfileDisabled", resourceCulture);
                }
            }

            public static string clmProfileName {
                get {
                    return ResourceManager.GetString("clmProfileName", resourceCulture);
                }
            }

            public static string clmValue {
                get {
                    return ResourceManager.GetString("clmValue", resourceCulture);
                }
            }
        }
    }
}
