namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for ImportOssDoorResultView.xaml
    /// </summary>
    public partial class ImportOssDoorResultView
    {
        public ImportOssDoorResultView()
        {
            // Builds the element tree declared in ImportOssDoorResultView.xaml; named elements are
            // null until this runs.
            InitializeComponent();
        }
    }
}
