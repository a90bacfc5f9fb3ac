using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using FendeLor;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DateTimeView.xaml
    /// </summary>
    public partial class DateTimeView : UserControl
    {
        /// <summary>
        /// The panel reads the box's clock, NTP and DST settings when it shows.
        /// </summary>
        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as ViewModel.DateTimeViewModel)?.WindowLoadedCommand.Execute(null);
        }

        /// <summary>
        /// select all text in textbox for easy overwriting
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        /// <summary>
        /// select all text in textbox for easy overwriting
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void TextBox_GotMouseCapture(object sender, MouseEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }
    }
}
