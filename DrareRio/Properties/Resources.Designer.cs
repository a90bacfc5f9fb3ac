//------------------------------------------------------------------------------
// The strongly typed class of Properties/Resources.resx: the app's English text, looked up in
// the culture that Culture sets (MainViewModel sets it from Settings.UserCulture at start).
//------------------------------------------------------------------------------

namespace DrareRio.Properties {
    using System.Globalization;
    using System.Resources;

    public class Resources {

        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        internal Resources() {
        }

        public static ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new ResourceManager("DrareRio.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        /// <summary>
        /// Null until set: then the lookups use the current UI culture.
        /// </summary>
        public static CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        public static string AccessMode => ResourceManager.GetString("AccessMode", resourceCulture);

        public static string Acm => ResourceManager.GetString("Acm", resourceCulture);

        public static string Add => ResourceManager.GetString("Add", resourceCulture);

        public static string AddRFNMConfig => ResourceManager.GetString("AddRFNMConfig", resourceCulture);

        public static string AlwaysOff => ResourceManager.GetString("AlwaysOff", resourceCulture);

        public static string AlwaysOn => ResourceManager.GetString("AlwaysOn", resourceCulture);

        public static string Backup => ResourceManager.GetString("Backup", resourceCulture);

        public static string BackupFailed => ResourceManager.GetString("BackupFailed", resourceCulture);

        public static string BackupSavedSuccessfully => ResourceManager.GetString("BackupSavedSuccessfully", resourceCulture);

        public static string BadLogin => ResourceManager.GetString("BadLogin", resourceCulture);

        public static string Battery => ResourceManager.GetString("Battery", resourceCulture);

        public static string BodyNumber => ResourceManager.GetString("BodyNumber", resourceCulture);

        public static string ClearEventsList => ResourceManager.GetString("ClearEventsList", resourceCulture);

        public static string ClosePermanently => ResourceManager.GetString("ClosePermanently", resourceCulture);

        public static string CollapseAll => ResourceManager.GetString("CollapseAll", resourceCulture);

        public static string Commands => ResourceManager.GetString("Commands", resourceCulture);

        public static string Config => ResourceManager.GetString("Config", resourceCulture);

        public static string ConfirmationForgetForce => ResourceManager.GetString("ConfirmationForgetForce", resourceCulture);

        public static string ConfirmationForgetForceAll => ResourceManager.GetString("ConfirmationForgetForceAll", resourceCulture);

        public static string ConfirmationForgetForceAllTags => ResourceManager.GetString("ConfirmationForgetForceAllTags", resourceCulture);

        public static string Couple => ResourceManager.GetString("Couple", resourceCulture);

        public static string Coupling => ResourceManager.GetString("Coupling", resourceCulture);

        public static string CouplingDecoupling => ResourceManager.GetString("CouplingDecoupling", resourceCulture);

        public static string Cylinder => ResourceManager.GetString("Cylinder", resourceCulture);

        public static string CylinderV2 => ResourceManager.GetString("CylinderV2", resourceCulture);

        public static string Dangerous => ResourceManager.GetString("Dangerous", resourceCulture);

        public static string Day => ResourceManager.GetString("Day", resourceCulture);

        public static string Days => ResourceManager.GetString("Days", resourceCulture);

        public static string Dead => ResourceManager.GetString("Dead", resourceCulture);

        public static string Decoupling => ResourceManager.GetString("Decoupling", resourceCulture);

        public static string Delete => ResourceManager.GetString("Delete", resourceCulture);

        public static string DeleteAllOssDoorQuestion => ResourceManager.GetString("DeleteAllOssDoorQuestion", resourceCulture);

        public static string DeleteDaySchedule => ResourceManager.GetString("DeleteDaySchedule", resourceCulture);

        public static string DeleteHoliday => ResourceManager.GetString("DeleteHoliday", resourceCulture);

        public static string DeleteOSSDoor => ResourceManager.GetString("DeleteOSSDoor", resourceCulture);

        public static string DeleteSpecialCards => ResourceManager.GetString("DeleteSpecialCards", resourceCulture);

        public static string DeleteTag => ResourceManager.GetString("DeleteTag", resourceCulture);

        public static string DeleteWekkSchedule => ResourceManager.GetString("DeleteWekkSchedule", resourceCulture);

        public static string Device => ResourceManager.GetString("Device", resourceCulture);

        public static string DeviceAlreadyExist => ResourceManager.GetString("DeviceAlreadyExist", resourceCulture);

        public static string DeviceCoupling => ResourceManager.GetString("DeviceCoupling", resourceCulture);

        public static string DeviceDecoupling => ResourceManager.GetString("DeviceDecoupling", resourceCulture);

        public static string DeviceIpAlreadyExist => ResourceManager.GetString("DeviceIpAlreadyExist", resourceCulture);

        public static string DeviceIpAlreadyExistTitle => ResourceManager.GetString("DeviceIpAlreadyExistTitle", resourceCulture);

        public static string Devices => ResourceManager.GetString("Devices", resourceCulture);

        public static string Disconnected => ResourceManager.GetString("Disconnected", resourceCulture);

        public static string EnterPassword => ResourceManager.GetString("EnterPassword", resourceCulture);

        public static string EnterSoltedorBridgeIp => ResourceManager.GetString("EnterSoltedorBridgeIp", resourceCulture);

        public static string EnterUsername => ResourceManager.GetString("EnterUsername", resourceCulture);

        public static string Error => ResourceManager.GetString("Error", resourceCulture);

        public static string ErrorAddTag => ResourceManager.GetString("ErrorAddTag", resourceCulture);

        public static string ErrorAddTagwithMsg => ResourceManager.GetString("ErrorAddTagwithMsg", resourceCulture);

        public static string ErrorAutodetect => ResourceManager.GetString("ErrorAutodetect", resourceCulture);

        public static string ErrorDates => ResourceManager.GetString("ErrorDates", resourceCulture);

        public static string ErrorDeviceNotDeleted => ResourceManager.GetString("ErrorDeviceNotDeleted", resourceCulture);

        public static string ErrorEmptyMarterCard => ResourceManager.GetString("ErrorEmptyMarterCard", resourceCulture);

        public static string ErrorFile => ResourceManager.GetString("ErrorFile", resourceCulture);

        public static string ErrorInvalidValue => ResourceManager.GetString("ErrorInvalidValue", resourceCulture);

        public static string ErrorInvalidValueTimespan => ResourceManager.GetString("ErrorInvalidValueTimespan", resourceCulture);

        public static string ErrorLoadingDoorFile => ResourceManager.GetString("ErrorLoadingDoorFile", resourceCulture);

        public static string ErrorRadioTest => ResourceManager.GetString("ErrorRadioTest", resourceCulture);

        public static string ErrorReadersInput => ResourceManager.GetString("ErrorReadersInput", resourceCulture);

        public static string ErrorReadOnly => ResourceManager.GetString("ErrorReadOnly", resourceCulture);

        public static string ErrorRestore => ResourceManager.GetString("ErrorRestore", resourceCulture);

        public static string ErrorSendRequest => ResourceManager.GetString("ErrorSendRequest", resourceCulture);

        public static string ErrorTime => ResourceManager.GetString("ErrorTime", resourceCulture);

        public static string ErrorWithMessage => ResourceManager.GetString("ErrorWithMessage", resourceCulture);

        public static string Event => ResourceManager.GetString("Event", resourceCulture);

        public static string Events => ResourceManager.GetString("Events", resourceCulture);

        public static string ExecutableNotFound => ResourceManager.GetString("ExecutableNotFound", resourceCulture);

        public static string ExpandAll => ResourceManager.GetString("ExpandAll", resourceCulture);

        public static string ExportFailed => ResourceManager.GetString("ExportFailed", resourceCulture);

        public static string ExportSuccess => ResourceManager.GetString("ExportSuccess", resourceCulture);

        public static string FilterCoupling => ResourceManager.GetString("FilterCoupling", resourceCulture);

        public static string FilterDecoupling => ResourceManager.GetString("FilterDecoupling", resourceCulture);

        public static string FilterMissing => ResourceManager.GetString("FilterMissing", resourceCulture);

        public static string FilterNew => ResourceManager.GetString("FilterNew", resourceCulture);

        public static string FilterOutOfSync => ResourceManager.GetString("FilterOutOfSync", resourceCulture);

        public static string FilterSynced => ResourceManager.GetString("FilterSynced", resourceCulture);

        public static string FilterSyncing => ResourceManager.GetString("FilterSyncing", resourceCulture);

        public static string ForceAlwaysOn => ResourceManager.GetString("ForceAlwaysOn", resourceCulture);

        public static string Forget => ResourceManager.GetString("Forget", resourceCulture);

        public static string ForgetDevice => ResourceManager.GetString("ForgetDevice", resourceCulture);

        public static string ForgetForceDevice => ResourceManager.GetString("ForgetForceDevice", resourceCulture);

        public static string ForgetForceDevices => ResourceManager.GetString("ForgetForceDevices", resourceCulture);

        public static string ForgetForceTags => ResourceManager.GetString("ForgetForceTags", resourceCulture);

        public static string From => ResourceManager.GetString("From", resourceCulture);

        public static string FullReprogramming => ResourceManager.GetString("FullReprogramming", resourceCulture);

        public static string GetLogsFails => ResourceManager.GetString("GetLogsFails", resourceCulture);

        public static string GetLogsSuccess => ResourceManager.GetString("GetLogsSuccess", resourceCulture);

        public static string Guard => ResourceManager.GetString("Guard", resourceCulture);

        public static string Guardian => ResourceManager.GetString("Guardian", resourceCulture);

        public static string High => ResourceManager.GetString("High", resourceCulture);

        public static string Hour => ResourceManager.GetString("Hour", resourceCulture);

        public static string Hours => ResourceManager.GetString("Hours", resourceCulture);

        public static string Language => ResourceManager.GetString("Language", resourceCulture);

        public static string LastActivity => ResourceManager.GetString("LastActivity", resourceCulture);

        public static string LogConfiguration => ResourceManager.GetString("LogConfiguration", resourceCulture);

        public static string LogLevelMissing => ResourceManager.GetString("LogLevelMissing", resourceCulture);

        public static string Loq => ResourceManager.GetString("Loq", resourceCulture);

        public static string Low => ResourceManager.GetString("Low", resourceCulture);

        public static string Medium => ResourceManager.GetString("Medium", resourceCulture);

        public static string Missing => ResourceManager.GetString("Missing", resourceCulture);

        public static string MissingFor => ResourceManager.GetString("MissingFor", resourceCulture);

        public static string Modify => ResourceManager.GetString("Modify", resourceCulture);

        public static string ModifyRFNMConfig => ResourceManager.GetString("ModifyRFNMConfig", resourceCulture);

        public static string MsgBridgeRestoreSuccess => ResourceManager.GetString("MsgBridgeRestoreSuccess", resourceCulture);

        public static string MsgConfirmPassword => ResourceManager.GetString("MsgConfirmPassword", resourceCulture);

        public static string MsgForgetForce => ResourceManager.GetString("MsgForgetForce", resourceCulture);

        public static string MsgForgetForceAll => ResourceManager.GetString("MsgForgetForceAll", resourceCulture);

        public static string MsgForgetForceAllTags => ResourceManager.GetString("MsgForgetForceAllTags", resourceCulture);

        public static string MsgPasswordChanged => ResourceManager.GetString("MsgPasswordChanged", resourceCulture);

        public static string MsgProvideLogin => ResourceManager.GetString("MsgProvideLogin", resourceCulture);

        public static string MsgProvidePassword => ResourceManager.GetString("MsgProvidePassword", resourceCulture);

        public static string MsgTagDeleteSuccess => ResourceManager.GetString("MsgTagDeleteSuccess", resourceCulture);

        public static string MsgWrongObjectNumber => ResourceManager.GetString("MsgWrongObjectNumber", resourceCulture);

        public static string New => ResourceManager.GetString("New", resourceCulture);

        public static string NoPermission => ResourceManager.GetString("NoPermission", resourceCulture);

        public static string Normal => ResourceManager.GetString("Normal", resourceCulture);

        public static string Offline => ResourceManager.GetString("Offline", resourceCulture);

        public static string Online => ResourceManager.GetString("Online", resourceCulture);

        public static string OpenPermanently => ResourceManager.GetString("OpenPermanently", resourceCulture);

        public static string OSSConfig => ResourceManager.GetString("OSSConfig", resourceCulture);

        public static string OutOfSync => ResourceManager.GetString("OutOfSync", resourceCulture);

        public static string PanelDateTime => ResourceManager.GetString("PanelDateTime", resourceCulture);

        public static string PanelDaySchedule => ResourceManager.GetString("PanelDaySchedule", resourceCulture);

        public static string PanelHolidays => ResourceManager.GetString("PanelHolidays", resourceCulture);

        public static string PanelNetwork => ResourceManager.GetString("PanelNetwork", resourceCulture);

        public static string PanelOSSConfiguration => ResourceManager.GetString("PanelOSSConfiguration", resourceCulture);

        public static string PanelOSSDoors => ResourceManager.GetString("PanelOSSDoors", resourceCulture);

        public static string PanelOverview => ResourceManager.GetString("PanelOverview", resourceCulture);

        public static string PanelSpecialCards => ResourceManager.GetString("PanelSpecialCards", resourceCulture);

        public static string PanelTemplate => ResourceManager.GetString("PanelTemplate", resourceCulture);

        public static string PanelUsers => ResourceManager.GetString("PanelUsers", resourceCulture);

        public static string PanelWeekSchedule => ResourceManager.GetString("PanelWeekSchedule", resourceCulture);

        public static string PasswordBad1 => ResourceManager.GetString("PasswordBad1", resourceCulture);

        public static string PasswordBad2 => ResourceManager.GetString("PasswordBad2", resourceCulture);

        public static string PasswordBad3 => ResourceManager.GetString("PasswordBad3", resourceCulture);

        public static string PasswordBad4 => ResourceManager.GetString("PasswordBad4", resourceCulture);

        public static string PasswordBad5 => ResourceManager.GetString("PasswordBad5", resourceCulture);

        public static string PerDay => ResourceManager.GetString("PerDay", resourceCulture);

        public static string PermanentlyClosed => ResourceManager.GetString("PermanentlyClosed", resourceCulture);

        public static string PermanentlyOpen => ResourceManager.GetString("PermanentlyOpen", resourceCulture);

        public static string PerTimespan => ResourceManager.GetString("PerTimespan", resourceCulture);

        public static string PingTest => ResourceManager.GetString("PingTest", resourceCulture);

        public static string PingTestOn => ResourceManager.GetString("PingTestOn", resourceCulture);

        public static string PleaseAdmin => ResourceManager.GetString("PleaseAdmin", resourceCulture);

        public static string PleaseLogout => ResourceManager.GetString("PleaseLogout", resourceCulture);

        public static string PleaseReboot => ResourceManager.GetString("PleaseReboot", resourceCulture);

        public static string PleaseSelectFile => ResourceManager.GetString("PleaseSelectFile", resourceCulture);

        public static string QuestionClearEvents => ResourceManager.GetString("QuestionClearEvents", resourceCulture);

        public static string QuestionConfigurationResult => ResourceManager.GetString("QuestionConfigurationResult", resourceCulture);

        public static string QuestionCouple => ResourceManager.GetString("QuestionCouple", resourceCulture);

        public static string QuestionCoupleUncouple => ResourceManager.GetString("QuestionCoupleUncouple", resourceCulture);

        public static string QuestionDeleteDaySchedule => ResourceManager.GetString("QuestionDeleteDaySchedule", resourceCulture);

        public static string QuestionDeleteHoliday => ResourceManager.GetString("QuestionDeleteHoliday", resourceCulture);

        public static string QuestionDeleteOSSDoor => ResourceManager.GetString("QuestionDeleteOSSDoor", resourceCulture);

        public static string QuestionDeleteTag => ResourceManager.GetString("QuestionDeleteTag", resourceCulture);

        public static string QuestionDeleteUser => ResourceManager.GetString("QuestionDeleteUser", resourceCulture);

        public static string QuestionDeleteWeekSchedule => ResourceManager.GetString("QuestionDeleteWeekSchedule", resourceCulture);

        public static string QuestionForget => ResourceManager.GetString("QuestionForget", resourceCulture);

        public static string QuestionForgetAll => ResourceManager.GetString("QuestionForgetAll", resourceCulture);

        public static string QuestionOSSConfiguration => ResourceManager.GetString("QuestionOSSConfiguration", resourceCulture);

        public static string QuestionReprogram => ResourceManager.GetString("QuestionReprogram", resourceCulture);

        public static string QuestionUnCouple => ResourceManager.GetString("QuestionUnCouple", resourceCulture);

        public static string RadioTest => ResourceManager.GetString("RadioTest", resourceCulture);

        public static string RadioTestFailed => ResourceManager.GetString("RadioTestFailed", resourceCulture);

        public static string RequestSendingFailed => ResourceManager.GetString("RequestSendingFailed", resourceCulture);

        public static string Restore => ResourceManager.GetString("Restore", resourceCulture);

        public static string RestoreFileNoExist => ResourceManager.GetString("RestoreFileNoExist", resourceCulture);

        public static string ResultImportOssDoor => ResourceManager.GetString("ResultImportOssDoor", resourceCulture);

        public static string Rfnm => ResourceManager.GetString("Rfnm", resourceCulture);

        public static string RFNMConfig => ResourceManager.GetString("RFNMConfig", resourceCulture);

        public static string RfnmNotSelected => ResourceManager.GetString("RfnmNotSelected", resourceCulture);

        public static string SetOffLineQuestion => ResourceManager.GetString("SetOffLineQuestion", resourceCulture);

        public static string SoltedorBridgeNotReachable => ResourceManager.GetString("SoltedorBridgeNotReachable", resourceCulture);

        public static string State => ResourceManager.GetString("State", resourceCulture);

        public static string Success => ResourceManager.GetString("Success", resourceCulture);

        public static string SuccessAddTag => ResourceManager.GetString("SuccessAddTag", resourceCulture);

        public static string SuccessModifyTag => ResourceManager.GetString("SuccessModifyTag", resourceCulture);

        public static string Synced => ResourceManager.GetString("Synced", resourceCulture);

        public static string SynchroFailed => ResourceManager.GetString("SynchroFailed", resourceCulture);

        public static string SynchroSuccess => ResourceManager.GetString("SynchroSuccess", resourceCulture);

        public static string Syncing => ResourceManager.GetString("Syncing", resourceCulture);

        public static string TemporaryRelease => ResourceManager.GetString("TemporaryRelease", resourceCulture);

        public static string TitleCouple => ResourceManager.GetString("TitleCouple", resourceCulture);

        public static string TitleForget => ResourceManager.GetString("TitleForget", resourceCulture);

        public static string TitleForgetAll => ResourceManager.GetString("TitleForgetAll", resourceCulture);

        public static string TitleForgetDevice => ResourceManager.GetString("TitleForgetDevice", resourceCulture);

        public static string TitleForgetDevices => ResourceManager.GetString("TitleForgetDevices", resourceCulture);

        public static string TitleForgetTags => ResourceManager.GetString("TitleForgetTags", resourceCulture);

        public static string TitleUncouple => ResourceManager.GetString("TitleUncouple", resourceCulture);

        public static string To => ResourceManager.GetString("To", resourceCulture);

        public static string UnCouple => ResourceManager.GetString("UnCouple", resourceCulture);

        public static string Undefined => ResourceManager.GetString("Undefined", resourceCulture);

        public static string Unknown => ResourceManager.GetString("Unknown", resourceCulture);

        public static string Unreachable => ResourceManager.GetString("Unreachable", resourceCulture);

        public static string UpdateDone => ResourceManager.GetString("UpdateDone", resourceCulture);

        public static string UpdateInProgress => ResourceManager.GetString("UpdateInProgress", resourceCulture);

        public static string WarningDeviceEncrypted => ResourceManager.GetString("WarningDeviceEncrypted", resourceCulture);

        public static string WarningOSSConfiguration => ResourceManager.GetString("WarningOSSConfiguration", resourceCulture);

        public static string WeekId => ResourceManager.GetString("WeekId", resourceCulture);

        public static string Write => ResourceManager.GetString("Write", resourceCulture);
    }
}
