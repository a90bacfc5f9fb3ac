/*
 * Drives a user-management panel that switches between a user list and an add/modify form by
 * setting four Visibility properties. UserModel's OnUpdateUserList event copies
 * UserModel.Instance.UserList into a local list, which is exposed through a default collection
 * view. WindowLoaded and RefreshList call GarmeBexHelper.GetAllUsers with BuildUserList as the
 * callback, and the list here is rebuilt when the model raises that event. Add and Submit read the
 * form fields and five permission flags and send requests. Two int fields count requests sent and
 * requests that succeeded, and the form returns to the list when the counts match.
 * CreatePermissionList must run before Clear, ModifyUser or Submit, since they index the
 * permission list at positions 0 to 4.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using Caliburn.Micro;
using GarmeBex.Entities;
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.Resources;
using Prism.Commands;
using System.Text.RegularExpressions;
using System.Windows.Input;

namespace DrareRio.ViewModel
{
    public class UserPanelViewModel : Screen
    {
        /// <summary>
        /// Backing list for UserList. UpdateUserList empties and refills this same instance, so the
        /// collection view handed out by UserList keeps pointing at it.
        /// </summary>
        private List<User> _userList;
        /// <summary>
        /// Holds five permission rows in a fixed order: 0 Write, 1 Config, 2 Events, 3 Commands, 4
        /// Offline. Clear, Add, ModifyUser and Submit all index it by these positions.
        /// </summary>
        private List<PermissionViewModel> permissionList;
        /// <summary>
        /// Holds the user picked by ModifyUser. Submit compares the form against it, then writes
        /// the new permissions and password onto this same object before sending it.
        /// </summary>
        private User _modifyUser;
        /// <summary>
        /// Set by Add and invoked by UpdateUserAfterRequest on every successful result. It keeps
        /// its value after Add, so later successful delete or modify results also run it.
        /// </summary>
        private System.Action _action;
        private ICommand _windowLoadedCommand;
        private Visibility _userListVisibility;
        private Visibility _formVisibility;
        private Visibility _addFormVisibility;
        private Visibility _modifyFormVisibility;

        private string login_textBox;
        private string password;
        private string confirm_password;
        private bool active_check;
        private SolidColorBrush _backgroundPassword;
        private bool isLoading;

        /// <summary>
        /// Counts successful results in the current round. Add and Submit reset it to zero, and the
        /// result callbacks increment it.
        /// </summary>
        private int AddOrUpdateUserSucess;
        /// <summary>
        /// Counts requests sent in the current round. Add sets it to 1; Submit starts at 0 and adds
        /// one per request, so a changed active flag plus a new password gives 2. The form closes
        /// only once the success count equals this number.
        /// </summary>
        private int AddOrUpdateUser;

        /// <summary>
        /// Subscribes to UserModel before calling BuildUserList(null), so any update raised by that
        /// call already reaches UpdateUserList. CreatePermissionList has to run before Clear,
        /// because Clear indexes entries 0 to 4.
        /// </summary>
        public UserPanelViewModel()
        {
            _userList = new List<User>();
            UserModel.Instance.OnUpdateUserList += UpdateUserList;
            UserModel.Instance.BuildUserList(null);

            UserListVisibility = Visibility.Visible;
            FormVisibility = Visibility.Hidden;
            AddFormVisibility = Visibility.Hidden;
            ModifyFormVisibility = Visibility.Hidden;
            BackgroundPassword = MyColors.White_FFFFFF;
            CreatePermissionList();
            Clear();
            WindowLoadedCommand = new DelegateCommand(WindowLoaded);
            IsLoading = false;
        }

        /// <summary>
        /// Setting this raises change notices both for itself and for the public PermissionList
        /// view, so a new list reaches bound controls.
        /// </summary>
        private List<PermissionViewModel> _permissionList
        {
            get => this.permissionList;
            set
            {
                if (object.Equals(this._permissionList, value))
                    return;
                this.permissionList = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(PermissionList)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(_permissionList)));
            }
        }

        public ICommand WindowLoadedCommand
        {
            get => this._windowLoadedCommand;
            private set
            {
                if (object.Equals(this._windowLoadedCommand, value))
                    return;
                this._windowLoadedCommand = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(WindowLoadedCommand)));
            }
        }

        /// <summary>
        /// Returns WPF's default view for _userList, which is shared per source collection. Calling
        /// Refresh on it makes bound controls re-read the list after in-place changes. It returns
        /// null if the list is null.
        /// </summary>
        public ICollectionView UserList
        {
            get
            {
                return this._userList == null ? null : CollectionViewSource.GetDefaultView(this._userList);
            }
        }

        public ICollectionView PermissionList
        {
            get
            {
                return this._permissionList == null ? null : CollectionViewSource.GetDefaultView(this._permissionList);
            }
        }

        /// <summary>
        /// Also raises BackVisibility, which is computed from this value and has no setter of its
        /// own.
        /// </summary>
        public Visibility UserListVisibility
        {
            get => this._userListVisibility;
            set
            {
                if (this._userListVisibility == value)
                    return;
                this._userListVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(BackVisibility)));
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(UserListVisibility)));
            }
        }

        public Visibility FormVisibility
        {
            get => this._formVisibility;
            set
            {
                if (this._formVisibility == value)
                    return;
                this._formVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(FormVisibility)));
            }
        }

        public Visibility AddFormVisibility
        {
            get => this._addFormVisibility;
            set
            {
                if (this._addFormVisibility == value)
                    return;
                this._addFormVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(AddFormVisibility)));
            }
        }

        public Visibility ModifyFormVisibility
        {
            get => this._modifyFormVisibility;
            set
            {
                if (this._modifyFormVisibility == value)
                    return;
                this._modifyFormVisibility = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ModifyFormVisibility)));
            }
        }

        /// <summary>
        /// Visible whenever the user list is not Visible, for example while the add or modify form
        /// is shown.
        /// </summary>
        public Visibility BackVisibility => this.UserListVisibility != Visibility.Visible ? Visibility.Visible : Visibility.Collapsed;

        /// <summary>
        /// Visible when the list is empty. It is computed on read, so it only updates through the
        /// blanket NotifyOfPropertyChange("") calls.
        /// </summary>
        public Visibility NoUserVisibility => this._userList == null || this._userList.Count == 0 ? Visibility.Visible : Visibility.Collapsed;

        public string Login_TextBox
        {
            get => this.login_textBox;
            set
            {
                if (string.Equals(this.login_textBox, value, StringComparison.Ordinal))
                    return;
                this.login_textBox = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Login_TextBox)));
            }
        }

        public string Password
        {
            get => this.password;
            set
            {
                if (string.Equals(this.password, value, StringComparison.Ordinal))
                    return;
                this.password = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Password)));
            }
        }

        public string ConfirmPassword
        {
            get => this.confirm_password;
            set
            {
                if (string.Equals(this.confirm_password, value, StringComparison.Ordinal))
                    return;
                this.confirm_password = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(ConfirmPassword)));
            }
        }

        public bool Active_Check
        {
            get => this.active_check;
            set
            {
                if (this.active_check == value)
                    return;
                this.active_check = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(Active_Check)));
            }
        }

        /// <summary>
        /// Starts as white in the constructor; its setter is private.
        /// </summary>
        public SolidColorBrush BackgroundPassword
        {
            get => this._backgroundPassword;
            private set
            {
                if (object.Equals(this._backgroundPassword, value))
                    return;
                this._backgroundPassword = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(BackgroundPassword)));
            }
        }

        /// <summary>
        /// Submit sets this to true when it sends a request, and both result callbacks set it back
        /// to false as soon as they run.
        /// </summary>
        public bool IsLoading
        {
            get => this.isLoading;
            set
            {
                if (this.isLoading == value)
                    return;
                this.isLoading = value;
                this.OnPropertyChanged(new PropertyChangedEventArgs(nameof(IsLoading)));
            }
        }

        /// <summary>
        /// Runs through WindowLoadedCommand. Fetched users go into UserModel via BuildUserList and
        /// come back here through OnUpdateUserList.
        /// </summary>
        public void WindowLoaded()
        {
            GarmeBexHelper.GetAllUsers(new Action<IEnumerable<User>>(UserModel.Instance.BuildUserList));
        }

        /// <summary>
        /// Replaces the list with five unchecked entries named from resources. The insertion order
        /// fixes the indexes used across the class.
        /// </summary>
        public void CreatePermissionList()
        {
            _permissionList = new List<PermissionViewModel>();
            _permissionList.Add(new PermissionViewModel()
            {
                Name = global::DrareRio.Properties.Resources.Write,
                Value = false
            });
            _permissionList.Add(new PermissionViewModel()
            {
                Name = global::DrareRio.Properties.Resources.Config,
                Value = false
            });
            _permissionList.Add(new PermissionViewModel()
            {
                Name = global::DrareRio.Properties.Resources.Events,
                Value = false
            });
            _permissionList.Add(new PermissionViewModel()
            {
                Name = global::DrareRio.Properties.Resources.Commands,
                Value = false
            });
            _permissionList.Add(new PermissionViewModel()
            {
                Name = global::DrareRio.Properties.Resources.Offline,
                Value = false
            });
        }

        /// <summary>
        /// The empty-string NotifyOfPropertyChange marks every property as changed, which also
        /// refreshes computed ones such as NoUserVisibility and BackVisibility.
        /// </summary>
        public void Click_AddUser()
        {
            FormVisibility = Visibility.Visible;
            AddFormVisibility = Visibility.Visible;
            UserListVisibility = Visibility.Hidden;
            ModifyFormVisibility = Visibility.Hidden;
            Clear();
            NotifyOfPropertyChange("");
        }

        /// <summary>
        /// Hides both forms and shows the list. It then requests fresh users and resets the fields
        /// for the next add or modify.
        /// </summary>
        public void BackToUserList()
        {
            FormVisibility = Visibility.Hidden;
            AddFormVisibility = Visibility.Hidden;
            UserListVisibility = Visibility.Visible;
            ModifyFormVisibility = Visibility.Hidden;
            RefreshList();
            Clear();
            NotifyOfPropertyChange("");
        }

        /// <summary>
        /// Needs at least five permission entries, or indexing throws ArgumentOutOfRangeException.
        /// The two Refresh calls make the views re-read items whose Value changed in place.
        /// </summary>
        public void Clear()
        {
            Login_TextBox = string.Empty;
            Password = string.Empty;
            ConfirmPassword = string.Empty;
            Active_Check = false;
            _permissionList[0].Value = false;
            _permissionList[1].Value = false;
            _permissionList[2].Value = false;
            _permissionList[3].Value = false;
            _permissionList[4].Value = false;
            this.PermissionList.Refresh();
            UserList.Refresh();
        }

        /// <summary>
        /// The passwords arrive as arguments rather than through binding and are copied into the
        /// properties before checking. The action is stored and runs after the add succeeds.
        /// </summary>
        public void Add(string pwd, string confirm_pwd, System.Action action)
        {
            AddOrUpdateUserSucess = 0;
            Password = pwd;
            ConfirmPassword = confirm_pwd;
            _action = action;
            var permissions = new UserPermission()
            {
                Commands = _permissionList[3].Value,
                Config = _permissionList[1].Value,
                Events = _permissionList[2].Value,
                Write = _permissionList[0].Value,
                Offline = _permissionList[4].Value
            };

            // The user is built before validation, so it captures the login, password, active flag
            // and permissions as they stand at this moment.
            var user = new User()
            {
                Login = Login_TextBox,
                Password = Password,
                Active = Active_Check,
                Permissions = permissions
            };

            Regex regex = new Regex(@"^(?=.*[a-z])(?=.*[A-Z])(?=.*\d)(?=.*[@$!%*?&+=_()#]).{8,}$");
            // Checks run in order and stop at the first failure: empty login, then empty password,
            // then a mismatch. Each failure shows a resource message and sends nothing.
            if (string.IsNullOrEmpty(Login_TextBox))
            {
                MessageBox.Show(global::DrareRio.Properties.Resources.MsgProvideLogin);
                return;
            }
            else if (string.IsNullOrEmpty(Password))
            {
                MessageBox.Show(global::DrareRio.Properties.Resources.MsgProvidePassword);
                return;
            }
            else if (Password != ConfirmPassword)
            {
                MessageBox.Show(global::DrareRio.Properties.Resources.MsgConfirmPassword);
                return;
            }

            // Only one request is sent, so the first successful callback makes the counts equal
            // and returns to the list.
            AddOrUpdateUser = 1;
            GarmeBexHelper.AddUser(user, new Action<Result>(UpdateUserAfterRequest));
        }

        /// <summary>
        /// Handler for UserModel.OnUpdateUserList. It refills the existing list instance so the
        /// view stays bound, then raises a blanket change notice.
        /// </summary>
        private void UpdateUserList(object sender, EventArgs e)
        {
            _userList.Clear();
            _userList.AddRange(UserModel.Instance.UserList);
            UserList.Refresh();
            NotifyOfPropertyChange("");
        }

        public void RefreshList()
        {
            GarmeBexHelper.GetAllUsers(new Action<IEnumerable<User>>(UserModel.Instance.BuildUserList));
        }

        /// <summary>
        /// Shared result callback for Add, RemoveUser and the state and permission requests in
        /// Submit. On success it runs _action, counts the success, requests a fresh list, and goes
        /// back to the list once successes equal requests. On failure it shows the error reason,
        /// and the form stays open because the counts stay unequal.
        /// </summary>
        public void UpdateUserAfterRequest(Result result)
        {
            IsLoading = false;
            if (result.Success)
            {
                if (_action != null)
                    _action.Invoke();
                AddOrUpdateUserSucess++;
                RefreshList();
                if (AddOrUpdateUser == AddOrUpdateUserSucess)
                    BackToUserList();
            }
            else
                MessageBox.Show(result.ErrorReason, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Result callback for the password request in Submit. It counts a success like
        /// UpdateUserAfterRequest but neither runs _action nor refreshes the list. When the
        /// modified login matches GetUserName, it also shows a message and raises
        /// OnPasswordChanged.
        /// </summary>
        public void UpdateUserAfterPasswordChanged(Result result)
        {
            IsLoading = false;
            if (result.Success)
            {
                AddOrUpdateUserSucess++;
                if(_modifyUser.Login == GarmeBexHelper.GetUserName())
                {
                    MessageBox.Show(DrareRio.Properties.Resources.MsgPasswordChanged);

                    if (OnPasswordChanged != null)
                        OnPasswordChanged(this, EventArgs.Empty);
                }

                if (AddOrUpdateUser == AddOrUpdateUserSucess)
                    BackToUserList();
            }
            else
                MessageBox.Show(result.ErrorReason, "Error", MessageBoxButton.OK, MessageBoxImage.Error);
        }

        /// <summary>
        /// Puts the login into the confirmation text; any answer other than OK returns without
        /// sending. The delete result goes to the shared callback.
        /// </summary>
        public void RemoveUser(User user)
        {
            if (MessageBox.Show(string.Format(global::DrareRio.Properties.Resources.QuestionDeleteUser, user.Login), global::DrareRio.Properties.Resources.Delete, MessageBoxButton.OKCancel) != MessageBoxResult.OK)
                return;
            GarmeBexHelper.DeleteUser(user, new Action<Result>(UpdateUserAfterRequest));
            RefreshList();
        }

        /// <summary>
        /// Loads the login, active flag and permissions into the form and shows the modify form.
        /// The password fields are left unchanged, and user.Permissions must be non-null.
        /// </summary>
        public void ModifyUser(User user)
        {
            _modifyUser = user;
            this.Login_TextBox = user.Login;
            this.Active_Check = user.Active;
            this._permissionList[0].Value = user.Permissions.Write;
            this._permissionList[1].Value = user.Permissions.Config;
            this._permissionList[2].Value = user.Permissions.Events;
            this._permissionList[3].Value = user.Permissions.Commands;
            this._permissionList[4].Value = user.Permissions.Offline;
            this.UserListVisibility = Visibility.Hidden;
            this.FormVisibility = Visibility.Visible;
            this.ModifyFormVisibility = Visibility.Visible;
            PermissionList.Refresh();
        }

        /// <summary>
        /// Sends one request for each changed aspect and counts each one. For example, toggling
        /// Active and one permission sends two requests, and the form closes after both succeed.
        /// </summary>
        public void Submit(string pwd, string confirm_pwd)
        {
            AddOrUpdateUser = 0;
            AddOrUpdateUserSucess = 0;
            Password = pwd;
            ConfirmPassword = confirm_pwd;

            // An empty password means no password change, so only a non-empty mismatch stops the
            // submission.
            if (!string.IsNullOrEmpty(Password) && Password != ConfirmPassword)
            {
                MessageBox.Show(global::DrareRio.Properties.Resources.MsgConfirmPassword);
                return;
            }

            // A state request goes out only when the checkbox differs from the stored user's
            // Active value.
            if (Active_Check != _modifyUser.Active)
            {
                IsLoading = true;
                AddOrUpdateUser++;
                GarmeBexHelper.SetUserState(_modifyUser.Login, new UserState()
                {
                    Active = Active_Check
                }, new Action<Result>(UpdateUserAfterRequest));
            }

            // If any of the five flags differs, one request is sent that carries all five.
            if (_permissionList[0].Value != _modifyUser.Permissions.Write || _permissionList[1].Value != _modifyUser.Permissions.Config ||
                _permissionList[2].Value != _modifyUser.Permissions.Events || _permissionList[3].Value != _modifyUser.Permissions.Commands || _permissionList[4].Value != _modifyUser.Permissions.Offline)
            {
                var permissions = new UserPermission();
                permissions.Write = _permissionList[0].Value;
                permissions.Config = _permissionList[1].Value;
                permissions.Events = _permissionList[2].Value;
                permissions.Commands = _permissionList[3].Value;
                permissions.Offline = _permissionList[4].Value;
                // The new permissions are written onto the stored user, and its password is
                // blanked, before it is sent through AddUser. The permission request therefore
                // carries no password.
                _modifyUser.Permissions = permissions;
                _modifyUser.Password = string.Empty;
                AddOrUpdateUser++;
                IsLoading = true;
                GarmeBexHelper.AddUser(_modifyUser, new Action<Result>(UpdateUserAfterRequest));
            }

            // Password mismatches are reported at the start of Submit, as in Add.
            if (!string.IsNullOrEmpty(Password) && Password == ConfirmPassword)
            {
                // The password goes in its own request, and its result is routed to
                // UpdateUserAfterPasswordChanged instead of the shared callback.
                IsLoading = true;
                AddOrUpdateUser++;
                _modifyUser.Password = Password;

                GarmeBexHelper.SetUserPassword(_modifyUser.Login, new UserPassword() 
                {
                    Password = _modifyUser.Password
                }, new Action<Result>(UpdateUserAfterPasswordChanged));
            }
        }

        /// <summary>
        /// Raised when a successful password change belongs to the login that GetUserName returns.
        /// </summary>
        public event EventHandler OnPasswordChanged;
    }
}
