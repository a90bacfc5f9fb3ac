/*
 * Reads the password and its confirmation straight from two PasswordBoxes and passes the strings
 * to the UserPanelViewModel for clearing, adding and submitting. It also checks both boxes as they
 * change and shows a label when they differ or when the password breaks a strength rule. The view
 * model is cached in _vm only when Loaded runs, so the click handlers need Loaded to have run
 * first with a UserPanelViewModel as DataContext.
 */
using DrareRio.Model;
using DrareRio.Properties;
using DrareRio.ViewModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for UserPanelView.xaml
    /// </summary>
    public partial class UserPanelView : UserControl
    {
        public UserPanelView()
        {
            InitializeComponent();
        }

        private void Click_Clear(object sender, RoutedEventArgs e)
        {
            // The view model clears its own state, and the two password boxes are emptied here as
            // well.
            _vm.Clear();
            Password_PasswordBox.Clear();
            Confirm_PasswordBox.Clear();
        }

        private void Click_Add(object sender, RoutedEventArgs e)
        {
            // ClearPasswordBoxes is passed as a callback, so the view model decides whether and
            // when the boxes are emptied.
            _vm.Add(Password_PasswordBox.Password, Confirm_PasswordBox.Password, ClearPasswordBoxes);
        }

        private void Click_Submit(object sender, RoutedEventArgs e)
        {
            // Submit gets no callback, so the boxes keep their text after a submit.
            _vm.Submit(Password_PasswordBox.Password, Confirm_PasswordBox.Password);
        }

        private void ClearPasswordBoxes()
        {
            Password_PasswordBox.Clear();
            Confirm_PasswordBox.Clear();
        }

        /// <summary>
        /// Compares the two full strings: "abc" against "abd" shows PasswordNotSame, and two empty
        /// boxes hide it. This handler is the only one that sets that label.
        /// </summary>
        private void Confirm_PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            if(Password_PasswordBox.Password != Confirm_PasswordBox.Password)
            {
                PasswordNotSame.Visibility = Visibility.Visible;
            }
            else
            {
                PasswordNotSame.Visibility = Visibility.Collapsed;
            }
        }

        /// <summary>
        /// Applies the rules in order and shows only the first one that fails. For example,
        /// "abcdefg1" has length 8, a digit and letters, but no uppercase letter, so PasswordBad4
        /// is shown. An empty box hides the label.
        /// </summary>
        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            // 8 characters
            if(Password_PasswordBox.Password.Length == 0)
            {
                PasswordNotOkay.Visibility = Visibility.Collapsed;
                return;
            }
            if (Password_PasswordBox.Password.Length < 8)
            {
                PasswordNotOkay.Content = Properties.Resources.PasswordBad1;
                PasswordNotOkay.Visibility = Visibility.Visible;
                return;
            }
            // 1 digit
            if(!Password_PasswordBox.Password.Any(char.IsDigit))
            {
                PasswordNotOkay.Content = Properties.Resources.PasswordBad2;
                PasswordNotOkay.Visibility = Visibility.Visible;
                return;
            }
            // 1 letter
            if (!Password_PasswordBox.Password.Any(char.IsLetter))
            {
                PasswordNotOkay.Content = Properties.Resources.PasswordBad3;
                PasswordNotOkay.Visibility = Visibility.Visible;
                return;
            }
            // 1 uppercase
            if (!Password_PasswordBox.Password.Any(char.IsUpper))
            {
                PasswordNotOkay.Content = Properties.Resources.PasswordBad4;
                PasswordNotOkay.Visibility = Visibility.Visible;
                return;
            }
            // 1 lowercase
            if (!Password_PasswordBox.Password.Any(char.IsLower))
            {
                PasswordNotOkay.Content = Properties.Resources.PasswordBad5;
                PasswordNotOkay.Visibility = Visibility.Visible;
                return;
            }
            // Reached only when every rule passes.
            PasswordNotOkay.Visibility = Visibility.Collapsed;
        }

        /// <summary>
        /// Set only in Window_Loaded.
        /// </summary>
        private ViewModel.UserPanelViewModel _vm;
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            _vm = DataContext as ViewModel.UserPanelViewModel;
            _vm.WindowLoaded();
        }
    }
}
