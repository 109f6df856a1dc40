namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class FormOptions {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal FormOptions() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.FormOptions", typeof(FormOptions).Assembly);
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

            public static string CheckBoxFriText {
                get {
                    return ResourceManager.GetString("CheckBoxFriText", resourceCulture);
                }
            }

            public static string CheckBoxMonText {
                get {
                    return ResourceManager.GetString("CheckBoxMonText", resourceCulture);
                }
            }

            public static string CheckBoxSatText {
                get {
                    return ResourceManager.GetString("CheckBoxSatText", resourceCulture);
                }
            }

            public static string CheckBoxSunText {
                get {
                    return ResourceManager.GetString("CheckBoxSunText", resourceCulture);
                }
            }

            public static string CheckBoxThuText {
                get {
                    return ResourceManager.GetString("CheckBoxThuText", resourceCulture);
                }
            }

            public static string CheckBoxTime1Text {
                get {
                    return ResourceManager.GetString("CheckBoxTime1Text", resourceCulture);
                }
            }

            public static string CheckBoxTime2Text {
                get {
                    return ResourceManager.GetString("CheckBoxTime2Text", resourceCulture);
                }
            }

            public static string CheckBoxTime3Text {
                get {
                    return ResourceManager.GetString("CheckBoxTime3Text", resourceCulture);
                }
            }

            public static string CheckBoxTueText {
                get {
                    return ResourceManager.GetString("CheckBoxTueText", resourceCulture);
                }
            }

            public static string CheckBoxWedText {
                get {
                    return ResourceManager.GetString("CheckBoxWedText", resourceCulture);
                }
            }

            public static string LabelAtTimeText {
                get {
                    return ResourceManager.GetString("LabelAtTimeText", resourceCulture);
                }
            }

            public static string LabelDay1Text {
                get {
                    return ResourceManager.GetString("LabelDay1Text", resourceCulture);
                }
            }

            public static string LabelDayText {
                get {
                    return ResourceManager.GetString("LabelDayText", resourceCulture);
                }
            }

            public static string LabelMonthText {
                get {
                    return ResourceManager.GetString("LabelMonthText", resourceCulture);
                }
            }

            public static string LabelTab1EveryText {
                get {
                    return ResourceManager.GetString("LabelTab1EveryText", resourceCulture);
                }
            }

            public static string LabelWeekText {
                get {
                    return ResourceManager.GetString("LabelWeekText", resourceCulture);
                }
            }

            public static string RadioButtonDailyText {
                get {
                    return ResourceManager.GetString("RadioButtonDailyText", resourceCulture);
                }
            }

            public static string RadioButtonMonthlyText {
                get {
                    return ResourceManager.GetString("RadioButtonMonthlyText", resourceCulture);
                }
            }

            public static string RadioButtonWeeklyText {
                get {
                    return ResourceManager.GetString("RadioButtonWeeklyText", resourceCulture);
                }
            }
        }
    }
}
