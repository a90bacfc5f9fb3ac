/*
 * Code-behind for a borderless-style login window whose own close and minimize buttons are handled
 * here.
 */
using System.Windows;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for LoginView.xaml
    /// </summary>
    public partial class LoginView : Window
    {
        public LoginView()
        {
            InitializeComponent();
        }

        private void CloseButtonClick(object sender, RoutedEventArgs e)
        {
            // Raises Closing and Closed, and a window shown with ShowDialog returns to its caller
            // here.
            Close();
        }

        private void MinimizeButtonClick(object sender, RoutedEventArgs e)
        {
            // Minimizing keeps the window and its state alive; only Close ends it.
            WindowState = WindowState.Minimized;
        }
    }
}
