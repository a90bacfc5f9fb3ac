/*
 * Runs the view model's load command when the control loads, provided the DataContext is a
 * WeekScheduleViewModel. Each text box selects all its text when it gets keyboard focus or mouse
 * capture, so typing replaces the whole value.
 */
using DrareRio.Model;
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DrareRio.View
{
    /// <summary>
    /// WeekScheduleView.xaml 的交互逻辑
    /// </summary>
    public partial class WeekScheduleView : UserControl
    {
        public WeekScheduleView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The panel reads the week schedules when it shows.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as WeekScheduleViewModel)?.WindowLoadedCommand.Execute(null);
        }

        private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // The cast throws if this handler is attached to anything other than a TextBox.
            TextBox textBox = (TextBox)sender;
            textBox.SelectAll();
        }


        private void TextBox_GotMouseCapture(object sender, MouseEventArgs e)
        {
            TextBox textBox = (TextBox)sender;
            textBox.SelectAll();
        }
    }
}
