/*
 * Main shell view model: the constructor applies the saved UI culture and WPF-wide tooltip and
 * language defaults, then waits for the window's loaded command. OnWindowLoaded runs the login
 * dialog through Authenticate, checks whether the login password still needs changing, and calls
 * InitApp to build the panel list. The selected panel lives in _extendedNavigationVM, so
 * MainContent reads and writes through it, and that object's PropertyChanged re-raises
 * MainContent. The menu actions reach this class through delegates assigned in InitApp, and
 * Logout, Reboot, Language and password changes end by restarting the process. InitApp must run
 * before Logout, which looks up the Overview panel in ItemList.
 */
using Caliburn.Micro;
using DrareRio.Entities;
using DrareRio.Interfaces;
using DrareRio.LoggerHelper;
using DrareRio.Manager;
using DrareRio.Model;
using DrareRio.Resources;
using DrareRio.View;
using DrareRio.ViewModel.Popups;
using Microsoft.Win32;
using Newtonsoft.Json;
using Prism.Commands;
using Seal.Logging;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Markup;
using System.Windows.Media;
using PanelsResx = DrareRio.Properties.Resources;

namespace DrareRio.ViewModel
{
    public class MainViewModel : Screen, IShell
    {
        /// <summary>
        /// Panel view models keyed by localized PanelsResx titles; built in InitApp and copied into
        /// the navigation item list.
        /// </summary>
        private Dictionary<string, IScreen> _navigationItems;
        private Visibility windowVisibility;
        private INavigationViewModel navigationContent;
        private Visibility navigationVisibility;
        /// <summary>
        /// Created with the view model, so the MainContent getter has an object to read before
        /// InitApp has filled it.
        /// </summary>
        private ExtandedNavigationViewModel _extendedNavigationVM = new ExtandedNavigationViewModel();
        private ICommand windowLoadedCommand;
        private ICommand windowUnloadedCommand;

        public MainViewModel()
        {
            // Runs first so that every PanelsResx string read later, including the panel keys in
            // InitApp, comes from the saved culture.
            SetApplicationCultureInfo();
            // Int32.MaxValue milliseconds keeps tooltips open until the pointer leaves. WPF allows
            // metadata to be overridden only once per type, so a second MainViewModel in the same
            // process would throw here.
            ToolTipService.ShowDurationProperty.OverrideMetadata(typeof(DependencyObject), new FrameworkPropertyMetadata(Int32.MaxValue));
            // WPF bindings format with en-US unless Language is overridden. This uses
            // CurrentCulture, not the saved UserCulture, which only reaches PanelsResx.
            FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement),
                                                            new FrameworkPropertyMetadata(
                                                                XmlLanguage.GetLanguage(
                                                                    CultureInfo.CurrentCulture.IetfLanguageTag)));

            WindowLoadedCommand = new DelegateCommand(OnWindowLoaded);
            WindowUnloadedCommand = new DelegateCommand(OnWindowUnloaded);
            DisplayName = "SOLTEDOR'Ploy - by Example Vendor";

