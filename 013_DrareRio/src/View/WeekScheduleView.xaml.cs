namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for WeekScheduleView.xaml
    /// </summary>
    public partial class WeekScheduleView
    {
        public WeekScheduleView()
        {
            // Builds the element tree declared in WeekScheduleView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
