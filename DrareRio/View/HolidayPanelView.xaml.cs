/*
 * Code-behind for the holiday panel: when the control loads, it hands control to its view model.
 */
using System.Windows;
using System.Windows.Controls;
using DrareRio.ViewModel;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for HolidayPanelView.xaml
    /// </summary>
    public partial class HolidayPanelView : UserControl
    {
        public HolidayPanelView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The as-cast with ?. skips the call when DataContext is null or some other type. The
        /// command gets a null parameter.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as HolidayPanelViewModel)?.WindowLoadedCommand.Execute(null);
        }
    }
}
