namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for SystemInfoView.xaml
    /// </summary>
    public partial class SystemInfoView
    {
        public SystemInfoView()
        {
            // Builds the element tree declared in SystemInfoView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
