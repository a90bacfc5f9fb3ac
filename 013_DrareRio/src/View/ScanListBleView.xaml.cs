namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for ScanListBleView.xaml
    /// </summary>
    public partial class ScanListBleView
    {
        public ScanListBleView()
        {
            // Builds the element tree declared in ScanListBleView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
    
}
