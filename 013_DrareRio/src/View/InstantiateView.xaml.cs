namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for InstantiateView.xaml
    /// </summary>
    public partial class InstantiateView
    {
        public InstantiateView()
        {
            // Builds the element tree declared in InstantiateView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }                
    }
}
