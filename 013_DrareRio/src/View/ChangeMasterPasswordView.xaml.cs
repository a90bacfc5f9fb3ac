namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for ChangeMasterPasswordView.xaml
    /// </summary>
    public partial class ChangeMasterPasswordView
    {
        public ChangeMasterPasswordView()
        {
            // Builds the element tree declared in ChangeMasterPasswordView.xaml; named elements
            // are null until this runs.
            InitializeComponent();
        }
    }
}
