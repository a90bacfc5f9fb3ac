namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for OverView.xaml
    /// </summary>
    public partial class OverView
    {
        public OverView()
        {
            // Builds the element tree declared in OverView.xaml; named elements are null until
            // this runs.
            InitializeComponent();
        }
    }
}
