namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class FormHistory {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal FormHistory() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormHistory", typeof(FormHistory).Assembly);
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

            public static string ButtonCancelText {
                get {
                    return ResourceManager.GetString("ButtonCancelText", resourceCulture);
                }
            }

            public static string ButtonHelpText {
                get {
                    return ResourceManager.GetString("ButtonHelpText", resourceCulture);
                }
            }

            public static string ButtonOKText {
                get {
                    return ResourceManager.GetString("ButtonOKText", resourceCulture);
                }
            }

            public static string GroupBoxRetentionText {
                get {
                    return ResourceManager.GetString("GroupBoxRetentionText", resourceCulture);
                }
            }

            public static string GroupBoxScheduleText {
                get {
                    return ResourceManager.GetString("GroupBoxScheduleText", resourceCulture);
                }
            }

            public static string lblQuantitySuffixText {
                get {
                    return ResourceManager.GetString("lblQuantitySuffixText", resourceCulture);
                }
            }

            public static string lblSizeSuffixText {
                get {
                    return ResourceManager.GetString("lblSizeSuffixText", resourceCulture);
                }
            }

            public static string LimitQuantityText {
                get {
                    return ResourceManager.GetString("LimitQuantityText", resourceCulture);
                }
            }

            public static string LimitSpaceText {
                get {
                    return ResourceManager.GetString("LimitSpaceText", resourceCulture);
                }
            }

            public static string MeText {
                get {
                    return ResourceManager.GetString("MeText", resourceCulture);
                }
            }
        }
    }
}
