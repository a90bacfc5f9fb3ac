namespace DrareRio.View.Popups
{
    /// <summary>
    /// Interaction logic for RestorePopupView.xaml
    /// </summary>
    public partial class RestorePopupView 
    {
        public RestorePopupView()
        {
            // Builds the element tree declared in RestorePopupView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
