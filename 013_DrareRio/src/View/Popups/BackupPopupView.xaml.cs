namespace DrareRio.View.Popups
{
    /// <summary>
    /// Interaction logic for BackupPopupView.xaml
    /// </summary>
    public partial class BackupPopupView
    {
        public BackupPopupView()
        {
            // Builds the element tree declared in BackupPopupView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
