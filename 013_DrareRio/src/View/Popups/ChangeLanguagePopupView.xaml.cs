namespace DrareRio.View.Popups
{
    /// <summary>
    /// Interaction logic for ChangeLanguagePopupView.xaml
    /// </summary>
    public partial class ChangeLanguagePopupView 
    {
        public ChangeLanguagePopupView()
        {
            // Builds the element tree declared in ChangeLanguagePopupView.xaml; named elements are
            // null until this runs.
            InitializeComponent();
        }
    }
}