            // SoltedorBridgeModel is a singleton, so this subscription stays active until the handler
            // removes itself.
            SoltedorBridgeModel.Instance.OnGeneralInfosUpdated += Model_OnGeneralInfosUpdated;
        }

        public Visibility WindowVisibility
        {
            get { return windowVisibility; }
            set
            {
                if (windowVisibility == value) return;
                windowVisibility = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowVisibility)));
            }
        }

        /// <summary>
        /// Holds no field of its own; the selected item of _extendedNavigationVM is the single
        /// source of the displayed panel.
        /// </summary>
        public IScreen MainContent
        {
            get { return _extendedNavigationVM.SelectedItem; }
            set
            {
                if (object.Equals(MainContent, value)) return;
                _extendedNavigationVM.SelectedItem = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(MainContent)));
            }
        }

        public INavigationViewModel NavigationContent
        {
            get { return navigationContent; }
            set
            {
                if (object.Equals(navigationContent, value)) return;
                navigationContent = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NavigationContent)));
            }
        }

        /// <summary>
        /// Goes through the property setter so the panel-button icon is refreshed as well.
        /// </summary>
        public void ToogleNavigationChecked()
        {
            if (NavigationVisibility == Visibility.Visible)
            {
                NavigationVisibility = Visibility.Collapsed;
            }
            else
            {
                NavigationVisibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Derived from NavigationVisibility: Visible gives the left-pointing icon, Collapsed or
        /// Hidden gives the right one.
        /// </summary>
        public DrawingBrush ButtonPanelDrawing
        {
            get
            {
                if (NavigationVisibility != Visibility.Visible)
                {
                    return Icons.ButtonPanelRight;
                }
                else
                {
                    return Icons.ButtonPanelLeft;
                }
            }
        }

        public Visibility NavigationVisibility
        {
            get { return navigationVisibility; }
            set
            {
                if (navigationVisibility == value) return;
                navigationVisibility = value;
                // ButtonPanelDrawing has no backing field, so its change must be raised by hand
                // whenever visibility changes.
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(ButtonPanelDrawing)));
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(NavigationVisibility)));
            }
        }

        /// <summary>
        /// Credentials of the last successful login, set in Authenticate; IP is read again by
        /// CheckIfPasswordNeedsToBeChanged.
        /// </summary>
        public static string IP { get; set; }
        public static string User { get; set; }
        public static string Password { get; set; }

        public ICommand WindowLoadedCommand
        {
            get { return windowLoadedCommand; }
            private set
            {
                if (Equals(windowLoadedCommand, value)) return;
                windowLoadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        public ICommand WindowUnloadedCommand
        {
            get { return windowUnloadedCommand; }
            private set
            {
                if (Equals(windowUnloadedCommand, value)) return;
                windowUnloadedCommand = value;
                OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowUnloadedCommand)));
            }
        }

        internal bool Authenticate()
        {
            // The main window stays hidden while the modal login dialog is open and becomes
            // visible again only on success.
            WindowVisibility = Visibility.Hidden;
            LoginViewModel LoginVM = new LoginViewModel();
            NavManager.Instance.ShowDialog(LoginVM);
            if (LoginVM.ConnectionSuccess)
            {
                // The bridge connection is opened before the values are copied to the static
                // properties.
                SoltedorBridgeModel.Instance.InitConnection(LoginVM.Ip, LoginVM.User, LoginVM.Password);
                IP = LoginVM.Ip;
                User = LoginVM.User;
                Password = LoginVM.Password;
                WindowVisibility = Visibility.Visible;
                return true;
            }
            else
            {
                // Returning false after shutdown lets OnWindowLoaded stop before InitApp builds
                // any panel.
                Application.Current.Shutdown();
                
                return false;
            }
        }

        public void OnWindowLoaded()
        {
            if (!Authenticate())
                return;

            // Checked before InitApp, but the change dialog opens only after the panels exist,
            // because its success path calls Logout, which needs ItemList.
            var passwordNeedToBeChanged = CheckIfPasswordNeedsToBeChanged();
            InitApp();

            // The -a/--apilogs option opens the API log window with the main window.
            if (ArgumentManager.Instance.Args?.ApiLogs == true)
            {
                OpenAPILogs();
            }

            if (passwordNeedToBeChanged)
            {
                var changeMasterPasswordVM = new ChangeMasterPasswordViewModel();
                // A successful password change logs out, which restarts the application with a
                // fresh login.
                changeMasterPasswordVM.OnPasswordChanged += LogoutOnPasswordChanged;
                NavManager.Instance.ShowDialog(changeMasterPasswordVM);
            }
        }

        private bool CheckIfPasswordNeedsToBeChanged()
        {
            // Opens a separate test connection to the same IP with the user and password both
            // "master"; only a SUCCESS result flags the password, any other result returns false.
            if(GarmeBexHelper.TestConnection(IP, "master" , "master") == GarmeBexHelper.ConnectionResult.SUCCESS)
            {
                return true;
            }
            return false;
        }

        public void OnWindowUnloaded()
        {
            Logger.Info("Application closed properly.");
        }

        private void Logout()
        {
            // The logout record uses the bridge's current host and user, so it must be written
            // before CloseConnection. The panel lookup right after requires InitApp to have run,
            // since it indexes ItemList by the Overview key and casts twice.
            LoginLog.Logout(SoltedorBridgeModel.Instance.Host, SoltedorBridgeModel.Instance.UserName);
            SoltedorBridgeModel.Instance.CloseConnection();
            (((_extendedNavigationVM.ItemList[PanelsResx.PanelOverview] as OverViewModel).DevicesViewContent) as DevicesPanelViewModel).Close();
            
            // WinForms Restart launches a new instance, so the user sees the login dialog again
            // instead of the program ending.
            Application.Current.Shutdown();
            System.Windows.Forms.Application.Restart();
        }

        private void LogoutOnPasswordChanged(object sender, EventArgs e)
        {
            Logout();
        }

        public void ConfigureRFNM()
        {
            // The using block disposes the dialog's view model once ShowDialog returns.
            using (var vm = new ConfigureRFNMViewModel())
            {
                NavManager.Instance.ShowDialog(vm);
            }
        }

        public void Language()
        {
            var vm = new ChangeLanguagePopupViewModel();
            bool? result = NavManager.Instance.ShowDialog(vm);
            // ShowDialog returns a nullable bool; only an explicit true triggers Logout, and the
            // restarted process picks up the new culture in SetApplicationCultureInfo.
            if (result.HasValue && result.Value) // restart application
            {
                Logout();
            }
        }

        private void InitApp()
        {
            UserPanelViewModel userPanelVM = new UserPanelViewModel();
            userPanelVM.OnPasswordChanged += LogoutOnPasswordChanged;
            // Keys are localized titles, so they change with the culture; Logout and the initial
            // selection below look panels up by the same PanelsResx key.
            _navigationItems = new Dictionary<string, IScreen>()
            {
                { PanelsResx.PanelOverview , new OverViewModel() },
                { PanelsResx.PanelUsers , userPanelVM },
                { PanelsResx.PanelNetwork , new NetworkViewModel() },
                { PanelsResx.PanelDateTime , new DateTimeViewModel() },
                { PanelsResx.PanelDaySchedule , new DayScheduleViewModel() },
                { PanelsResx.PanelWeekSchedule , new WeekScheduleViewModel() },
                { PanelsResx.PanelHolidays , new HolidayPanelViewModel() },
                { PanelsResx.PanelOSSDoors , new OSSDoorsViewModel() },
                { PanelsResx.PanelOSSConfiguration , new OSSConfigurationViewModel() },
                { PanelsResx.PanelSpecialCards, new SpecialCardViewModel() },
                { PanelsResx.PanelTemplate, new TemplateViewModel() },
            };

            // Subscribed before SelectedItem is assigned below, so the navigation handler sees
            // that first selection.
            _extendedNavigationVM.PropertyChanged += _navigationVM_PropertyChanged;
            // Cleared first so ItemList holds exactly the panels of this dictionary.
            _extendedNavigationVM.ItemList.Clear();
            foreach (var item in _navigationItems)
            {
                _extendedNavigationVM.ItemList.Add(item.Key, item.Value);
            }
            // These delegates let the navigation menu call back into the shell without holding a
            // reference to it.
            _extendedNavigationVM.Extend = ExtendNavigation;
            _extendedNavigationVM.Logout = Logout;
            _extendedNavigationVM.Shutdown = Shutdown;
            _extendedNavigationVM.Restore = Restore;
            _extendedNavigationVM.Backup = Backup;
            _extendedNavigationVM.Reboot = Reboot;
            _extendedNavigationVM.SelectDoorFile = SelectDoorFile;
            _extendedNavigationVM.ConfigureRFNM = ConfigureRFNM;
            _extendedNavigationVM.Language = Language;
            _extendedNavigationVM.GetLog = GetLogs;
            _extendedNavigationVM.ConfigLog = ConfigLogs;
            _extendedNavigationVM.OpenAPILogs = OpenAPILogs;
            _extendedNavigationVM.SystemInfo = SystemInfo;

            // NavigationContent is still null when this fires, so the handler skips logging and
            // the MainContent notification; the all-properties notification below covers it.
            _extendedNavigationVM.SelectedItem = _extendedNavigationVM.ItemList[PanelsResx.PanelOverview];
            NavigationContent = _extendedNavigationVM;
            // An empty property name tells WPF that every property changed, refreshing all
            // bindings at once.
            this.NotifyOfPropertyChange("");
        }

        public void ExtendNavigation()
        {
            // Copies the current selection back before switching; when NavigationContent already
            // is _extendedNavigationVM this assigns the item to itself.
            _extendedNavigationVM.SelectedItem = NavigationContent.SelectedItem;
            NavigationContent = _extendedNavigationVM;
        }

        public void Shutdown()
        {
            Application.Current.Shutdown();
        }

        public void Restore()
        {
            var vm = new RestorePopupViewModel();

            bool? result = NavManager.Instance.ShowDialog(vm);
            if (result.HasValue && result.Value)
            {
                MessageBox.Show(vm.Message);
            }

            // Runs whether the restore dialog was confirmed or not.
            SoltedorBridgeModel.Instance.UpdateRoutine();
        }

        public void Backup()
        {
            var vm = new BackupPopupViewModel();

            bool? result = NavManager.Instance.ShowDialog(vm);
            if (result.HasValue && result.Value)
            {
                MessageBox.Show(vm.Message);
            }
        }

        public void SelectDoorFile()
        {
            OpenFileDialog dlg = new OpenFileDialog();
            // The first pair is selected by default, so CSV files show unless the user picks "All
            // Files".
            dlg.Filter = "CSV files|*.csv|All Files|*.*";
            dlg.DefaultExt = "csv";
            var result = dlg.ShowDialog();
            if (result == true) // Test result.
            {
                Logger.Info($"Load door configuration from file: {dlg.FileName}");
                // The file name must be set before Reload so the door manager reads the chosen
                // file.
                DoorsManager.Instance.FileName = dlg.FileName;
                DoorsManager.Instance.Reload();
            }
        }

        public void Reboot()
        {
            Logger.Info("SOLTEDORBridge reboot order");
            GarmeBexHelper.Reboot();
            // After the reboot order, Logout closes the connection and restarts this application.
            Logout();
        }

        public void SystemInfo()
        {
            var vm = new SystemInfoViewModel();
            NavManager.Instance.ShowDialog(vm);
        }

        private void SetApplicationCultureInfo()
        {
            // Settings persist between runs: the first run stores the current UI culture name and
            // saves it, so later runs reuse it until the language dialog changes it.
            var userCulture = DrareRio.Properties.Settings.Default.UserCulture;

            if (string.IsNullOrEmpty(userCulture))
            {
                userCulture = System.Globalization.CultureInfo.CurrentUICulture.Name;
                DrareRio.Properties.Settings.Default.UserCulture = userCulture;
                DrareRio.Properties.Settings.Default.Save();
            }

            // CultureInfo throws for a name it does not know, which would stop the constructor.
            PanelsResx.Culture = new CultureInfo(userCulture);
        }

        public void GetLogs()
        {
            try
            {
                SaveFileDialog dlg = new SaveFileDialog();
                dlg.Filter = "zip files (*.zip)|*.zip";
                dlg.DefaultExt = "zip";
                // The suggested name is the bridge Id, then "_LOGS_", then today's date as eight
                // digits in year, month, day order; DefaultExt appends ".zip" if the user types no
                // extension.
                dlg.FileName = $"{SoltedorBridgeModel.Instance.Id}_LOGS_{DateTime.Today.ToString("yyyyMMdd")}";

                var result = dlg.ShowDialog();
                if (result == true)
                {
                    ResultEntity resultGetlogs = GarmeBexHelper.Getlogs(dlg.FileName);
                    // Success is matched on the exact, case-sensitive string "Success"; any other
                    // status shows the failure text with the returned message.
                    if (resultGetlogs.Status == "Success")
                    {
                        MessageBox.Show(PanelsResx.GetLogsSuccess);
                    }
                    else
                    {
                        MessageBox.Show(PanelsResx.GetLogsFails + "\n" + resultGetlogs.Message);
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format(PanelsResx.GetLogsFails, ex.Message));
            }
        }

        public void ConfigLogs()
        {
            var vm = new ConfigLogPopupViewModel();
            NavManager.Instance.ShowDialog(vm);
        }

        public void OpenAPILogs()
        {
            try
            {
                APILogViewModel apiLogVM = new APILogViewModel();
                // The helper keeps only the latest log view model, so each call replaces the one
                // opened before.
                GarmeBexHelper.APILogVM = apiLogVM;
                // ShowWindow, unlike ShowDialog, leaves the main window usable while the log
                // window is open.
                NavManager.Instance.ShowWindow(apiLogVM);
            }
            catch (Exception ex)
            {
                MessageBox.Show(string.Format(PanelsResx.GetLogsFails, ex.Message));
            }
        }

        /// <summary>
        /// Subscribed in the constructor. Only when the bridge Id equals one specific value does it
        /// add an "Instantiate" panel and unsubscribe, so the panel is added once; for any other Id
        /// it stays subscribed and checks again on every update.
        /// </summary>
        private void Model_OnGeneralInfosUpdated(object sender, EventArgs e)
        {
            if (SoltedorBridgeModel.Instance.Id == "01.DEADBEEF")
            {
                InstantiateViewModel instantiateVM = new InstantiateViewModel();
                _extendedNavigationVM.ItemList.Add("Instantiate", instantiateVM);
                // The item view is refreshed so the new entry appears without rebuilding the list.
                _extendedNavigationVM.ItemListView.Refresh();
                SoltedorBridgeModel.Instance.OnGeneralInfosUpdated -= Model_OnGeneralInfosUpdated;
            }
        }

        private void _navigationVM_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "SelectedItem")
            {
                // Null only during InitApp, before navigation is shown, so the first selection is
                // neither logged nor re-raised here.
                if (NavigationContent != null)
                {
                    // Finds the key by comparing the panel instance; with no match the default
                    // pair gives a null key, and two keys holding the same instance would make
                    // SingleOrDefault throw.
                    var itemSelectedKey = _extendedNavigationVM.ItemList.SingleOrDefault(x => x.Value == _extendedNavigationVM.SelectedItem);
                    Logger.Info($"Change View : {itemSelectedKey.Key}");
                    // MainContent is derived from the navigation selection, so its change must be
                    // raised here for the view to switch panels.
                    this.NotifyOfPropertyChange(nameof(MainContent));
                }
            }
        }
    }
}
