/*
 * Code-behind that fetches the view model when the window loads and keeps the output box scrolled
 * to its end. The subnet mask, gateway and server IP boxes share one focus rule: if a box is
 * empty, the view model is asked to supply the value, otherwise the existing text is selected so
 * typing replaces it. Generic handlers give other text boxes the same select-all behaviour. The
 * field handlers use _vm, which is only set in Window_Loaded.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using DrareRio.ViewModel;

namespace DrareRio.View;

/// <summary>
///     Interaktionslogik für ConfigureRFNMView.xaml
/// </summary>
public partial class ConfigureRFNMView
{
    public ConfigureRFNMView()
    {
        InitializeComponent();
    }

    private ConfigureRFNMViewModel _vm;

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        _vm = DataContext as ConfigureRFNMViewModel;
        if (_vm == null) throw new InvalidOperationException("CylinderView: can't get vm on loaded.");
    }

    private void TextOutput_TextChanged(object sender, TextChangedEventArgs e)
    {
        // This runs on every text change, so the view moves to the end even if the user has
        // scrolled up.
        Scroll.ScrollToEnd();
    }

    private void Subnetmask_GotMouseCapture(object sender, MouseEventArgs e)
    {
        // A click raises both GotKeyboardFocus and GotMouseCapture, and the click's caret
        // placement would undo a selection made only on focus, so each field handles both events
        // with the same logic.
        if (string.IsNullOrEmpty(Subnetmask.Text)) _vm.GetSubnetmask();
        else Subnetmask.SelectAll();
    }

    private void Subnetmask_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        if (string.IsNullOrEmpty(Subnetmask.Text)) _vm.GetSubnetmask();
        else Subnetmask.SelectAll();
    }

    private void Gateway_GotMouseCapture(object sender, MouseEventArgs e)
    {
        if (string.IsNullOrEmpty(Gateway.Text)) _vm.GetGateway();
        else Gateway.SelectAll();
    }

    private void Gateway_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        if (string.IsNullOrEmpty(Gateway.Text)) _vm.GetGateway();
        else Gateway.SelectAll();
    }

    private void ServerIP_GotMouseCapture(object sender, MouseEventArgs e)
    {
        if (string.IsNullOrEmpty(ServerIP.Text)) _vm.GetServerIP();
        else ServerIP.SelectAll();
    }

    private void ServerIP_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        if (string.IsNullOrEmpty(ServerIP.Text)) _vm.GetServerIP();
        else ServerIP.SelectAll();
    }

    private void TextBox_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
    {
        // Senders that are not a TextBox are ignored.
        if (sender is TextBox tb) tb.SelectAll();
    }

    private void TextBox_GotMouseCapture(object sender, MouseEventArgs e)
    {
        if (sender is TextBox tb) tb.SelectAll();
    }
}
