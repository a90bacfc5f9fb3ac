namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DateTimeView.xaml
    /// </summary>
    public partial class DateTimeView
    {
        public DateTimeView()
        {
            // Builds the element tree declared in DateTimeView.xaml; named elements are null until
            // this runs.
            InitializeComponent();
        }
    }
}
