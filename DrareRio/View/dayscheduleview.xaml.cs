using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DayScheduleView.xaml
    /// </summary>
    public partial class DayScheduleView : UserControl
    {
        /// <summary>
        /// The panel reads the day schedules when it shows.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            (DataContext as ViewModel.DayScheduleViewModel)?.WindowLoadedCommand.Execute(null);
        }
    }
}
