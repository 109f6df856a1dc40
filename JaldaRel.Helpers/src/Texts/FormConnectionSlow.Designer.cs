namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class FormConnectionSlow {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal FormConnectionSlow() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormConnectionSlow", typeof(FormConnectionSlow).Assembly);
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

            public static string btnCancelText {
                get {
                    return ResourceManager.GetString("btnCancelText", resourceCulture);
                }
            }

            public static string btnContinueText {
                get {
                    return ResourceManager.GetString("btnContinueText", resourceCulture);
                }
            }

            public static string doNotShowAgainText {
                get {
                    return ResourceManager.GetString("doNotShowAgainText", resourceCulture);
                }
            }

            public static string lblBodyText {
                get {
                    return ResourceManager.GetString("lblBodyText", resourceCulture);
                }
            }

            public static string lblNoteText {
                get {
                    return ResourceManager.GetString("lblNoteText", resourceCulture);
                }
            }

            public static string Text {
                get {
                    return ResourceManager.GetString("Text", resourceCulture);
                }
            }

            public static string timeOutText {
                get {
                    return ResourceManager.GetString("timeOutText", resourceCulture);
                }
            }
        }
    }
}
