/*
 * Backs a dialog that adds or edits one tag permission on one device. The first constructor
 * prepares an empty entry for a given slot, and the second fills every field from an existing
 * TagPermissionViewModel. Both constructors subscribe to the shared tag-refused event, and
 * WindowUnloadedCommand removes that subscription again. While auto-detect is on, a refused tag
 * reported for the same device is copied into TagId. Add and Modify both send the entry through
 * SetTag, which joins each date with its separate hour, minute and second fields and maps the
 * shown role text to the value sent to the device. TagPermissionViewModel is a read-only wrapper
 * that exposes one device permission's fields and a tooltip text.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using System.Windows.Media;
using DrareRio.Events;
using DrareRio.Manager;
using DrareRio.Properties;
using DrareRio.Resources;
using Caliburn.Micro;
using Prism.Commands;
using Screen = Caliburn.Micro.Screen;
using GarmeBex.Entities;
using Seal.Logging;

namespace DrareRio.ViewModel
{
    public class TagPanelViewModel : Screen
    {
        /// <summary>
        /// Maps each localized role text shown in the list to the value sent to the device. The
        /// three resource texts must differ, because Dictionary.Add throws on a duplicate key.
        /// </summary>
        private readonly Dictionary<string, string> _roleList;
        private bool _autoDetectIsChecked;
        private readonly bool _isEditing;
        private readonly string _device;
        public TagPanelViewModel(string deviceId, int defaultId)
        {
            // Subscribes to a process-wide event source. The handler keeps this instance reachable
            // until OnWindowUnloaded removes it, so the view must run WindowUnloadedCommand when
            // it unloads.
            EventsManager.Instance.TagRefusedEventReceived += TagRefusedEvent;
            WindowUnloadedCommand = new DelegateCommand(OnWindowUnloaded);

            _roleList = new Dictionary<string, string>();
            _roleList.Add(Properties.Resources.Normal,            "normal");
            _roleList.Add(Properties.Resources.OpenPermanently,   "open-permanently");
            _roleList.Add(Properties.Resources.ClosePermanently,  "close-permanently");
            

            _isEditing = false;
            _device = deviceId;
            SlotId = defaultId;
            SelectedRole = Properties.Resources.Normal;
            WeekId = 1;
            TagId = string.Empty;
            // The hour, minute and second fields stay at 0, so a new entry starts at midnight of
            // today's UTC date and ends at midnight three years later once SetTag rebuilds the
            // bounds.
            DateFrom = DateTime.UtcNow;
            DateTo = DateTime.UtcNow.AddYears(3);
        }

        public TagPanelViewModel(string deviceId, TagPermissionViewModel tag)
        {
            EventsManager.Instance.TagRefusedEventReceived += TagRefusedEvent;
            WindowUnloadedCommand = new DelegateCommand(OnWindowUnloaded);

            _roleList = new Dictionary<string, string>();
            _roleList.Add(Properties.Resources.Normal,            "normal");
            _roleList.Add(Properties.Resources.OpenPermanently,   "open-permanently");
            _roleList.Add(Properties.Resources.ClosePermanently,  "close-permanently");

            _isEditing = true;
            _device = deviceId;
            SlotId = tag.Id;
            // Looks up the display text from the stored device value. A role that matches none of
            // the three entries yields the default pair, so SelectedRole becomes null.
            SelectedRole = _roleList.FirstOrDefault(role => role.Value == tag.Role).Key;
            WeekId = tag.WeekId;
            TagId = tag.TagId;
            DateFrom = tag.From;
            DateTo = tag.To;
            // The time parts are copied out of From and To into separate fields because SetTag
            // rebuilds both bounds from the date fields plus these hour, minute and second values.
            HourFrom = tag.From.Hour;
            MinuteFrom = tag.From.Minute;
            SecondFrom = tag.From.Second;
            HourTo = tag.To.Hour;
            MinuteTo = tag.To.Minute;
            SecondTo = tag.To.Second;

        }

        public bool AutoDetectIsChecked
        {
            get { return _autoDetectIsChecked; }
            set
            {
                if (_autoDetectIsChecked == value)
                    return;
                _autoDetectIsChecked = value;
                // Notifies the dependent brush first, then this property, then an empty name.
                // INotifyPropertyChanged listeners treat an empty name as a change to every
                // property.
                OnPropertyChanged(nameof(ToggleColor));
                OnPropertyChanged();
                NotifyOfPropertyChange("");

            }
        }

        public List<string> RoleList
        {
            // Builds a new list of display texts on each read. These are the same keys that SetTag
            // translates back into device values.
            get { return _roleList.Keys.ToList(); }
        }

        public SolidColorBrush ToggleColor
        {
            get {
                return AutoDetectIsChecked ?
                    MyColors.Green_007E2E :
                    MyColors.Third;
            }
        }

        public Visibility ModifyVisibility
        {
            // Exactly one of ModifyVisibility and AddVisibility is visible, depending on which
            // constructor ran.
            get { return _isEditing ? Visibility.Visible : Visibility.Collapsed; }
        }

        public Visibility AddVisibility
        {
            get { return _isEditing ? Visibility.Collapsed : Visibility.Visible; }
        }

        public string Title
        {
            get { return _device; }
        }

        private int _slotId;
        public int SlotId
        {
            get { return _slotId; }
            set
            {
                if (_slotId == value)
                    return;
                _slotId = value;
                OnPropertyChanged();
            }
        }

        private string _selectedRole;
        public string SelectedRole
        {
            get { return _selectedRole; }
            set
            {
                if (string.Equals(_selectedRole, value))
                    return;
                _selectedRole = value;
                OnPropertyChanged();
            }
        }

        private int _weekId;
        public int WeekId
        {
            get { return _weekId; }
            set
            {
                if (_weekId == value)
                    return;
                _weekId = value;
                OnPropertyChanged();
            }
        }

        private string _tagId;
        public string TagId
        {
            get { return _tagId; }
            set
            {
                if (string.Equals(_tagId, value))
                    return;
                _tagId = value;
                OnPropertyChanged();
            }
        }

        private int _hourFrom;
        public int HourFrom
        {
            get { return _hourFrom; }
            set
            {
                if (_hourFrom == value)
                    return;
                _hourFrom = value;
                OnPropertyChanged();
            }
        }

        private int _minuteFrom;
        public int MinuteFrom
        {
            get { return _minuteFrom; }
            set
            {
                if (_minuteFrom == value)
                    return;
                _minuteFrom = value;
                OnPropertyChanged();
            }
        }

        private int _secondFrom;
        public int SecondFrom
        {
            get { return _secondFrom; }
            set
            {
                if (_secondFrom == value)
                    return;
                _secondFrom = value;
                OnPropertyChanged();
            }
        }

        private DateTime _dateFrom;
        public DateTime DateFrom
        {
            get { return _dateFrom; }
            set
            {
                if (DateTime.Equals(_dateFrom, value))
                    return;
                _dateFrom = value;
                OnPropertyChanged();
            }
        }

        private int _hourTo;
        public int HourTo
        {
            get { return _hourTo; }
            set
            {
                if (_hourTo == value)
                    return;
                _hourTo = value;
                OnPropertyChanged();
            }
        }

        private int _minuteTo;
        public int MinuteTo
        {
            get { return _minuteTo; }
            set
            {
                if (_minuteTo == value)
                    return;
                _minuteTo = value;
                OnPropertyChanged();
            }
        }

        private int _secondTo;
        public int SecondTo
        {
            get { return _secondTo; }
            set
            {
                if (_secondTo == value)
                    return;
                _secondTo = value;
                OnPropertyChanged();
            }
        }

        private DateTime _dateTo;
        public DateTime DateTo
        {
            get { return _dateTo; }
            set
            {
                if (DateTime.Equals(_dateTo, value))
                    return;
                _dateTo = value;
                OnPropertyChanged();
            }
        }

        private ICommand _windowUnloadedCommand;
        public ICommand WindowUnloadedCommand
        {
            get { return _windowUnloadedCommand; }
            private set
            {
                if (Equals(_windowUnloadedCommand, value))
                    return;
                _windowUnloadedCommand = value;
                OnPropertyChanged();
            }
        }

        private void OnWindowUnloaded()
        {
            // Detaches the handler added in either constructor. Without this step, the shared
            // event source keeps the dialog alive and keeps calling TagRefusedEvent.
            EventsManager.Instance.TagRefusedEventReceived -= TagRefusedEvent;
        }

        public void Cancel()
        {
            // Closes with no dialog result, unlike the true that is passed after a successful
            // save.
            TryCloseAsync();
        }

        public void Add()
        {
            try
            {
                // A rejection from the device comes back as a failed Result and leaves the dialog
                // open so the user can correct the entry. Only exceptions reach the catch, such as
                // an out-of-range time part in SetTag.
                Result result = SetTag();
                if (result.Success)
                {
                    MessageBox.Show(string.Format(Properties.Resources.SuccessAddTag, TagId, _device), Properties.Resources.Success);
                    Logger.Info(string.Format("Device [{0}]: tag [{1}] added with success.", _device, TagId));
                    // Closing with true reports success to whoever opened the dialog.
                    TryCloseAsync(true);
                }
                else
                {
                    MessageBox.Show(string.Format(Properties.Resources.ErrorAddTagwithMsg, TagId, result.ErrorReason), Properties.Resources.Error);
                    Logger.Error(string.Format("Device [{0}]: failed to add tag [{1}]. Reason: {2}", _device, TagId, result.ErrorReason));
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format(Properties.Resources.ErrorAddTag, TagId), Properties.Resources.Error);
                Logger.Error(string.Format("Device [{0}]: failed to add tag [{1}].", _device, TagId), ex);
            }
        }

        public void Modify()
        {
            try
            {
                // Uses the same SetTag call as Add, sending the entry with the slot Id taken from
                // the edited tag.
                Result result = SetTag();
                if (result.Success)
                {
                    MessageBox.Show(string.Format(Properties.Resources.SuccessModifyTag, TagId), Properties.Resources.Success);
                    Logger.Info(string.Format("Device [{0}]: tag [{1}] modified with success.", _device, TagId));
                    TryCloseAsync(true);
                }
                else
                {
                    MessageBox.Show(string.Format(Properties.Resources.ErrorAddTagwithMsg, TagId, result.ErrorReason), Properties.Resources.Error);
                    Logger.Error(string.Format("Device [{0}]: failed to add tag [{1}]. Reason: {2}", _device, TagId, result.ErrorReason));
                }
                
            }catch(Exception ex)
            {
                MessageBox.Show(string.Format(Properties.Resources.ErrorAddTag, TagId), Properties.Resources.Error);
                Logger.Error(string.Format("Device [{0}]: failed to add tag [{1}].", _device, TagId), ex);
            }
        }

        /// <summary>
        /// Builds the permission from the current fields. Each bound is the calendar date of
        /// DateFrom or DateTo with its time replaced. For example, a day in DateFrom with HourFrom
        /// 8, MinuteFrom 30 and SecondFrom 0 gives 08:30:00 on that day. The DateTime constructor
        /// throws if an hour is outside 0–23 or a minute or second is outside 0–59. The role text
        /// is translated through _roleList, which gives null for a non-null text that is not a key.
        /// </summary>
        public Result SetTag()
        {
            TagPermission tag = new TagPermission
            {
                AuthMode = "uid-only",
                DeviceId = _device,
                From = new DateTime(DateFrom.Year, DateFrom.Month, DateFrom.Day, HourFrom, MinuteFrom, SecondFrom),
                Id = SlotId,
                Role = _roleList.GetValueOrDefault(SelectedRole),
                TagId = TagId,
                To = new DateTime(DateTo.Year, DateTo.Month, DateTo.Day, HourTo, MinuteTo, SecondTo),
                WeekSchedule = WeekId
            };
            return GarmeBexHelper.AddTagPermissionToDevice(tag);
        }

        private void TagRefusedEvent(object sender, TagRefusedEventArgs e)
        {
            // Ignores refusals from other devices and any refusal that arrives while auto-detect
            // is off.
            if (e.DeviceId == _device && AutoDetectIsChecked)
            {
                TagId = e.TagId;
                // Clearing the toggle after the first capture means later refusals do not
                // overwrite the detected tag. Clearing it also refreshes every bound property
                // through the setter.
                AutoDetectIsChecked = false;
            }
        }
    }

    /// <summary>
    /// Read-only view over one device permission. It is shown as a list item and also serves as the
    /// source for the editing constructor of TagPanelViewModel.
    /// </summary>
    public class TagPermissionViewModel
    {
        public TagPermissionViewModel(GarmeBex.Entities.TagPermission permission)
        {
            if (permission == null)
            {
                // Rejecting null here lets every property below read Permission without a check.
                throw new ArgumentNullException("permission");
            }
            Permission = permission;
        }

        /// <summary>
        ///     Permission
        /// </summary>
        public GarmeBex.Entities.TagPermission Permission { get; private set; }

        /// <summary>
        ///     Id
        /// </summary>
        public int Id { get { return Permission.Id; } }

        /// <summary>
        ///     TagId
        /// </summary>
        public string TagId { get { return Permission.TagId; } }

        /// <summary>
        ///     From
        /// </summary>
        public DateTime From { get { return Permission.From; } }

        /// <summary>
        ///     To
        /// </summary>
        public DateTime To { get { return Permission.To; } }

        /// <summary>
        ///     WeekId
        /// </summary>
        public int WeekId { get { return Permission.WeekSchedule; } }

        /// <summary>
        ///     AuthMode
        /// </summary>
        public string AuthMode { get { return Permission.AuthMode; } }

        /// <summary>
        ///     Role
        /// </summary>
        public string Role { get { return Permission.Role; } }
        
        public string ToolTip
        {
            get
            {
                // Placeholders 5, 6 and 7 are localized labels, so the first three lines each read
                // a label followed by its value. Dates use the current culture's short date
                // format, so times of day do not appear in the tooltip.
                return string.Format("{5} {0}\n{6} {1}\n{7} {2}\nAuth-mode: {3}\nRole: {4}", From.ToShortDateString(), To.ToShortDateString(),
                    WeekId, AuthMode, Role, Properties.Resources.From, Properties.Resources.To, Properties.Resources.WeekId);
            }
        }
    }
}
