/*
 * Code-behind for the network panel: loading the control starts its view model's load command.
 */
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for NetworkView.xaml
    /// </summary>
    public partial class NetworkView : UserControl
    {
        public NetworkView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Nothing runs when DataContext is not a NetworkViewModel. The command receives a null
        /// parameter.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as NetworkViewModel)?.WindowLoadedCommand.Execute(null);
        }
    }
}
