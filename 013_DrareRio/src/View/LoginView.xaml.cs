/*
 * Code-behind for the login window. The title-bar buttons close or minimize it, and the login
 * button passes its click to the shared connect handler.
 */
using DrareRio.Entities;
using DrareRio.ViewModel;
using System.Net.Http;
using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Логика взаимодействия для LoginView.xaml
    /// </summary>
    public partial class LoginView : Window
    {
        public LoginView()
        {
            InitializeComponent();
        }

        private void CloseButtonClick(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void MinimizeButtonClick(object sender, RoutedEventArgs e)
        {
            WindowState = WindowState.Minimized;
        }

        private void LoginClick(object sender, RoutedEventArgs e)
        {
            // The sender and event arguments are forwarded unchanged, so the connection logic runs
            // outside this window class.
            Utils.connect_button_click(sender, e);
        }
    }
}
