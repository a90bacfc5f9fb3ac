namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for RfnmView.xaml
    /// </summary>
    public partial class RfnmView
    {
        public RfnmView()
        {
            // Builds the element tree declared in RfnmView.xaml; named elements are null until
            // this runs.
            InitializeComponent();
        }
    }
}
