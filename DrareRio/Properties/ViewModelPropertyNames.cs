/*
 * String constants grouped by view model, each equal to a property name. Change notifications can
 * name a property through a constant instead of repeating the string literal.
 */
namespace DrareRio.Properties
{
    /// <summary>
    /// The names of the view models' properties, for their change notifications.
    /// </summary>
    public static class ViewModelPropertyNames
    {
        /// <summary>
        /// Each value must equal its property's name exactly. If a property is renamed and its
        /// constant is not, notifications raised through the constant no longer reach that
        /// property's bindings.
        /// </summary>
        public static class InstantiateViewModelPropertyNames
        {
            public const string ObjectNumber = "ObjectNumber";
            public const string SerialNumber = "SerialNumber";
            public const string Result = "Result";
            public const string InstantiateButtonVisibility = "InstantiateButtonVisibility";
            public const string ReadOnly = "ReadOnly";
            public const string IsLoading = "IsLoading";
        }


        /// <summary>
        /// Unlike the other nested classes, this one has no PropertyNames suffix, and callers must
        /// use it by this name.
        /// </summary>
        public static class ImportOssDoorResultViewModel
        {
            public const string ResultImportMsg = "ResultImportMsg";
            public const string MainText = "MainText";
            public const string ResultFileName = "ResultFileName";
        }


        public static class HolidayPanelViewModelPropertyNames
        {
            /// <summary>
            /// HolidayPanelView runs this command through the property itself, not through this
            /// constant.
            /// </summary>
            public const string WindowLoadedCommand = "WindowLoadedCommand";
            public const string HolidayIndex = "HolidayIndex";
            public const string ClassList = "ClassList";
            public const string SelectedClass = "SelectedClass";
            public const string ModifyHolidayVisibility = "ModifyHolidayVisibility";
            public const string ListVisibility = "ListVisibility";
            public const string HourFrom = "HourFrom";
            public const string MinuteFrom = "MinuteFrom";
            public const string SecondFrom = "SecondFrom";
            public const string DateFrom = "DateFrom";
            public const string HourTo = "HourTo";
            public const string MinuteTo = "MinuteTo";
            public const string SecondTo = "SecondTo";
            public const string DateTo = "DateTo";
            /// <summary>
            /// IsLoading also appears in InstantiateViewModelPropertyNames. Each nested class keeps
            /// its own copy, so changing one constant leaves the other unchanged.
            /// </summary>
            public const string IsLoading = "IsLoading";
        }


        public static class ChangeLanguagePopupViewModelPropertyNames
        {
            public const string LanguageList = "LanguageList";
            public const string Flag = "Flag";
            /// <summary>
            /// The value must match the view model property's name as it is spelled there,
            /// including this spelling. Correcting only one side would break the notification.
            /// </summary>
            public const string SelectedLanguge = "SelectedLanguge";
        }


        public static class BackupPopupViewModelPropertyNames
        {
            public const string Success = "Success";
            public const string Message = "Message";
        }
    }
}
