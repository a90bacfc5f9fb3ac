namespace DrareRio.View.Popups
{
    /// <summary>
    /// Interaction logic for ConfigLogPopupView.xaml
    /// </summary>
    public partial class ConfigLogPopupView
    {
        public ConfigLogPopupView()
        {
            // Builds the element tree declared in ConfigLogPopupView.xaml; named elements are null
            // until this runs.
            InitializeComponent();
        }
    }
}
