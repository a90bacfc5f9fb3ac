/*
 * On load it requires the DataContext to be an ApiRequestViewModel and throws otherwise, then
 * trims the tab control when the request is a GET.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View;

/// <summary>
///     Interaktionslogik für APIRequestView.xaml
/// </summary>
public partial class APIRequestView
{
    public APIRequestView()
    {
        InitializeComponent();
    }

    private ApiRequestViewModel _vm;

    private void Request_Loaded(object sender, RoutedEventArgs e)
    {
        _vm = DataContext as ApiRequestViewModel;
        if (_vm == null) throw new InvalidOperationException("APILogView: can't get vm on loaded.");

        // This is an exact, case-sensitive match, so "get" keeps all tabs; RemoveAt(0) drops
        // whichever tab the XAML declares first.
        if (_vm.Method == "GET") DataTab.Items.RemoveAt(0);
    }
}
