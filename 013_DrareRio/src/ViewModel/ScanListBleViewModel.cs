/*
 * Caliburn.Micro screen listing scanned items through an ICollectionView, with the chosen
 * ScanListBleItemViewModel held in SelectedOnlineRfnm and with Submit and Close handlers that take
 * routed-event arguments.
 */
using Caliburn.Micro;
using GarmeBex.Entities;
using System.ComponentModel;
using System.Windows;

namespace DrareRio.ViewModel
{
    public class ScanListBleViewModel : Screen
    {
        public ScanListBleItemViewModel SelectedOnlineRfnm { get; set; }

        public ICollectionView OnlineRfnms { get; set; }

        public void Submit(object sender, RoutedEventArgs e)
        {
        }

        public void Close(object sender, RoutedEventArgs e)
        {
        }
    }
}
