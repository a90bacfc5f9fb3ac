/*
 * Window code-behind that forwards the loaded event to the view model when the DataContext has
 * that type, and makes text boxes select all their text when they gain keyboard focus or mouse
 * capture.
 */
using System.Windows;
using System.Windows.Input;

namespace DrareRio.View {
    
    
    /// <summary>
    /// RfnmView
    /// </summary>
    public partial class RfnmView : System.Windows.Window {

        /// <summary>
        /// Loads the input configuration once the window shows.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e) {
            (DataContext as ViewModel.RfnmViewModel)?.OnWindowLoaded();
        }
        
        /// <summary>
        /// The sender is cast to TextBoxBase, so this handler may only be attached to text box
        /// controls.
        /// </summary>
        private void TextBox_GotKeyboardFocus(object sender, System.Windows.Input.KeyboardFocusChangedEventArgs e) {
            ((System.Windows.Controls.Primitives.TextBoxBase)(sender)).SelectAll();
        }
        
        /// <summary>
        /// Runs the same selection when a click captures the mouse, so clicking into the box also
        /// selects its whole text.
        /// </summary>
        private void TextBox_GotMouseCapture(object sender, MouseEventArgs e) {
            ((System.Windows.Controls.Primitives.TextBoxBase)(sender)).SelectAll();
        }
    }
}
