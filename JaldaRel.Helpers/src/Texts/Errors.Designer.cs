namespace JaldaRel.Helpers {
    using System;


    public static partial class Texts {

        /// <summary>
        ///   A strongly-typed resource class, for looking up localized strings, etc.
        /// </summary>
        public class Errors {

            private static global::System.Resources.ResourceManager resourceMan;

            private static global::System.Globalization.CultureInfo resourceCulture;

            internal Errors() {
            }

            /// <summary>
            ///   Returns the cached ResourceManager instance used by this class.
            /// </summary>
            [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
            public static global::System.Resources.ResourceManager ResourceManager {
                get {
                    if (object.ReferenceEquals(resourceMan, null)) {
                        global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("JaldaRel.Helpers.Texts.Errors", typeof(Errors).Assembly);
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

            public static string Act1 {
                get {
                    return ResourceManager.GetString("Act1", resourceCulture);
                }
            }

            public static string Act2 {
                get {
                    return ResourceManager.GetString("Act2", resourceCulture);
                }
            }

            public static string Act3 {
                get {
                    return ResourceManager.GetString("Act3", resourceCulture);
                }
            }

            public static string ActErrCode1 {
                get {
                    return ResourceManager.GetString("ActErrCode1", resourceCulture);
                }
            }

            public static string ActErrCode2 {
                get {
                    return ResourceManager.GetString("ActErrCode2", resourceCulture);
                }
            }

            public static string ActErrCode3 {
                get {
                    return ResourceManager.GetString("ActErrCode3", resourceCulture);
                }
            }

            public static string ActErrCode4 {
                get {
                    return ResourceManager.GetString("ActErrCode4", resourceCulture);
                }
            }

            public static string ActErrCode5 {
                get {
                    return ResourceManager.GetString("ActErrCode5", resourceCulture);
                }
            }

            public static string ApplicationClosed {
                get {
                    return ResourceManager.GetString("ApplicationClosed", resourceCulture);
                }
            }

            public static string ApplicationStarted {
                get {
                    return ResourceManager.GetString("ApplicationStarted", resourceCulture);
                }
            }

            public static string AutoRunErr1 {
                get {
                    return ResourceManager.GetString("AutoRunErr1", resourceCulture);
                }
            }

            public static string AutoRunErr2 {
                get {
                    return ResourceManager.GetString("AutoRunErr2", resourceCulture);
                }
            }

            public static string BackupSkipped {
                get {
                    return ResourceManager.GetString("BackupSkipped", resourceCulture);
                }
            }

            public static string ChangesSearchDiskSpace {
                get {
                    return ResourceManager.GetString("ChangesSearchDiskSpace", resourceCulture);
                }
            }

            public static string ConnectedToService {
                get {
                    return ResourceManager.GetString("ConnectedToService", resourceCulture);
                }
            }

            public static string CouldNotConnectToService {
                get {
                    return ResourceManager.GetString("CouldNotConnectToService", resourceCulture);
                }
            }

            public static string CouldNotParseClientID {
                get {
                    return ResourceManager.GetString("CouldNotParseClientID", resourceCulture);
                }
            }

            public static string CouldNotSaveClientID {
                get {
                    return ResourceManager.GetString("CouldNotSaveClientID", resourceCulture);
                }
            }

            public static string CouldNotSchedule {
                get {
                    return ResourceManager.GetString("CouldNotSchedule", resourceCulture);
                }
            }

            public static string DbErr1 {
                get {
                    return ResourceManager.GetString("DbErr1", resourceCulture);
                }
            }

            public static string DbErr2 {
                get {
                    return ResourceManager.GetString("DbErr2", resourceCulture);
                }
            }

            public static string DestFldNotAvail {
                get {
                    return ResourceManager.GetString("DestFldNotAvail", resourceCulture);
                }
            }

            public static string DestFldNotAvail2 {
                get {
                    return ResourceManager.GetString("DestFldNotAvail2", resourceCulture);
                }
            }

            public static string ErrorRetrievingSourceFolder {
                get {
                    return ResourceManager.GetString("ErrorRetrievingSourceFolder", resourceCulture);
                }
            }

            public static string FreeEditionOL2000 {
                get {
                    return ResourceManager.GetString("FreeEditionOL2000", resourceCulture);
                }
            }

            public static string IndexingCriticalFailure {
                get {
                    return ResourceManager.GetString("IndexingCriticalFailure", resourceCulture);
                }
            }

            public static string LostConnectionToService {
                get {
                    return ResourceManager.GetString("LostConnectionToService", resourceCulture);
                }
            }

            public static string ModifiedItemCopyDiskSpace {
                get {
                    return ResourceManager.GetString("ModifiedItemCopyDiskSpace", resourceCulture);
                }
            }

            public static string NewItemCopyDiskSpace {
                get {
                    return ResourceManager.GetString("NewItemCopyDiskSpace", resourceCulture);
                }
            }

            public static string NoConnectionToService {
                get {
                    return ResourceManager.GetString("NoConnectionToService", resourceCulture);
                }
            }

            public static string NoOutlookOrNotDefault {
                get {
                    return ResourceManager.GetString("NoOutlookOrNotDefault", resourceCulture);
                }
            }

            public static string NoOutlookOrNotDefaultMsgBox {
                get {
                    return ResourceManager.GetString("NoOutlookOrNotDefaultMsgBox", resourceCulture);
                }
            }

            public static string NoOutlookOrNotDefaultMsgBoxTitle {
                get {
                    return ResourceManager.GetString("NoOutlookOrNotDefaultMsgBoxTitle", resourceCulture);
                }
            }

            public static string NoRedemption {
                get {
                    return ResourceManager.GetString("NoRedemption", resourceCulture);
                }
            }

            public static string NoRedemptionMsgBox {
                get {
                    return ResourceManager.GetString("NoRedemptionMsgBox", resourceCulture);
                }
            }

            public static string NoRedemptionMsgBoxTitle {
                get {
                    return ResourceManager.GetString("NoRedemptionMsgBoxTitle", resourceCulture);
                }
            }

            public static string NoStores {
                get {
                    return ResourceManager.GetString("NoStores", resourceCulture);
                }
            }

            public static string PortNotPossitiveNumber {
                get {
                    return ResourceManager.GetString("PortNotPossitiveNumber", resourceCulture);
                }
            }

            public static string RetrievedID {
                get {
                    return ResourceManager.GetString("RetrievedID", resourceCulture);
                }
            }

            public static string ServiceConnectionLicenseError {
                get {
                    return ResourceManager.GetString("ServiceConnectionLicenseError", resourceCulture);
                }
            }

            public static string ServiceConnectionLicensesExceeded {
                get {
                    return ResourceManager.GetString("ServiceConnectionLicensesExceeded", resourceCulture);
                }
            }

            public static string ServiceConnectionTrialOver {
                get {
                    return ResourceManager.GetString("ServiceConnectionTrialOver", resourceCulture);
                }
            }

            public static string ServiceNoActivationModule {
                get {
                    return ResourceManager.GetString("ServiceNoActivationModule", resourceCulture);
                }
            }

            public static string SettingsErr2 {
                get {
                    return ResourceManager.GetString("SettingsErr2", resourceCulture);
                }
            }

            public static string SettingsErr3 {
                get {
                    return ResourceManager.GetString("SettingsErr3", resourceCulture);
                }
            }

            public static string SlowConnectionDialogTimeout {
                get {
                    return ResourceManager.GetString("SlowConnectionDialogTimeout", resourceCulture);
                }
            }

            public static string SlowConnectionReport {
                get {
                    return ResourceManager.GetString("SlowConnectionReport", resourceCulture);
                }
            }

            public static string SlowConnectionReportShort {
                get {
                    return ResourceManager.GetString("SlowConnectionReportShort", resourceCulture);
                }
            }

            public static string SrcPathErr {
                get {
                    return ResourceManager.GetString("SrcPathErr", resourceCulture);
                }
            }

            public static string Stats1 {
                get {
                    return ResourceManager.GetString("Stats1", resourceCulture);
                }
            }

            public static string Stats2 {
                get {
                    return ResourceManager.GetString("Stats2", resourceCulture);
                }
            }

            public static string StoreFailed {
                get {
                    return ResourceManager.GetString("StoreFailed", resourceCulture);
                }
            }

            public static string StoreNotAvail {
                get {
                    return ResourceManager.GetString("StoreNotAvail", resourceCulture);
                }
            }

            public static string SyncDeletedFolderFailed {
                get {
                    return ResourceManager.GetString("SyncDeletedFolderFailed", resourceCulture);
                }
            }

            public static string SyncEnded1 {
                get {
                    return ResourceManager.GetString("SyncEnded1", resourceCulture);
                }
            }

            public static string SyncEnded2 {
                get {
                    return ResourceManager.GetString("SyncEnded2", resourceCulture);
                }
            }

            public static string SyncEnded3 {
                get {
                    return ResourceManager.GetString("SyncEnded3", resourceCulture);
                }
            }

            public static string SyncEnded4 {
                get {
                    return ResourceManager.GetString("SyncEnded4", resourceCulture);
                }
            }

            public static string SyncStarted {
                get {
                    return ResourceManager.GetString("SyncStarted", resourceCulture);
                }
            }

            public static string UnableToStartSync {
                get {
                    return ResourceManager.GetString("UnableToStartSync", resourceCulture);
                }
            }
        }
    }
}
