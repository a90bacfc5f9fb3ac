using System.Windows;
using System.Windows.Controls;

namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DayScheduleView.xaml
    /// </summary>
    public partial class DayScheduleView : UserControl
    {
    }
}
