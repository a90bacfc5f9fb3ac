/*
 * Code-behind for the OSS configuration panel: it passes the control's Loaded event to its view
 * model.
 */
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for OSSConfigurationView.xaml
    /// </summary>
    public partial class OSSConfigurationView : UserControl
    {
        public OSSConfigurationView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// A null DataContext or one of another type skips the command. Otherwise the command runs
        /// with a null parameter.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as OSSConfigurationViewModel)?.WindowLoadedCommand.Execute(null);
        }
    }
}
