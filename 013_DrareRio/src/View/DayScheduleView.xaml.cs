namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DayScheduleView.xaml
    /// </summary>
    public partial class DayScheduleView
    {
        public DayScheduleView()
        {
            // Builds the element tree declared in DayScheduleView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
