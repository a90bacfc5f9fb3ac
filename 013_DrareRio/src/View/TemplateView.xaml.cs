namespace DrareRio.View
{
    /// <summary>
    /// Interaction logic for TemplateView.xaml
    /// </summary>
    public partial class TemplateView
    {
        public TemplateView()
        {
            // Builds the element tree declared in TemplateView.xaml; named elements are null until
            // this runs.
            InitializeComponent();
        }
    }
}
