namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for EventsPanelView.xaml
    /// </summary>
    public partial class EventsPanelView
    {
        public EventsPanelView()
        {
            // Builds the element tree declared in EventsPanelView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
