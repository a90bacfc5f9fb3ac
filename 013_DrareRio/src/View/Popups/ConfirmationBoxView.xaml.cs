namespace DrareRio.View.Popups
{
    /// <summary>
    /// Interaction logic for ConfirmationBoxView.xaml
    /// </summary>
    public partial class ConfirmationBoxView
    {
        public ConfirmationBoxView()
        {
            // Builds the element tree declared in ConfirmationBoxView.xaml; named elements are
            // null until this runs.
            InitializeComponent();
        }
    }
}
