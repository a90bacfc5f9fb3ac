/*
 * Sends the window's Unloaded event to the view model's command when the DataContext is a
 * TagPanelViewModel. The text boxes select all their text on keyboard focus or mouse capture, so
 * typing replaces the whole value.
 */
using DrareRio.Model;
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DrareRio.View
{
    /// <summary>
    /// TagPanelView.xaml 的交互逻辑
    /// </summary>
    public partial class TagPanelView : Window
    {
        public TagPanelView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Closing the window stops it listening for refused badges.
        /// </summary>
        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            (DataContext as TagPanelViewModel)?.WindowUnloadedCommand.Execute(null);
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
