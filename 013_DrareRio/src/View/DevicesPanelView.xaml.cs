namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for DevicesPanelView.xaml
    /// </summary>
    public partial class DevicesPanelView
    {
        public DevicesPanelView()
        {
            // Builds the element tree declared in DevicesPanelView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
