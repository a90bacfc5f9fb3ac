/*
 * Forwards the control's Loaded and Unloaded events to the matching view-model commands, but only
 * when the DataContext is a SpecialCardViewModel; any other DataContext is skipped. The text-box
 * handlers select the whole text when a box gets keyboard focus or mouse capture, so new typing
 * replaces the old value.
 */
using DrareRio.Model;
using DrareRio.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace DrareRio.View
{
    /// <summary>
    /// SpecialCardView.xaml 的交互逻辑
    /// </summary>
    public partial class SpecialCardView : UserControl
    {
        public SpecialCardView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Loading reads the cards and starts listening for refused badges; unloading stops it.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as SpecialCardViewModel)?.WindowLoadedCommand.Execute(null);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            (DataContext as SpecialCardViewModel)?.WindowUnloadedCommand.Execute(null);
        }
        private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // The cast throws if this handler is attached to anything other than a TextBox.
            TextBox textBox = (TextBox)sender;
            textBox.SelectAll();
        }
        

        /// <summary>
        /// Handling mouse capture as well as keyboard focus means a click into the box also selects
        /// all of its text.
        /// </summary>
        private void TextBox_GotMouseCapture(object sender, MouseEventArgs e)
        {
            TextBox textBox = (TextBox)sender;
            textBox.SelectAll();
        }
    }
}
