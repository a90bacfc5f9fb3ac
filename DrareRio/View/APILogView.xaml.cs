/*
 * Keeps the log window pinned to its newest entries: whenever the scrolled content grows or
 * shrinks, it jumps to the bottom. On load it requires the DataContext to be an APILogViewModel
 * and throws otherwise.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View;

/// <summary>
///     Interaktionslogik für APILogView.xaml
/// </summary>
public partial class APILogView
{
    private APILogViewModel _vm;

    public APILogView()
    {
        InitializeComponent();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        _vm = DataContext as APILogViewModel;
        if (_vm == null) throw new InvalidOperationException("APILogView: can't get vm on loaded.");
    }

    private void ScrollViewer_OnScrollChanged(object sender, ScrollChangedEventArgs e)
    {
        var scrollViewer = e.OriginalSource as System.Windows.Controls.ScrollViewer;
        // ExtentHeightChange is zero when only the offset moves, so the user's own scrolling is
        // left alone and only new or removed content forces the jump.
        if (scrollViewer != null && Math.Abs(e.ExtentHeightChange) > 0.0) scrollViewer.ScrollToBottom();
    }
}
