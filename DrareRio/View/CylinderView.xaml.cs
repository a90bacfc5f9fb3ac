/*
 * Code-behind for a cylinder window that takes its CylinderViewModel from DataContext on load and
 * forwards load, unload and the three button clicks to it, while its text boxes select all text on
 * focus and filter typed characters.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DrareRio.ViewModel;
using System.Text.RegularExpressions;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for CylinderView.xaml
    /// </summary>
    public partial class CylinderView : Window
    {
        private CylinderViewModel _vm;
        public CylinderView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// DataContext must already hold a CylinderViewModel here, otherwise this throws; the click
        /// handlers below use the _vm set here.
        /// </summary>
        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            _vm = DataContext as CylinderViewModel;
            if (_vm == null)
            {
                throw new InvalidOperationException("CylinderView: can't get vm on loaded.");
            }
            _vm.OnWindowLoaded();
        }

        private void Window_Unloaded(object sender, RoutedEventArgs e)
        {
            // The null-conditional call skips the command if loading never assigned a view model.
            _vm?.WindowUnloadedCommand.Execute(null);
        }

        private void Normal_Click(object sender, RoutedEventArgs e)
        {
            _vm.Normal();
        }

        private void OpenPermanently_Click(object sender, RoutedEventArgs e)
        {
            _vm.OpenPermanently();
        }

        private void ClosePermanently_Click(object sender, RoutedEventArgs e)
        {
            _vm.ClosePermanently();
        }

        private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        private void TextBox_GotMouseCapture(object sender, MouseEventArgs e)
        {
            ((TextBox)sender).SelectAll();
        }

        private void TagId_TextChanged(object sender, TextChangedEventArgs e)
        {

        }


        private void NumberValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            // Setting Handled blocks any typed text containing a character other than digits, dot
            // or minus, so "1.5" passes but "a" is rejected.
            Regex regex = new Regex("[^0-9.-]+");
            e.Handled = regex.IsMatch(e.Text);
        }

        private void NumberPositiveValidationTextBox(object sender, TextCompositionEventArgs e)
        {
            // Only digits pass here, so "-" and "." are blocked too.
            Regex regex = new Regex("[^0-9]+");
            e.Handled = regex.IsMatch(e.Text);
        }
    }
}
