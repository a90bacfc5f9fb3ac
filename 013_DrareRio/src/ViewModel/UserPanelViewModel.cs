/*
 * Caliburn.Micro screen for managing users. It offers user and permission lists as collection
 * views, and visibility switches between the list, the add form and the modify form. It also holds
 * login, password and confirmation fields with a password background brush, and actions to add,
 * modify, remove, submit and refresh users. Add and Submit take the password and its confirmation
 * as parameters, and the two UpdateUser methods each take a Result, after a request or after a
 * password change.
 */
using DrareRio.Bank;
using System.Windows.Input;
using Caliburn.Micro;
using GarmeBex.Entities;
using System.Net.NetworkInformation;
using Application = System.Windows.Application;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.ComponentModel;

namespace DrareRio.ViewModel
{
    public class UserPanelViewModel : Screen
    {
        public ICommand WindowLoadedCommand { get; }

        public ICollectionView UserList { get;  }

        public ICollectionView PermissionList { get; }

        public Visibility UserListVisibility { get; set; }

        public Visibility FormVisibility { get; set; }

        public Visibility AddFormVisibility { get; set; }
        
        public Visibility ModifyFormVisibility { get; set; }

        public Visibility BackVisibility { get; }

        public Visibility NoUserVisibility { get;}

        public string Login_TextBox { get => ""; set { } }

        public string Password { get => ""; set { } }

        public string ConfirmPassword { get => ""; set { } }

        public bool Active_Check { get => false; set { } }

        public SolidColorBrush BackgroundPassword { get; }
        /// <summary>
        /// A plain auto-property, so assigning it sends no PropertyChanged to the view.
        /// </summary>
        public bool IsLoading { get; set; }

        /// <summary>
        /// Declaring the OnPasswordChanged event
        /// </summary>
        public event EventHandler OnPasswordChanged;


        public void WindowLoaded() { }

        public void CreatePermissionList() { }


        public void Click_AddUser() { }

        public void BackToUserList() { }

        public void Clear() { }

        /// <summary>
        /// Besides both password strings, the caller passes an Action for the method to use.
        /// </summary>
        public void Add(string pwd, string confirm_pwd, Action action) { }
        

        public void RefreshList() { }

        public void UpdateUserAfterRequest(Result result) { }


        public void UpdateUserAfterPasswordChanged(Result result) { }


        public void RemoveUser(User user) { }

        public void ModifyUser(User user) { }

        public void Submit(string pwd, string confirm_pwd) { }

    }
}
